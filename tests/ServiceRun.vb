' The service's own start and the export cycle share the stand-in database, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built ADServerNET.exe under mono-service as it runs here, in a fresh folder of its
''' own that holds its registry (MONO_REGISTRY_PATH), its log folder (temp) and its lock file.
''' The registry is the shipped one, pointed at the folder's data; key "" leaves Description out.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    Public Const Root As String = "/tmp/adservernet-tests"
    Public ReadOnly Folder As String
    Public Pid As Integer

    Public Sub New(ByVal name As String, Optional ByVal key As String = "WMS", Optional ByVal debug As Boolean = True, Optional ByVal database As String = "wms", Optional ByVal server As String = "127.0.0.1")
        Folder = Path.Combine(Root, name)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Path.Combine(Folder, "log"))
        If key <> "" Then SetValue("system/currentcontrolset/services/adservernet", "Description", key)
        Dim wms As String = "software/cysazo solutions/" & key.ToLower()
        If debug Then SetValue(wms & "/debug", "ADServer Debug", "true")
        SetValue(wms & "/network connection", "Server", server, "Database UID", "wms", "Application Database", database)
        SetValue(wms & "/application paths", "Data", Path.Combine(Folder, "data"))

        Dim lock As String = Path.Combine(Folder, "lock")
        Dim start As New ProcessStartInfo("mono-service", "-l:" & lock & " " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADServerNET.exe"))
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("temp") = Path.Combine(Folder, "log")
        Process.Start(start).WaitForExit()
        Until(Function() File.Exists(lock) AndAlso File.ReadAllText(lock).Trim() <> "", 30)
        Pid = CInt(File.ReadAllText(lock).Trim())
    End Sub

    Private Sub SetValue(ByVal key As String, ByVal ParamArray nameValues() As String)
        Dim values As New XElement("values")
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            values.Add(New XElement("value", New XAttribute("name", nameValues(i)), New XAttribute("type", "string"), nameValues(i + 1)))
        Next
        Dim keyFolder As String = Path.Combine(Folder, "registry/LocalMachine", key)
        Directory.CreateDirectory(keyFolder)
        File.WriteAllText(Path.Combine(keyFolder, "values.xml"), values.ToString())
    End Sub

    ''' <summary>
    ''' Today's trace file, named like ADServerNET_yyyyMMdd.txt, or "" while there is none.
    ''' </summary>
    Public Function Log() As String
        Dim file As String = Path.Combine(Folder, "log", "ADServerNET_" & Now.ToString("yyyyMMdd") & ".txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Function Running() As Boolean
        Return Directory.Exists("/proc/" & Pid)
    End Function

    Public Sub WaitForLog(ByVal text As String, ByVal seconds As Integer)
        Until(Function() Log().Contains(text), seconds)
    End Sub

    ''' <summary>
    ''' SIGTERM to the pid in the lock file, as the service is stopped here; waits for the process to end.
    ''' </summary>
    Public Sub [Stop]()
        Process.Start("kill", "-TERM " & Pid).WaitForExit()
        Until(Function() Not Running(), 30)
    End Sub

    Public Shared Sub Until(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > deadline Then Throw New TimeoutException("gave up after " & seconds & " seconds")
            Threading.Thread.Sleep(200)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Pid > 0 AndAlso Running() Then Process.Start("kill", "-KILL " & Pid).WaitForExit()
    End Sub
End Class

''' <summary>
''' Plain SQL on the stand-in WMS database, through SqlClient as the service reaches it.
''' </summary>
Public Module Wms
    Const Connection As String = "Server=127.0.0.1;Database=wms;User ID=wms;Password=DB_PASSWORD"
    ''' <summary>
    ''' An empty queue, and the example client DEMO (wms.sql) with its receipt export and mail address.
    ''' </summary>
    Public Const Demo As String = "DELETE FROM interface_query; DELETE FROM client_parameter WHERE client = 'DEMO'; " &
        "INSERT INTO client_parameter (client, reference, param_code, param_value) VALUES " &
        "('DEMO', 'CLIENT_INTERFACE', 'ORDER_CONFIRM_IN', 'export_receipt'), ('DEMO', 'CLIENT_INTERFACE', 'CLIENT_EMAIL_ADDRESS', 'demo@localhost'); "

    Public Sub Run(ByVal sql As String)
        Rows(sql)
    End Sub

    ''' <summary>
    ''' Each row's columns joined with "|".
    ''' </summary>
    Public Function Rows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using db As New SqlClient.SqlConnection(Connection), command As New SqlClient.SqlCommand(sql, db)
            db.Open()
            Using reader As SqlClient.SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        fields(i) = reader(i).ToString()
                    Next
                    result.Add(String.Join("|", fields))
                End While
            End Using
        End Using
        Return result
    End Function
End Module
