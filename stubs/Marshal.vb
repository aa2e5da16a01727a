' Stand-in for one member of the framework's Marshal class, compiled into the add-on by its build
' file. Mono's Marshal.ReleaseComObject refuses objects that are not COM objects, and the stand-ins'
' API objects are plain objects; the VB compiler takes this source type over mscorlib's.
Namespace Global.System.Runtime.InteropServices
    Friend Class Marshal
        Private Shared ReadOnly Released As New HashSet(Of Object)

        ''' <summary>
        ''' Throws for Nothing, and for an object released before, as the framework does; a plain
        ''' object has no COM references to release, so 0 is left.
        ''' </summary>
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            If o Is Nothing Then Throw New ArgumentNullException("o")
            If Not Released.Add(o) Then Throw New InvalidComObjectException("COM object that has been separated from its underlying RCW cannot be used.")
            Return 0
        End Function
    End Class
End Namespace
