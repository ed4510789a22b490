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
