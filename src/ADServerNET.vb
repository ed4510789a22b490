' Runs as a Windows service that periodically takes pending export requests from a SQL Server
' database, runs each request's procedure and writes the rows to a file that can be mailed to the
' client. OnStart reads the service's registry Description and uses it to find the debug flag and
' connection settings. It then reads the cycle interval from SYSTEM_CONFIG and starts the first
' cycle. Each Timer1 cycle waits for a working database, then AutoDownload takes, exports and
' archives requests until none is left or a step fails. ExportProcedure builds the file name and
' command from per-client parameters, each fetched on its own short-lived connection, runs the
' command on the shared connection, and hands the rows to Export_Common and EmailSend. The fields
' set in OnStart (connection, ConnectionString, WMSRegistryKey, sUserID, sDebug) must be in place
' before any other member runs.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports Microsoft.VisualBasic
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ADServerNET
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Shared connection, created unopened in OnStart. ExecuteReader opens it and leaves it open.
    ''' The archive command in AutoDownload and the export commands in ExportProcedure run on it
    ''' without opening it, so they rely on an earlier ExecuteReader call in the same cycle. The
    ''' connection string does not enable multiple active result sets, so only one reader can be
    ''' open on it at a time, and each caller closes its reader before the next command.
    ''' </summary>
    Public connection As SqlConnection
    Public ConnectionString As String
    ''' <summary>
    ''' Set only by OnStart when the service has no Description; from then on Debug_Trace writes
    ''' every message whatever the debug flag says.
    ''' </summary>
    Public NO_WMSRegistryKey As Boolean = False
    ''' <summary>
    ''' The service's registry Description, used as the subkey name for the Debug, Network
    ''' Connection and Application Paths keys read in OnStart, ExecuteReader and ExportProcedure.
    ''' </summary>
    Public WMSRegistryKey As String
    Dim register_database_path, register_report_path As String
    Dim DatabaseName, DatabaseUserid, DatabaseServer As String
    Public sUserID, sPassword As String
    Public gSMTPserver As String
    ''' <summary>
    ''' SGLQ is the single quote used to build SQL literals in FormatField and Replace_Quotes; DBLQ
    ''' below is the double quote used by Adjust_Double_Quote.
    ''' </summary>
    <VBFixedString(1)> Public SGLQ As String = "'"
    <VBFixedString(1)> Public DBLQ As String = """"
    Public FullPathofAttachmentFile As String = ""

    ''' <summary>
    ''' Command timeout in seconds (20 minutes) for every command that sets it; the fallback path in
    ''' ExecuteReader uses 0 instead, which means no limit.
    ''' </summary>
    Public SQLCmd_CommandTimeout As Integer = 1200
    ''' <summary>
    ''' Decimal and group separators of the culture the service runs under, so FormatField can turn
    ''' locally formatted numbers into SQL numeric text with "." as the decimal point.
    ''' </summary>
    Public gDecimalSymbol As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Public gDigitGrouping As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
    ''' <summary>
    ''' sDebug holds the "ADServer Debug" registry value; Nothing means the value is missing, which
    ''' Debug_Trace treats as fatal.
    ''' </summary>
    Dim sDebugPath, sDebug As String

    Dim register_service_path As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Appends one timestamped line to a daily log in the TEMP folder, named from ServiceName, an
    ''' underscore, the year, the two-digit month and the two-digit day, then ".txt". Each write
    ''' opens the file for append and closes it again, so no handle is held between calls. Messages
    ''' are written only when the debug flag is "true" or the Description is missing, and a missing
    ''' debug flag ends the process.
    ''' </summary>
    Public Sub Debug_Trace(ByVal CommandLine As String)
        Dim ADServerDebug As String = My.Application.GetEnvironmentVariable("temp") & "\" & Me.ServiceName _
                    & "_" & Year(Now) & Format(Month(Now), "0#") & Format(Day(Now), "0#") & ".txt"

        ' sDebug is Nothing only when the registry value was absent in OnStart. The details are
        ' logged and End stops the whole process at once, so the service never gets past its first
        ' trace.
        If sDebug Is Nothing Then
            Try
                Dim debugLogfile As IO.StreamWriter
                debugLogfile = My.Computer.FileSystem.OpenTextFileWriter(ADServerDebug, True)
                Dim sAlert As String = "ADServer Debug not found in Registry. Service fails to start!"
                debugLogfile.WriteLine(Now() & " -- Me.ServiceName : " & Me.ServiceName)
                debugLogfile.WriteLine(Now() & " -- 'ADServer Debug' path : " & sDebugPath)
                debugLogfile.WriteLine(Now() & " -- " & sAlert)
                debugLogfile.WriteLine(Now() & " -- FATAL ERROR!  WMSRegistryKey is " & WMSRegistryKey)
                debugLogfile.Close()
                End
            Catch ex As Exception
            End Try
        End If
        ' Only the text "true", in any case and with surrounding blanks ignored, turns tracing on;
        ' any other value keeps messages out of the log.
        If sDebug.ToLower.Trim = "true" Then
            Try
                Dim debugLogfile As IO.StreamWriter
                debugLogfile = My.Computer.FileSystem.OpenTextFileWriter(ADServerDebug, True)
                debugLogfile.WriteLine(Now() & " -- " & CommandLine)
                debugLogfile.Close()
            Catch ex As Exception
            End Try
        End If

        ' Independent of the debug flag, so after OnStart finds no Description every later
        ' message, such as the one from OnStop, is logged with this prefix, and twice when tracing
        ' is also on.
        If NO_WMSRegistryKey = True Then
            Try
                Dim debugLogfile As IO.StreamWriter
                debugLogfile = My.Computer.FileSystem.OpenTextFileWriter(ADServerDebug, True)
                debugLogfile.WriteLine(Now() & " -- NO_WMSRegistryKey --" & CommandLine)
                debugLogfile.Close()
            Catch ex As Exception
            End Try
        End If


    End Sub


#Region " Component Designer generated code "



    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ADServerNET()}

        ' Run hands the service to the service control manager and blocks until the service stops;
        ' OnStart and OnStop are called from there.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Timer1.Interval = 3000
        Me.ServiceName = "ADServerNET"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' WithEvents lets Timer1_Elapsed attach through Handles. The timer starts disabled, and the
    ''' 3000 ms interval set in InitializeComponent is replaced by the database value in OnStart.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer

#End Region


    ''' <summary>
    ''' The order matters here. sDebug must be read before the first Debug_Trace call, which would
    ''' otherwise end the process, and WMSRegistryKey must be known before any of the other keys can
    ''' be read.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        register_service_path = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & ServiceName
        ' Registry.GetValue returns Nothing when the key or value is missing; VB compares Nothing
        ' equal to "", so the check below catches both a missing and an empty Description.
        WMSRegistryKey = My.Computer.Registry.GetValue(register_service_path, "Description", Nothing)

        sDebugPath = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Debug"
        sDebug = My.Computer.Registry.GetValue(sDebugPath, "ADServer Debug", Nothing)

        Debug_Trace("------------ Begin Start event ------------")
        Debug_Trace("sDebugPath = " & sDebugPath)
        Debug_Trace("sDebug = " & sDebug)

        Try
            If WMSRegistryKey = "" Then
                NO_WMSRegistryKey = True
                Debug_Trace("XX WMSRegistryKey missing. Service stops immediately!!")
                ' Leaving here returns from OnStart without starting any cycle, so the service
                ' shows as running but does no work.
                Exit Sub
            End If
        Catch ex As Exception
            Debug_Trace("XXX Serious EXCEPTION  On Start." & ex.Message)
            End
        End Try

        Debug_Trace("100 Finish read WMSRegistryKey.  WMSRegistryKey value = " & WMSRegistryKey)

        register_database_path = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Network Connection"
        DatabaseName = My.Computer.Registry.GetValue(register_database_path, "Application Database", Nothing)
        DatabaseUserid = My.Computer.Registry.GetValue(register_database_path, "Database UID", Nothing)
        DatabaseServer = My.Computer.Registry.GetValue(register_database_path, "Server", Nothing)

        ' SQL Server authentication with the user id, server and database read from the Network
        ' Connection key; ExecuteReader rebuilds the same string from the registry if this one is
        ' empty.
        ConnectionString = "user id=" & DatabaseUserid & _
                          ";password=DB_PASSWORD;Server=" & DatabaseServer & _
                          ";Integrated Security=FALSE;Database=" & DatabaseName

        Try
            ' The constructor does not open the connection. adapter.Fill below opens it and,
            ' having found it closed, closes it again, so the first ExecuteReader call is what
            ' leaves it open.
            connection = New SqlClient.SqlConnection(ConnectionString)

            Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT top 1 * FROM SYSTEM_CONFIG WHERE CFG_CODE = 'INTERVAL_Download'", connection)
            cmd.CommandType = CommandType.Text
            Dim dt As New DataTable()
            Dim adapter As New SqlClient.SqlDataAdapter(cmd)
            adapter.Fill(dt)

            ' Reads cfg_value of the first row and converts it to Integer. With no row, or a value
            ' that cannot be converted, Rows(0) or the conversion throws, the Catch below logs it,
            ' and no cycle is ever started.
            Dim sec As Integer = dt.Rows(0)("cfg_value").ToString
            ' Zero or negative falls back to 1200000 seconds. Example: cfg_value 300 gives 300 *
            ' 1000 = 300000 ms, a cycle five minutes after the previous one ends. Values above
            ' 2147483 overflow Integer when multiplied below, which also lands in the Catch.
            If sec <= 0 Then
                sec = 1200000
            End If
            Debug_Trace("200 Finish read sys_config interval value. AD INTERVAL in second = " & sec)
            sec = sec * 1000

            cmd.Dispose()
            adapter.Dispose()

            ' Timer1 is still disabled here; setting Interval only fixes the wait used once the
            ' first cycle re-enables it.
            Timer1.Interval = sec
            Debug_Trace("300 Start Timer1 routine")
            ' This user id is passed as the maker to get_next_seq, to get_user_profile for the
            ' default warehouse and to interface_query_archive, and becomes the sender name in
            ' mail bodies when none is configured.
            sUserID = "AUTO_UPLOAD"
            sPassword = "AUTO_UPLOAD"
            ' Runs the first cycle at once instead of after one interval, on a thread of its own so
            ' that OnStart returns while it runs. This call's handler is what enables Timer1.
            Threading.Tasks.Task.Run(Sub() Timer1_Elapsed(Nothing, Nothing))
        Catch ex As Exception
            Debug_Trace("XXX FAILS - Service fails to start.  " & ex.Message)
        End Try

    End Sub


    Protected Overrides Sub OnStop()
        Debug_Trace("---------------- SERVER STOPPED. ------------")
        ' Stops further Elapsed events; it does not wait for a cycle already running.
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Uses a throw-away connection of its own, not the shared one, and closes and disposes it in
    ''' every case; the parameter hides the field of the same name.
    ''' </summary>
    Public Function TestConnection(ByVal ConnectionString As String) As Boolean
        Dim connection As New SqlClient.SqlConnection(ConnectionString)
        Try

            connection.Open()
            Return True
        Catch ex As Exception
            Debug_Trace("XXX FAILS connection.  " & ex.Message)
            Return False
        Finally
            connection.Close()
            connection.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Blocks until the database answers. After each failure it sleeps 300000 ms (five minutes) and
    ''' calls itself again, so it returns only after a successful test.
    ''' </summary>
    Public Sub TestDatabaseConnection()
        If Not TestConnection(ConnectionString) Then
            Debug_Trace("XXX FAILS - Database connection FAILS! Service sleeps 5 mins before test connection again.")
            Debug_Trace("XXX Sleep at  " & Now())
            Threading.Thread.Sleep(300000)
            Debug_Trace("XXX Resume at " & Now())
            TestDatabaseConnection()
        End If

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' Timer1 is off while the database test and AutoDownload run, so Elapsed cannot start a
        ' second, overlapping cycle. Re-enabling it afterwards restarts the countdown, so the
        ' interval is measured from the end of a cycle. It is re-enabled even if AutoDownload
        ' throws, so further cycles run.
        Timer1.Enabled = False
        Debug_Trace("400 Timer1 routine starts.  Testing database connection ...")
        ' Returns only once a test connection succeeded, so the 410 message below is written only
        ' for a reachable database.
        TestDatabaseConnection()
        Debug_Trace("410 Database connected successfully.")
        Debug_Trace("700 AutoDownload start.")
        Try
            AutoDownload()
            Debug_Trace("799 AutoDownload success and exit timer event.")
        Catch ex As Exception
            Debug_Trace("XXX  EXCEPTION  in AutoDownload." & ex.Message)
        End Try
        Timer1.Enabled = True

    End Sub
    ''' <summary>
    ''' Drains the request queue one row at a time: each pass reads the next request, closes that
    ''' reader, exports it and archives its row_id. The loop ends only when no request comes back,
    ''' the reader is Nothing, or reading or archiving throws. It relies on interface_query_get
    ''' returning a different request once the previous one is archived.
    ''' </summary>
    Private Sub AutoDownload()
        Dim sSQL As String
        Dim lngRowId As Long
        Dim myCommand As SqlCommand
        Dim sFilePrefix As String = ""
        Dim sProcedureCode As String = ""
        Dim reader As SqlClient.SqlDataReader
        Dim sClient As String = ""
        Dim SelectCriteria1 As String = ""
        Dim SelectCriteria2 As String = ""
        Dim SelectCriteria3 As String = ""

        Do While True
            sSQL = "interface_query_get "
            reader = Nothing
            Try
                ' Runs on the shared connection, which ExecuteReader opens on the first pass and
                ' keeps open for the archive and export commands.
                reader = ExecuteReader(sSQL, True)

                If Not (reader Is Nothing) Then
                    If reader.HasRows = True Then
                        ' Only the first row is used; any further rows are left for later passes.
                        reader.Read()
                        ' A NULL or non-numeric row_id throws here and ends the cycle through the
                        ' Catch.
                        lngRowId = CLng(reader("row_id"))
                        sFilePrefix = reader("file_prefix").ToString
                        sProcedureCode = reader("export_code").ToString
                        sClient = reader("Client").ToString
                        SelectCriteria1 = reader("select_criteria1").ToString
                        SelectCriteria2 = reader("select_criteria2").ToString
                        SelectCriteria3 = reader("select_criteria3").ToString
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Catch ex As Exception
                Debug_Trace("XXX  EXCEPTION  in AutoDownload function." & ex.Message)
                Exit Do
            Finally
                ' Closing the reader here is needed before ExportProcedure and the archive command
                ' run on the same connection, which cannot hold two open readers.
                If reader IsNot Nothing Then
                    reader.Close()
                End If
            End Try

            ' The request is archived after this call whatever the export did. That includes its
            ' early exits on an empty procedure name or an export exception. If the archive call
            ' fails, the cycle ends and the request is taken again in the next one.
            ExportProcedure(sFilePrefix, sProcedureCode, sClient, SelectCriteria1, SelectCriteria2, SelectCriteria3)

            sSQL = "interface_query_archive "
            ' Example: row_id 42 and user AUTO_UPLOAD give the command text
            ' interface_query_archive 42,  N'AUTO_UPLOAD', where the second space comes from
            ' FormatField.
            sSQL = sSQL & FormatField(CStr(lngRowId), "N")
            sSQL = sSQL & ", " & FormatField(sUserID, "C")
            Try
                ' No timeout is set on this command, so the SqlCommand default of 30 seconds
                ' applies rather than SQLCmd_CommandTimeout.
                myCommand = New SqlClient.SqlCommand(sSQL, connection)
                myCommand.ExecuteNonQuery()
            Catch ex As Exception
                Debug_Trace("XXX  EXCEPTION  in AutoDownload executing ExecuteNonQuery." & ex.Message)
                Exit Do
            Finally
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Turns a value into literal text for string-built SQL commands. Empty input gives NULL (or ""
    ''' for PALLET), blank input gives NULL, and any type other than C, N or DATE gives NULL for
    ''' non-blank text too. Single quotes become "^" first, so for C a value such as it's is sent as
    ''' N'it^s'.
    ''' </summary>
    Function FormatField(ByVal InTextStr As String, ByVal InFormatType As String) As String
        'Define local variables.
        Dim sNullField As String = "NULL"
        Dim sFieldFormatted As String
        Dim sFieldUpper As String

        sFieldUpper = UCase(InFormatType)

        'Look for a default setting.
        If InTextStr = "" Then
            If sFieldUpper = "PALLET" Then
                Return ""
            Else
                Return sNullField
            End If
        End If

        ' should we really substitute "'" with "^"????
        sFieldFormatted = Replace(InTextStr, SGLQ, "^")
        ' Get rid of the blank.    
        If (Trim(sFieldFormatted)) = "" Then
            Return sNullField
        Else
            ' text string
            Select Case sFieldUpper
                Case "C"
                    ' A text starting with character code 0 is treated as no value.
                    If Asc(Left(sFieldFormatted, 1)) = 0 Then
                        Return "null"
                    Else
                        ' The result has a leading space and the N prefix, e.g. "ABC" gives "
                        ' N'ABC'"; Replace_Quotes also trims the value.
                        Return " N" & SGLQ & Replace_Quotes(sFieldFormatted) & SGLQ
                    End If
                Case "N"
                    ' decimal
                    sNullField = InTextStr
                    If IsNumeric(sNullField) Then
                        If gDecimalSymbol <> "." Then
                            sNullField = Replace(sNullField, gDigitGrouping, "")
                            Return Replace(sNullField, gDecimalSymbol, ".")   ' Only wehn regional setting is NOT "US"
                        Else
                            Return Replace(sNullField, gDigitGrouping, "")
                        End If
                    Else
                        Return "null"
                    End If

                Case "DATE"
                    If Asc(Left(sFieldFormatted, 1)) = 0 Then
                        Return "null"
                    Else
                        ' CDate parses with the current culture and the date is written as
                        ' yyyy-MM-dd inside an ODBC {d'...'} escape with a leading space; text
                        ' CDate cannot parse throws to the caller.
                        sNullField = " {d" & SGLQ & Replace_Quotes(Format(CDate(sFieldFormatted), "yyyy-MM-dd")) & SGLQ & "}"
                    End If

            End Select
        End If

        Return sNullField

    End Function


    ''' <summary>
    ''' Trims, then copies every character except commas, e.g. " 1,234 " gives "1234".
    ''' </summary>
    Public Function Remove_Commas(ByVal TextStr As String) As String

        Dim strBlank As String = ""
        Dim strComma As String = ","
        Dim lngX As Long

        TextStr = Trim(TextStr)

        For lngX = 1 To Len(TextStr)
            If Mid(TextStr, lngX, 1) <> strComma Then
                strBlank = strBlank & Mid(TextStr, lngX, 1)
            Else
            End If
        Next lngX

        Remove_Commas = strBlank

    End Function

    ''' <summary>
    ''' Trims, then doubles every single quote so the text can sit inside a quoted SQL literal, e.g.
    ''' "it's" gives "it''s".
    ''' </summary>
    Public Function Replace_Quotes(ByVal TextStr As String) As String
        Dim lngX As Long
        Dim strBlank As String

        strBlank = ""
        TextStr = Trim(TextStr)

        For lngX = 1 To Len(TextStr)
            If Mid(TextStr, lngX, 1) = SGLQ Then
                strBlank = strBlank & SGLQ
            End If
            strBlank = strBlank & Mid(TextStr, lngX, 1)
        Next lngX

        Replace_Quotes = strBlank

    End Function
    ''' <summary>
    ''' Opens the shared connection when it is closed and leaves it open. The caller owns the
    ''' returned reader and must close it. On any failure the command is tried once more on a new
    ''' connection with no timeout, which closes with its reader.
    ''' </summary>
    Public Function ExecuteReader(ByVal sSQL As String, Optional ByVal ReturnReader As Boolean = True) As SqlClient.SqlDataReader
        Dim sqlcmd As SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader = Nothing


        Try
            sqlcmd = New SqlClient.SqlCommand

            ' With no connection object the command is left without one and ExecuteReader throws,
            ' which moves to the fallback below.
            If Not (connection Is Nothing) Then
                If connection.State = ConnectionState.Closed Then
                    connection.Open()
                End If
            End If

            sqlcmd.Connection = connection
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.CommandText = sSQL
            sqlcmd.CommandTimeout = SQLCmd_CommandTimeout
            ' With ReturnReader False no command is executed on this path and Nothing is returned.
            If ReturnReader Then
                reader = sqlcmd.ExecuteReader
                Return reader
            End If

        Catch ex As Exception


            Dim cnDatabase As SqlClient.SqlConnection
            Dim sqlcmdWithCnDatabase As SqlClient.SqlCommand

            Dim strConnection As String = ConnectionString
            ' Rebuilds the same connection string OnStart builds, for when OnStart never set it.
            If strConnection = "" Then
                register_database_path = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Network Connection"
                DatabaseName = My.Computer.Registry.GetValue(register_database_path, "Application Database", Nothing)
                DatabaseUserid = My.Computer.Registry.GetValue(register_database_path, "Database UID", Nothing)
                DatabaseServer = My.Computer.Registry.GetValue(register_database_path, "Server", Nothing)
                strConnection = "user id=" & DatabaseUserid & _
                                     ";password=DB_PASSWORD;Server=" & DatabaseServer & _
                                     ";Integrated Security=FALSE;Database=" & DatabaseName
            End If


            cnDatabase = New SqlClient.SqlConnection(strConnection)

            If cnDatabase.State = ConnectionState.Closed Then
                ' This Open is outside the inner Try, so a failure here propagates to the caller.
                cnDatabase.Open()
            End If
            sqlcmdWithCnDatabase = New SqlClient.SqlCommand
            Try
                sqlcmdWithCnDatabase.Connection = cnDatabase
                sqlcmdWithCnDatabase.CommandType = CommandType.Text
                sqlcmdWithCnDatabase.CommandText = sSQL
                sqlcmdWithCnDatabase.CommandTimeout = 0
                If ReturnReader Then
                    ' CloseConnection makes the caller's reader.Close also close cnDatabase, since
                    ' nothing else holds it.
                    reader = sqlcmdWithCnDatabase.ExecuteReader(CommandBehavior.CloseConnection)
                    Return reader
                End If
            Catch ex3 As Exception
                ' On this second failure the result is Nothing, which callers treat as no data.
                reader = Nothing
                cnDatabase.Close()
            End Try
        End Try

        Return reader
    End Function

    ''' <summary>
    ''' Exports one request. It builds the target file name, finds the client's procedure and
    ''' appends the file name, client and criteria as arguments. It then either runs the command as
    ''' is (CONSOL) or reads its rows into the file and mails it (any other mode). Every lookup runs
    ''' on its own connection, and the export command runs on the shared one. Query failures are
    ''' logged and end the export without throwing, but a lookup that cannot open its connection, or
    ''' an exception from EmailSend, goes to the caller.
    ''' </summary>
    Public Sub ExportProcedure(ByVal sFilePrefix As String, ByVal ProcedureCode As String, ByVal Client As String, ByVal SelectCriteria1 As String, Optional ByVal SelectCriteria2 As String = "", Optional ByVal SelectCriteria3 As String = "")
        Dim sSQL As String
        Dim sEmailAddress As String
        ' Extension and separator come from client parameters; a blank extension defaults to CSV,
        ' and a blank separator is turned into "," in Export_Common.
        Dim sFileType As String = Trim(GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "EXPORT_FILE_EXT"))
        Dim sSeparator As String = Trim(GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "SEPARATOR_EXPORT"))
        If Trim(sFileType) = "" Then
            sFileType = "CSV"
        End If


        Dim sMyWarehouse As String
        sMyWarehouse = DefaultWarehouse()

        Dim ExportMode As String
        Dim register_application_path As String
        Dim sFolder, sFileName, sPathFileName As String

        ' Example: prefix "ORD", sequence "15" and extension CSV give "ORD-" plus the yyyyMMddHH
        ' hour stamp plus "15.CSV". A sequence number is taken on every call, even when the export
        ' stops further down.
        sPathFileName = Trim(sFilePrefix) & "-" & Format(Now(), "yyyyMMddHH") & NextSeqNumber(sMyWarehouse, "EXPORT_INTERFACE", "") & "." & sFileType
        ' The bare name, without any directory the prefix carried, is what the procedure receives
        ' as its first argument.
        sFileName = IO.Path.GetFileNameWithoutExtension(sPathFileName)
        sFileName = sFileName & "." & sFileType
        ' A blank FTP_EXPORT parameter falls back to the EXPORT subfolder of the Data path under
        ' Application Paths. The folder is created if missing, even when the prefix makes the file
        ' go elsewhere.
        sFolder = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "FTP_EXPORT")

        If Trim(sFolder) = "" Then
            register_application_path = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Application Paths"
            Dim Application_Paths_Data_DataBackup As String = My.Computer.Registry.GetValue(register_application_path, "Data", Nothing)
            sFolder = Application_Paths_Data_DataBackup & "\EXPORT"
        End If

        If (My.Computer.FileSystem.DirectoryExists(sFolder) = False) Then
            My.Computer.FileSystem.CreateDirectory(sFolder)
        End If

        ' A ":" as second character means the prefix began with a drive letter, e.g. "D:\out\ORD",
        ' and that full path is kept.
        If Mid(sPathFileName, 2, 1) <> ":" Then ' if it is only a file name, put it in the export folder
            sPathFileName = My.Computer.FileSystem.CombinePath(sFolder, sFileName)
        End If

        ' Known request codes map to fixed parameter codes; any other code is itself looked up as
        ' a parameter code.
        Select Case ProcedureCode
            Case "EXPORT RECEIPT"
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "ORDER_CONFIRM_IN")
            Case "EXPORT_SALESORDER"
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "EXPORT_SO_PROCEDURE")
            Case "EXPORT SALESORDER PICK"
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "ORDER_CONFIRM_OUT")
            Case "EXPORT DESPATCH"
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "ORDER_CONFIRM_LOAD")
            Case "EXPORT TRX MOVEMENT"
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "ORDER_CONFIRM_MOVE")
            Case Else
                sSQL = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", ProcedureCode) ' Such as XDOCK_EXPORT, CONFIRM_MOVE, CICO_EXPORT
        End Select

        If Trim(sSQL) = "" Then
            ' With no client parameter, the code is looked up as a PROCEDURE entry of
            ' get_report_procedure.
            sSQL = Get_Report_Procedure("PROCEDURE", ProcedureCode)
        End If
        If Trim(sSQL) = "" Then
            Debug_Trace("XXX EXCEPTION  in sSQL/Get_Report_Procedure is empty")
            Exit Sub
        End If

        sSQL = sSQL & " " & FormatField(sFileName, "C") & ", " & FormatField(Client, "C") & ", " & FormatField(SelectCriteria1, "C")
        If Trim(SelectCriteria2) <> "" Then
            sSQL = sSQL & ", " & FormatField(SelectCriteria2, "C")
        End If
        If Trim(SelectCriteria3) <> "" Then
            sSQL = sSQL & ", " & FormatField(SelectCriteria3, "C")
        End If


        ' Blank or missing means QUEUE; CONSOL only runs the command, writes no file here and
        ' sends no mail.
        ExportMode = UCase(GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "INTERFACE_EXPORT_METHOD"))
        If ExportMode = "" Then
            ExportMode = "QUEUE"
        End If

        Dim myCommand As SqlCommand
        Dim myCommandread As SqlCommand
        Dim processed_count As Long

        Select Case ExportMode
            Case "CONSOL"
                ' Runs on the shared connection, which ExecuteReader opened earlier in the cycle.
                myCommand = New SqlClient.SqlCommand(sSQL, connection)
                myCommand.CommandType = CommandType.Text
                myCommand.CommandTimeout = SQLCmd_CommandTimeout

                Try
                    myCommand.ExecuteNonQuery()
                Catch ex As Exception
                    Debug_Trace("XXX EXCEPTION  in ExportMethod-CONSOL." & ex.Message)
                End Try

            Case Else 'QUEUE method
                myCommandread = New SqlClient.SqlCommand(sSQL, connection)
                myCommandread.CommandType = CommandType.Text
                myCommandread.CommandTimeout = SQLCmd_CommandTimeout
                Dim rs As SqlClient.SqlDataReader = Nothing

                Try
                    Debug_Trace("891 Before SQL :" & sSQL)
                    rs = myCommandread.ExecuteReader
                    Debug_Trace("892 After SQL :" & sSQL)
                    Debug_Trace("893 reader.HasRows : " & rs.HasRows)
                    ' A result with no rows writes nothing; the mail below is still sent, and
                    ' EmailSend logs the attachment as missing when no file exists.
                    If rs.HasRows Then
                        processed_count = Export_Common(rs, sPathFileName, False, sSeparator)
                    End If
                Catch ex As Exception
                    Debug_Trace("XXX EXCEPTION occurs in Export_Common :" & ex.Message)
                    ' Leaves before the mail step, so a failed export sends no mail.
                    Exit Sub
                Finally
                    If Not (rs Is Nothing) Then
                        rs.Close()
                    End If
                End Try

                ' -- send mail to client contact if needed

                sEmailAddress = GetClientParameterValue(Client, "", "CLIENT_INTERFACE", "CLIENT_EMAIL_ADDRESS")

                If Trim(sEmailAddress) <> "" Then
                    ' The full path is the attachment; the address may hold several entries
                    ' separated by ";".
                    EmailSend(sPathFileName, "Interface File Attached", "File Attached", sEmailAddress)
                Else
                    Debug_Trace("XXX EmailAddress is blank. No email is needed for this client - " & Client)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns param_value for the client, customer, reference and parameter code through
    ''' client_parameter_tbl_get, on a connection opened and closed within this call. With several
    ''' rows the last one wins; with none, or on a query error, it returns "". Opening the
    ''' connection is outside the Try, so a connection failure propagates.
    ''' </summary>
    Public Function GetClientParameterValue(ByVal Client As String, ByVal Customer As String, ByVal Reference As String, ByVal ParamCode As String) As String
        'Define local variables.
        Dim sGetClientParameterValue As String = ""
        Dim cnDatabase As SqlClient.SqlConnection


        ' Set client specific parameter values
        cnDatabase = New SqlClient.SqlConnection(ConnectionString)
        If cnDatabase.State = ConnectionState.Closed Then
            cnDatabase.Open()
        End If

        Dim sqlcmd As SqlClient.SqlCommand


        sqlcmd = New SqlClient.SqlCommand("client_parameter_tbl_get", cnDatabase)
        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.Parameters.AddWithValue("@client", Client)
        sqlcmd.Parameters.AddWithValue("@customer", Customer)
        sqlcmd.Parameters.AddWithValue("@reference", Reference)
        sqlcmd.Parameters.AddWithValue("@param_code", ParamCode)
        sqlcmd.CommandTimeout = SQLCmd_CommandTimeout
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try
            rs = sqlcmd.ExecuteReader
            If rs.HasRows = True Then
                Do While rs.Read()
                    sGetClientParameterValue = rs("param_value").ToString
                Loop
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION  in GetClientParameterValue :" & ex.Message)
        Finally
            If rs IsNot Nothing Then
                rs.Close()
            End If
            cnDatabase.Close()
        End Try

        Return sGetClientParameterValue
    End Function
    ''' <summary>
    ''' Follows the same pattern through get_next_seq, returning next_seq as text, or "" when no row
    ''' comes back or the query fails. sUserID is passed as maker, so it must be set first.
    ''' </summary>
    Public Function NextSeqNumber(ByVal Warehouse As String, ByVal DocumentType As String, Optional ByVal OrderType As String = "") As String

        Dim sNextSeqNumber As String = ""
        Dim cnDatabase As SqlClient.SqlConnection

        cnDatabase = New SqlClient.SqlConnection(ConnectionString)

        If cnDatabase.State = ConnectionState.Closed Then
            cnDatabase.Open()
        End If

        Dim sqlcmd As SqlClient.SqlCommand

        sqlcmd = New SqlClient.SqlCommand("get_next_seq", cnDatabase)
        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.Parameters.AddWithValue("@warehouse", Warehouse)
        sqlcmd.Parameters.AddWithValue("@doc_type", DocumentType)
        sqlcmd.Parameters.AddWithValue("@maker", sUserID)
        sqlcmd.Parameters.AddWithValue("@order_type", OrderType)
        sqlcmd.CommandTimeout = SQLCmd_CommandTimeout
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try
            rs = sqlcmd.ExecuteReader
            If rs.HasRows = True Then
                Do While rs.Read()
                    sNextSeqNumber = rs("next_seq").ToString
                Loop
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION  in NextSeqNumber :" & ex.Message)
        Finally
            If rs IsNot Nothing Then
                rs.Close()
            End If
            cnDatabase.Close()
        End Try

        Return sNextSeqNumber
    End Function

    ''' <summary>
    ''' Reads cfg_value for a code through get_system_config via ExecuteReader and converts it to
    ''' the type of the default. Example: default 0 (Integer) and cfg_value "15 min" give 15 through
    ''' Val. Errors are swallowed and return whatever value was held when they occurred.
    ''' </summary>
    Public Function Read_Configuration(ByVal sCode As String, Optional ByVal vDefaultValue As Object = "") As Object

        Dim vConfigValue As Object
        Dim sSQL As String

        vConfigValue = vDefaultValue
        sSQL = "get_system_config " & FormatField(sCode, "C")
        Dim reader As SqlClient.SqlDataReader = Nothing
        Try


            reader = ExecuteReader(sSQL, True)

            ' When no row comes back, the GoTo jumps out of the Try; the Finally still runs and
            ' closes the reader, and the default is returned as given.
            If Not (reader Is Nothing) Then
                If reader.HasRows = True Then
                    reader.Read()
                    vConfigValue = reader("cfg_value").ToString
                Else
                    'default value 
                    GoTo Read_Configuration_9
                End If
            End If

            ' With the default "" used by every caller shown, no case matches and the value stays
            ' a string.
            Select Case VarType(vDefaultValue)
                Case vbInteger
                    vConfigValue = CInt(Val(vConfigValue))
                Case vbLong
                    vConfigValue = CLng(Val(vConfigValue))
                Case vbDouble
                    vConfigValue = CDbl(Val(vConfigValue))
                Case vbSingle
                    vConfigValue = CSng(Val(vConfigValue))
                Case vbDate
                    ' A blank date falls back to the current time.
                    If vConfigValue = "" Then
                        vConfigValue = Now()
                    End If
                    vConfigValue = CDate(vConfigValue)
            End Select


        Catch ex As Exception

        Finally
            'Release the recordset.
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try
Read_Configuration_9:
        Return vConfigValue

    End Function


    ''' <summary>
    ''' Looks up the Warehouse of sUserID through get_user_profile on its own connection, returning
    ''' "" when no row comes back or on error. ExportProcedure uses it as the warehouse for the file
    ''' sequence number.
    ''' </summary>
    Public Function DefaultWarehouse() As String
        Dim sDefaultWarehouse As String = ""
        Dim cnDatabase As SqlClient.SqlConnection

        cnDatabase = New SqlClient.SqlConnection(ConnectionString)

        If cnDatabase.State = ConnectionState.Closed Then
            cnDatabase.Open()
        End If

        Dim sqlcmd As SqlClient.SqlCommand

        sqlcmd = New SqlClient.SqlCommand("get_user_profile", cnDatabase)
        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.Parameters.AddWithValue("@userid", sUserID)
        sqlcmd.CommandTimeout = SQLCmd_CommandTimeout
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try

            rs = sqlcmd.ExecuteReader
            If rs.HasRows = True Then
                Do While rs.Read()
                    sDefaultWarehouse = rs("Warehouse").ToString
                Loop
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION  in DefaultWarehouse :" & ex.Message)
        Finally
            If rs IsNot Nothing Then
                rs.Close()
            End If
            cnDatabase.Close()
        End Try

        Return sDefaultWarehouse
    End Function
    ''' <summary>
    ''' Returns ref_name for a type and code through get_report_procedure on its own connection; the
    ''' last row wins, and "" comes back when there is no row or on error.
    ''' </summary>
    Public Function Get_Report_Procedure(ByVal sType As String, ByVal sRefCode As String) As String
        'Define local variable
        Dim sGet_Report_Procedure As String = ""
        Dim cnDatabase As SqlClient.SqlConnection

        cnDatabase = New SqlClient.SqlConnection(ConnectionString)
        If cnDatabase.State = ConnectionState.Closed Then
            cnDatabase.Open()
        End If

        Dim sqlcmd As SqlClient.SqlCommand

        sqlcmd = New SqlClient.SqlCommand("get_report_procedure", cnDatabase)
        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.Parameters.AddWithValue("@type", sType)
        sqlcmd.Parameters.AddWithValue("@ref_code", sRefCode)
        sqlcmd.CommandTimeout = SQLCmd_CommandTimeout
        Dim rs As SqlClient.SqlDataReader = Nothing

        Try
            rs = sqlcmd.ExecuteReader
            If rs.HasRows = True Then
                Do While rs.Read()
                    sGet_Report_Procedure = rs("ref_name").ToString
                Loop
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION  in get_report_procedure :" & ex.Message)
        Finally
            If rs IsNot Nothing Then
                rs.Close()
            End If
            cnDatabase.Close()
        End Try

        Return sGet_Report_Procedure

    End Function

    ''' <summary>
    ''' Writes every row of an open reader as one line of fileName and returns how many rows were
    ''' read. The format depends on the last three characters of the file name. TXT joins values
    ''' with nothing between, and TAB puts a tab after each value including the last. Any other
    ''' extension quotes each value with Adjust_Double_Quote and puts sSeparator between them; for
    ''' CSV a row with A1 and 5 becomes "A1","5". The caller keeps ownership of the reader and
    ''' closes it.
    ''' </summary>
    Public Function Export_Common(ByVal RS As SqlClient.SqlDataReader, ByVal fileName As String, Optional ByVal bHeader As Boolean = False, Optional ByVal sSeparator As String = "") As Long

        Dim cols As Integer 'iField
        Dim strFieldValue As Object, strFieldName As String
        Dim lngCountOfRecordsExported As Long = 0
        Dim FileExt As Object
        Dim lngX As Integer
        Dim strOut As String = ""

        cols = RS.FieldCount - 1
        FileExt = UCase(Right(fileName, 3))
        If Trim(sSeparator) = "" Then
            sSeparator = ","
        End If

        Dim FileWriter As IO.StreamWriter
        Try
            ' Opens for append in UTF-8, so an existing file with the same name gets the new rows
            ' added at its end. If it cannot be opened, the result is the negated Err.Number
            ' instead of a count.
            FileWriter = My.Computer.FileSystem.OpenTextFileWriter(fileName, True, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in Export_Common :" & ex.Message)
            Return -1 * Err.Number
        End Try

        Try
            ' The header line is written only with two or more columns and bHeader set, and is
            ' upper-cased; ExportProcedure passes False.
            If cols > 0 Then
                If bHeader Then
                    For lngX = 0 To cols
                        strFieldName = RS.GetName(lngX)
                        Select Case FileExt
                            Case "TXT"
                                strOut = strOut & strFieldName
                            Case "TAB"
                                'FILE EXPORT  and the add the tabulator after each object
                                strOut = strOut & strFieldName & vbTab
                            Case Else
                                strOut = strOut & Adjust_Double_Quote(strFieldName)
                                'FILE EXPORT AND THEN ADD THE SEPARATOR AFTER EACH object 
                                If lngX < cols Then 'append separator except last object
                                    strOut = strOut & sSeparator
                                End If
                        End Select
                    Next lngX
                    FileWriter.WriteLine(UCase(strOut))
                End If
            End If

            While RS.Read
                strOut = ""
                ' Counted as read, before the line is written.
                lngCountOfRecordsExported = lngCountOfRecordsExported + 1
                If cols > 0 Then
                    For lngX = 0 To cols
                        strFieldValue = RS.GetValue(lngX)
                        Select Case FileExt
                            Case "TXT"
                                strOut = strOut & strFieldValue.ToString
                            Case "TAB"
                                'FILE EXPORT  and the add the tabulator after each object
                                strOut = strOut & strFieldValue.ToString & vbTab
                            Case Else
                                strOut = strOut & Adjust_Double_Quote(strFieldValue.ToString)
                                'FILE EXPORT AND THEN ADD THE SEPARATOR AFTER EACH object 
                                If lngX < cols Then 'append separator except last object
                                    strOut = strOut & sSeparator
                                End If
                        End Select
                    Next lngX
                Else
                    ' With a single column (cols = 0) lngX has never moved from 0, so that column
                    ' is written as is, unquoted, whatever the extension.
                    strOut = RS.Item(lngX).ToString
                End If
                FileWriter.WriteLine(strOut)
            End While

            ' just make sure sql data has been moved to memory and generated for the file dump in next write
            Threading.Thread.Sleep(60000)

        Finally
            ' Closed even when reading a row throws, so the file is not left open; the exception
            ' still goes to the caller.
            FileWriter.Close()
        End Try
        Return lngCountOfRecordsExported
    End Function

    ''' <summary>
    ''' Attachments and addresses are both split on ";", and empty addresses are skipped. A blank
    ''' address falls back to VMI_DEST_EMAIL.
    ''' </summary>
    Public Sub EmailSend(ByVal Email_Attach As String, ByVal Email_Title As String, ByVal Email_Body As String, Optional ByVal Email_Address As String = "")
        If Trim(Email_Address) = "" Then
            Email_Address = Read_Configuration("VMI_DEST_EMAIL")
        End If

        If Trim(Email_Address) = "" Then
            Debug_Trace("XXX ERROR - No Email_Address defined. No email send!!")
            Exit Sub
        End If

        ' The port defaults to "25"; Val reads a leading number, so "587" gives 587.
        Dim smtpPort As String = Read_Configuration("EMAIL_SMTP_PORT")
        If smtpPort = "" Then
            smtpPort = "25"
        End If
        Dim iSMTPPort As Long = CLng(Val(smtpPort))
        Dim gSMTP_LOGIN_ID As String = Read_Configuration("SMTP_LOGIN_ID")
        Dim gSMTP_LOGIN_PW As String = Read_Configuration("SMTP_LOGIN_PW")
        Dim gEmail_Sender_Name As String = Read_Configuration("EMAIL_SENDER_NAME")
        Dim gEmail_Sender_EmailAddress As String = Read_Configuration("EMAIL_SENDER_EMAILADDRESS")
        ' The MailAddress constructor throws on an empty or malformed sender address, and this
        ' line is outside the Try around Send, so such an exception leaves EmailSend.
        Dim gEmail_Sender As MailAddress = New MailAddress(gEmail_Sender_EmailAddress, gEmail_Sender_Name)

        ' get SMTP server, sender name and 
        Dim mailMsg As New MailMessage()
        With mailMsg
            ' Example: body "File Attached" with no sender name configured ends in two carriage
            ' returns and "Send by AUTO_UPLOAD".
            .Body = Email_Body & vbCr & vbCr & _
                  "Send by " & IIf(gEmail_Sender_Name = "", sUserID, gEmail_Sender_Name)
            .Subject = Email_Title
            .From = gEmail_Sender
            Dim separator1 As Char() = {";"}

            If Email_Attach <> "" Then
                Dim FileAttachArray As String()
                Dim Attdata As String

                FileAttachArray = Email_Attach.Split(separator1)
                For Each Attdata In FileAttachArray
                    ' A missing file is only logged; the mail is still sent without it.
                    If My.Computer.FileSystem.FileExists(Attdata) = True Then
                        .Attachments.Add(New System.Net.Mail.Attachment(Attdata))
                    Else
                        Debug_Trace("XXX FILE NOT ATTACHED. FILE PATH ERROR : " & Attdata)
                    End If
                Next
            End If


            If Trim(Email_Address) <> "" Then
                Dim EMAIL_ADD_ARRAY As String()

                EMAIL_ADD_ARRAY = Trim(Email_Address).Split(separator1, StringSplitOptions.RemoveEmptyEntries)
                Dim EmailAddress As String
                For Each EmailAddress In EMAIL_ADD_ARRAY
                    .To.Add(New MailAddress(EmailAddress))
                Next
            End If
        End With

        Dim cred As Net.NetworkCredential = New System.Net.NetworkCredential(gSMTP_LOGIN_ID, gSMTP_LOGIN_PW)
        Dim smtp As New SmtpClient

        With smtp
            .Host = Read_Configuration("EMAIL_SMTP_SERVER")
            ' SmtpClient already uses port 25 unless told otherwise, so the port is set only for
            ' other values.
            If iSMTPPort <> 25 Then
                .Port = iSMTPPort
            End If
            .UseDefaultCredentials = False
            .Credentials = cred
            Try
                .Send(mailMsg)
            Catch ex As Exception
                Debug_Trace("XXX EXCEPTION in EmailSend event :" & ex.Message)
            Finally
                ' Disposing the message also releases its attachments, so the export file is not
                ' left open by the mail.
                mailMsg.Dispose()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Wraps the text in double quotes and replaces each inner double quote with two single quotes,
    ''' e.g. 12"x gives "12''x".
    ''' </summary>
    Public Function Adjust_Double_Quote(ByVal InputText As String) As String
        Return DBLQ & Replace(InputText, DBLQ, "''") & DBLQ

    End Function


End Class
