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
    ''' A new company database made from stubs/company.sql, with the README's example data for a
    ''' service on the port given.
    ''' </summary>
    Public Function NewCompany(Optional ByVal ServicePort As Integer = 0) As String
        Dim database As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Run("sqlite3", Quote(database), File.ReadAllText(Path.Combine(Folder, "company.sql")))
        If ServicePort <> 0 Then Run("sqlite3", Quote(database), File.ReadAllText(Path.Combine(Folder, "data.sql")).Replace("127.0.0.1:8787", "127.0.0.1:" & ServicePort))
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

    ''' <summary>
    ''' The e-way bill service stand-in on a free port of 127.0.0.1.
    ''' </summary>
    Public Class Service
        Implements IDisposable
        Public ReadOnly Port As Integer
        Private ReadOnly m_Process As Process

        Public Sub New()
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            m_Process = Process.Start(New ProcessStartInfo("mono", Quote(Path.Combine(Folder, "EwbService.exe")) & " " & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            m_Process.StandardOutput.ReadLine()
        End Sub

        ''' <summary>
        ''' Stops the service and gives the paths of the requests it answered, a line each.
        ''' </summary>
        Public Function [Stop]() As String
            Dispose()
            Return m_Process.StandardOutput.ReadToEnd()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_Process.HasExited Then m_Process.Kill()
            m_Process.WaitForExit()
        End Sub
    End Class
End Module
