Imports System.Windows.Forms
Imports ArchiOffice2016OutlookSync
Imports Mono.Data.Sqlite
Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh database made from the library's schema.sql and a fresh Outlook store
''' file, and the library set up the way MainModule sets it up for one user.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Public Shared ReadOnly UserID As New Guid("11111111-1111-1111-1111-111111111111")
    Public Shared ReadOnly UserContactID As New Guid("22222222-2222-2222-2222-222222222222")
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "aotest-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly DbFile As String = Path.Combine(Folder, "archioffice.db")
    Protected ReadOnly StoreFile As String = Path.Combine(Folder, "OutlookStore.xml")
    Protected ReadOnly Errors As New List(Of String)
    Protected ReadOnly Progress As New List(Of String)

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Using con As New SqliteConnection("Data Source=" & DbFile)
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Exec("insert into user_sync_options(user_sync_options_id,user_id,flag_upload_attachment_on_server) values('33333333-3333-3333-3333-333333333333','{0}',0)", UserID)
        Exec("insert into user_table values('{0}','33333333-3333-3333-3333-333333333333','Ann Archer','{1}')", UserID, UserContactID)
        Exec("insert into contact(contact_id,first_name,last_name,clc_contact_name_display,clc_flag_sync) values('{0}','Ann','Archer','Archer Ann',1)", UserContactID)
        Environment.SetEnvironmentVariable("OUTLOOK_STORE_FILE", StoreFile)
        LibraryState.Reset("Provider=SQLOLEDB.1;Data Source=" & DbFile)
        LibraryState.Handlers.Errors = Errors
        LibraryState.Handlers.Progress = Progress
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        LibraryState.Reset(String.Empty)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>Runs SQL on the test database; {0}.. are filled with the given values.</summary>
    Protected Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using con As New SqliteConnection("Data Source=" & DbFile & ";BinaryGUID=False")
            con.Open()
            Using cmd = con.CreateCommand()
                cmd.CommandText = String.Format(sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Function Rows(ByVal sql As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using con As New SqliteConnection("Data Source=" & DbFile & ";BinaryGUID=False")
            Using adapter As New SqliteDataAdapter(String.Format(sql, values), con)
                adapter.Fill(table)
            End Using
        End Using
        Return table
    End Function

    Protected Function Count(ByVal table As String, Optional ByVal where As String = "1=1") As Integer
        Return CInt(Rows("select count(*) from " & table & " where " & where).Rows(0)(0))
    End Function

    ''' <summary>The store file and the rows of the given tables, to see whether a run changed anything.</summary>
    Protected Function Snapshot(ParamArray tables() As String) As String
        Return File.ReadAllText(StoreFile) & String.Join("|", From t In tables
                                                          From r As DataRow In Rows("select * from " & t & " order by 1").Rows
                                                          Select String.Join(",", r.ItemArray))
    End Function

    ''' <summary>Runs a job as a new run of the tool does: with a new Outlook session on the store file.</summary>
    Protected Sub Run(ByVal job As Action)
        LibraryState.Reset("Provider=SQLOLEDB.1;Data Source=" & DbFile)
        job()
    End Sub

    ''' <summary>A new Outlook session on the store file, as the next run would read it.</summary>
    Protected Function Store() As Outlook.Application
        Return New Outlook.Application()
    End Function

    ''' <summary>Walks a folder path such as "ArchiOffice\Contact eMails" below Personal Folders.</summary>
    Protected Function StoreFolder(ByVal app As Outlook.Application, ByVal folderPath As String) As Outlook.MAPIFolder
        Dim result As Outlook.MAPIFolder = app.GetNamespace("MAPI").Folders("Personal Folders")
        For Each name As String In folderPath.Split("\"c)
            result = If(result.Folders(name), result.Folders.Add(name))
        Next
        Return result
    End Function

    Protected Function ItemsOf(ByVal folderPath As String) As List(Of Object)
        Return StoreFolder(Store(), folderPath).Items.Cast(Of Object).ToList()
    End Function

    ''' <summary>
    ''' Plays the user during the job: the first time an item window opens, edit runs on its item
    ''' and the window is closed; every question is answered with the button of that text. Returns
    ''' the titles of the windows that opened.
    ''' </summary>
    Protected Function AsUser(ByVal edit As Action(Of Object), ByVal answer As String, ByVal job As Action) As List(Of String)
        Dim shown As New List(Of String), seen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' The tool's progress window (left registered by its in-process runs) asks nothing.
                For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Visible AndAlso o.Name <> "frmRecordProcessed" AndAlso seen.Add(o)).ToList()
                    shown.Add(f.Text)
                    Dim button As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = answer)
                    If f.Name = "ItemWindow" Then
                        If edit IsNot Nothing Then edit(CType(f.Controls("Grid"), PropertyGrid).SelectedObject)
                        ' Closed after this tick: the save question it raises needs the timer again.
                        f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                    ElseIf button IsNot Nothing Then
                        button.PerformClick()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            job()
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function
End Class

''' <summary>Resets the library's shared state the way a new run of the tool starts.</summary>
Friend Class LibraryState
    Inherits clsAOGeneral

    Friend Class Handlers
        Friend Shared Errors As List(Of String)
        Friend Shared Progress As List(Of String)
        Friend Shared Sub OnError(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs)
            Errors.Add(MethodName & ": " & Args.message)
        End Sub
        Friend Shared Sub OnProgress(ByVal message As String, ByVal total As Integer, ByVal current As Integer)
            Progress.Add(message & " " & current & "/" & total)
        End Sub
    End Class

    Private Shared registered As Boolean

    Friend Shared Sub Reset(ByVal connection As String)
        If Not registered Then
            Register(AddressOf Handlers.OnError)
            RegisterForSyncPrograss(AddressOf Handlers.OnProgress)
            registered = True
        End If
        ls_OutlookApp = Nothing
        ArchiOfficeConnection = Nothing
        ArchiOfficeCommand = Nothing
        gsArchiOfficeConnectionString = connection
        gs_OutlookBaseFolderName = "Personal Folders"
        KeepArachiContactInSeperateFolder = True
        KeepArchiAppointmentInSeperaterFolder = True
        KeepArchiTasksInSeperaterFolder = True
        GlobalUserID = TestBase.UserID
        GlobalOlClientID = 1
        GlobalVariables.UserTimeZone = Nothing
        ' A run starts with no server clock difference: a clock without a date gives 0.
        gs_ServerTimeZoneInfo = "ZONEID:UTC"
        gf_SetServerTimeDiff()
        gs_ServerTimeZoneInfo = String.Empty
    End Sub
End Class
