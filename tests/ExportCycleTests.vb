''' <summary>
''' One cycle of the service under mono-service over the queue in cases.sql: four requests that
''' write files (each holds the cycle 60 seconds), then ones with no rows, CONSOL, no procedure
''' and a failing procedure.
''' </summary>
Public Class ExportCycle
    Implements IDisposable

    Public Const Mail As String = "/var/lib/adservernet/mail/new"
    Public Const Ftp As String = ServiceRun.Root & "/ftp"
    Public ReadOnly Service As ServiceRun
    Public ReadOnly LastSeq As Integer

    Public Sub New()
        If Directory.Exists(Ftp) Then Directory.Delete(Ftp, True)
        For Each message As String In Directory.GetFiles(Mail)
            File.Delete(message)
        Next
        Wms.Run(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cases.sql")))
        Service = New ServiceRun("cycle")
        Service.WaitForLog("799 AutoDownload success", 420)
        LastSeq = CInt(Wms.Rows("SELECT last_seq FROM document_seq WHERE warehouse = 'WH01' AND doc_type = 'EXPORT_INTERFACE'")(0))
    End Sub

    ''' <summary>
    ''' The one file named prefix-yyyyMMddHH plus the sequence taken by the request that many
    ''' places from the end of the queue, with the extension; its lines without the byte order mark.
    ''' </summary>
    Public Function Export(ByVal folder As String, ByVal prefix As String, ByVal fromEnd As Integer, ByVal extension As String) As String()
        Dim files As String() = Directory.GetFiles(folder, prefix & "-*")
        Assert.Single(files)
        Assert.Matches("^" & prefix & "-\d{10}" & (LastSeq - fromEnd) & "\." & extension & "$", Path.GetFileName(files(0)))
        Return File.ReadAllLines(files(0), Text.Encoding.UTF8)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Stop()
        Service.Dispose()
    End Sub
End Class

Public Class ExportCycleTests
    Implements IClassFixture(Of ExportCycle)

    ReadOnly Cycle As ExportCycle
    ReadOnly Data As String

    Public Sub New(ByVal cycle As ExportCycle)
        Me.Cycle = cycle
        Data = Path.Combine(cycle.Service.Folder, "data", "EXPORT")
    End Sub

    <Fact>
    Public Sub DrainsTheQueueAndArchivesEveryRequestAsAutoUpload()
        Assert.Empty(Wms.Rows("SELECT row_id FROM interface_query"))
        Assert.Equal(Enumerable.Repeat("AUTO_UPLOAD", 8), Wms.Rows("SELECT archived_by FROM interface_query_done ORDER BY row_id"))
    End Sub

    <Fact>
    Public Sub WritesEachLayoutThroughEachWayOfFindingTheProcedure()
        ' EXPORT RECEIPT through ORDER_CONFIRM_IN: CSV, the client's separator, criteria 2 passed on.
        Assert.Equal({"""A''1"";""B"";""X""", """Z"";"""";""X"""}, Cycle.Export(Data, "RCV", 7, "CSV"))
        ' An export code that is itself the client parameter: TXT in the client's FTP_EXPORT.
        Assert.Equal({"A""1B", "Z"}, Cycle.Export(ExportCycle.Ftp, "TXT", 6, "TXT"))
        ' No client parameter, so get_report_procedure: TAB puts a tab after every field.
        Assert.Equal({"A""1" & vbTab & "B" & vbTab & vbTab, "Z" & vbTab & vbTab & vbTab}, Cycle.Export(Data, "TAB", 5, "TAB"))
        ' EXPORT_SALESORDER through EXPORT_SO_PROCEDURE: one column is written raw.
        Assert.Equal({"A""1", "Z"}, Cycle.Export(Data, "ONE", 4, "CSV"))
        ' No rows, CONSOL, no procedure found and a failing procedure write no file.
        Assert.Equal(4, Directory.GetFiles(Data).Length + Directory.GetFiles(ExportCycle.Ftp).Length)
    End Sub

    <Fact>
    Public Sub ConsolRunsTheProcedureOnly()
        Assert.Equal({"C6|B1"}, Wms.Rows("SELECT client, criteria FROM test_consol"))
    End Sub

    <Fact>
    Public Sub MailsTheFileAndAnEmptyExportWithoutAttachment()
        Dim messages As List(Of String) = Directory.GetFiles(ExportCycle.Mail).Select(Function(f) File.ReadAllText(f)).ToList()
        ' Only C1 and C5 get mail: not CONSOL, not the failing procedure.
        Assert.Equal(2, messages.Count)
        Dim withFile As String = messages.Single(Function(m) m.Contains("c1@localhost"))
        Assert.Contains("ops@localhost", withFile)
        Assert.Contains("Subject: Interface File Attached", withFile)
        Assert.Matches("name=""?RCV-\d+\.CSV", withFile)
        Assert.Contains("From: ""WMS Interface"" <wms@localhost>", withFile)
        Dim empty As String = messages.Single(Function(m) m.Contains("c5@localhost"))
        Assert.Contains("Subject: Interface File Attached", empty)
        Assert.DoesNotContain("multipart", empty)
    End Sub
End Class

''' <summary>
''' Cycles whose calls fail: each cycle ends, and the timer still starts the next.
''' </summary>
Public Class CycleFaultTests

    ''' <summary>
    ''' With interface_query_get or interface_query_archive failing, the cycle ends and the request
    ''' stays queued for the next one.
    ''' </summary>
    <Theory>
    <InlineData("interface_query")>
    <InlineData("interface_query_done")>
    Public Sub AFailingQueueCallEndsTheCycle(ByVal table As String)
        Wms.Run("DELETE FROM interface_query; INSERT INTO interface_query (file_prefix, export_code, client, select_criteria1) VALUES ('NOP', 'NO_SUCH_EXPORT', 'C7', 'B1'); ALTER TABLE " & table & " RENAME TO table_off")
        Try
            Using service As New ServiceRun(table)
                service.WaitForLog("799 AutoDownload success", 30)
                service.Stop()
            End Using
        Finally
            Wms.Run("ALTER TABLE table_off RENAME TO " & table)
        End Try
        Assert.Single(Wms.Rows("SELECT row_id FROM interface_query"))
        Wms.Run("DELETE FROM interface_query")
    End Sub

    ''' <summary>
    ''' EmailSend throws on an empty sender address; the next cycle still runs.
    ''' </summary>
    <Fact>
    Public Sub ACycleThatThrowsLeavesTheNextToRun()
        Wms.Run(Wms.Demo & "INSERT INTO interface_query (file_prefix, export_code, client, select_criteria1) VALUES ('RCV', 'EXPORT RECEIPT', 'DEMO', 'NONE'); " &
                "UPDATE system_config SET cfg_value = '1' WHERE cfg_code = 'INTERVAL_Download'; UPDATE system_config SET cfg_value = '' WHERE cfg_code = 'EMAIL_SENDER_EMAILADDRESS'")
        Try
            Using service As New ServiceRun("throws")
                ServiceRun.Until(Function() Regex.Matches(service.Log(), "400 Timer1 routine starts").Count >= 2, 30)
                service.Stop()
            End Using
        Finally
            Wms.Run("DELETE FROM interface_query; UPDATE system_config SET cfg_value = '300' WHERE cfg_code = 'INTERVAL_Download'; " &
                    "UPDATE system_config SET cfg_value = 'wms@localhost' WHERE cfg_code = 'EMAIL_SENDER_EMAILADDRESS'")
        End Try
    End Sub

    ''' <summary>
    ''' The service's own TDS stand-in on port 1434 is stopped after the first cycle: one cycle
    ''' waits for the database, and the timer starts no other meanwhile.
    ''' </summary>
    <Fact>
    Public Sub AnUnreachableDatabaseHoldsOneCycleOnly()
        Wms.Run("DELETE FROM interface_query; UPDATE system_config SET cfg_value = '1' WHERE cfg_code = 'INTERVAL_Download'")
        Dim start As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin/out/TdsServer.exe") & " 127.0.0.1 1434 127.0.0.1")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Using tds As Process = Process.Start(start)
            tds.StandardOutput.ReadLine()
            Using service As New ServiceRun("unreachable", server:="127.0.0.1,1434")
                service.WaitForLog("799 AutoDownload success", 30)
                tds.Kill()
                service.WaitForLog("Service sleeps 5 mins", 30)
                Threading.Thread.Sleep(4000)
                Assert.Equal(1, Regex.Matches(service.Log(), "Service sleeps 5 mins").Count)
                service.Stop()
            End Using
        End Using
        Wms.Run("UPDATE system_config SET cfg_value = '300' WHERE cfg_code = 'INTERVAL_Download'")
    End Sub
End Class
