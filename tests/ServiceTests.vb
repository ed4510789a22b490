''' <summary>
''' Jobs 2, 3 and 8: the service started and stopped under mono-service, seen through its trace.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub StartsRunsCyclesOnTheIntervalAndStopsOnSigterm()
        ' A two-second interval lets the second cycle follow within the 30-second wait below, and
        ' the empty queue keeps each cycle short.
        Wms.Run("DELETE FROM interface_query; UPDATE system_config SET cfg_value = '2' WHERE cfg_code = 'INTERVAL_Download'")
        Using service As New ServiceRun("start")
            service.WaitForLog("AD INTERVAL in second = 2", 30)
            ' The first cycle runs at once, the next after the interval.
            ServiceRun.Until(Function() Regex.Matches(service.Log(), "799 AutoDownload success").Count >= 2, 30)
            service.Stop()
            Assert.Contains("SERVER STOPPED", service.Log())
        End Using
        ' Puts back the 300-second interval that the other tests expect, since they share this
        ' database.
        Wms.Run("UPDATE system_config SET cfg_value = '300' WHERE cfg_code = 'INTERVAL_Download'")
    End Sub

    ''' <summary>
    ''' OnStart returns while the first cycle's export holds it, so SIGTERM reaches OnStop.
    ''' </summary>
    <Fact>
    Public Sub StopsOnSigtermWhileTheFirstCycleExports()
        Wms.Run(Wms.Demo & "INSERT INTO interface_query (file_prefix, export_code, client, select_criteria1) VALUES ('RCV', 'EXPORT RECEIPT', 'DEMO', 'R001')")
        Using service As New ServiceRun("busystart")
            ' This trace line appears once the export's reader has rows, so the SIGTERM arrives in
            ' the middle of the export.
            service.WaitForLog("893 reader.HasRows : True", 30)
            service.Stop()
            Assert.Contains("SERVER STOPPED", service.Log())
        End Using
        ' The request may still be queued after the interrupted cycle, so it is cleared for the
        ' tests that follow.
        Wms.Run("DELETE FROM interface_query")
    End Sub

    <Fact>
    Public Sub MissingDebugValueWritesTheFatalLinesAndEndsTheProcess()
        ' debug:=False leaves the "ADServer Debug" value out of the registry.
        Using service As New ServiceRun("nodebug", debug:=False)
            service.WaitForLog("FATAL ERROR!  WMSRegistryKey is WMS", 30)
            ' The process has to end by itself here, because no Stop is sent.
            ServiceRun.Until(Function() Not service.Running(), 30)
            Assert.Contains("ADServer Debug not found in Registry. Service fails to start!", service.Log())
            Assert.DoesNotContain("Begin Start event", service.Log())
        End Using
    End Sub

    <Fact>
    Public Sub MissingDescriptionLogsAndStaysUpDoingNoWork()
        Using service As New ServiceRun("nokey", key:="")
            service.WaitForLog("NO_WMSRegistryKey --XX WMSRegistryKey missing", 30)
            ' Two seconds give a timer the chance to start a cycle, if one were scheduled.
            Threading.Thread.Sleep(2000)
            Assert.True(service.Running())
            Assert.DoesNotContain("Timer1 routine starts", service.Log())
            service.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableDatabaseFailsToStartAndRunsNoCycle()
        Using service As New ServiceRun("nodatabase", database:="no_such_database")
            service.WaitForLog("XXX FAILS - Service fails to start.", 60)
            Assert.DoesNotContain("Timer1 routine starts", service.Log())
            service.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' The literals that the archive call and the export call are built from.
    ''' </summary>
    <Fact>
    Public Sub FormatFieldForms()
        ' FormatField is called on a bare instance, and the service is never started here.
        Dim service As New Global.ADServerNET.ADServerNET()
        Assert.Equal(" N'it^s'", service.FormatField(" it's ", "C"))
        Assert.Equal("NULL", service.FormatField("", "C"))
        ' An empty PALLET value gives an empty string, while "x" below gives NULL.
        Assert.Equal("", service.FormatField("", "PALLET"))
        Assert.Equal("NULL", service.FormatField("   ", "C"))
        ' Thousands separators are dropped from numbers, and text that is not a number gives
        ' lower-case null.
        Assert.Equal("1234.5", service.FormatField("1,234.5", "N"))
        Assert.Equal("null", service.FormatField("12 boxes", "N"))
        Assert.Equal(" {d'2026-12-16'}", service.FormatField("2026-12-16", "DATE"))
        Assert.Equal("NULL", service.FormatField("x", "PALLET"))
    End Sub
End Class
