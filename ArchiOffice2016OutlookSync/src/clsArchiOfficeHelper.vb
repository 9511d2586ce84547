Imports System.Data.OleDb
Imports Microsoft.Office.Interop
''' <summary>
''' Shared data-access helpers that read and write the ArchiOffice tables used during Outlook
''' synchronization: contacts, addresses, communications, events and their recurrence patterns,
''' emails, documents and the user_sync_* link rows. Nearly every method first calls
''' gf_OpenArchiOfficeConnection and does nothing when it does not return True. Commands come from
''' gf_GetCommand. Markers are OleDb positional "?" placeholders, so parameters must be added in
''' exactly the order their markers appear in the SQL text. Event times are stored as UTC and
''' converted with GlobalVariables.UserTimeZone whenever that zone is set.
''' </summary>
Public Class clsArchiOfficeHelper
    Inherits clsAOGeneral
    ''' <summary>
    ''' Shared command slot used only by gf_GetDataTable. Each call replaces it with whatever
    ''' gf_GetCommand returns, and it keeps that command until the next call.
    ''' </summary>
    Private Shared _cmd As OleDbCommand
    ''' <summary>
    ''' Returns sync-flagged contacts (clc_flag_sync=1) in a table named Archi_Contact, choosing the
    ''' query from the flags. includebothlist takes priority over the other flags. Otherwise a
    ''' non-empty excludelist chooses between the include-list query (isincludelist) and the
    ''' "modified since, or not in the known list" query. With no excludelist, every sync contact is
    ''' returned in id order.
    ''' </summary>
    Public Shared Function gf_GetContacts(ByVal lastmodifydate As Date?, Optional ByVal excludelist As String = "", Optional ByVal includelist As String = "", Optional ByVal isexcludelist As Boolean = True, Optional ByVal isincludelist As Boolean = False, Optional ByVal includebothlist As Boolean = False) As DataTable
        ' A missing date becomes Date.MinValue, so a modify_date>=? filter then matches every
        ' non-null modify_date.
        If Not lastmodifydate.HasValue Then
            lastmodifydate = Date.MinValue
        End If
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                If lastmodifydate Is Nothing Then
                    .CommandText = "select distinct * from contact where clc_flag_sync=1  order by contact_id "
                Else

                    ' Both lists are spliced into IN (...) as literal text, so they must already
                    ' be comma-separated SQL values. A blank list is replaced by "0", which keeps
                    ' "in ( 0 )" syntactically valid.
                    If includebothlist Then
                        If Not String.IsNullOrEmpty(includelist.Trim()) Then
                            includelist = includelist
                        Else
                            includelist = "0"
                        End If
                        If Not String.IsNullOrEmpty(excludelist.Trim()) Then
                            excludelist = excludelist
                        Else
                            excludelist = "0"
                        End If
                        ' Union of two sets: contacts named in includelist, plus contacts modified
                        ' on or after the date, with no modify_date, or absent from excludelist.
                        ' DISTINCT over the derived table removes rows that fall in both halves.
                        ' Example: includelist "5" and excludelist "5,6,7" returns contact 5,
                        ' every contact other than 5, 6 and 7, and any of 6 or 7 modified since
                        ' the date.
                        .CommandText = "select distinct * from  (select * from contact where clc_flag_sync=1 and contact_id  in ( " & includelist & " ) union all select * from contact where clc_flag_sync=1 and ((modify_date>=? or modify_date is null )  or contact_id not in ( " & excludelist & " ))) as temp order by contact_id"
                        ' The statement has a single marker, so exactly one parameter is bound:
                        ' the cut-off date.
                        .Parameters.Add(New OleDbParameter).Value = lastmodifydate


                    ElseIf Not String.IsNullOrEmpty(excludelist) Then
                        ' This branch reads includelist, not excludelist, even though it is
                        ' reached because excludelist is non-empty. No parameter is bound because
                        ' that query has no marker.
                        If isincludelist Then
                            .CommandText = "select * from contact where clc_flag_sync=1 and contact_id  in ( " & includelist & " )"
                        Else
                            .CommandText = "select * from contact where clc_flag_sync=1 and (modify_date>=? or modify_date is null )  or contact_id not in ( " & excludelist & " )"
                            .Parameters.Add(New OleDbParameter).Value = lastmodifydate
                        End If
                    Else
                        ' With no exclude list there is no incremental filter, so every sync
                        ' contact is returned in id order.
                        .CommandText = "select * from contact where clc_flag_sync=1  order by contact_id "
                    End If
                End If
                .CommandType = CommandType.Text
            End With
            ' Fill runs the prepared command. Because the connection is already open, Fill leaves
            ' it open afterwards; it only closes connections it opened itself.
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Contact")
            adapter.Fill(ds)
            ' If the connection cannot be opened, the If block is skipped and the function ends
            ' without a Return, so the caller receives Nothing rather than an empty table.
            Return ds
        End If

    End Function
    ''' <summary>
    ''' Returns contacts linked to user_id through user_sync_contact that meet any one of three
    ''' conditions: their id is in outlookchangedrecodids, they were modified on or after the sync
    ''' day, or they are absent from contactlist. Both lists are quoted GUID lists spliced into IN
    ''' clauses, such as "'id1','id2'".
    ''' </summary>
    Public Shared Function gf_GetContacts(ByVal user_id As Guid, ByVal lastsyncdatea As Date, ByVal contactlist As String, ByVal outlookchangedrecodids As String) As DataTable

        ' An empty list becomes one quoted empty GUID, so the IN clause still has an element and
        ' remains valid SQL.
        If String.IsNullOrEmpty(contactlist.Trim()) Then
            contactlist = "'" + Guid.Empty.ToString + "'"
        End If

        If String.IsNullOrEmpty(outlookchangedrecodids.Trim()) Then
            outlookchangedrecodids = "'" + Guid.Empty.ToString + "'"
        End If

        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()

            With cmd
                ' Only the listed contact columns are returned. DISTINCT collapses duplicates that
                ' would appear if the user had more than one user_sync_contact row for the same
                ' contact.
                .CommandText = "select distinct contact_name, c.ol_client_id, company_name, c.contact_id, category, c.user_id, " _
              & " account_number, job_title, clc_primarycommunication, first_name, " _
                  & " last_name, salutation, name_suffix, middle_initial, clc_flag_active, clc_flag_sync, flag_lock, clc_contact_name_display, clc_sync_method, " _
                  & " misc_comments, misc_keywords, misc_referred, " _
                  & " create_date, modify_date, created_by_id, modified_by_id, " _
                  & " contact_type,  " _
                  & " clc_primary_communication ,flag_for_search from contact c " _
                & " inner join user_sync_contact usc on usc.contact_id=c.contact_id where usc.user_id='" + user_id.ToString + "' and  (c.contact_id   in (" & outlookchangedrecodids & ") or (modify_date>=? or c.contact_id  not in (" & contactlist & ")))  order by c.contact_id "
                .CommandType = CommandType.Text
                ' .Date drops the time, so the comparison starts at midnight of the sync day. A
                ' sync at 3:45 PM still returns contacts changed at 9:00 AM that day.
                .Parameters.Add(New OleDbParameter).Value = lastsyncdatea.Date
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Contact")
            adapter.Fill(ds)
            Return ds
        End If

    End Function
    ''' <summary>
    ''' Looks up a contact id by first and last name. The stored columns are trimmed with
    ''' rtrim/ltrim, but the arguments are compared as given. If both parts are not supplied, it
    ''' returns Guid.Empty without querying. If several contacts match, only the first row returned
    ''' is used.
    ''' </summary>
    Public Shared Function gf_GetContactsIDbyFirstnamelastName(ByVal firstName As String, ByVal lastname As String) As Guid
        If String.IsNullOrEmpty(firstName) OrElse String.IsNullOrEmpty(lastname) Then
            Return Guid.Empty
        End If
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()

            With cmd

                .CommandText = "select contact_id from contact where rtrim(ltrim(first_name))=? and rtrim(ltrim(last_name))=?  "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = firstName
                .Parameters.Add(New OleDbParameter).Value = lastname
            End With
            Dim st As Guid = Guid.Empty
            ' ExecuteScalar yields the first column of the first row, or Nothing when there are no
            ' rows. A DBNull turns into empty text, which Guid.TryParse rejects, so st ends as
            ' Guid.Empty.
            Dim outgoing As Object = cmd.ExecuteScalar
            If outgoing IsNot Nothing Then
                Guid.TryParse(outgoing.ToString, st)

            End If
            Return st
        End If

    End Function
    ''' <summary>
    ''' Finds the folder document (is_folder=1) titled EMAILS, in any letter case, that is linked to
    ''' the project through document_project. Returns Guid.Empty when there is no such row or the
    ''' value is not a GUID.
    ''' </summary>
    Public Shared Function gf_GetDocumentParentID(ByVal projectID As Guid, olclientid As Integer) As Guid

        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd

                .CommandText = "select d.document_id from document d inner join document_project dp on dp.document_id=d.document_id " & _
                    " where upper(title) = 'EMAILS' " & _
                    " and is_folder=1 and dp.project_id='" + projectID.ToString + "'"
                .CommandType = CommandType.Text
            End With
            Dim st As Guid
            st = Guid.Empty
            Dim outgoing As Object = cmd.ExecuteScalar
            If outgoing IsNot Nothing Then
                Guid.TryParse(outgoing.ToString, st)

            End If
            Return st
        End If

    End Function
    ''' <summary>
    ''' Reads the address rows of one contact using ls_contactAddressSQL, binding _contactid as the
    ''' command's only parameter, typed Integer.
    ''' </summary>
    Public Shared Function gf_GetAddressByContact(ByVal _contactid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim param As OleDbParameter
            Dim ds As DataTable
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                .CommandText = ls_contactAddressSQL
                .CommandType = CommandType.Text
            End With
            param = New OleDbParameter("@id", OleDbType.Integer)
            param.Value = _contactid
            cmd.Parameters.Add(param)
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_ContactAddress")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the value_lists_values rows of one value list, sorted by sort_order. prefType is
    ''' matched case-insensitively: CUSTOMCHECKBOX selects 20, ADDRESSTYPE selects 19, and any other
    ''' text leaves vl_id at 0.
    ''' </summary>
    Public Shared Function gf_GetContactPrefrenceValues(ByVal prefType As String) As DataTable

        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim vl_id As Int16 = 0
            Dim ds As DataTable
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            Select Case prefType.ToUpper
                Case "CUSTOMCHECKBOX"
                    vl_id = 20
                Case "ADDRESSTYPE"
                    vl_id = 19
            End Select
            cmd = gf_GetCommand()
            With cmd
                ' vl_id is set only by the Select Case above, so the concatenated text is always
                ' 20, 19 or 0.
                .CommandText = "Select * FROM [value_lists_values] WHERE vl_id=" & vl_id.ToString & " order by sort_order"
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("userPref")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Reads the user_sync_options row reached through the user's user_table row, joined on
    ''' user_sync_options_id. The user GUID is the only bound parameter.
    ''' </summary>
    Public Shared Function gf_GetUser_EamilSyncOption(ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select us.* from user_sync_options us inner join [user_table] u on u.user_sync_options_id=us.user_sync_options_id " & _
                    " where u.user_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = user_id
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Eamil_sync")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Runs caller-supplied SELECT text and returns its rows in a table named tablename, or
    ''' "TempTable" when none is given. The command is kept in the shared _cmd field.
    ''' </summary>
    Public Shared Function gf_GetDataTable(ByVal sSQL As String, Optional ByVal tablename As String = "") As DataTable
        Dim adapter As OleDbDataAdapter
        Dim ds As DataTable
        Dim lcon As OleDbConnection
        If gf_OpenArchiOfficeConnection = True Then
            lcon = ArchiOfficeConnection
            _cmd = gf_GetCommand()
            ' Removes any parameters already attached to the command, because sSQL is run without
            ' markers.
            _cmd.Parameters.Clear()
            With _cmd
                .CommandText = sSQL
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(_cmd)
            If String.IsNullOrEmpty(tablename) Then
                tablename = "TempTable"
            End If
            ds = New DataTable(tablename)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Runs caller-supplied SQL and returns the first column of the first row. Any exception
    ''' returns Nothing, and so does a failed connection, so callers cannot tell an error from an
    ''' empty result.
    ''' </summary>
    Public Shared Function gf_ExecuteScalar(ByVal sSQL As String) As Object
        Try
            Dim lcon As OleDbConnection
            Dim cmd As OleDbCommand
            If gf_OpenArchiOfficeConnection = True Then
                lcon = ArchiOfficeConnection
                cmd = gf_GetCommand()
                With cmd
                    .CommandText = sSQL
                    .CommandType = CommandType.Text
                End With
                Return cmd.ExecuteScalar
            End If
        Catch ex As Exception

            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs caller-supplied SQL and returns the affected-row count. Any exception returns 0. A
    ''' failed connection also yields 0, the Integer default, which looks the same as a statement
    ''' that touched no rows.
    ''' </summary>
    Public Shared Function gf_ExecuteNonQuery(ByVal sSQL As String) As Integer
        Try
            Dim lcon As OleDbConnection
            Dim cmd As OleDbCommand
            If gf_OpenArchiOfficeConnection = True Then
                lcon = ArchiOfficeConnection
                cmd = gf_GetCommand()
                With cmd
                    .CommandText = sSQL
                    .CommandType = CommandType.Text
                End With
                Return cmd.ExecuteNonQuery
            End If
        Catch ex As Exception

            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Reads the addresses of a GUID-keyed contact whose sync_flag is 1, using
    ''' gs_contactSyncaddressSQL with one positional parameter.
    ''' </summary>
    Public Shared Function gf_GetContactSyncAddress(ByVal _contactid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim param As OleDbParameter
            Dim resultcount As Integer
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = gs_contactSyncaddressSQL
                .CommandType = CommandType.Text
            End With
            param = New OleDbParameter
            param.Value = _contactid
            cmd.Parameters.Add(param)

            resultcount = cmd.Parameters.Count
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_ContactAddress")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Finds email ids and document ids for synced emails with the given Outlook id whose document
    ''' is linked to a contact of the given company. The name is upper-cased here and compared with
    ''' upper(company_name), so letter case does not matter.
    ''' </summary>
    Public Shared Function gf_GetCompanyEmailInfo(ByVal companyName As String, ByVal outlookid As String) As DataTable

        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select distinct e.email_id,e.document_id from user_sync_email se inner join email e on e.email_id=se.email_id inner join document_contact dc on dc.document_id=e.document_id " + _
                    "inner join contact c on c.contact_id=dc.contact_id " + _
                    "where upper(company_name)=? and sync_id_outlook=? "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = companyName.ToUpper
                .Parameters.Add(New OleDbParameter).Value = outlookid
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("projectInfo")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Lists user id, item id and Outlook id from one user_sync_* table for a user. tablename is
    ''' upper-cased and compared with upper-cased constants: "user_sync_event" becomes
    ''' USER_SYNC_EVENT and reads event_id, USER_SYNC_CONTACT reads contact_id, and any other name
    ''' reads email_id. The result table is named with the upper-cased name.
    ''' </summary>
    Public Shared Function gf_GetSyncedRecords(ByVal tablename As String, ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            tablename = tablename.ToUpper
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select distinct user_id," & If(tablename = "user_sync_contact".ToUpper, "contact_id", If(tablename = "user_sync_event".ToUpper, "event_id", "email_id")) + " ,sync_id_outlook from  " + tablename + " where user_id='" & user_id.ToString & "'"
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable(tablename)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the stored Outlook id of one item, or String.Empty when no row has a non-null id.
    ''' tablename is compared case-sensitively here. Only the exact lower-case names
    ''' "user_sync_contact" and "user_sync_event" select contact_id or event_id; any other spelling
    ''' selects email_id.
    ''' </summary>
    Public Shared Function gf_GetOutlookEntryID(ByVal _itemid As Object, ByVal tablename As String) As String
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select sync_id_outlook from  " + tablename + " where " + If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id")) + " =? and sync_id_outlook is not null"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = _itemid
            End With

            Dim obj As Object
            obj = cmd.ExecuteScalar()
            If obj IsNot Nothing Then
                Return obj.ToString()
            Else
                Return String.Empty
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns "project_id:folder" for a project number, with a NULL folder replaced by '0' on the
    ''' server. Example: a project with no folder yields its id followed by ":0". Empty input, no
    ''' matching row, or an empty value all return String.Empty.
    ''' </summary>
    Public Shared Function gf_GetProjectIDPlusFolder(ByVal projectnumber As String) As String
        If String.IsNullOrEmpty(projectnumber) Then
            Return String.Empty
        End If
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select convert(varchar,project_id)+':'+isnull(folder,'0')  from project where project_number=? "
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = projectnumber
            End With

            Dim obj As Object
            obj = cmd.ExecuteScalar()
            If obj Is Nothing Then
                Return String.Empty
            ElseIf Not String.IsNullOrEmpty(obj.ToString) Then
                Return obj.ToString()
            Else
                Return String.Empty
            End If

        End If
    End Function
    ''' <summary>
    ''' Reads address rows joined to their communications and communication-type descriptions for
    ''' one contact and one tab name, using gs_contactbusinessAddressWithDetailSQL. The id parameter
    ''' is added before the tab parameter, matching their order in that SQL.
    ''' </summary>
    Public Shared Function gf_GetAddressWithCommunicationDetailByContact(ByVal _contactid As Integer, ByVal _addresstype As String) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim contactIdparam As OleDbParameter
            Dim tabparam As OleDbParameter
            Dim ds As DataTable
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                .CommandText = gs_contactbusinessAddressWithDetailSQL
                .CommandType = CommandType.Text
            End With
            contactIdparam = New OleDbParameter("@id", OleDbType.Integer)
            contactIdparam.Value = _contactid
            tabparam = New OleDbParameter("@tab", OleDbType.VarChar)
            tabparam.Value = _addresstype
            cmd.Parameters.Add(contactIdparam)
            cmd.Parameters.Add(tabparam)
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_ContactAddressWithCommunicatio")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the communications of one address ordered by sort_order. It adds an id alias and
    ''' ItemImage, taken from the first matching pref_communication_types row; top(1) keeps that
    ''' subquery to a single value.
    ''' </summary>
    Public Shared Function gf_GetCommunicationDetailByAddress(ByVal _addressid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim param As OleDbParameter
            Dim ds As DataTable
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "SELECT c.*, c.communication_id as id,c.sort_order ,(select top(1) item_image from pref_communication_types pc where c.communication_type_id = pc.communication_type_id) as ItemImage   FROM communications AS c    where c.address_id=? order by c.sort_order"
                .CommandType = CommandType.Text
            End With
            param = New OleDbParameter
            param.Value = _addressid
            cmd.Parameters.Add(param)
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_AddressCommunicatioDetail")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Sync-flagged contacts modified on or after the bound date, or never modified.
    ''' </summary>
    Public Shared ls_allcontactSQL As String = "select * from contact where clc_flag_sync=1 and (modify_date>=? or modify_date is null ) "
    Public Shared ls_contactAddressSQL As String = "select * from [address] where contact_id=@id"
    ''' <summary>
    ''' Returns events the user has user_sync_event rows for, with the project number, project name,
    ''' Outlook sync id and search flag. An event qualifies if it is absent from lstevent_id, was
    ''' modified on or after the date, or is listed in mustincludelist. Stored times are then
    ''' converted from UTC to the user's zone.
    ''' </summary>
    Public Shared Function gf_GetEvents(ByVal LastModificationDate As Date?, ByVal user_id As Guid, Optional ByVal lstevent_id As String = "", Optional ByVal mustincludelist As String = "") As DataTable
        ' Empty lists become "0" so that each IN clause stays valid.
        If String.IsNullOrEmpty(lstevent_id.Trim()) Then
            lstevent_id = "0"
        End If
        If String.IsNullOrEmpty(mustincludelist.Trim()) Then
            mustincludelist = "0"
        End If
        ' Without a must-include list, the caller's date is replaced by ten years before now.
        ' Example: a call with yesterday's date and no must-include ids still looks back ten years
        ' for modified events.
        If mustincludelist = "0" Then
            LastModificationDate = Date.Now.AddYears(-10)
        End If
        If gf_OpenArchiOfficeConnection = True Then

            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            ' Also covers a Nothing date when a must-include list was given, so the later .Value
            ' never reads an empty Nullable.
            If LastModificationDate Is Nothing Then
                LastModificationDate = Date.Now.AddYears(-10)
            End If
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "SELECT distinct e.*,p.project_number ,p.project_name ,p.project_id,s.sync_id_outlook,s.flag_for_search FROM event e left outer join project p on e.project_id = p.project_id " + _
                    " inner  join user_sync_event s on s.event_id=e.event_id " + _
                    " where s.user_id='" + user_id.ToString + "' and ( (e.event_id not in (" + lstevent_id + ") or  e.modify_date>= ? )  or e.event_id in (" + mustincludelist + "))"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = LastModificationDate.Value
            End With
            adapter = New OleDbDataAdapter(cmd)
            Dim ds As New DataTable("Archi_Events")
            adapter.Fill(ds)
            ' Times are stored in UTC. Each non-null Event_date, start_datetime, end_datetime and
            ' modify_date is shifted into GlobalVariables.UserTimeZone. Example: in a zone at
            ' UTC−5, a stored start of 15:00 becomes 10:00.
            If GlobalVariables.UserTimeZone IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                For index = 0 To ds.Rows.Count - 1
                    If ds.Rows(index).Item("Event_date") IsNot DBNull.Value Then
                        ds.Rows(index).Item("Event_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(index).Item("Event_date"), GlobalVariables.UserTimeZone)
                    End If
                    If ds.Rows(index).Item("start_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("start_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(index).Item("start_datetime"), GlobalVariables.UserTimeZone)
                    End If
                    ' start_time is rebuilt as 12-hour text from the already converted
                    ' start_datetime, so it reflects local time; 10:00 becomes "10:00 AM" in an
                    ' English culture. end_time is rebuilt the same way below.
                    If ds.Rows(index).Item("start_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("start_time") = Format(CDate(ds.Rows(index).Item("start_datetime").ToString), "hh:mm tt")
                    End If
                    If ds.Rows(index).Item("end_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("end_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(index).Item("end_datetime"), GlobalVariables.UserTimeZone)
                    End If
                    If ds.Rows(index).Item("end_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("end_time") = Format(CDate(ds.Rows(index).Item("end_datetime").ToString), "hh:mm tt")
                    End If
                    If ds.Rows(index).Item("modify_date") IsNot DBNull.Value Then
                        ds.Rows(index).Item("modify_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(index).Item("modify_date"), GlobalVariables.UserTimeZone)
                    End If
                Next
            End If
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Reads one event_recurrence row by id. When a user zone is set, it converts start_datetime,
    ''' stop_datetime and occurrence_end_by from UTC to that zone.
    ''' </summary>
    Public Shared Function gf_GetEventRrecurrence(ByVal Rec_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select * from event_recurrence where event_recurrence_id = '" + Rec_id.ToString + "'"
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_event_recurrence")
            adapter.Fill(ds)
            If GlobalVariables.UserTimeZone IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                For index As Integer = 0 To ds.Rows.Count - 1
                    If ds.Rows(index).Item("start_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("start_datetime") = TimeZoneInfo.ConvertTimeFromUtc(CDate(ds.Rows(index).Item("start_datetime")), GlobalVariables.UserTimeZone)
                    End If
                    If ds.Rows(index).Item("stop_datetime") IsNot DBNull.Value Then
                        ds.Rows(index).Item("stop_datetime") = TimeZoneInfo.ConvertTimeFromUtc(CDate(ds.Rows(index).Item("stop_datetime")), GlobalVariables.UserTimeZone)
                    End If
                    If ds.Rows(index).Item("occurrence_end_by") IsNot DBNull.Value Then
                        ds.Rows(index).Item("occurrence_end_by") = TimeZoneInfo.ConvertTimeFromUtc(CDate(ds.Rows(index).Item("occurrence_end_by")), GlobalVariables.UserTimeZone)
                    End If
                Next
            End If
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the modify_date of a recurrence pattern, or Date.MinValue when the value is empty or
    ''' does not parse. The value is turned into text with CStr and parsed back with Date.TryParse.
    ''' </summary>
    Public Shared Function gf_GetRrecurrencePatternLastModifyDate(ByVal Rec_id As Guid) As Date
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim lastmodify As Date
            Dim outgoing As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select modify_date from event_recurrence where event_recurrence_id = '" + Rec_id.ToString + "'"
                .CommandType = CommandType.Text
            End With
            lastmodify = Date.MinValue
            outgoing = cmd.ExecuteScalar
            If Not String.IsNullOrEmpty(outgoing.ToString()) Then
                Date.TryParse(CStr(outgoing), lastmodify)
            End If
            Return lastmodify
        End If
    End Function
    ''' <summary>
    ''' Returns every value of one column, converted to varchar(10) and aliased id, sorted by that
    ''' column. Both names are spliced into the SQL and must be valid identifiers. The result table
    ''' is named Archi_Events whichever table is read.
    ''' </summary>
    Public Shared Function gf_GetAllIDOfTable(ByVal tablename As String, ByVal columnname As String) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select convert(varchar(10)," & columnname & ") as  id from " & tablename & " order by " & columnname
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Events")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns Email rows modified on or after lastsyncdate, or whose id is not in emailislist,
    ''' ordered by email_id. emailislist is comma-separated SQL text, and a blank list becomes "0".
    ''' </summary>
    Public Shared Function gf_GetAllEmails(ByVal lastsyncdate As Date, ByVal emailislist As String) As DataTable
        If String.IsNullOrEmpty(emailislist.Trim()) Then
            emailislist = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "SELECT * FROM Email where modify_date>=? or email_id not in ( " + emailislist + " ) order by email_id"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = lastsyncdate
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Emails")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Addresses of one contact on one tab number; the contact id is bound first, then the tab
    ''' number.
    ''' </summary>
    Public Shared gs_contactbusinessaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND tab_number = ?"
    ''' <summary>
    ''' Addresses of one contact with sync_flag = 1; read by gf_GetContactSyncAddress.
    ''' </summary>
    Public Shared gs_contactSyncaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND sync_flag = 1"
    ''' <summary>
    ''' Addresses joined to their communications and type descriptions for one contact and tab name;
    ''' read by gf_GetAddressWithCommunicationDetailByContact.
    ''' </summary>
    Public Shared gs_contactbusinessAddressWithDetailSQL As String = "SELECT a.*,c.description as Communicationdesc,pc.description FROM ( address a " + _
      "INNER JOIN communications c ON a.address_id = c.address_id ) INNER JOIN pref_communication_types pc ON c.communication_type_id = pc.communication_type_id where contact_id = @id AND tab_name =@tab"

    ''' <summary>
    ''' Communications of one address with their type description, ordered by sort_order. The left
    ''' join keeps communications that have no matching type.
    ''' </summary>
    Public Shared gs_addressCommunicationDetailSQL As String = "SELECT c.*, pc.description as communicationtype,c.communication_id as id,c.sort_order ,c.system_type_id  " & _
                                                     "FROM communications AS c left JOIN pref_communication_types  pc ON c.communication_type_id = pc.communication_type_id " & _
                                                     "where c.address_id=? order by c.sort_order"

    ''' <summary>
    ''' Attendee rows of one event.
    ''' </summary>
    Public Shared gs_eventAttendeeSQL As String = "SELECT * FROM event_attendee where event_id=?"
    ''' <summary>
    ''' Outlook-flagged events modified since the bound date, together with their project and
    ''' user_sync_event rows.
    ''' </summary>
    Public Shared ls_alleventsSQL As String = "SELECT * FROM event e left outer join project p on e.project_id = p.project_id " & _
                                    "  left outer join user_sync_event use on e.event_id=use.event_id where e.clc_flag_outlook=1 and e.modify_date>= ? "
    ''' <summary>
    ''' All emails in id order.
    ''' </summary>
    Public Shared ls_allemailsSQL As String = "SELECT * FROM Email order by email_id"


    ''' <summary>
    ''' Highest existing contact id; gf_GetNewContactID adds 1 to it.
    ''' </summary>
    Public Shared ls_NewcontactIDSQL As String = "select max(contact_id) from contact"
    Public Shared ls_communicationTypeIDSQL As String = "ELECT communication_type_id FROM pref_communication_types where description= ?"
    ''' <summary>
    ''' Insert used by gf_CreaterContact. It has fourteen markers, then literals for
    ''' clc_flag_active, clc_flag_sync, clc_flag_billing and clc_Sync_Method, then two markers for
    ''' create_date and modify_date. Exactly 16 parameters are therefore expected, in that order.
    ''' </summary>
    Public Shared gs_insertnewContactSQL As String = "insert into contact(contact_id,contact_type,contact_name,name_suffix,salutation,first_name,middle_initial,last_name,clc_contact_name_display,company_name,job_title,misc_comments,ol_client_id,clc_primary_communication,clc_flag_active,clc_flag_sync,clc_flag_billing,clc_Sync_Method,create_date,modify_date) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,'media:///checkbox_checked.gif','OutLook',?,?) "
    ''' <summary>
    ''' Updates type, job title, comments, primary communication and modify date, matched by contact
    ''' id.
    ''' </summary>
    Public Shared gs_updateContactSQL As String = "update contact set contact_type=?,job_title=?,misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
    ''' <summary>
    ''' Inserts a communication whose sort_order is computed in SQL as one past the highest
    ''' sort_order of the same address, or 1 when the address has none. The address id marker
    ''' appears twice, once as the column value and once inside that subquery.
    ''' </summary>
    Public Shared gs_insertNewCommunicationSQL As String = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order) values(?,?,?,?,?,?,?,?,(select case when max(sort_order) is null then 1 else max(sort_order)+1 end  from communications where address_id=?))"

    ''' <summary>
    ''' Returns every event of one event type, using ls_alleventsbye_eventtypeSQL with the type id
    ''' as its single Integer parameter.
    ''' </summary>
    Public Shared Function gf_GetAllEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim param As OleDbParameter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = ls_alleventsbye_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            param = New OleDbParameter("@event_typeid", OleDbType.Integer)
            param.Value = _eventtypeid
            cmd.Parameters.Add(param)
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Events")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns events of one type that have no ol_event_id yet, using ls_neweventsbye_eventtypeSQL.
    ''' </summary>
    Public Shared Function gf_GetNewEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim param As OleDbParameter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = ls_neweventsbye_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            param = New OleDbParameter("@event_typeid", OleDbType.Integer)
            param.Value = _eventtypeid
            cmd.Parameters.Add(param)
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Events")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Every event of one type.
    ''' </summary>
    Public Shared ls_alleventsbye_eventtypeSQL As String = "select * from event e where event_type_id=?"
    ''' <summary>
    ''' Events of one type that have no ol_event_id.
    ''' </summary>
    Public Shared ls_neweventsbye_eventtypeSQL As String = "select * from [event] where ol_event_id is null and event_type_id=?"
    ''' <summary>
    ''' Events of one type that already carry an ol_event_id.
    ''' </summary>
    Public Shared ls_outlookeventsbye_eventtypeSQL As String = "select * from [event] where ol_event_id is not null and event_type_id=?"
    ' communication_type
    Public Shared Function gf_GetEventAttendees(ByVal ls_eventid As Integer) As DataTable
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                ' Returns communications with system_type_id 4 and a non-null description for each
                ' contact attending the event. The inner DISTINCT lists each attendee contact only
                ' once.
                .CommandText = "select distinct * from communications where  description is not null and system_type_id=4 and contact_id in (select distinct contact_id from event_attendee where event_id=?)"
                .CommandType = CommandType.Text
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = ls_eventid
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_EventAttendee")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Inserts a contact built from Outlook fields using gs_insertnewContactSQL. lf_GetFieldValue
    ''' caps each text at a fixed maximum: 49 characters for first name, 5 for suffix and middle
    ''' initial, 99 for display name, 2999 for comments. ol_client_id is taken from
    ''' GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreaterContact(ByVal li_contact_id As Guid, ByVal ls_contact_type As String, ByVal ls_name_suffix As String, ByVal ls_salutation As String, ByVal ls_firstname As String, ByVal ls_middle_name As String, ByVal ls_last_name As String, ByVal ls_display As String, ByVal ls_comapanyn_name As String, ByVal ls_job_title As String, ByVal ls_ol_contact_id As String, ByVal ls_comments As String, _
   ByVal ls_clc_primary_communication As String, ByVal lo_createdate As DateTime, ByVal lo_modifydate As DateTime)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = gs_insertnewContactSQL
                .CommandType = CommandType.Text
                ' Setting Transaction to Nothing makes the insert run outside any transaction the
                ' command might carry.
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = li_contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = ls_contact_type
            ' contact_name is built as first, last and middle name separated by spaces, capped at
            ' 99 characters. "Ann", "Lee", "B" gives "Ann Lee B"; an empty middle name leaves "Ann
            ' Lee " with a trailing space.
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_firstname & " " & ls_last_name & " " & ls_middle_name, 99)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_name_suffix, 5)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_firstname, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_middle_name, 5)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_display, 99)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_comapanyn_name, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_job_title, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_comments, 2999)
            ' Positions 13 and 14 are ol_client_id and clc_primary_communication. The order of
            ' these additions must follow gs_insertnewContactSQL exactly.
            cmd.Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_clc_primary_communication, 49)
            cmd.Parameters.Add(New OleDbParameter).Value = lo_createdate
            cmd.Parameters.Add(New OleDbParameter).Value = lo_modifydate
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Inserts a user_sync_contact link with flag_for_search fixed at 1 and ol_client_id from
    ''' GlobalOlClientID. The three ids are bound as Long values.
    ''' </summary>
    Public Shared Sub gf_CreaterUserSyncContact(ByVal user_sync_contact_id As Long, ByVal user_id As Long, ByVal contact_id As Long)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values(?,?,?,1,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = user_sync_contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = user_id
            cmd.Parameters.Add(New OleDbParameter).Value = contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Records the Outlook id of an item for a user. It first updates an existing link row and
    ''' inserts a new one only when the update changed no rows. tablename chooses the id column,
    ''' compared case-sensitively: contact_id, event_id, or email_id for any other name.
    ''' </summary>
    Public Shared Sub gf_CreateorUpdatUserSyncEntry(ByVal user_id As Guid, ByVal column_id As Object, ByVal ol_client_id As Long, ByVal sync_id_outlook As String, ByVal tablename As String, Optional ByVal isevent As Boolean = False)
        Dim column_name As String
        If gf_OpenArchiOfficeConnection = True Then
            column_name = If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id"))
            Dim cmdupdate As OleDbCommand
            cmdupdate = gf_GetCommand()
            With cmdupdate
                ' The update is restricted to GlobalUserID, while the insert below writes the
                ' user_id argument. Both refer to the same user only when callers pass the current
                ' global user.
                .CommandText = "update " + tablename + " set sync_id_outlook=? where " + column_name + " =? and user_id='" + GlobalUserID.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            cmdupdate.Parameters.Add(New OleDbParameter).Value = sync_id_outlook
            ' isevent chooses the key type: event ids are Long, while contact and email ids are
            ' GUIDs. A column_id of the other type makes CType throw.
            If isevent Then
                cmdupdate.Parameters.Add(New OleDbParameter).Value = CType(column_id, Long)
            Else
                cmdupdate.Parameters.Add(New OleDbParameter).Value = CType(column_id, Guid)
            End If

            Dim value As Integer = cmdupdate.ExecuteNonQuery()
            ' A count of zero means no link exists yet, so an insert follows.
            If value <= 0 Then
                Dim cmd As OleDbCommand
                ' The insert reuses the update's command object. Its two update parameters must be
                ' cleared before the four insert parameters are bound.
                cmd = cmdupdate
                With cmd
                    If tablename.ToUpper = "user_sync_contact".ToUpper Then
                        ' The key column is named tablename & "_id", such as user_sync_contact_id,
                        ' and receives a fresh GUID written as literal text. Contact and event
                        ' links also set flag_for_search = 1; email links do not.
                        .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + column_name + ",ol_client_id,sync_id_outlook,flag_for_search) values('" + Guid.NewGuid().ToString + "',?,?,?,?,1)"
                    ElseIf tablename.ToUpper = "user_sync_email".ToUpper Then
                        .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + column_name + ",ol_client_id,sync_id_outlook) values('" + Guid.NewGuid().ToString + "',?,?,?,?)"
                    ElseIf tablename.ToUpper = "user_sync_event".ToUpper Then
                        .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + column_name + ",ol_client_id,sync_id_outlook,flag_for_search) values('" + Guid.NewGuid().ToString + "',?,?,?,?,1)"
                    End If
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New OleDbParameter).Value = user_id
                cmd.Parameters.Add(New OleDbParameter).Value = column_id
                cmd.Parameters.Add(New OleDbParameter).Value = ol_client_id
                cmd.Parameters.Add(New OleDbParameter).Value = sync_id_outlook
                cmd.ExecuteNonQuery()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Returns True when the user has at least one row in tablename with the given Outlook id whose
    ''' parent record still exists. parenttable names both the parent table and its key prefix:
    ''' "contact" joins contact.contact_id to tablename.contact_id. A failed connection, a NULL or
    ''' non-numeric count, or any exception returns False.
    ''' </summary>
    Public Shared Function gf_CheckUserSyncEntry(ByVal user_id As Guid, ByVal sync_id_outlook As String, ByVal tablename As String, parenttable As String) As Boolean
        Dim cmd As OleDbCommand
        Dim result As Object
        Dim column_name As String
        Try
            If gf_OpenArchiOfficeConnection = True Then
                column_name = If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id"))
                cmd = gf_GetCommand()
                With cmd
                    .CommandText = "select count(*) from  " + tablename + " inner join " & parenttable & " on " & parenttable & "." & parenttable & "_id=" & tablename & "." & parenttable & "_id" & " where   sync_id_outlook=? and " + tablename + ".user_id='" + user_id.ToString + "'"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With

                cmd.Parameters.Add(New OleDbParameter).Value = sync_id_outlook
                result = cmd.ExecuteScalar()

                If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                    If IsNumeric(result.ToString) AndAlso Integer.Parse(result.ToString) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Inserts a user_contact row and returns the affected-row count, normally 1. The ol_client_id
    ''' column receives GlobalOlClientID.
    ''' </summary>
    Public Shared Function gf_CreateUserContact(ByVal user_contact_id As Guid, ByVal user_id As Guid, ByVal contact_id As Guid, ByVal ol_client_id As Integer) As Integer
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into user_contact ( user_contact_id,user_id ,contact_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = user_contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = user_id
            cmd.Parameters.Add(New OleDbParameter).Value = contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Updates a contact by id, writing only misc_comments (capped at 2990 characters),
    ''' clc_primary_communication and modify_date.
    ''' </summary>
    Public Shared Sub gf_UpdateContactByID(ByVal ls_contact_type As String, ByVal ls_name_suffix As String, ByVal ls_salutation As String, ByVal ls_firstname As String, ByVal ls_middle_name As String, ByVal ls_last_name As String, ByVal ls_display As String, ByVal ls_comapanyn_name As String, ByVal ls_job_title As String, ByVal ls_contact_id As String, ByVal ls_comments As String, ByVal ld_lastmodificationdate As DateTime, Optional ByVal ls_primarycom As String = "")
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update contact set misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_comments, 2990)
            ' With no limit, lf_GetFieldValue passes text through unchanged, except that null or
            ' empty becomes DBNull.Value.ToString().
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_primarycom)
            cmd.Parameters.Add(New OleDbParameter).Value = ld_lastmodificationdate
            cmd.Parameters.Add(New OleDbParameter).Value = ls_contact_id
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Rewrites the mail fields of one email by id. Caps are 999 characters for To, Cc and Bcc, 99
    ''' for the sender, 199 for the subject and 299 for the status; bodies and path are uncapped.
    ''' The id is bound last to match the trailing marker.
    ''' </summary>
    Public Shared Sub gf_UpdateEmailByID(ByVal li_ID As Guid, ByVal ls_Bcc As String, ByVal ls_CC As String, ByVal ls_From As String, ByVal ls_Subject As String, ByVal ls_textBody As String, ByVal ls_To As String, ByVal ls_htmlbody As String, ByVal ls_status As String, ByVal ld_modify_date As Date, Optional ByVal path As String = "")
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd

                .CommandText = "update email set email_bcc = ?, email_cc = ? , email_from = ? , email_subject = ?,email_text_body = ?,email_to = ?,email_html_body=? ,email_status=? ,modify_date=?, email_path=? where email_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_Bcc, 999)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_CC, 999)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_From, 99)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_Subject, 199)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_textBody)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_To, 999)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_htmlbody)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_status, 299)
            cmd.Parameters.Add(New OleDbParameter).Value = ld_modify_date
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(path)
            cmd.Parameters.Add(New OleDbParameter).Value = li_ID
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Sets a document's description and title. In the same statement it copies the row's existing
    ''' modify_date into create_date and document_date.
    ''' </summary>
    Public Shared Sub gf_UpdateDocumentDescByID(ByVal li_ID As Guid, ByVal ls_title As String, ByVal ls_desc As String)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd

                .CommandText = "update document set description = ?, title = ?,create_date=modify_date,document_date=modify_date  where document_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_desc)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_title)
            cmd.Parameters.Add(New OleDbParameter).Value = li_ID

            cmd.ExecuteNonQuery()
            cmd = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Insert new record in Address table.
    ''' </summary>
    Public Shared Sub gf_CreateContactAddress(ByVal li_address_id As Guid, ByVal li_contact_id As Guid, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_address2 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String, ByVal ls_tabname As String, ByVal li_tabno As Integer, ByVal ls_syncflag As Integer, ByVal ls_mailing_flag As Boolean)
        ' Inserts an address with 18 markers bound in column order. Text caps are 54 for address
        ' lines, 28 for city, 15 for zip and tab name, 5 for middle initial and 48 for the rest.
        ' The mailing flag is stored as 1 or 0, and ol_client_id as GlobalOlClientID.
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into  address (address_id,contact_id,salutation,first_name,middle_initial,last_name,company_name,address1,address2,city,zip,state,country,tab_name,tab_number,sync_flag,mailing_flag,ol_client_id) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = li_address_id
            cmd.Parameters.Add(New OleDbParameter).Value = li_contact_id
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_first_name, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial, 5)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_company_name, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_address1, 54)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_address2, 54)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_city, 28)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_zip, 15)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_state, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_country, 48)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_tabname, 15)
            cmd.Parameters.Add(New OleDbParameter).Value = li_tabno
            cmd.Parameters.Add(New OleDbParameter).Value = ls_syncflag
            cmd.Parameters.Add(New OleDbParameter).Value = If(ls_mailing_flag, 1, 0)
            cmd.Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Updates the name and postal fields of an address identified by an Integer id. Unlike
    ''' gf_UpdateContactAddress, nothing is truncated and address2 is not written.
    ''' </summary>
    Public Shared Sub gf_UpdateAddress(ByVal li_address_id As Integer, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update   address set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,city=?,zip=?,state=?,country=? where address_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_salutation)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_first_name)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_last_name)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_company_name)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_address1)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_city)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_zip)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_state)
            cmd.Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_country)
            cmd.Parameters.Add(New OleDbParameter).Value = li_address_id
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Stores the last sync date for one kind of item. CONTACT, EVENT or EMAIL, in any case,
    ''' selects last_sync_contacts, last_sync_events or last_sync_emails.
    ''' </summary>
    Public Shared Sub gf_UpdateSyncDate(ByVal userid As Guid, ByVal syncType As String, ByVal syncdate As Date)
        Dim cmd As OleDbCommand
        Dim columnname As String
        If gf_OpenArchiOfficeConnection = True Then
            Select Case syncType.ToUpper
                Case "CONTACT"
                    columnname = "last_sync_contacts"
                Case "EVENT"
                    columnname = "last_sync_events"
                Case "EMAIL"
                    columnname = "last_sync_emails"
            End Select
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update user_sync_options set " & columnname & "=? where user_sync_options_id=(select top(1) user_sync_options_id from [user_table] u where u.user_id='" + userid.ToString + "')"
                ' The later assignment replaces the earlier one, so the executed statement updates
                ' user_sync_options rows whose user_id matches. The date is the single bound
                ' parameter.
                .CommandText = "update user_sync_options set " & columnname & "=?  where user_id='" + userid.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = syncdate
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Reads the stored last sync date of one kind for the user and returns the latest value, never
    ''' earlier than five years before now. Example: stored dates of two years ago and one year ago
    ''' return one year ago. No row, or only dates older than five years, returns now minus five
    ''' years.
    ''' </summary>
    Public Shared Function gf_GetSyncDate(ByVal userid As Guid, ByVal syncType As String) As Date
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim columnname As String
            Dim ds As DataTable
            cmd = gf_GetCommand()
            Select Case syncType.ToUpper
                Case "CONTACT"
                    columnname = "last_sync_contacts"
                Case "EVENT"
                    columnname = "last_sync_events"
                Case "EMAIL"
                    columnname = "last_sync_emails"
            End Select
            With cmd
                .CommandText = "select " & columnname & " from  user_sync_options where user_id='" + userid.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable
            adapter.Fill(ds)
            Dim initialdate = Now.AddYears(-5)
            Dim current As Date = Date.MinValue.AddYears(50)
            ' Every row for the user is scanned, so several option rows still produce one answer.
            ' NULL or unparsable values are skipped.
            For Each row In ds.Rows
                If row(columnname) IsNot DBNull.Value Then
                    If Not row(columnname) Is Nothing Then
                        If Date.TryParse(row(columnname), current) Then
                            If Date.Compare(current, initialdate) > 0 Then
                                initialdate = current
                            End If
                        End If
                    End If

                End If
            Next

            Return initialdate
        End If
    End Function
    ''' <summary>
    ''' Updates an address by GUID id, applying the same per-column caps as gf_CreateContactAddress.
    ''' </summary>
    Public Shared Sub gf_UpdateContactAddress(ByVal li_address_id As Guid, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_address2 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim address1 As String
            Dim address2 As String
            Try
                If ls_address1.Contains(vbCr) Then
                    address1 = ls_address1.Substring(0, ls_address1.IndexOf(vbCr))
                    address2 = ls_address1.Substring(ls_address1.IndexOf(vbCr))

                Else
                    address1 = ls_address1
                    address2 = String.Empty
                End If
            Catch ex As Exception
                address1 = ls_address1
            End Try

            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update address  set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,address2=?,city=?,zip=?,state=?,country=? where address_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_first_name, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial, 5)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_company_name, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_address1, 54)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_address2, 54)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_city, 28)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_zip, 15)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_state, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_country, 48)
                .Parameters.Add(New OleDbParameter).Value = li_address_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    Public Shared Function gf_GetContactAddressID(ByVal li_contactID As Long) As Integer
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim outgoing As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select top(1) address_id from address where  tab_number=1 and contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_contactID
            End With
            outgoing = cmd.ExecuteScalar
            If String.IsNullOrEmpty(outgoing.ToString()) Then
                Return outgoing
            Else
                Return -1
            End If
        End If


    End Function
    Public Shared Function gf_GetCommunicationID(ByVal li_contactID As Long, ByVal ls_communicationtype As Integer) As Integer
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim outgoing As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select top(1) communication_id from communications where   and contact_id=? and communication_type_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_contactID
                .Parameters.Add(New OleDbParameter).Value = ls_communicationtype
            End With
            outgoing = cmd.ExecuteScalar
            If String.IsNullOrEmpty(outgoing.ToString()) Then
                Return outgoing
            Else
                Return -1
            End If
        End If


    End Function
    ''' <summary>
    ''' Inserts a communication for an address. It looks up the communication type whose item_image
    ''' equals imageid, computes the next sort order for the address, splits any extension off the
    ''' description, and inserts the row. An empty description inserts nothing.
    ''' </summary>
    Public Shared Sub gf_CreateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String, ByVal li_contactid As Guid, ByVal li_olclinet_id As Integer, ByVal imageid As Integer, ByVal li_address_id As Guid, _
                                             ByVal li_system_type_id As Short, ByVal li_sort_order As Integer)
        If String.IsNullOrEmpty(ls_description) Then
            Exit Sub
        End If
        Dim cmd As OleDbCommand
        If gf_OpenArchiOfficeConnection = True Then
            cmd = gf_GetCommand()
            Dim communicationtypeid As Guid
            Dim outgoingvalue As Object

            With cmd
                ' Only the first matching type is read. If none matches or the value is not a
                ' GUID, communicationtypeid stays Guid.Empty and is written that way.
                .CommandText = "select top(1) communication_type_id from pref_communication_types where item_image=" & CStr(imageid)
                outgoingvalue = .ExecuteScalar()
                If outgoingvalue IsNot Nothing Then
                    Guid.TryParse(outgoingvalue.ToString, communicationtypeid)
                End If
            End With

            Dim sort_order As Integer
            With cmd

                ' Next sort order for this address: existing orders 1, 2 and 3 give 4, and an
                ' address with no communications gives 1.
                .CommandText = "select top(1) case when max(sort_order) is null then 1 else max(sort_order)+1 end  from communications where address_id='" & li_address_id.ToString & "'"
                outgoingvalue = .ExecuteScalar()
                If outgoingvalue IsNot Nothing Then
                    Integer.TryParse(outgoingvalue, sort_order)
                End If
            End With

            '********* Insert communication detail record
            With cmd
                .CommandText = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order) " & _
                    " values(?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_communication_id
                ' Text up to the last "x" becomes the description (49 characters max); the rest,
                ' starting at that "x", becomes the extension (9 max). "555-1234 x22" gives
                ' "555-1234 " and "x22". Without an "x", the extension is empty.
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(If(ls_description.IndexOf("x") > -1, ls_description.Substring(0, ls_description.LastIndexOf("x")), ls_description), 49)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(If(ls_description.IndexOf("x") > -1, ls_description.Substring(ls_description.LastIndexOf("x")), ""), 9)
                .Parameters.Add(New OleDbParameter).Value = li_contactid
                .Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
                .Parameters.Add(New OleDbParameter).Value = communicationtypeid
                .Parameters.Add(New OleDbParameter).Value = li_address_id
                .Parameters.Add(New OleDbParameter).Value = li_system_type_id
                .Parameters.Add(New OleDbParameter).Value = sort_order
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a contact_checkbox row with is_selected fixed at 0 and ol_client_id from
    ''' GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreateContactCheckBox(ByVal ls_contact_check_box_id As Guid, ByVal ls_contaci_id As Guid, ByVal lb_is_visible As Integer, ByVal li_sort_order As Integer, ByVal li_olclient_id As Integer, ByVal ls_vl_values_id As Guid)

        If gf_OpenArchiOfficeConnection = True Then

            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into contact_checkbox(contact_check_box_id,contact_id,is_visible,sort_order,ol_client_id,vl_values_id,is_selected) values(?,?,?,?,?,?,0)"

                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDbParameter).Value = ls_contact_check_box_id
                .Parameters.Add(New OleDbParameter).Value = ls_contaci_id
                .Parameters.Add(New OleDbParameter).Value = lb_is_visible
                .Parameters.Add(New OleDbParameter).Value = li_sort_order
                .Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
                .Parameters.Add(New OleDbParameter).Value = ls_vl_values_id


            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub


    ''' <summary>
    ''' Sets the description of one communication by GUID id, capped at 49 characters.
    ''' </summary>
    Public Shared Sub gf_UpdateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_description, 49)
                .Parameters.Add(New OleDbParameter).Value = li_communication_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Sets the description of every communication of one type on one address and returns the
    ''' number of rows changed. An empty description returns 0 without touching the database.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String, ByVal li_communicatin_type_id As Integer, ByVal li_address_id As Integer) As Integer
        If String.IsNullOrEmpty(ls_description) Then
            Return 0
        End If

        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_type_id=? and address_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDbParameter).Value = li_communicatin_type_id
                .Parameters.Add(New OleDbParameter).Value = li_address_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Sets the description of one communication by Integer id and returns the rows changed. An
    ''' empty description returns 0 without a query.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String, ByVal li_Communication_id As Integer) As Integer
        If String.IsNullOrEmpty(ls_description) Then
            Return 0
        End If
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update  communications set description=? where communication_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDbParameter).Value = li_Communication_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    Public Shared Function gf_GetCommunicationTypeID(ByVal ls_typename As String) As Long
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = ls_communicationTypeIDSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Return CLng(cmd.ExecuteScalar) + 1
        End If
    End Function
    ''' <summary>
    ''' Returns all rows of pref_communication_types.
    ''' </summary>
    Public Shared Function gf_GetCommunicationType() As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select * from pref_communication_types"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_CommunicationTypes")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Deletes every event of one recurrence series; the argument is matched against
    ''' event_Recurrence_id, and an empty value becomes "0". gf_DeleteEventAttendees and
    ''' gf_DeletuserSyncRecord find their rows through these events, so they must run before this
    ''' call.
    ''' </summary>
    Public Shared Function gf_DeleteEvents(ByVal eventid As String) As Integer
        If String.IsNullOrEmpty(eventid) Then
            eventid = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "delete from event where event_Recurrence_id  =?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = eventid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Deletes the attendees of every event in a recurrence series. Call it before gf_DeleteEvents,
    ''' which removes the event rows its subquery reads.
    ''' </summary>
    Public Shared Function gf_DeleteEventAttendees(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then
            event_Recurrence_id = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "delete from  event_attendee where event_id  in (select event_id from event where  event_Recurrence_id= ?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = event_Recurrence_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Deletes the email's own document when that document is flagged is_attachment = 1. The email
    ''' row must still exist for the subquery to find it.
    ''' </summary>
    Public Shared Function gf_DeleteDocument(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then
            emailid = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "delete from   document where is_attachment=1 and document_id in (select  document_id from email where email_id=? )"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = emailid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Deletes every email_attachment row of one email.
    ''' </summary>
    Public Shared Function gf_DeleteEmailAttachment(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then
            emailid = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "delete from   email_attachment where  email_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = emailid
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Deletes user_sync_event rows for the events of a recurrence series. Like attendee deletion,
    ''' it depends on the event rows, so call it before gf_DeleteEvents.
    ''' </summary>
    Public Shared Function gf_DeletuserSyncRecord(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then
            event_Recurrence_id = "0"
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "delete from   user_sync_event where event_id in (select event_id from event where  event_Recurrence_id=? )"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = event_Recurrence_id
            End With
            Return cmd.ExecuteNonQuery
        End If
    End Function
    ''' <summary>
    ''' Returns one more than the highest contact id; a highest id of 41 gives 42. This method does
    ''' not open the connection itself and runs inside the caller's transaction _trn.
    ''' </summary>
    Public Shared Function gf_GetNewContactID(ByRef _con As OleDbConnection, ByRef _trn As OleDbTransaction) As Long
        Dim cmdcon As OleDbCommand
        cmdcon = gf_GetCommand()
        With cmdcon
            .CommandText = ls_NewcontactIDSQL
            .CommandType = CommandType.Text
            .Transaction = _trn
        End With
        Return CLng(cmdcon.ExecuteScalar) + 1
    End Function
    ''' <summary>
    ''' Returns max(column)+1 for a table; a highest id of 9 gives 10. An empty table gives 1,
    ''' because max returns NULL and its text form is empty. Both names are spliced into the SQL.
    ''' </summary>
    Public Shared Function gf_GetNewTableID(ByVal lt_tablename As String, ByVal ls_column As String) As Integer
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmdcon As OleDbCommand
            Dim result As String
            cmdcon = gf_GetCommand()
            With cmdcon
                .CommandText = "select max( " & ls_column & " )from " & lt_tablename
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            result = cmdcon.ExecuteScalar.ToString

            If Not String.IsNullOrEmpty(result) Then
                Return CInt(result) + 1
            Else
                Return 1
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns True when at least one row of the table holds the GUID in the column. Both names are
    ''' spliced into the SQL text.
    ''' </summary>
    Public Shared Function gf_RecordExists(ByVal lt_tablename As String, ByVal ls_column As String, ByVal li_id As Guid) As Boolean
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select count(*) from " & lt_tablename & " where " & ls_column & "=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_id
            End With
            Return CInt(cmd.ExecuteScalar()) > 0
        End If
    End Function
    ''' <summary>
    ''' Looks for a contact whose address matches first name, last name, company, first address line
    ''' and zip, ignoring case and surrounding spaces on the stored values. Returns at most one row
    ''' (top(1)) with the contact, address and any user_sync_contact columns.
    ''' </summary>
    Public Shared Function gf_GetContactDetail(ByVal firstname As String, ByVal lastname As String, ByVal companyname As String, ByVal address As String, ByVal zip As String) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select top(1) * from contact c inner join address a on c.contact_id=a.contact_id" & _
                                " left outer join user_sync_contact us on c.contact_id=us.contact_id where " & _
                                " upper( rtrim( ltrim(a.first_name)))=upper(?) " & _
                                " and upper( rtrim( ltrim(a.last_name))   )=upper(?) " & _
                                " and upper( rtrim( ltrim(a.company_name))  )=upper(?) " & _
                                " and upper( rtrim( ltrim(a.address1)  ))=upper(?) " & _
                                " and upper( rtrim( ltrim(a.zip) ))=upper(?) "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(firstname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(lastname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(companyname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(address)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(zip)
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Contact")
            adapter.Fill(ds)

            Return ds
        End If
    End Function
    ''' <summary>
    ''' Counts how many of the contact's emails carry the given Outlook id in user_sync_email. A
    ''' non-numeric result, a failed connection or any exception gives 0.
    ''' </summary>
    Public Shared Function gf_IsEmailExists(ByVal contact_id As Guid, ByVal lsoutlookid As String) As Integer
        Try
            Dim cmd As OleDbCommand
            Dim result As Object
            If gf_OpenArchiOfficeConnection = True Then
                cmd = gf_GetCommand()
                With cmd
                    .CommandText = "select count(sync_id_outlook) from document_contact dc inner join email e on dc.document_id=e.document_id " + _
                    "  inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id" + _
                    " where c.contact_id='" + contact_id.ToString + "' and sync_id_outlook =?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter).Value = lsoutlookid
                End With

                result = cmd.ExecuteScalar

                If result IsNot Nothing AndAlso IsNumeric(result) Then
                    Return result
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Finds one existing event matching an Outlook item. For tasks, only name, project name and
    ''' project number are compared, trimmed and case-insensitive. For other items, start, end and
    ''' event date must also match exactly. The parameters below follow the marker order of
    ''' whichever query was chosen.
    ''' </summary>
    Public Shared Function gf_GetEventDetail(ByVal projectNumber As String, ByVal projectname As String, ByVal eventname As String, ByVal desc As String, ByVal Start As Date, ByVal eventdate As Date, ByVal Enddate As Date, Optional ByVal isToDO As Boolean = False) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                If isToDO Then
                    .CommandText = "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id " + _
                           " where upper(rtrim( ltrim(name) ))=upper(?) and   upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                Else
                    .CommandText = "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id " + _
                                " where upper(rtrim( ltrim(name) ))=upper(?)  and  start_datetime=? and end_datetime=? and event_date =? and upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                End If

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(eventname)
                If Not isToDO Then
                    .Parameters.Add(New OleDbParameter).Value = Start
                    .Parameters.Add(New OleDbParameter).Value = Enddate
                    ' event_date is compared with the date part of eventdate, that is, midnight of
                    ' that day.
                    .Parameters.Add(New OleDbParameter).Value = eventdate.Date
                End If
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectNumber)

            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Emails")
            adapter.Fill(ds)
            ' Only the first row is converted to local time; since top(1) returns at most one row,
            ' that covers the whole result.
            If GlobalVariables.UserTimeZone IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                If ds.Rows(0).Item("event_date") IsNot DBNull.Value Then
                    ds.Rows(0).Item("event_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("event_date"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("start_datetime") IsNot DBNull.Value Then
                    ds.Rows(0).Item("start_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("start_datetime"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("end_datetime") IsNot DBNull.Value Then
                    ds.Rows(0).Item("end_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("end_datetime"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("modify_date") IsNot DBNull.Value Then
                    ds.Rows(0).Item("modify_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("modify_date"), GlobalVariables.UserTimeZone)
                End If
            End If
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Counts the events in a recurrence series. An empty scalar text gives 0.
    ''' </summary>
    Public Shared Function gf_GetReccuringCount(ByVal recid As String) As Integer
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim result As String
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select count(*) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = recid
            End With

            result = cmd.ExecuteScalar.ToString

            If Not String.IsNullOrEmpty(result) Then
                Return Convert.ToInt32(result)
            Else
                Return 0
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns eo_version from the first ol_client row. An empty value returns String.Empty, and
    ''' any exception returns "0".
    ''' </summary>
    Public Shared Function gf_GetEOVersion() As String
        Try
            If gf_OpenArchiOfficeConnection() = True Then
                Dim cmd As OleDbCommand
                Dim result As String
                cmd = gf_GetCommand()
                With cmd
                    .CommandText = "select eo_version  from ol_client"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With

                result = cmd.ExecuteScalar.ToString

                If Not String.IsNullOrEmpty(result) Then
                    Return result
                Else
                    Return String.Empty
                End If
            End If
        Catch ex As Exception
            Return "0"
        End Try

    End Function
    ''' <summary>
    ''' Returns the latest event_date of a recurrence series, or Date.MinValue when the series has
    ''' no events (max returns NULL, whose text form is empty).
    ''' </summary>
    Public Shared Function gf_GetReccuringMaxDate(ByVal recid As String) As Date
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand, result As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select max(event_date) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = recid
            End With

            result = cmd.ExecuteScalar

            If Not String.IsNullOrEmpty(result.ToString()) Then
                Return Convert.ToDateTime(result)
            Else
                Return Date.MinValue
            End If
        End If

    End Function
    Public Shared Function gf_GetContactsIDByOnEmailID(ByVal ls_emailid As String) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            ' The list parameters are added before the SQL text is set. The timing does not
            ' matter, because these are the command's only parameters and they are added in list
            ' order.
            Dim placeholders As String = lf_AddListParameters(cmd, ls_emailid)
            With cmd
                .CommandText = "select distinct convert(varchar(10),c.contact_id) as id, c.* from contact c inner join address a on c.contact_id=a.contact_id " & _
                     " inner join communications cm  on cm.address_id=a.address_id where cm.description in (" & placeholders & ")"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the user_sync_options rows stored under the user's id.
    ''' </summary>
    Public Shared Function gf_GetUserSyncOption(ByVal user_Id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select * from user_sync_options where user_id='" + user_Id.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the ids, as text up to 50 characters, of contacts whose company name matches
    ''' regardless of case.
    ''' </summary>
    Public Shared Function gf_GetCompanyContactsIDList(ByVal companyName As String) As DataTable

        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select distinct convert(varchar(50), c.contact_id) as id from contact c where  upper( company_name)=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = companyName.ToUpper
            End With
            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If

    End Function
    ''' <summary>
    ''' Returns the Outlook ids of synced emails for one base folder, matched case-insensitively.
    ''' Project emails are matched by project id and contact emails by contact id. The id argument
    ''' is bound to the query's single marker.
    ''' </summary>
    Public Shared Function gf_GetEamilSyncOutlookIDs(ByVal BaseFolder As String, ByVal id As String) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            Select Case BaseFolder.ToUpper

                Case "Project eMails".ToUpper
                    cmd.CommandText = "select sync_id_outlook from document_project dp inner join email e on dp.document_id=e.document_id " +
                        "inner join user_sync_email se on se.email_id=e.email_id where project_id=?"
                Case "Contact eMails".ToUpper

                    cmd.CommandText = "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id " + _
                     "  inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id" + _
                      " where c.contact_id=?"
                Case "Company eMails".ToUpper

                    cmd.CommandText = "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id " + _
                    "  inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.company_name=?"
            End Select

            With cmd

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = id
            End With
            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Inserts an event created in Outlook. It looks up the project id by number and the event type
    ''' name, picks one of four insert statements (task or not, recurring or not), and binds values
    ''' in marker order. event_id is supplied by the caller, so the insert is wrapped in SET
    ''' IDENTITY_INSERT ON/OFF to let SQL Server accept an explicit value for that identity column.
    ''' </summary>
    Public Shared Sub gf_CreateNewEvent(ByVal clc_project_number As String, ByVal clc_project_name As String, ByVal li_event_id As Long, ByVal ls_name As String, ByVal ls_desc As String, ByVal li_event_type As Guid, ByVal ld_eventdate As Date, ByVal ld_startdate As Date, ByVal ld_enddate As Date, ByVal ld_create_date As Date, ByVal li_createdbyid As Guid, Optional ByVal ls_assigned_user As String = "", Optional ByVal ls_event_status As Boolean = False, Optional ByVal lb_alldayevent As Boolean = False, Optional ByVal istask As Boolean = False, Optional ByVal isDefaultuse As Boolean = False, Optional ByVal isreccurringevent As Boolean = False, Optional ByVal recid As String = "", Optional ByVal li_duration As Integer = 0)
        Dim cmd As OleDbCommand
        Dim eventtypename As String
        If gf_OpenArchiOfficeConnection = True Then
            cmd = gf_GetCommand()
            Dim projectid As Guid = Guid.Empty
            Dim obj As Object
            Dim outgoing As Object
            Dim duration As Single
            If Not String.IsNullOrEmpty(clc_project_number) Then
                With cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    .Parameters.Add(New OleDbParameter).Value = clc_project_number
                    obj = .ExecuteScalar()
                    ' Parameters are cleared so the project number is not carried into the
                    ' event-type lookup and the insert.
                    .Parameters.Clear()
                    If obj IsNot Nothing Then
                        Guid.TryParse(obj.ToString(), projectid)
                    End If
                End With
            End If
            With cmd
                ' The event type name is looked up by GUID and later stored in the event_type
                ' column, capped at 28 characters.
                .CommandText = "SELECT top(1) name FROM event_type where event_type_id='" + li_event_type.ToString + "'"
                outgoing = .ExecuteScalar()
                If outgoing IsNot Nothing Then
                    eventtypename = outgoing.ToString()
                End If
            End With
            With cmd
                ' Tasks store clc_eventstatus but no duration. The non-task statements start with
                ' the duration column, which is why its parameter is bound first in that branch.
                If istask Then
                    If isreccurringevent Then
                        .CommandText = "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText = "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If
                Else
                    duration = 0
                    If isreccurringevent Then
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If
                    ' Duration is in hours. All-day events get 24, a zero duration stays 0, and
                    ' otherwise minutes are divided by 60, so 90 minutes gives 1.5 and 45 gives
                    ' 0.75.
                    If lb_alldayevent Then
                        duration = 24
                    ElseIf li_duration = 0 Then
                        duration = 0
                    Else
                        duration = CSng(li_duration / 60.0)
                    End If
                    .Parameters.Add(New OleDbParameter).Value = duration
                End If
                .CommandType = CommandType.Text
                ' The wrapping adds no markers, so the parameter list is unaffected.
                .CommandText = " SET IDENTITY_INSERT event ON " & Environment.NewLine & .CommandText & Environment.NewLine & " SET IDENTITY_INSERT event OFF "
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_event_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_desc, 900)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_name, 95)
                .Parameters.Add(New OleDbParameter).Value = li_event_type
                ' Each date goes through lf_GetDate, which converts local time to UTC and replaces
                ' a 1/1/4501 value. The end date text is passed as the task due date.
                .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_startdate, CStr(ld_enddate), istask).TimeOfDay
                .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_enddate, CStr(ld_enddate), istask).TimeOfDay
                .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_startdate, CStr(ld_enddate), istask)
                ' For all-day events, end_datetime repeats the start.
                If lb_alldayevent Then
                    .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_startdate, CStr(ld_enddate), istask)
                Else
                    .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_enddate, CStr(ld_enddate), istask)
                End If
                ' create_date and event_date both receive the converted start date.
                .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_startdate, CStr(ld_enddate), istask)
                .Parameters.Add(New OleDbParameter).Value = lf_GetDate(ld_startdate, CStr(ld_enddate), istask)
                .Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
                ' Assigned-contact text: empty gives "<None>"; two or more comma-separated names,
                ' such as "Ann,Bob", give "<Multiple>"; isDefaultuse gives "<None>"; otherwise the
                ' name itself is stored.
                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDbParameter).Value = "<None>"
                Else
                    If ls_assigned_user.Split(","c).Length > 1 Then
                        .Parameters.Add(New OleDbParameter).Value = "<Multiple>"
                    ElseIf isDefaultuse Then
                        .Parameters.Add(New OleDbParameter).Value = "<None>"
                    Else
                        .Parameters.Add(New OleDbParameter).Value = ls_assigned_user
                    End If
                End If
                .Parameters.Add(New OleDbParameter).Value = li_createdbyid
                ' Only tasks have the clc_eventstatus marker. The same flag also sets
                ' flag_progress_done to 1 or 0.
                If istask Then
                    .Parameters.Add(New OleDbParameter).Value = If(ls_event_status, "Done", "Pending")
                End If
                .Parameters.Add(New OleDbParameter).Value = If(ls_event_status, 1, 0)
                .Parameters.Add(New OleDbParameter).Value = If(lb_alldayevent, 1, 0)
                If isreccurringevent Then
                    ' Guid.Parse throws if recid is not a GUID string.
                    .Parameters.Add(New OleDbParameter).Value = Guid.Parse(recid)
                End If
                .Parameters.Add(New OleDbParameter).Value = Date.Now
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(clc_project_number, 48)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(clc_project_name, 48)
                ' clc_project_name_full is "number:name" capped at 148 characters, or NULL when
                ' there is no project number. project_id is bound as GUID text, which is
                ' Guid.Empty when no project was found.
                If String.IsNullOrEmpty(clc_project_number) Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(clc_project_number + ":" + clc_project_name, 148)
                End If
                .Parameters.Add(New OleDbParameter).Value = projectid.ToString
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(eventtypename, 28)
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Inserts a recurrence pattern row, binding 14 markers in column order. days_of_week passes
    ''' through lf_ConvertToString.
    ''' </summary>
    Public Shared Sub gf_CreateReccurrenceEntry(ByVal modify_date As Date, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patrntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As Date, ByVal stop_datetime As Date, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As Date, ByVal qualifier As Integer, Optional ByVal daysofmonth As Integer = 32, Optional ByVal monthofyear As Integer = 13)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into event_recurrence(event_recurrence_id,pattern,pattern_type,frequency,days_of_week,start_datetime,stop_datetime,range_type,number_of_occurrences,occurrence_end_by,qualifier,dayofmonth,monthofyear,modify_date)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = event_recurrence_id
                .Parameters.Add(New OleDbParameter).Value = pattern
                .Parameters.Add(New OleDbParameter).Value = patrntype
                .Parameters.Add(New OleDbParameter).Value = frequency
                .Parameters.Add(New OleDbParameter).Value = lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDbParameter).Value = range_type
                .Parameters.Add(New OleDbParameter).Value = number_of_occurrences
                .Parameters.Add(New OleDbParameter).Value = occurrence_end_by
                .Parameters.Add(New OleDbParameter).Value = qualifier
                ' A dayofmonth outside 0–30 is stored as NULL, so the default 32 stores no day of
                ' month.
                If daysofmonth > 30 OrElse daysofmonth < 0 Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = daysofmonth
                End If
                ' A monthofyear outside 0–12 is stored as NULL, which covers the default 13.
                ' Otherwise it is stored minus one, so 1 becomes 0 and 12 becomes 11.
                If monthofyear > 12 OrElse monthofyear < 0 Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = monthofyear - 1
                End If
                .Parameters.Add(New OleDbParameter).Value = modify_date
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Updates every field of a recurrence pattern by id, with the same conversions as
    ''' gf_CreateReccurrenceEntry. The id marker comes last, so it is bound last.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMaster(ByVal modify_date As Date, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patrntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As Date, ByVal stop_datetime As Date, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As Date, ByVal qualifier As Integer, Optional ByVal daysofmonth As Integer = 32, Optional ByVal monthofyear As Integer = 13) As Object
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update event_recurrence set pattern=?,pattern_type=?,frequency=?,days_of_week=?,start_datetime=?,stop_datetime=?,range_type=?,number_of_occurrences=?,occurrence_end_by=?,qualifier=?,dayofmonth=?,monthofyear=?,modify_date=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = pattern
                .Parameters.Add(New OleDbParameter).Value = patrntype
                .Parameters.Add(New OleDbParameter).Value = frequency
                .Parameters.Add(New OleDbParameter).Value = lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDbParameter).Value = range_type
                .Parameters.Add(New OleDbParameter).Value = number_of_occurrences
                .Parameters.Add(New OleDbParameter).Value = occurrence_end_by
                .Parameters.Add(New OleDbParameter).Value = qualifier
                If daysofmonth > 30 OrElse daysofmonth < 0 Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = daysofmonth
                End If
                If monthofyear > 12 OrElse monthofyear < 0 Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = monthofyear - 1
                End If
                .Parameters.Add(New OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDbParameter).Value = event_recurrence_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Function
    ''' <summary>
    ''' Updates only start_datetime and stop_datetime of a recurrence pattern; modify_date keeps its
    ''' stored value.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMasterStartStopDate(ByVal event_recurrence_id As Guid, ByVal start_datetime As Date, ByVal stop_datetime As Date) As Object
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "update event_recurrence set start_datetime=?,stop_datetime=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDbParameter).Value = event_recurrence_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Function
    ''' <summary>
    ''' Inserts a user_sync_event link with ol_client_id from GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreateUserSyncEventEntry(ByVal user_sync_event_id As Guid, ByVal user_id As Guid, ByVal event_id As Long, ByVal flag_for_search As Long)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into user_sync_event (user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id)values(?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = user_sync_event_id
                .Parameters.Add(New OleDbParameter).Value = user_id
                .Parameters.Add(New OleDbParameter).Value = event_id
                .Parameters.Add(New OleDbParameter).Value = flag_for_search
                .Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Prepares an Outlook date for storage. A value equal to 1/1/4501 is replaced. For a task
    ''' whose due-date text parses to a different date, that due date is returned without zone
    ''' conversion; otherwise the current time is used. The result is then converted from the user's
    ''' zone to UTC, unless no zone is set or the value equals Date.MinValue.
    ''' </summary>
    Private Shared Function lf_GetDate(ByVal lo_OutlookDate As Date, Optional ByVal duedatestr As String = "", Optional ByVal istask As Boolean = False) As Date
        If Date.Compare(CDate(lo_OutlookDate.ToString), Date.Parse("#1/1/4501#")) = 0 Then
            Dim duedate As Date
            If istask AndAlso Date.TryParse(duedatestr, duedate) AndAlso Date.Compare(CDate(duedate.ToShortDateString), Date.Parse("#1/1/4501#")) <> 0 Then
                Return duedate
            End If
            lo_OutlookDate = Date.Now
        End If
        If GlobalVariables.UserTimeZone IsNot Nothing AndAlso Date.Compare(lo_OutlookDate, Date.MinValue) <> 0 Then
            lo_OutlookDate = TimeZoneInfo.ConvertTimeToUtc(lo_OutlookDate, GlobalVariables.UserTimeZone)
        End If
        Return lo_OutlookDate
    End Function
    ''' <summary>
    ''' Updates an event from Outlook. It looks up the project id, picks a task or non-task
    ''' statement, converts the dates to UTC and binds them. It then replaces the [DURATION] token
    ''' in the non-task text with literal SQL. Project fields are cleared when no project number is
    ''' given.
    ''' </summary>
    Public Shared Sub gf_UpdateEvent(ByVal li_event_id As Long, ByVal ls_name As String, ByVal ls_desc As String, ByVal ld_eventdate As Date, ByVal ld_startdate As Date, ByVal ld_enddate As Date, ByVal ld_create_date As Date, _
                                     ByVal ls_event_status As String, ByVal modify_date As Date, ByVal li_alldayevent As Boolean, ByVal li_duration As Integer, Optional ByVal ls_assigned_user As String = "", Optional ByVal istask As Boolean = False, Optional projectNumber As String = "", Optional projectName As String = "")
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim projectid As Guid = Guid.Empty
            cmd = gf_GetCommand()
            If Not String.IsNullOrEmpty(projectNumber) Then
                With cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    .Parameters.Add(New OleDbParameter).Value = projectNumber.Trim
                    Dim obj As Object
                    obj = .ExecuteScalar()
                    ' Cleared so the project number is not sent with the update.
                    .Parameters.Clear()
                    If obj IsNot Nothing Then
                        Guid.TryParse(obj.ToString(), projectid)
                    End If
                End With
            End If

            With cmd
                If istask = True Then
                    ' For tasks, each datetime column keeps its stored value when that value,
                    ' truncated to midnight, equals the first bound value; otherwise it takes the
                    ' second. Example: a stored 9:30 with midnight of the same day bound is kept;
                    ' midnight of another day replaces it.
                    .CommandText = "update  event set description=?,name=?, start_datetime=case when DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) =? then start_datetime else ? end, end_datetime=case when " & _
                               " DATEADD(D, 0, DATEDIFF(D, 0, end_datetime)) =? then end_datetime else ? end, event_date=?,clc_assigned_user=?,clc_eventstatus=?,flag_progress_done=?,flag_all_day_event=?,clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?,modify_date=? where event_id=?"
                Else
                    ' [DURATION] is a text token, not a marker. It is replaced below with
                    ' "duration=<hours>,", so the statement still has 16 "?" markers.
                    .CommandText = "update  event set description=?,name=?,start_time=?,end_time=?,start_datetime=?,end_datetime=?,event_date=?,clc_assigned_user=?,flag_progress_done=?,flag_all_day_event=? , [DURATION] clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?, modify_date=? where event_id=?"
                End If
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_desc, 999)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_name, 99)

                ' All-day events end at their start.
                If li_alldayevent AndAlso Date.Compare(ld_enddate, ld_startdate) <> 0 Then
                    ld_enddate = ld_startdate
                End If

                ' Converts local time to UTC, skipping values equal to the default Date.
                If GlobalVariables.UserTimeZone IsNot Nothing Then
                    If Date.Compare(ld_startdate, Nothing) <> 0 Then
                        ld_startdate = TimeZoneInfo.ConvertTimeToUtc(ld_startdate, GlobalVariables.UserTimeZone)
                    End If

                    If Date.Compare(ld_enddate, Nothing) <> 0 Then
                        ld_enddate = TimeZoneInfo.ConvertTimeToUtc(ld_enddate, GlobalVariables.UserTimeZone)
                    End If
                    If Date.Compare(ld_eventdate, Nothing) <> 0 Then
                        ld_eventdate = TimeZoneInfo.ConvertTimeToUtc(ld_eventdate, GlobalVariables.UserTimeZone)
                    End If
                End If

                If Not istask Then
                    .Parameters.Add(New OleDbParameter).Value = ld_startdate.TimeOfDay.ToString("t")
                    .Parameters.Add(New OleDbParameter).Value = ld_enddate.TimeOfDay.ToString("t")
                    .Parameters.Add(New OleDbParameter).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter).Value = ld_enddate
                Else
                    ' Tasks are never flagged all-day.
                    li_alldayevent = False
                    ' Each task date is bound twice: once for the comparison and once as the
                    ' replacement value in its CASE expression.
                    .Parameters.Add(New OleDbParameter).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter).Value = ld_startdate
                    .Parameters.Add(New OleDbParameter).Value = ld_enddate
                    .Parameters.Add(New OleDbParameter).Value = ld_enddate
                End If
                ' event_date receives the converted start.
                .Parameters.Add(New OleDbParameter).Value = ld_startdate

                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDbParameter).Value = "<None>"
                Else
                    .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_assigned_user)
                End If
                If istask Then
                    .Parameters.Add(New OleDbParameter).Value = If(CBool(ls_event_status), "Done", "pending")
                End If
                .Parameters.Add(New OleDbParameter).Value = If(CBool(ls_event_status), 1, 0)
                .Parameters.Add(New OleDbParameter).Value = If(li_alldayevent, 1, 0)
                ' Hours are written as text: all-day gives 24, zero stays 0, and otherwise minutes
                ' are divided by 60, so 90 minutes writes "duration=1.5,". Task statements contain
                ' no token, so Replace leaves them unchanged.
                If li_alldayevent Then
                    .CommandText = .CommandText.Replace("[DURATION]", "duration=24,")
                Else
                    If li_duration = 0 Then
                        .CommandText = .CommandText.Replace("[DURATION]", "duration=0,")
                    Else

                        .CommandText = .CommandText.Replace("[DURATION]", "duration=" & ((li_duration / 60.0).ToString & ","))
                    End If
                End If
                ' Without a project number, the four project columns are set to NULL. With one,
                ' project_id is NULL only if the lookup found nothing.
                If String.IsNullOrEmpty(projectNumber) Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectNumber)
                    .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectName)
                    If projectid <> Guid.Empty Then
                        .Parameters.Add(New OleDbParameter).Value = projectid
                    Else
                        .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                    End If
                    .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectNumber + ":" + projectName)

                End If
                .Parameters.Add(New OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDbParameter).Value = li_event_id
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns how many attendee rows link the event to the contact owning the first communication
    ''' whose description equals address. A result of 0 means the contact is not yet an attendee.
    ''' </summary>
    Public Shared Function gf_UpdateEventAttendee(ByVal li_event_id As Long, ByVal address As String) As Integer
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select count(contact_id) from  event_attendee where event_id=? and contact_id=(select  top(1)contact_id from communications where description=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_event_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(address)
            End With
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End If
    End Function
    ''' <summary>
    ''' Adds a contact as an attendee of an event unless it already is one. It returns without doing
    ''' anything when ls_clc_user or li_contact_id is empty; the default ls_clc_user is the text
    ''' "Null", which passes. Every exception is swallowed.
    ''' </summary>
    Public Shared Sub gf_CreaterNewEventAttendee(ByVal li_event_attendee_id As Guid, ByVal li_event_id As Long, Optional ByVal li_user_id As String = "", Optional ByVal li_contact_id As String = "", Optional ByVal ls_clc_user As String = "Null", Optional ByVal isUser As Boolean = False)
        Dim cmd As OleDbCommand
        Dim username As String
        Try
            If String.IsNullOrEmpty(ls_clc_user) Then
                Exit Sub
            End If
            If String.IsNullOrEmpty(li_contact_id) Then
                Exit Sub
            End If
            If gf_OpenArchiOfficeConnection = True Then

                cmd = gf_GetCommand()
                With cmd
                    ' The event id is a Long, so it is concatenated as digits; the contact id is
                    ' bound as a parameter.
                    .CommandText = "select count(*) from  event_attendee  where event_id=" & li_event_id.ToString & " And contact_id=?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter).Value = li_contact_id
                End With

                If cmd.ExecuteScalar().ToString = "0" Then
                    Dim outgoing As Object
                    With cmd
                        .Parameters.Clear()
                        ' The contact's display name is stored as clc_user_name, or NULL when the
                        ' contact has none.
                        .CommandText = "select top(1)clc_contact_name_display from contact  where contact_id=?"
                        .Parameters.Add(New OleDbParameter).Value = li_contact_id
                        outgoing = .ExecuteScalar()
                        If outgoing IsNot Nothing Then
                            username = outgoing.ToString()
                        End If
                    End With
                    With cmd
                        .Parameters.Clear()
                        .CommandText = "insert into event_attendee(event_attendee_id,event_id,contact_id,clc_user_name,ol_client_id,user_id) " & _
                                       "values(?,?,?,?,?,?)"
                        .Transaction = Nothing
                        .CommandType = CommandType.Text
                        .Parameters.Add(New OleDbParameter).Value = li_event_attendee_id
                        .Parameters.Add(New OleDbParameter).Value = li_event_id
                        .Parameters.Add(New OleDbParameter).Value = li_contact_id
                        If String.IsNullOrEmpty(username) Then
                            .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                        Else
                            .Parameters.Add(New OleDbParameter).Value = username
                        End If
                        .Parameters.Add(New OleDbParameter).Value = GlobalOlClientID
                        ' user_id is written only for attendees that are users; contacts get NULL.
                        If isUser Then
                            .Parameters.Add(New OleDbParameter).Value = li_user_id
                        Else
                            .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                        End If
                    End With
                    cmd.ExecuteNonQuery()
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Inserts an email_attachment row with 12 values in column order. Text fields pass through
    ''' lf_GetFieldValue without a cap.
    ''' </summary>
    Public Shared Sub gf_CreateEmailAttachment(ByVal email_attachment_id As Guid, ByVal email_id As Guid, ByVal filepath As String, ByVal created_date As Date, ByVal created_by_id As Guid, ByVal modified_by_id As Guid, ByVal modify_date As Date, ByVal ol_client_id As Integer, ByVal document_id As Guid, ByVal filename_original As String, ByVal filename_encoded As String, ByVal filename_used As String)
        If gf_OpenArchiOfficeConnection = True Then

            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "insert into email_attachment(email_attachment_id,email_id,filepath,create_date,created_by_id,modified_by_id,modify_date,ol_client_id,document_id,filename_original,filename_encoded,filename_used)values(?,?,?,?,?,?,?,?,?,?,?,?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = email_attachment_id
                .Parameters.Add(New OleDbParameter).Value = email_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filepath)
                .Parameters.Add(New OleDbParameter).Value = created_date
                .Parameters.Add(New OleDbParameter).Value = created_by_id
                .Parameters.Add(New OleDbParameter).Value = modified_by_id
                .Parameters.Add(New OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDbParameter).Value = ol_client_id
                .Parameters.Add(New OleDbParameter).Value = document_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filename_original)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filename_encoded)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filename_used)
            End With
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns the id of the contact whose contact_name equals the text exactly. Empty input or no
    ''' matching row gives Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByName(ByVal ls_clc_user As String) As Guid
        If String.IsNullOrEmpty(ls_clc_user) Then
            Return Guid.Empty
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim result As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select contact_id from contact where contact_name=?"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = ls_clc_user
            End With

            result = cmd.ExecuteScalar
            If result Is Nothing Then
                Return Guid.Empty
            Else
                Return CType(result, Guid)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the owner of the first communication whose description equals the address. Empty
    ''' input, a failed connection, no row, NULL, a non-GUID value or any exception all give
    ''' Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByEmail(ByVal emailaddress As String) As Guid
        If String.IsNullOrEmpty(emailaddress) Then
            Return Guid.Empty
        End If
        Try
            If gf_OpenArchiOfficeConnection() = False Then
                Return Guid.Empty
            End If
            Dim result As Object
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select  top(1) contact_id from communications where description=?"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = emailaddress
            End With

            result = cmd.ExecuteScalar
            If result Is Nothing OrElse result Is DBNull.Value Then
                Return Guid.Empty
            End If
            ' Guid.Parse throws on non-GUID text, and the Catch turns that into Guid.Empty.
            Return Guid.Parse(result.ToString)
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function
    ''' <summary>
    ''' Returns the display name of the contact owning the first communication that matches the
    ''' address. Appending "" turns a Nothing result into an empty string.
    ''' </summary>
    Public Shared Function gf_GetContactNameByEmail(ByVal emailaddress As String) As String
        If String.IsNullOrEmpty(emailaddress) Then
            Return 0
        End If
        If gf_OpenArchiOfficeConnection() = True Then

            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select clc_contact_name_display from contact where contact_id=( select  top(1) contact_id " & _
                    " from communications where description=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = emailaddress
            End With

            Return Convert.ToString(cmd.ExecuteScalar & "")

        End If
    End Function
    ''' <summary>
    ''' Returns doc_storage_path_win from the first preferences row, or String.Empty when it is
    ''' empty or NULL.
    ''' </summary>
    Public Shared Function gf_GetDocLocation() As String

        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim outgoing As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select doc_storage_path_win from preferences"
                .Transaction = Nothing
                .CommandType = CommandType.Text
            End With

            outgoing = cmd.ExecuteScalar
            If Not String.IsNullOrEmpty(outgoing.ToString()) Then
                Return outgoing.ToString()
            Else
                Return String.Empty
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the contact ids linked to an email's document, with is_default_contact as text. The
    ''' document is taken from the first matching email row.
    ''' </summary>
    Public Shared Function gf_GetContactIDsByEamilid(ByVal emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "select contact_id,convert(varchar,is_default_contact) as is_default_contact  from document_contact where document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = emailid

            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("ArchiOffice Project Detail")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns full project rows linked to the email's document through document_project.
    ''' </summary>
    Public Shared Function gf_GetProjectNumberByEamilid(ByVal emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "select p.* from project p inner join document_project dp on dp.project_id=p.project_id where dp.document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = emailid

            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("ArchiOffice Project Detail")
            adapter.Fill(ds)

            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns contact id, display name and matching description for each communication whose
    ''' description is in the list. An empty list returns an empty table without querying.
    ''' </summary>
    Public Shared Function gf_GetContactByEmailID(ByVal emailidslist As String) As DataTable
        If String.IsNullOrEmpty(emailidslist) Then
            Return New DataTable
        End If
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            Dim placeholders As String = lf_AddListParameters(cmd, emailidslist)
            With cmd
                .CommandText = "select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c " + _
                    " on cm.contact_id=c.contact_id where cm.description in ( " + placeholders + " )"
                .Transaction = Nothing
                .CommandType = CommandType.Text
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_ContactDetial")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns clc_user_name of the user_table row whose user_id equals the argument, or
    ''' String.Empty when there is no row or the value is NULL.
    ''' </summary>
    Public Shared Function gf_GetUserNameByID(ByVal contact_id As Guid) As String
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim result As Object
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "(select u.clc_user_name from [user_table] u where u.user_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = contact_id
            End With

            result = cmd.ExecuteScalar

            If result Is Nothing Then
                Return String.Empty
            ElseIf result Is DBNull.Value Then
                Return String.Empty
            Else
                Return result
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns the contact_id of the user's user_table row, or Guid.Empty when there is no row. A
    ''' NULL cannot convert to Guid, so it throws inside the Try and also gives Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByUserID(ByVal user_id As Guid) As Guid
        Try
            If gf_OpenArchiOfficeConnection() = True Then
                Dim cmd As OleDbCommand, result As Object
                cmd = gf_GetCommand()

                With cmd
                    .CommandText = "(select u.contact_id from [user_table] u where u.user_id=?)"
                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter).Value = user_id
                End With

                result = cmd.ExecuteScalar

                If result Is Nothing Then
                    Return Guid.Empty
                End If
                Return result
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function
    ''' <summary>
    ''' Returns the single contact row with the given GUID.
    ''' </summary>
    Public Shared Function gf_getContactByID(ByVal li_contact_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select * from contact where contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_contact_id
            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_SingleContact")
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns one event with its project columns, converting the first row's dates from UTC to the
    ''' user's zone when one is set.
    ''' </summary>
    Public Shared Function gf_GetEventDetailByID(ByVal li_event_id As Integer) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "SELECT * FROM event e left outer join project p on e.project_id = p.project_id where event_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = li_event_id

            End With
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_EventDetail")
            adapter.Fill(ds)

            If GlobalVariables.UserTimeZone IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                If ds.Rows(0).Item("event_date") IsNot DBNull.Value Then
                    ds.Rows(0).Item("event_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("event_date"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("start_datetime") IsNot DBNull.Value Then
                    ds.Rows(0).Item("start_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("start_datetime"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("end_datetime") IsNot DBNull.Value Then
                    ds.Rows(0).Item("end_datetime") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("end_datetime"), GlobalVariables.UserTimeZone)
                End If
                If ds.Rows(0).Item("modify_date") IsNot DBNull.Value Then
                    ds.Rows(0).Item("modify_date") = TimeZoneInfo.ConvertTimeFromUtc(ds.Rows(0).Item("modify_date"), GlobalVariables.UserTimeZone)
                End If
            End If
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Returns the email row for one id.
    ''' </summary>
    Public Shared Function gf_GetEmeilDetail(ByVal li_emailid As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            Dim resultcount As Integer
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "select * from email where email_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = li_emailid
            End With
            resultcount = cmd.Parameters.Count
            adapter = New OleDbDataAdapter(cmd)
            ds = New DataTable("Archi_Email")
            adapter.Fill(ds)
            Return ds
        End If
    End Function

    ''' <summary>
    ''' Returns contacts linked to an email's document. By default only those marked
    ''' is_default_contact = 1 are returned; with isdefaultcotact False, all linked contacts are
    ''' returned.
    ''' </summary>
    Public Shared Function gf_GetContactsDeailByEmailid(ByVal li_mailID As Guid, Optional ByVal isdefaultcotact As Boolean = True) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()

            With cmd
                If isdefaultcotact = True Then
                    .CommandText = "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where dc.is_default_contact=1 and e.email_id=?"
                Else
                    .CommandText = "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where  e.email_id=?"
                End If
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = li_mailID
            End With
            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If

    End Function
    ''' <summary>
    ''' Returns the full project name linked to the email through its document, or String.Empty when
    ''' there is none or it is empty.
    ''' </summary>
    Public Shared Function gf_GetProjectFullName(ByVal li_mailID As Guid) As String
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim result As Object
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "select p.clc_project_name_full from project  p inner join document_project dp on p.project_id=dp.project_id inner join email e on e.document_id=dp.document_id where e.email_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = li_mailID
            End With
            result = cmd.ExecuteScalar
            If result Is Nothing Then
                Return String.Empty
            ElseIf Not String.IsNullOrEmpty(result.ToString()) Then
                Return result.ToString()
            Else
                Return String.Empty
            End If
        End If


    End Function
    ''' <summary>
    ''' Lists sync_deleted_items rows for the user and one item kind (contact, email or
    ''' appointment), with the item id and RNo. RNo is the number of user_sync_* rows that still
    ''' carry the same Outlook id. item_type is compared trimmed and upper-cased.
    ''' </summary>
    Public Shared Function gf_GetSyncedDeletedItem(ByVal s_type As Outlook.OlItemType, ByVal user_id As Guid) As DataTable
        If gf_OpenArchiOfficeConnection() = True Then
            Dim cmd As OleDbCommand
            Dim adapter As OleDbDataAdapter
            Dim ds As DataTable
            cmd = gf_GetCommand()
            If s_type = Outlook.OlItemType.olContactItem Then
                cmd.CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,contact_id  ,(select COUNT(*) from user_sync_contact us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='CONTACT'"
            ElseIf s_type = Outlook.OlItemType.olMailItem Then
                cmd.CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,email_id  ,(select COUNT(*) from user_sync_email us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='EMAIL'"
            ElseIf s_type = Outlook.OlItemType.olAppointmentItem Then
                cmd.CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,event_id  ,(select COUNT(*) from user_sync_event us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='EVENT'"
            End If
            ' This clause is appended to whichever query was chosen and excludes rows without an
            ' Outlook id.
            cmd.CommandText += " And sync_id_outlook is not null"
            cmd.CommandType = CommandType.Text
            ds = New DataTable
            adapter = New OleDbDataAdapter(cmd)
            adapter.Fill(ds)
            Return ds
        End If
    End Function
    ''' <summary>
    ''' Inserts an Email row with category fixed to 'ArchiOffice' and created_by_id set to
    ''' GlobalUserID. Project emails also store the trimmed project name in clc_project_name, which
    ''' is why that marker and its parameter exist only in the project branch.
    ''' </summary>
    Public Shared Sub gf_CreateNewEmail(ByVal email_id As Guid, ByVal create_date As DateTime, ByVal document_id As Guid, ByVal email_bcc As String, ByVal email_cc As String, ByVal email_date As Date, ByVal email_html_body As String, ByVal email_sent_on As Date, ByVal email_status As String, ByVal email_subject As String, ByVal email_text_body As String, ByVal email_to As String, ByVal email_from As String, ByVal receive_date As Date, ByVal ol_client_id As Integer, ByVal lo_modify_date As Date, ByVal isProjectemail As Boolean, ByVal projectname As String, ByVal emailpath As String)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            cmd = gf_GetCommand()
            With cmd
                If isProjectemail Then
                    ' A Nothing project name becomes "" so Trim cannot fail.
                    If String.IsNullOrEmpty(projectname) Then
                        projectname = ""
                    End If
                    projectname = projectname.Trim
                    .CommandText = "insert into Email (email_id, create_date, document_id,email_bcc, email_cc,email_date,email_html_body, " + _
                 "email_sent_on,email_status, email_subject, email_text_body, " + _
                 " email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id,clc_project_name) " + _
                 "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ArchiOffice',?,?,?,? )"
                Else
                    .CommandText = "insert into Email (email_id, create_date, document_id,email_bcc, email_cc,email_date,email_html_body, " + _
             "email_sent_on,email_status, email_subject, email_text_body, " + _
             " email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id) " + _
             "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ArchiOffice',?,?,?)"
                End If
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = email_id
                .Parameters.Add(New OleDbParameter).Value = create_date
                .Parameters.Add(New OleDbParameter).Value = document_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_bcc, 999)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_cc, 999)
                .Parameters.Add(New OleDbParameter).Value = email_date
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_html_body)
                .Parameters.Add(New OleDbParameter).Value = email_sent_on

                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_status)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_subject, 199)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_text_body)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_to, 999)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(email_from, 99)
                .Parameters.Add(New OleDbParameter).Value = receive_date
                .Parameters.Add(New OleDbParameter).Value = ol_client_id
                .Parameters.Add(New OleDbParameter).Value = lo_modify_date
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(emailpath, 299)
                .Parameters.Add(New OleDbParameter).Value = GlobalUserID
                If isProjectemail Then
                    .Parameters.Add(New OleDbParameter).Value = projectname
                End If

            End With


            cmd.ExecuteNonQuery()
        End If

    End Sub

    ''' <summary>
    ''' Splits a comma-separated list into one OleDb parameter per item and returns matching "?"
    ''' markers joined by commas. Single quotes delimit items, a doubled quote inside quotes gives
    ''' one quote, commas inside quotes are kept, and items are trimmed. Example: "'O''Brien','a,b'"
    ''' binds O'Brien and a,b and returns "?,?".
    ''' </summary>
    Private Shared Function lf_AddListParameters(ByVal cmd As OleDbCommand, ByVal valuelist As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim inquote As Boolean = False
        Dim hasitem As Boolean = False
        If valuelist Is Nothing Then
            valuelist = String.Empty
        End If
        Dim i As Integer = 0
        While i < valuelist.Length
            Dim ch As Char = valuelist(i)
            If ch = "'"c Then
                If inquote AndAlso i + 1 < valuelist.Length AndAlso valuelist(i + 1) = "'"c Then
                    current.Append("'"c)
                    i += 1
                Else
                    inquote = Not inquote
                End If
                hasitem = True
            ElseIf ch = ","c AndAlso Not inquote Then
                cmd.Parameters.Add(New OleDbParameter).Value = current.ToString().Trim()
                placeholders.Add("?")
                current.Clear()
                hasitem = False
            Else
                current.Append(ch)
            End If
            i += 1
        End While
        ' The last item is added if a quote was seen, text remains, or earlier items exist. So
        ' "a," binds "a" and an empty string, while empty input binds nothing and returns "".
        If hasitem OrElse current.ToString().Trim().Length > 0 OrElse placeholders.Count > 0 Then
            cmd.Parameters.Add(New OleDbParameter).Value = current.ToString().Trim()
            placeholders.Add("?")
        End If
        Return String.Join(",", placeholders)
    End Function

    ''' <summary>
    ''' Normalises text before binding. Null or empty input becomes DBNull.Value.ToString(), and a
    ''' positive NoofChar cuts the text to at most that many characters. Example: a 60-character
    ''' subject with 49 keeps the first 49; "abc" with 49 is returned unchanged.
    ''' </summary>
    Private Shared Function lf_GetFieldValue(ByVal ls_fieldval As String, Optional ByVal NoofChar As Short = 0) As String
        If String.IsNullOrEmpty(ls_fieldval) Then
            Return DBNull.Value.ToString()
        End If
        If NoofChar > 0 Then
            If ls_fieldval.Length < NoofChar Then
                Return ls_fieldval
            Else
                Return (ls_fieldval.Substring(0, NoofChar))
            End If
        Else
            Return ls_fieldval
        End If
    End Function


    ''' <summary>
    ''' Inserts a document row. When a file extension is given, it first takes the ext_type and id
    ''' of the first pref_document_type whose ext_pc contains that extension, ignoring case. It then
    ''' binds 23 values in marker order, with fixed record_type, icon paths and document_status.
    ''' </summary>
    Public Shared Sub gf_CreateNewDocument(ByVal document_id As Guid, ByVal create_date As DateTime, ByVal modify_date As DateTime, ByVal document_date As Date, ByVal description As String, ByVal title As String, ByVal ol_client_id As Integer, ByVal li_createdby_id As Guid, ByVal projectnumber As String, ByVal projectName As String, ByVal projectNamufull As String, ByVal filestructure As String, ByVal projectfolder As String, ByVal isAttachment As Short, ByVal parentid As Guid, ByVal projectid As Guid, Optional ByVal filename As String = "", Optional ByVal docpath As String = "", Optional ByVal file_ext As String = "")
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim pref_document_type_id As Guid = Guid.Empty
            Dim ls_clc_file_type As String
            cmd = gf_GetCommand()
            If Not String.IsNullOrEmpty(file_ext) Then
                With cmd
                    .CommandText = "select top(1) * from pref_document_type where upper( ext_pc) like ?"
                    ' The extension is upper-cased and wrapped in %, so "pdf" becomes "%PDF%" and
                    ' matches any ext_pc containing PDF.
                    .Parameters.Add(New OleDbParameter).Value = "%" + file_ext.ToUpper + "%"
                End With

                Dim dt As New DataTable
                Dim adapter As New OleDbDataAdapter(cmd)
                adapter.Fill(dt)
                ' Cleared so the LIKE value is not sent with the insert.
                cmd.Parameters.Clear()
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' A missing column or an unreadable id is ignored, leaving the defaults in
                    ' place.
                    Try
                        ls_clc_file_type = dt.Rows(0).Item("ext_type").ToString
                        pref_document_type_id = dt.Rows(0).Item("pref_document_type_id")
                    Catch ex As Exception
                    End Try
                End If
            End If
            With cmd
                .CommandText = "Insert into document(document_id ,create_date, modify_date,document_date,description,title,ol_client_id,pref_document_type_id,record_type,clc_file_type,clc_file_type_id,clc_file_type_icon,clc_file_type_icon_fullsize,clc_file_ext, document_status,doc_path, is_email,created_by_id,clc_project_number,clc_project_name,clc_project_name_full,file_storage_structure,clc_project_folder,is_attachment,parent_id,clc_project_id ,file_name)values(?,?,?,?,?,?,?,?,'Document',?,?,'../AO_Images/EMail.jpg','../AO_Images/EMail.jpg',?,'Active',?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = document_id
                .Parameters.Add(New OleDbParameter).Value = create_date
                .Parameters.Add(New OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDbParameter).Value = document_date
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(description, 950)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(title, 95)
                .Parameters.Add(New OleDbParameter).Value = ol_client_id
                ' The document type id fills both pref_document_type_id and clc_file_type_id, and
                ' both are NULL when no type was found.
                If pref_document_type_id = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = pref_document_type_id
                End If
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(ls_clc_file_type)
                If pref_document_type_id = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = pref_document_type_id
                End If
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(file_ext)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(docpath)
                ' is_email is NULL for attachments (isAttachment = 1) and 1 otherwise.
                If isAttachment = 1 Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = 1
                End If

                .Parameters.Add(New OleDbParameter).Value = li_createdby_id
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectnumber)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectName)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectNamufull)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filestructure)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectfolder)
                .Parameters.Add(New OleDbParameter).Value = isAttachment
                ' Empty GUIDs for parent and project are stored as NULL.
                If parentid = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = parentid
                End If
                If projectid = Guid.Empty Then
                    .Parameters.Add(New OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDbParameter).Value = projectid
                End If
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(filename)
            End With
            cmd.ExecuteNonQuery()
        End If

    End Sub
    ''' <summary>
    ''' Links a contact to a document unless the pair already exists; an empty contact id does
    ''' nothing. isdefault is written into the SQL as a literal digit.
    ''' </summary>
    Public Shared Sub gf_CreateContactDocument(ByVal document_contact_id As Guid, ByVal document_id As Guid, ByVal contact_id As Guid, ByVal ol_client_id As Integer, Optional ByVal isdefault As Byte = 0)
        If contact_id = Guid.Empty Then
            Exit Sub
        End If
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim outgoing As Object
            cmd = gf_GetCommand()
            With cmd
                .CommandText = "select count(*) from document_contact where contact_id='" + contact_id.ToString + "' and document_id='" + document_id.ToString + "'"
            End With
            outgoing = cmd.ExecuteScalar
            ' Inserting only when the count is 0 keeps one link per contact and document pair.
            If outgoing Is Nothing OrElse outgoing = 0 Then
                With cmd
                    .CommandText = "Insert into document_contact(document_contact_id,document_id ,contact_id,ol_client_id,is_default_contact)values(?,?,?,?," + CStr(isdefault) + ")"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter).Value = document_contact_id
                    .Parameters.Add(New OleDbParameter).Value = document_id
                    .Parameters.Add(New OleDbParameter).Value = contact_id
                    .Parameters.Add(New OleDbParameter).Value = ol_client_id
                End With
                cmd.ExecuteNonQuery()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Links a document to a project, using a new GUID as the link id and the given ol_client_id.
    ''' </summary>
    Public Shared Sub gf_CreateProjectDocument(ByVal document_id As Guid, ByVal project_id As Guid, ByVal ol_client_id As Integer)
        If gf_OpenArchiOfficeConnection = True Then
            Dim cmd As OleDbCommand
            Dim lcon As OleDbConnection = ArchiOfficeConnection
            cmd = gf_GetCommand()

            With cmd
                .CommandText = "insert into document_project(document_project_id,document_id,project_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = Guid.NewGuid
                .Parameters.Add(New OleDbParameter).Value = document_id
                .Parameters.Add(New OleDbParameter).Value = project_id
                .Parameters.Add(New OleDbParameter).Value = ol_client_id
            End With
            cmd.ExecuteNonQuery()
        End If


    End Sub

End Class
