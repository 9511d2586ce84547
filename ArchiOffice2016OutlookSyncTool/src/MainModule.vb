Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Net
Imports Microsoft.Win32
Imports BQInstrument2015
Imports ArchiOffice2016OutlookSync
Imports Microsoft.Office.Interop
Imports System.Drawing

''' <summary>
''' Runs as a command-line tool that adds, views or synchronizes contacts, events and emails between
''' the office database and Outlook. Main reads up to eight positional arguments into an item type,
''' an operation, a record id and several shared clsAOGeneral settings. It then checks for updates,
''' may replace the connection string's Data Source with a registry value, opens the database, loads
''' the user's time zone and calls Run once for each requested type. Run passes the work to the sync
''' library's helper classes, which report errors and progress back through ErrorLog and
''' lf_AOOutlookSyncPrograssBar; Main registers both with clsAOGeneral before any library call. The
''' update check compares a downloaded text manifest with the running file version and either shows
''' release notes or downloads an updater, leaving a per-user "RunUpdate" flag so that a later start
''' offers to install it.
''' </summary>
Module MainModule
    ''' <summary>
    ''' Counts the ErrorLog calls made in this process and is written into each log entry as its
    ''' error number, so the first entry is numbered 1.
    ''' </summary>
    Private ErrorEntries As Int16 = 0
    Private ErrorLogFileName As String = String.Empty
    ''' <summary>
    ''' The Handles clauses on ErrorLog and lf_AOOutlookSyncPrograssBar bind to these two fields,
    ''' while Main also registers the same methods directly with clsAOGeneral.
    ''' </summary>
    Dim WithEvents ErrorOccured As clsAOGeneral
    Dim WithEvents AOOUtlookSyncPrograss As clsAOGeneral
    ''' <summary>
    ''' Created once when the module loads and reused by every progress callback, so all sync runs
    ''' in one process share one progress window.
    ''' </summary>
    Public gf_SyncPrograssForm As New frmRecordProcessed
    Public gb_FormIsInDialog As Boolean = False 'make sure our form is not placed modally (prevent taskbar from showing

    ''' <summary>
    ''' Main sets both folders to Application.StartupPath before anything else; the update, download
    ''' and icon paths are built from them and would be Nothing before then.
    ''' </summary>
    Dim gs_AutoUpdateFolder As String
    Dim AppPath As String
    ''' <summary>
    ''' Replaced in Main by clsAOGeneral.gs_AppName once the base folder is set; it appears in
    ''' window titles and decides which support contact gp_ExceptionHandler shows.
    ''' </summary>
    Public gs_AppName As String = "ArchiOffice"
    ''' <summary>
    ''' The download loop in gf_GetWebDoc polls this flag; that loop sets it False before it starts
    ''' and again when it acts on a cancel.
    ''' </summary>
    Public gb_CancelPressed As Boolean
    ''' <summary>
    ''' Combined message box styles; for example msgQYN is vbQuestion (32) plus vbYesNo (4), which
    ''' gives 36.
    ''' </summary>
    Public Const msgInfoOK As Integer = vbInformation + vbOKOnly
    Public Const msgQYN As Integer = vbQuestion + vbYesNo
    Public Const msgCOK As Integer = vbCritical + vbOKOnly
    Public Const msgCYN As Integer = vbCritical + vbYesNo
    ''' <summary>
    ''' Passed to sndPlaySound so the call returns at once while the sound plays.
    ''' </summary>
    Public Const SND_ASYNC As Short = &H1
    ''' <summary>
    ''' Application segment of the per-user settings path that gf_GetRegSetting and
    ''' gf_SaveRegSetting use for the RunUpdate flag.
    ''' </summary>
    Public Const REGFOLDER As String = "AOOL2016"

    ''' <summary>
    ''' Bound to the ANSI entry point through its alias, so the sound name is marshalled as an ANSI
    ''' string.
    ''' </summary>
    Public Declare Function sndPlaySound Lib "WINMM.DLL" Alias _
    "sndPlaySoundA" (ByVal lpszSoundName As String, _
    ByVal uFlags As Integer) As Integer


    ''' <summary>
    ''' Win32 CopyFile returns nonzero on success and zero on failure; a bFailIfExists of 0
    ''' overwrites an existing target.
    ''' </summary>
    Public Declare Function CopyFile Lib "kernel32" Alias "CopyFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Integer) As Integer
    ''' <summary>
    ''' Argument positions: 0 is the item type or a semicolon list of types, 1 the operation, 2 the
    ''' record id, 3 the connection string, 4 the user GUID, 5 the client id, 6 the two-way flag and
    ''' 7 the server time zone.
    ''' </summary>
    Sub Main(ByVal ls_arg() As String)
        Try
            gs_AutoUpdateFolder = Application.StartupPath
            AppPath = Application.StartupPath

            ' All three separate-folder options are switched on before any helper class runs.
            clsAOGeneral.KeepArachiContactInSeperateFolder = True
            clsAOGeneral.KeepArchiAppointmentInSeperaterFolder = True
            clsAOGeneral.KeepArchiTasksInSeperaterFolder = True
            ' The error and progress callbacks are registered before the database is touched, so
            ' failures during connection setup also reach the log.
            clsAOGeneral.Register(AddressOf ErrorLog)
            clsAOGeneral.RegisterForSyncPrograss(AddressOf lf_AOOutlookSyncPrograssBar)
            clsAOGeneral.gb_ShowLogErrMsg = True
            ' This default matches no Case in Run, so an unrecognized type argument makes Run do
            ' nothing.
            Dim ls_type As Outlook.OlItemType = Outlook.OlItemType.olJournalItem
            ' Add is the operation when argument 1 is missing or is not VIEW, ADD or SYNC.
            Dim lo_op As Operation = Operation.TransferFromArchiToOutlook
            Dim li_id As String = String.Empty
            Dim userid As Guid = Guid.Empty
            ' Only an argument 6 of "-1" or "0" turns two-way sync off; an empty value keeps True.
            Dim TwoWaySync As Boolean = True
            Dim sklistType As String = ""
            '' Process command line args
            For lcount As Integer = 0 To ls_arg.Length - 1
                ' Arguments past index 7 fall through every Case and are ignored.
                Select Case lcount
                    Case 0
                        If ls_arg(0).ToUpper = "CONTACT" Then
                            ls_type = Outlook.OlItemType.olContactItem
                        ElseIf ls_arg(0).ToUpper = "EVENT" Then
                            ls_type = Outlook.OlItemType.olAppointmentItem
                        ElseIf ls_arg(0).ToUpper = "EMAIL" Then
                            ls_type = Outlook.OlItemType.olMailItem
                        End If
                        ' Keeps the raw upper-cased text so that a list such as "CONTACT;EVENT",
                        ' which none of the tests above match, can be split later for Sync.
                        sklistType = ls_arg(0).ToUpper
                    Case 1
                        If ls_arg(1).ToUpper = "VIEW" Then
                            lo_op = Operation.View
                        ElseIf ls_arg(1).ToUpper = "ADD" Then
                            lo_op = Operation.TransferFromArchiToOutlook
                        ElseIf ls_arg(1).ToUpper = "SYNC" Then
                            lo_op = Operation.Sync
                        End If
                    Case 2
                        li_id = ls_arg(2)
                    Case 3
                        clsAOGeneral.gsArchiOfficeConnectionString = ls_arg(3)
                    Case 4
                        Dim UserIDStr As String = ls_arg(4)
                        ' A value that is not a GUID leaves userid as Guid.Empty.
                        Guid.TryParse(UserIDStr, userid)

                    Case 5
                        Dim globalIDStr As String = ls_arg(5)
                        ' A non-numeric value makes TryParse set the client id to 0.
                        Long.TryParse(globalIDStr, clsAOGeneral.GlobalOlClientID)
                    Case 6
                        If Not String.IsNullOrEmpty(ls_arg(6)) Then
                            If ls_arg(6) = "-1" Then
                                TwoWaySync = False
                            ElseIf ls_arg(6) = "0" Then
                                TwoWaySync = False
                            Else
                                ' Any other non-empty value, such as "1", keeps two-way sync on.
                                TwoWaySync = True
                            End If
                        End If
                    Case 7
                        clsAOGeneral.gs_ServerTimeZoneInfo = ls_arg(7)
                End Select

            Next
            ' The user id is stored even when it is Guid.Empty.
            clsAOGeneral.GlobalUserID = userid
            ' The update check runs before the argument test with MessageOnly True, so a newer
            ' version only shows its notes here; a pending RunUpdate flag can still end the
            ' process at this point.
            gp_GetUpdates(True)
            ' Started with no arguments, the tool only reports its assembly version.
            If ls_arg.Length = 0 Then
                MsgBox(" Version :" & Assembly.GetExecutingAssembly().GetName().Version.ToString)
                Exit Sub
            End If
            ' Each ".|" in the passed string becomes a space, for example "Data.|Source=srv"
            ' becomes "Data Source=srv", and then the OLE DB provider is put in front.
            clsAOGeneral.gsArchiOfficeConnectionString = clsAOGeneral.gsArchiOfficeConnectionString.Replace(".|", " ")
            clsAOGeneral.gsArchiOfficeConnectionString = "Provider=SQLOLEDB.1;" & clsAOGeneral.gsArchiOfficeConnectionString
            Dim ServerIP As String = String.Empty

            Dim oKey As RegistryKey
            ' A ServerIP value in this machine-wide default-user key overrides the server named in
            ' the passed connection string.
            oKey = Registry.Users.OpenSubKey(".DEFAULT\Software\BRINOMEX\AO2016")
            If Not (oKey Is Nothing) Then
                ServerIP = oKey.GetValue("ServerIP")
            End If


            If Not String.IsNullOrEmpty(ServerIP) Then
                ' oKey cannot be Nothing here, because ServerIP is only non-empty when it was read
                ' from the key. A Port is added after a comma, so "dbhost" with port "1433"
                ' becomes "dbhost,1433".
                If Not String.IsNullOrEmpty(oKey.GetValue("Port")) Then
                    ServerIP += "," & oKey.GetValue("Port")
                End If
                ' Spaces are encoded as "|." so that "Data Source" stays one token, and the string
                ' is split into its semicolon-separated parts.
                Dim arChiPrams As String() = clsAOGeneral.gsArchiOfficeConnectionString.Replace(" ", "|.").Split(New Char() {";"c})

                For lcount As Integer = 0 To arChiPrams.Length - 1
                    ' The first part containing DATA|.SOURCE, compared case-insensitively, is
                    ' decoded and replaced in the full string. For example, "Data Source=old"
                    ' becomes "Data Source=dbhost,1433".
                    If arChiPrams(lcount).ToUpper.Contains("Data|.Source".ToUpper) Then
                        clsAOGeneral.gsArchiOfficeConnectionString = clsAOGeneral.gsArchiOfficeConnectionString.Replace(arChiPrams(lcount).Replace("|.", " "), "Data Source=" & ServerIP)

                        Exit For
                    End If
                Next

                ' DBMSSOCN selects the TCP/IP network library, and the check keeps it from being
                ' added twice.
                If Not clsAOGeneral.gsArchiOfficeConnectionString.Contains("Network Library=DBMSSOCN") Then
                    clsAOGeneral.gsArchiOfficeConnectionString += ";Network Library=DBMSSOCN"
                End If

            End If
            ' The database is first opened here, once the registry may have named its server.
            clsAOGeneral.gf_SetBaseFolder()
            gs_AppName = clsAOGeneral.gs_AppName
            ' The server time difference is set only after the connection string is final.
            clsAOGeneral.gf_SetServerTimeDiff()

            ' Uses the raw argument 4 text rather than the parsed GUID, with single quotes
            ' doubled, so argument "a'b" queries ParamName 'TimeZone_a''b'.
            Dim sql As String = "Select ParamValue from AOSTable where ParamName = 'TimeZone_" & ls_arg(4).Replace("'", "''") & "'"
            Dim resultArchiTimeZoneId As String = clsArchiOfficeHelper.gf_ExecuteScalar(sql)
            If Not String.IsNullOrEmpty(resultArchiTimeZoneId) Then
                ' FindSystemTimeZoneById throws for an unknown id; that exception goes to Main's
                ' Catch, and no Run call happens.
                Dim AOTimeZone = Global.System.TimeZoneInfo.FindSystemTimeZoneById(resultArchiTimeZoneId)
                If Not String.IsNullOrEmpty(resultArchiTimeZoneId) Then
                    GlobalVariables.UserTimeZone = AOTimeZone
                End If


            End If
            ' A semicolon list is only expanded for Sync; for Add or View it matches no type, and
            ' Run does nothing.
            If lo_op = Operation.Sync Then
                If sklistType.Contains(";") Then

                    ' ls_type is not reset between entries, so an unrecognized entry repeats the
                    ' previous type; "CONTACT;FOO" runs contact sync twice.
                    For Each selectedtype As String In sklistType.Split(New Char() {";"c})
                        If selectedtype.ToUpper = "CONTACT" Then
                            ls_type = Outlook.OlItemType.olContactItem
                        ElseIf selectedtype.ToUpper = "EVENT" Then
                            ls_type = Outlook.OlItemType.olAppointmentItem
                        ElseIf selectedtype.ToUpper = "EMAIL" Then
                            ls_type = Outlook.OlItemType.olMailItem
                        End If
                        Run(ls_type, lo_op, li_id, userid, TwoWaySync)
                    Next
                    ' Returning here keeps the single Run call below from running a second time
                    ' after the list.
                    Exit Sub
                End If

            End If
            Run(ls_type, lo_op, li_id, userid, TwoWaySync)

            Exit Sub
        Catch ex As Exception
            ' The exception is written to the log file first, and then the user sees the support
            ' message and report.
            LogEntry(ex)
            gp_ExceptionHandler(ex)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Exceptions from the helpers, or from parsing li_id, are logged under "Run: " and not
    ''' rethrown, so Main's type loop goes on with the next entry.
    ''' </summary>
    Private Sub Run(ByVal ls_type As Outlook.OlItemType, _
                ByVal lo_op As Operation, ByVal li_id As String, userid As Guid, TwoWaySync As Boolean)
        Try
            '' Based on item type and command : Add, View etc, Call appropriate method

            Select Case ls_type
                Case Outlook.OlItemType.olContactItem
                    If lo_op = Operation.Sync Then
                        ArchiOffice2016OutlookSync.clsContactHelper.gf_SyncContacts(TwoWaySync)
                    Else
                        Dim ContactID As Guid
                        If lo_op = Operation.TransferFromArchiToOutlook Then
                            ' Contact and email ids must be GUID text, and New Guid throws
                            ' FormatException otherwise; event ids are parsed as Int32 instead.
                            ContactID = New Guid(li_id)
                            ArchiOffice2016OutlookSync.clsContactHelper.gf_CreateOutlookContact(ContactID, ArchiOffice2016OutlookSync.Enm_Operation.[New])
                        Else

                            ContactID = New Guid(li_id)
                            ArchiOffice2016OutlookSync.clsContactHelper.gf_ViewContactDetail(ContactID)
                        End If

                    End If
                Case Outlook.OlItemType.olAppointmentItem
                    If lo_op = Operation.Sync Then
                        ArchiOffice2016OutlookSync.clsEventHelper.gf_SyncEvents(TwoWaySync)
                    Else
                        If lo_op = Operation.TransferFromArchiToOutlook Then
                            ' Int32.Parse throws for non-numeric or out-of-range ids, and Run's
                            ' Catch logs the error.
                            Dim EventID As Int32 = Int32.Parse(li_id)
                            ArchiOffice2016OutlookSync.clsEventHelper.gf_CreateOutlookEvent(EventID, ArchiOffice2016OutlookSync.Enm_Operation.[New])
                        Else
                            Dim EventID As Int32 = Int32.Parse(li_id)
                            ArchiOffice2016OutlookSync.clsEventHelper.gf_ViewEventDetail(EventID)
                        End If

                    End If

                Case Outlook.OlItemType.olMailItem
                    If lo_op = Operation.Sync Then
                        ' Email sync takes no two-way flag, so argument 6 has no effect for EMAIL.
                        ArchiOffice2016OutlookSync.clsEmail.gf_SyncEmail()
                    Else
                        Dim EmailID As Guid
                        If lo_op = Operation.TransferFromArchiToOutlook Then
                            EmailID = New Guid(li_id)
                            ArchiOffice2016OutlookSync.clsEmail.gf_CreateOutlookEmail(EmailID)
                        Else
                            EmailID = New Guid(li_id)
                            ArchiOffice2016OutlookSync.clsEmail.gf_ViewEmailDetail(EmailID)
                        End If

                    End If

            End Select
        Catch ex As Exception
            ' The full exception text, stack trace included, becomes the message that ErrorLog
            ' writes.
            ErrorLog("Run: ", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' TransferFromArchiToOutlook is 0, so it is also the default of an unassigned Operation.
    ''' </summary>
    Public Enum Operation
        TransferFromArchiToOutlook
        View
        Sync
    End Enum

    ''' <summary>
    ''' Called for each record the library processes. On Error Resume Next skips any failing
    ''' statement, such as a missing icon file, and the remaining updates still run.
    ''' </summary>
    Public Sub lf_AOOutlookSyncPrograssBar(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer) Handles AOOUtlookSyncPrograss.OnAOOutlookSyncPrograss
        On Error Resume Next
        ' The form is shown and set up only on its first hidden call and never while
        ' gb_FormIsInDialog is True; later calls only refresh its text and bar.
        If Not gb_FormIsInDialog AndAlso Not gf_SyncPrograssForm.Visible Then
            gf_SyncPrograssForm.Show()
            gf_SyncPrograssForm.ControlBox = True
            gf_SyncPrograssForm.MinimizeBox = True
            gf_SyncPrograssForm.Icon = New Icon(Path.Combine(AppPath, "Synchronize-icon.ico"))
            gf_SyncPrograssForm.ShowIcon = True
        End If
        gf_SyncPrograssForm.Text = gs_AppName + " Outlook Sync Tool Progress"

        gf_SyncPrograssForm.Text2.Text = message
        gf_SyncPrograssForm.Text2.Width = 300
        gf_SyncPrograssForm.txtProg.Text = ""
        gf_SyncPrograssForm.txtProg.Width = 1
        ' The Cancel button is made visible and hidden again in the same call, so it ends each
        ' update hidden.
        gf_SyncPrograssForm.cmdCancel.Visible = True

        gf_SyncPrograssForm.pbProg.Maximum = totalRecordToSync

        ' ProgressBar.Value must lie within 0..Maximum. An out-of-range record number is clamped
        ' to the total, so total 50 with current 60, or with current -1, shows 50.
        If ((CurrentRecordNo > totalRecordToSync) OrElse (CurrentRecordNo < 0)) Then
            CurrentRecordNo = totalRecordToSync
        End If
        gf_SyncPrograssForm.cmdCancel.Visible = False
        gf_SyncPrograssForm.MinimizeBox = True



        gf_SyncPrograssForm.pbProg.Value = CurrentRecordNo
        ' DoEvents lets the form repaint, because the sync runs on the same thread as the form.
        Application.DoEvents()


    End Sub
    ''' <summary>
    ''' Appends an entry to log.txt beside the executing assembly, creating the file when missing.
    ''' Any failure is swallowed so that logging never throws back into the sync library.
    ''' </summary>
    Public Sub ErrorLog(ByVal MethodName As String, _
             ByVal Args As AOOutlookErrArgs) Handles ErrorOccured.OnAOOutlookError

        Try

            ErrorEntries += 1
            ErrorLogFileName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location()) & "\log.txt"

            ' If the file exists, open it : Else create it

            Dim FileStream As FileStream = Nothing

            If File.Exists(ErrorLogFileName) = False Then
                ' The empty Using block closes the new file's handle at once, so AppendText can
                ' open it.
                FileStream = File.Create(ErrorLogFileName)
                Using FileStream
                End Using

            End If

            'Open the StreamWriter for appending content in to the log file

            If File.Exists(ErrorLogFileName) Then
                Dim sw As StreamWriter = File.AppendText(ErrorLogFileName)

                Using sw
                    sw.WriteLine()
                    sw.WriteLine("-----------------New Error Log Entry--------------------------------------")
                    sw.WriteLine("Version:" & Assembly.GetExecutingAssembly().GetName().Version.ToString)
                    sw.WriteLine(" Err No:" & ErrorEntries.ToString)
                    sw.WriteLine("  Date :" & DateTime.Now.ToString)
                    sw.WriteLine(" Method Name:" & MethodName)
                    sw.WriteLine("--------------------------------------------------------")
                    sw.WriteLine(Args.message)
                    sw.WriteLine()
                    sw.WriteLine(Args.ToString)
                    sw.WriteLine("-----------------End--------------------------------------")

                End Using
            End If

        Catch MyException As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Writes to the same log.txt as ErrorLog but without the error counter; Main uses it for
    ''' exceptions that reach its Catch.
    ''' </summary>
    Private Sub LogEntry(ByVal ex As Exception)

        Try

            Dim ErrorLogFile As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location()) & "\log.txt"

            Dim FileStream As FileStream = Nothing

            If File.Exists(ErrorLogFile) = False Then
                FileStream = File.Create(ErrorLogFile)
                Using FileStream
                End Using

            End If

            If File.Exists(ErrorLogFile) Then
                Dim sw As StreamWriter = File.AppendText(ErrorLogFile)
                Using sw
                    sw.WriteLine()
                    sw.WriteLine("-----------------New Log Entry--------------------------------------")
                    sw.WriteLine("Version:" & Assembly.GetExecutingAssembly().GetName().Version.ToString)
                    sw.WriteLine(" Log Date :" & DateTime.Now.ToString)
                    sw.WriteLine("--------------------------------------------------------")
                    sw.WriteLine(ex.Message)
                    sw.WriteLine()
                    sw.WriteLine(ex.ToString)
                    sw.WriteLine("-----------------End--------------------------------------")
                End Using
            End If
        Catch MyException As Exception


        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next makes every failing statement in this method silently continue,
    ''' including indexing past the end of the manifest.
    ''' </summary>
    Public Sub gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False)
        On Error Resume Next
        Dim dirUpdate As String = ""
        Dim s_logTextDwn As String = String.Empty
        Dim b_Shell As Boolean = False

        ' A RunUpdate of "1" marks an earlier completed download. Yes launches the updater, clears
        ' the flag and exits with code 1; No keeps the flag, so the question comes back at the
        ' next start.
        If gf_GetRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0") = "1" Then
            If MsgBox("Would you like to install the recently downloaded update?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, gs_AppName + " Outlook Sync Tool") = MsgBoxResult.Yes Then
                Shell(AppPath & "\AOEOOLUpdate.exe", AppWinStyle.MinimizedFocus)
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                Environment.Exit(1)
            End If
        End If

        ' When an update folder is set, the downloaded manifest is also saved there as <product
        ' code>Updates.txt, and any earlier copy is overwritten.
        If Not gs_AutoUpdateFolder = "" Then
            dirUpdate = gf_GetWebDoc("http://updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")

            Dim sw As New StreamWriter(gs_AutoUpdateFolder & "\" & My.Resources.CompactProductCode & "Updates.txt")

            sw.Write(dirUpdate)
            sw.Close()
        Else
            dirUpdate = gf_GetWebDoc("http://updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")
            b_Shell = False
        End If

        ' gf_GetWebDoc returns an empty string on any failure, including its 5-second timeout, so
        ' an unreachable server ends the check with no message.
        If String.IsNullOrEmpty(dirUpdate) Then
            Exit Sub
        End If

repeatIt:
        dirUpdate = dirUpdate.Replace(vbLf, "")
        Dim CopyResult As Long, element() As String
        Dim strMajor, strMinor, strBuild, strURL, strBase64, strBase32, strBuildNum, strNotes, strLogURL, strNotes1, strNotes2, strNotes3 As String
        Dim CurrMajor, CurrMinor, CurrBuild As String
        Dim lo_UpdateVersion As Version = Nothing

        strMajor = ""
        strMinor = ""
        strBuild = ""
        strURL = ""
        strBase64 = ""
        strBase32 = ""
        strBuildNum = ""
        strNotes = ""
        strLogURL = ""
        strNotes1 = ""
        strNotes2 = ""
        strNotes3 = ""

        ' Line feeds are removed and the text is split on carriage returns; values are read from
        ' odd positions 1 through 23, and positions past the end leave their variable empty.
        element = dirUpdate.Split(ControlChars.Cr)
        If UBound(element) > 0 Then
            strMajor = element(1)
            strMinor = element(3)
            strBuild = element(5)
            strURL = element(7)
            strBase64 = element(9)
            strBase32 = element(11)
            strBuildNum = element(13)
            strNotes = element(15)
            strLogURL = element(17)
            strNotes1 = element(19)
            strNotes2 = element(21)
            strNotes3 = element(23)
        End If

        ' The running file's major, minor and build parts form the version that the manifest is
        ' compared against.
        CurrMajor = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location()).FileMajorPart
        CurrMinor = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location()).FileMinorPart
        CurrBuild = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location()).FileBuildPart

        ' Version compares numerically, so manifest 3.2.10 beats installed 3.2.9 where a string
        ' comparison would not; empty parts make TryParse fail, and that counts as no update.
        If Version.TryParse(strMajor & "." & strMinor & "." & strBuild, lo_UpdateVersion) AndAlso lo_UpdateVersion > New Version(CurrMajor & "." & CurrMinor & "." & CurrBuild) Then
            ' When position 9 holds "1", nothing is shown or downloaded and the method returns.
            If strBase64 <> "1" Then
                dirUpdate = ""
                ' The program is downloaded and offered to run only when HTTPS brings it from the
                ' update server; otherwise the update is announced as at start.
                If Not MessageOnly AndAlso strURL.StartsWith("https://updates.example/", StringComparison.OrdinalIgnoreCase) Then
                    If b_Shell = True Then
                        CopyResult = CopyFile(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe", My.Application.Info.DirectoryPath & "\AOEOOLUpdate.exe", 0)
                        If gs_AutoUpdateFolder.Equals(My.Application.Info.DirectoryPath) Then
                            CopyResult = 1
                        End If
                        If CopyResult <> 0 Then
                            gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                            MessageBox.Show("Download from Network completed successfully!", "Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        ' ShowProgress True makes gf_GetWebDoc stream the file to AOEOOLUpdate.exe
                        ' and offer to install it, instead of returning text.
                        dirUpdate = gf_GetWebDoc(strURL, False, "", 0, "", "", "", True)
                    End If
                Else
                    ' Reached when only a message is wanted or the URL is not the HTTPS update
                    ' address; the notes are built as RTF with the versions and three note lines.
                    Dim strUpdate, strInstall As String
                    strUpdate = strMajor & "." & strMinor & "." & strBuild
                    strInstall = CurrMajor & "." & CurrMinor & "." & CurrBuild

                    s_logTextDwn = ""
                    s_logTextDwn = "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil Microsoft Sans Serif;}}"
                    s_logTextDwn = s_logTextDwn & "\viewkind4\uc1\pard\b\fs24 There is a free " & gs_AppName & " Outlook Sync Application 2016 Update available. \b0\fs20 We recommend "
                    s_logTextDwn = s_logTextDwn & "that you download it now. Updates are provided to you via Internet by BRINOMEX Software Inc., "
                    s_logTextDwn = s_logTextDwn & "based on the most requested features and known problems.\par"
                    s_logTextDwn = s_logTextDwn & "\par"
                    s_logTextDwn = s_logTextDwn & "Your Current Version is\b\fs24  \fs20 " & strInstall & "\par"
                    s_logTextDwn = s_logTextDwn & "\fs24 Upgrade Version available = " & strUpdate & "\b0\i\f1\par"
                    s_logTextDwn = s_logTextDwn & "\b\i0\f0\par"
                    s_logTextDwn = s_logTextDwn & "\ul Whats New is this Version?\par"
                    s_logTextDwn = s_logTextDwn & "\ulnone\b0\fs20 " & strNotes1 & "\par"
                    s_logTextDwn = s_logTextDwn & "\par"
                    s_logTextDwn = s_logTextDwn & "\ulnone\b0\fs20 " & strNotes2 & "\par"
                    s_logTextDwn = s_logTextDwn & "\par"
                    s_logTextDwn = s_logTextDwn & "\ulnone\b0\fs20 " & strNotes3 & "\par"
                    s_logTextDwn = s_logTextDwn & "\par"
                    s_logTextDwn = s_logTextDwn & "\b For detailed list of changes, click on the log file click below.\par"
                    s_logTextDwn = s_logTextDwn & "\par"
                    s_logTextDwn = s_logTextDwn & "}"

                    Dim lf_UpdateForm As New frmUpdate
                    lf_UpdateForm.txtMessage.Rtf = s_logTextDwn
                    ' The change-log URL travels to the update form in the link label's Tag.
                    lf_UpdateForm.lblLink.Tag = strLogURL
                    lf_UpdateForm.ShowDialog()
                    lf_UpdateForm.BringToFront()
                    Application.DoEvents()

                    Exit Sub
                End If

                Exit Sub
            End If
            Exit Sub

        Else
            If b_Shell = True Then
                dirUpdate = gf_GetWebDoc("http://updates.example/UserService/AOQutlook2011Updates.txt")
                b_Shell = False
                GoTo repeatIt
            End If
        End If

        ' Reached only when the manifest version is not newer or cannot be parsed; Main passes
        ' True, so it shows nothing there.
        If MessageOnly = False Then
            gp_ShowMessage("You are using the latest version of " & gs_AppName & " Outlooks Sync Tool")
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for an HTTP 200 reply. Any exception returns False, and other status codes
    ''' reach the end of the function, which returns the default False.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        Try
            Dim url As String = "http://www.google.com"
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(url), HttpWebRequest)
            Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            request.Abort()

            If response.StatusCode = HttpStatusCode.OK Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' Pops-up a message box for any message
    Friend Sub gp_ShowMessage(ByVal lsMessage As String)

        ' The dialog title comes from the ApplicationName resource, not from gs_AppName.
        MessageBox.Show(lsMessage, My.Resources.ApplicationName, _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Information)

    End Sub
    ''' <summary>
    ''' In text mode it returns the whole response body read as UTF-8. With ShowProgress it saves
    ''' the response as AOEOOLUpdate.exe and returns "Done". Any exception in either mode returns an
    ''' empty string.
    ''' </summary>
    Public Function gf_GetWebDoc(ByVal URL As String, Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "", Optional ByVal ProxyPort As Integer = 0, _
                                 Optional ByVal UserName As String = "", Optional ByVal PassWord As String = "", Optional ByVal Domain As String = "", _
                                 Optional ByVal ShowProgress As Boolean = False) As String
        Try

            ' The array's upper bound is 999, which gives 1000 bytes and matches the read count
            ' below.
            Dim TempArr(999) As Byte
            Dim NumBytes As Integer
            Dim WebRq As System.Net.WebRequest
            Dim WebRe As System.Net.WebResponse
            Dim strReturn As String

            WebRq = System.Net.WebRequest.Create(URL)

            If UseProxy Then
                Dim WebP As New System.Net.WebProxy(ProxyAddress, ProxyPort)
                If Not Domain = "" Then
                    WebP.Credentials = New System.Net.NetworkCredential(UserName, PassWord, Domain)
                Else
                    WebP.Credentials = New System.Net.NetworkCredential(UserName, PassWord)
                End If
                WebRq.Proxy = WebP
            End If

            WebRq.Method = "GET"
            ' The 5000 ms timeout applies to GetResponse, so a stalled server fails the call after
            ' five seconds.
            WebRq.Timeout = 5000
            WebRe = WebRq.GetResponse()

            If ShowProgress Then
                ' The flag is cleared before writing so that an incomplete file is not offered for
                ' install.
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                Dim ioStream As IO.Stream 'this is the stream used to read the response
                Dim fileStream As IO.FileStream 'this is the file on the file system

                If Not gs_AutoUpdateFolder = "" Then
                    If IO.Directory.Exists(gs_AutoUpdateFolder) Then
                        ' The target is the update folder when that directory exists and AppPath
                        ' otherwise; FileMode.Create truncates any earlier file.
                        fileStream = New IO.FileStream(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe", IO.FileMode.Create)
                    Else
                        fileStream = New IO.FileStream(AppPath & "\AOEOOLUpdate.exe", IO.FileMode.Create)
                    End If
                Else
                    fileStream = New IO.FileStream(AppPath & "\AOEOOLUpdate.exe", IO.FileMode.Create)
                End If

                ioStream = WebRe.GetResponseStream() '  ' we use this to read the web server's response.

                Dim pro As New frmRecordProcessed
                pro.cmdCancel.Visible = True
                pro.Text2.Text = "Downloading Update:"
                pro.Text = gs_AppName + " Outlook Sync Tool Progress"
                pro.Show()
                pro.pbProg.Maximum = WebRe.ContentLength
                gb_CancelPressed = False
                Do
                    NumBytes = ioStream.Read(TempArr, 0, 1000) 'read from the stream
                    fileStream.Write(TempArr, 0, NumBytes)  'write to the file stream

                    ' Keeps Value from passing Maximum; with Maximum 2500 and Value 2000, a
                    ' further 1000 bytes sets Value to 2500.
                    If pro.pbProg.Value + NumBytes <= pro.pbProg.Maximum Then
                        pro.pbProg.Value += NumBytes
                    Else
                        pro.pbProg.Value = pro.pbProg.Maximum
                    End If
                    ' Sizes are shown in kilobytes rounded by CInt, so 1536 bytes shows as 2kb.
                    pro.txtProg.Text = "Downloading " & CInt(pro.pbProg.Value / 1024) & "kb of " & CInt(WebRe.ContentLength / 1024) & "kb"
                    Application.DoEvents()
                    ' A cancel jumps to the cleanup, so RunUpdate stays "0" and the partly written
                    ' file stays on disk.
                    If gb_CancelPressed = True Then
                        gb_CancelPressed = False
                        GoTo CnclDownload
                    End If
                Loop Until NumBytes = 0

                pro.pbProg.Value = pro.pbProg.Maximum
                If Not gs_AutoUpdateFolder = "" Then
                    If IO.File.Exists(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe") Then
                        Dim retcpy As Int64 = CopyFile(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe", AppPath & "\AOEOOLUpdate.exe", 0)
                        If Not retcpy = 0 Then
                            gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                        End If
                    End If
                Else
                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                End If

                ioStream.Close()
                fileStream.Close()
                pro.Close()
                pro = Nothing
                ' Whatever the copy result, the flag is set again after the streams close.
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")

                ' Yes launches the updater, clears the flag and exits. No falls through to the
                ' cleanup below, where closing the already closed streams again is harmless.
                If MsgBox("Download completed successfully!." & vbCrLf & "Would you like to install the recently downloaded update?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, gs_AppName + " Outlook Sync Tool") = MsgBoxResult.Yes Then
                    Shell(AppPath & "\AOEOOLUpdate.exe", AppWinStyle.MinimizedFocus)
                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                    Environment.Exit(1)
                End If
CnclDownload:

                ioStream.Close()
                fileStream.Close()
                If pro IsNot Nothing Then pro.Close()
                pro = Nothing
                strReturn = "Done"
            Else
                Dim sr As New System.IO.StreamReader(WebRe.GetResponseStream, System.Text.Encoding.UTF8)
                strReturn = sr.ReadToEnd
                sr.Close()
            End If

            Return strReturn

        Catch MyEx As Exception
            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Reads from HKEY_CURRENT_USER under SOFTWARE, then the vendor key, then AppName and
    ''' SectionName; a missing key or value returns DefaultValue. For example, RunUpdate under
    ''' GENERAL returns "0" until something saves it. The result is trimmed.
    ''' </summary>
    Public Function gf_GetRegSetting(ByVal AppName As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As Object
        Dim KeyValue As String
        Dim regKey As String
        Dim strRoot As String
        Dim regHandle As Microsoft.Win32.RegistryKey
        Dim strKeyName As String
        strKeyName = Trim(KeyName)
        strRoot = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)
        regHandle = Registry.CurrentUser.OpenSubKey(strRoot)
        If regHandle Is Nothing Then
            Return DefaultValue
        Else
            KeyValue = regHandle.GetValue(strKeyName, DefaultValue)
            regKey = Trim(KeyValue)
            If Not (regHandle Is Nothing) Then regHandle.Close()
            Return regKey

        End If
    End Function
    ''' <summary>
    ''' CreateSubKey opens or creates the key path and the value is stored trimmed as a string; any
    ''' failure, such as missing registry access, is swallowed.
    ''' </summary>
    Public Sub gf_SaveRegSetting(ByRef AppName As String, ByRef SectionName As String, ByRef KeyName As String, ByRef KeyValue As Object)
        Try
            Dim strKeyValue As String
            Dim strKeyName As String
            Dim strRoot As String
            strRoot = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)
            Dim regHandle As Microsoft.Win32.RegistryKey = Registry.CurrentUser.CreateSubKey(strRoot)
            strKeyName = Trim(KeyName)
            strKeyValue = Trim(CType(KeyValue, String))
            regHandle.SetValue(strKeyName, strKeyValue)
            regHandle.Close()
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Builds a support message from the exception's source, message and stack trace. The exact
    ''' text "Disk or network error." gets a reconnect notice instead; otherwise, unless noMessage
    ''' is True, the message is shown and the exception is sent to the error-report page.
    ''' </summary>
    Public Sub gp_ExceptionHandler(ByRef ex As Exception, Optional ByVal noMessage As Boolean = False)
        Dim sEmailBody As String
        Dim sMyData As String
        sEmailBody = gs_AppName & " has detected an error in the application. Please contact " & gs_AppName & vbCrLf
        sEmailBody = sEmailBody + "technical support for assistance. You can do so by sending an email" & vbCrLf
        ' The support contact is chosen by a case-insensitive match of the application name.
        If gs_AppName.ToLower = "archioffice" Then
            sEmailBody = sEmailBody + "to " & Chr(34) & "support@office-one.example" & Chr(34) & " or by calling 555-555-0100. The error details are:" & vbCrLf & vbCrLf
        Else
            sEmailBody = sEmailBody + "to " & Chr(34) & "support@office-two.example" & Chr(34) & " or by calling 555-555-0100. The error details are:" & vbCrLf & vbCrLf
        End If
        sMyData = "Error Source = " & ex.Source & vbCrLf

        sMyData = sMyData + "Error Message: " & ex.Message & vbCrLf
        sMyData = sMyData + ex.StackTrace + vbCrLf & vbCrLf
        sEmailBody = sEmailBody + sMyData + "Thank You." + vbCrLf

        If ex.Message = "Disk or network error." Then
            MsgBox("The connection to the server is lost. Application will attempt to reconnect.")
        ElseIf noMessage = False Then
            MsgBox(sEmailBody, vbExclamation, "Warning")
            Application.DoEvents()
            Dim sndExceptionData As New frmSendMessage
            sndExceptionData.SetBRINOMEXServerAddress = "http://reports.example/ExceptionData/SendExceptionData.asp"
            sndExceptionData.SendErrorsToBRINOMEX("", "", ex.TargetSite.DeclaringType.FullName, "AOOL2016Net", ex)
            sndExceptionData = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The sound plays asynchronously and its return code is ignored.
    ''' </summary>
    Public Sub gp_playSound(ByRef sndFile As String)

        Dim fnt As Short
        fnt = sndPlaySound(sndFile, SND_ASYNC)

    End Sub
End Module
