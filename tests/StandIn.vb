Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The SQL Server stand-in of stubs/, started on a free port with a new database and the given
''' logins, all with one password; it writes the settings file that points the form at it.
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public Const Password As String = "secret"
    Public ReadOnly Port As Integer
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly server As Process

    Public Sub New(ParamArray logins As String())
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Directory.CreateDirectory(folder)
        ' The stand-in is built beside the tests, in the same configuration.
        Dim here As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim dll = Path.Combine(here.Parent.Parent.Parent.Parent.FullName, "stubs", "bin", here.Parent.Name, "net10.0", "SqlServerStandIn.dll")
        Dim args = String.Join(" ", {CStr(Port), """" & Path.Combine(folder, "SnipPit.db") & """"}.Concat(logins.Select(Function(l) l & "=" & Password)))
        server = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Writes a settings file for this server: line 2 is -1 (AutoAuthor) or 0 (manual).</summary>
    Public Function Settings(autoAuthor As String) As String
        Dim file = Path.Combine(folder, "SnipPit.ini")
        IO.File.WriteAllLines(file, {"127.0.0.1," & Port, autoAuthor, Password})
        Return file
    End Function

    ''' <summary>The rows of a query, run as the current user, with values for @p0, @p1 ...</summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
        Dim result As New List(Of Object())
        Using conn As New SqlConnection("server=127.0.0.1," & Port & ";uid=" & Environment.UserName & ";pwd=" & Password & ";initial catalog=SnipPit"),
              cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(folder, True)
    End Sub
End Class
