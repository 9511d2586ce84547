Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports ArchiOffice2016OutlookSync
Imports ArchiOffice2016OutlookSyncTool
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The tool started the way the main application starts it: MainModule.Main with the command
''' line. Its web requests go through http_proxy to a server of the test's own.
''' </summary>
Public Class ToolTests
    Inherits TestBase

    ''' <summary>
    ''' Each request line plus its body, as received by the local server thread; that thread and the
    ''' tests both touch it, so it is changed under SyncLock.
    ''' </summary>
    Private Shared ReadOnly Requests As New List(Of String)
    ''' <summary>
    ''' The body returned for any request whose line contains "Updates.txt"; every other request
    ''' gets "OK".
    ''' </summary>
    Private Shared UpdateList As String = String.Empty
    ''' <summary>
    ''' The tool assembly's folder, where the tests look for the tool's log.txt.
    ''' </summary>
    Private ReadOnly ToolFolder As String = Path.GetDirectoryName(GetType(frmRecordProcessed).Assembly.Location)

    ''' <summary>
    ''' Runs once for the class. The registry is moved to a temporary folder, and a listener on
    ''' loopback port 0 gets a free port from the system. http_proxy then points at that port, so
    ''' the tool's web requests reach this server whatever host they name. The background thread
    ''' does not keep the test process alive.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "aotest-registry"))
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim serve As New Threading.Thread(
            Sub()
                Do
                    Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                        Dim reader As New StreamReader(stream, Encoding.ASCII)
                        ' The request line is read first, then headers until the blank line.
                        ' Substring(15) skips "Content-Length:", and CInt accepts the leading
                        ' space, so "Content-Length: 42" gives 42.
                        Dim request As String = reader.ReadLine(), length As Integer = 0, header As String = reader.ReadLine()
                        Do While header <> ""
                            If header.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(header.Substring(15))
                            header = reader.ReadLine()
                        Loop
                        ' Without a Content-Length header, length stays 0, so body(-1) is an empty
                        ' array and ReadBlock reads nothing.
                        Dim body(length - 1) As Char
                        reader.ReadBlock(body, 0, length)
                        SyncLock Requests
                            Requests.Add(request & " " & New String(body))
                        End SyncLock
                        ' HTTP/1.0 with an exact Content-Length lets the client read the whole
                        ' answer. The Using then closes the connection, so each connection serves
                        ' one request.
                        Dim answer As Byte() = Encoding.ASCII.GetBytes(If(request.Contains("Updates.txt"), UpdateList, "OK"))
                        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & answer.Length & vbCrLf & vbCrLf)
                        stream.Write(head, 0, head.Length)
                        stream.Write(answer, 0, answer.Length)
                    End Using
                Loop
            End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub

    ''' <summary>
    ''' The base constructor has already built a fresh database. The shared request list and update
    ''' text are cleared, and log.txt is deleted, so later asserts see only this test's runs. One
    ''' synced contact with a business address and one event are both tied to the test user and
    ''' Outlook client 1.
    ''' </summary>
    Public Sub New()
        SyncLock Requests
            Requests.Clear()
        End SyncLock
        UpdateList = String.Empty
        File.Delete(Path.Combine(ToolFolder, "log.txt"))
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,clc_flag_sync,modify_date) values('55555555-0000-0000-0000-000000000001','Jane','Roe','Roe Jane',1,'2026-01-01 10:00:00')")
        Exec("insert into address(address_id,contact_id,first_name,last_name,tab_name,tab_number,sync_flag) values('55555555-0000-0000-0000-0000000000a1','55555555-0000-0000-0000-000000000001','Jane','Roe','Business',1,1)")
        Exec("insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values('77777777-0000-0000-0000-000000000001','{0}','55555555-0000-0000-0000-000000000001',1,1)", UserID)
        Exec("insert into event(event_id,name,event_type_id,start_datetime,end_datetime,event_date,flag_all_day_event,modify_date) values(1,'Kickoff','00000003-0000-0000-0000-000000000000','2027-01-11 09:00:00','2027-01-11 10:30:00','2027-01-11 09:00:00',0,'2026-01-01 10:00:00')")
        Exec("insert into user_sync_event(user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id) values('88888888-0000-0000-0000-000000000001','{0}',1,1,1)", UserID)
    End Sub

    ''' <summary>
    ''' Runs before the base Dispose deletes the test folder.
    ''' </summary>
    Public Overrides Sub Dispose()
        ' The progress window is the program's one for all runs: hidden, not closed.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Hide()
        Next
        MyBase.Dispose()
    End Sub

    ''' <summary>The command line of a run for the test user on the test database.</summary>
    Private Function Args(ByVal type As String, ByVal operation As String, ByVal id As String, ParamArray more() As String) As String()
        ' The fourth argument names the test database. The user id and client "1" match the
        ' GlobalUserID and GlobalOlClientID that LibraryState.Reset sets.
        Return {type, operation, id, "Data.|Source=" & DbFile, UserID.ToString(), "1"}.Concat(more).ToArray()
    End Function

    ''' <summary>Runs Main, answering each message box with OK and closing each other window; returns what they showed.</summary>
    Private Function Start(ByVal ParamArray args() As String) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' Each tick checks every visible window except the progress window. An update
                ' window is recorded by its message text and any other window by its title. OK is
                ' clicked where there is one; otherwise the window is closed after the tick.
                For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Visible AndAlso TypeOf o IsNot frmRecordProcessed).ToList()
                    Dim ok As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = "OK")
                    shown.Add(If(TypeOf f Is BQInstrument2015.frmUpdate, CType(f, BQInstrument2015.frmUpdate).txtMessage.Text, f.Text))
                    If ok IsNot Nothing Then ok.PerformClick() Else f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Next
            End Sub
        timer.Start()
        ' Clears the connection string and Outlook session, so Main has to take its database from
        ' the command line.
        LibraryState.Reset(String.Empty)
        Try
            MainModule.Main(args)
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function

    <Fact>
    Public Sub SyncOfTheThreeTypesRunsInTurnWithTheUsersTimeZoneAndTheServerClock()
        Exec("insert into AOSTable values('TimeZone_{0}','Europe/Berlin')", UserID)
        Dim mail As Outlook.MailItem = StoreFolder(Store(), "ArchiOffice\Contact eMails\Roe, Jane").Items.Add(Outlook.OlItemType.olMailItem)
        mail.Subject = "Drawings"
        mail.Save()
        Dim clock As Date = Date.Now.AddHours(-1)

        ' The clock argument uses escaped literal characters with unpadded fields. At 9:05 it
        ' gives "HOUR:9" and "MINUTE:5". The clock is one hour behind local time, and the assert
        ' below expects lf_GetServerTime to map it back to within a minute of now.
        Start(Args("CONTACT;EVENT;EMAIL", "SYNC", "", "1", clock.ToString("\Z\O\N\E\I\D\:\U\T\C|.\Y\E\A\R\:yyyy|.\M\O\N\T\H\:M|.\D\A\Y\:d|.\H\O\U\R\:H|.\M\I\N\U\T\E\:m|.\S\E\C\O\N\D\:s")))

        Assert.Equal("Jane", ItemsOf("ArchiOffice\ArchiOffice Contacts").Cast(Of Outlook.ContactItem).Single().FirstName)
        ' 09:00 UTC is 10:00 in Berlin in January.
        Assert.Equal(#1/11/2027 10:00:00 AM#, ItemsOf("ArchiOffice\ArchiOffice Calendar").Cast(Of Outlook.AppointmentItem).Single().Start)
        ' The mail was saved only in Outlook, in the contact's mail folder; this checks that the
        ' run copied it into the email table.
        Assert.Equal(1, Count("email", "email_subject='Drawings'"))
        Assert.InRange(clsAOGeneral.lf_GetServerTime(clock).Subtract(Date.Now).TotalMinutes, -1, 1)
        ' The progress window outlives Main and is the single one left open.
        Dim progress As frmRecordProcessed = Application.OpenForms.OfType(Of frmRecordProcessed).Single()
        Assert.True(progress.Visible)
        Assert.Contains("email", progress.Text2.Text)
        Assert.True(progress.pbProg.Value > 0)
    End Sub

    <Fact>
    Public Sub OneWayFlagLeavesOutlooksNewContactsOutOfTheDatabase()
        ' This contact exists only in Outlook. A run with "-1" must leave it out of the database,
        ' and the following run with "1" must add it.
        Dim olga As Outlook.ContactItem = StoreFolder(Store(), "ArchiOffice\ArchiOffice Contacts").Items.Add(Outlook.OlItemType.olContactItem)
        olga.LastName = "Outside"
        olga.Save()

        Start(Args("CONTACT", "SYNC", "", "-1"))
        Assert.Equal(0, Count("contact", "last_name='Outside'"))
        Start(Args("CONTACT", "SYNC", "", "1"))
        Assert.Equal(1, Count("contact", "last_name='Outside'"))
    End Sub

    <Fact>
    Public Sub ABadIdOrAMissingArgumentIsLoggedAndAnUnexpectedErrorIsReported()
        ' "abc" is not a valid id; the log must name Run and a FormatException.
        Start(Args("EVENT", "ADD", "abc"))
        Dim log As String = File.ReadAllText(Path.Combine(ToolFolder, "log.txt"))
        Assert.Contains("Method Name:Run:", log)
        Assert.Contains("FormatException", log)

        ' Without the user id and client arguments, the tool reads past the end of its arguments.
        ' The test expects one window titled "Warning" and a POST of the exception data through
        ' the proxy.
        Dim shown As List(Of String) = Start("CONTACT", "SYNC", "", "Data.|Source=" & DbFile)
        Assert.Contains("IndexOutOfRangeException", File.ReadAllText(Path.Combine(ToolFolder, "log.txt")))
        Assert.Equal({"Warning"}, shown)
        Assert.Contains(Requests, Function(r) r.StartsWith("POST http://reports.example/ExceptionData/SendExceptionData.asp") AndAlso r.Contains("IndexOutOfRangeException"))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsItShowsTheVersionAndANewerUpdateFirst()
        ' Builds an update list of name and value lines with minor version 0; only major and build
        ' vary.
        Dim list As Func(Of Integer, Integer, String) = Function(major, build) String.Join(vbCrLf, {"Major", major.ToString(), "Minor", "0", "Build", build.ToString(), "URL", "", "Base64", "0", "Base32", "0", "BuildNum", "", "Notes", "", "LogURL", "http://updates.example/log.htm", "Notes1", "Faster contact sync", "Notes2", "", "Notes3", "", ""})
        ' With 1.0.1 offered, two windows are expected, and the first shows the update notes.
        UpdateList = list(1, 1)
        Dim shown As List(Of String) = Start()
        Assert.Equal(2, shown.Count)
        Assert.Contains("Faster contact sync", shown(0))
        Assert.Contains(Requests, Function(r) r.StartsWith("GET http://updates.example/UserService/AOQutlook2016Updates.txt"))

        UpdateList = list(2, 0)
        Assert.Contains("Upgrade Version available = 2.0.0", Start()(0))
        ' With 1.0.0 offered, only one window is expected, so no update is shown.
        UpdateList = list(1, 0)
        Assert.Equal(1, Start().Count)
    End Sub

    <Fact>
    Public Sub TheServerAddressInTheRegistryReplacesTheDataSource()
        ' The registry value names the real database. The command line names a file that does not
        ' exist, so a synced contact proves the registry value was used. The key tree is removed
        ' so later tests run without it.
        Dim key As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\BRINOMEX\AO2016")
        key.SetValue("ServerIP", DbFile)
        Try
            Start(Args("CONTACT", "SYNC", "").Select(Function(a) a.Replace(DbFile, Path.Combine(Folder, "elsewhere.db"))).ToArray())
        Finally
            Registry.Users.DeleteSubKeyTree(".DEFAULT\Software\BRINOMEX")
        End Try
        Assert.Single(ItemsOf("ArchiOffice\ArchiOffice Contacts"))
    End Sub
End Class
