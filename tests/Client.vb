Imports System.IO

''' <summary>
''' Starts the built add-on as the client does, with a company database and a typed session, and
''' reads that database with sqlite3.
''' </summary>
Public Module Client
    Private ReadOnly Folder As String = Path.GetDirectoryName(GetType(Client).Assembly.Location)

    Public Class Session
        Public Output As String
        Public Exited As Boolean
    End Class

    ''' <summary>
    ''' A new company database made from stubs/company.sql.
    ''' </summary>
    Public Function NewCompany() As String
        Dim database As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Run("sqlite3", Quote(database), File.ReadAllText(Path.Combine(Folder, "company.sql")))
        Return database
    End Function

    Public Function Sql(ByVal Database As String, ByVal Query As String) As String
        Return Run("sqlite3", Quote(Database) & " " & Quote(Query), "").Output.Trim()
    End Function

    ''' <summary>
    ''' Runs the add-on with the database as its connection string (none when Nothing) and the
    ''' lines as its input.
    ''' </summary>
    Public Function AddOn(ByVal Database As String, ParamArray Lines As String()) As Session
        Return Run("mono", Quote(Path.Combine(Folder, "IntegrationModule.exe")) & If(Database Is Nothing, "", " " & Quote(Database)), String.Join(vbLf, Lines) & vbLf)
    End Function

    Private Function Quote(ByVal Text As String) As String
        Return """" & Text.Replace("""", "\""") & """"
    End Function

    Private Function Run(ByVal Program As String, ByVal Arguments As String, ByVal Input As String) As Session
        Dim info As New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using oProcess As Process = Process.Start(info)
            Dim output = oProcess.StandardOutput.ReadToEndAsync()
            oProcess.StandardError.ReadToEndAsync()
            Try
                oProcess.StandardInput.Write(Input)
                oProcess.StandardInput.Close()
            Catch ex As IOException
                ' The program ended before reading its input.
            End Try
            Dim exited As Boolean = oProcess.WaitForExit(30000)
            If Not exited Then oProcess.Kill()
            Return New Session With {.Output = output.Result, .Exited = exited}
        End Using
    End Function
End Module
