' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the part shared by all items (ItemCore) and the reader/writer of that file (StoreFile).
Imports System.Reflection
Imports System.Xml.Serialization

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>Identity, times, user properties, folder and the save/delete/move/display logic of one item.</summary>
    Friend Class ItemCore
        ''' <summary>
        ''' Outlook uses this date to mean "no date", and the stub keeps the same value for times
        ''' that were never set.
        ''' </summary>
        Friend Shared ReadOnly NoDate As Date = #1/1/4501#
        Friend ReadOnly Owner As Object                    ' the ContactItem, AppointmentItem, TaskItem or MailItem
        Friend ReadOnly Raise As Func(Of String, Boolean)  ' raises "Write", "Close" or "Send"; returns Cancel
        Friend ReadOnly Props As New UserProperties()
        Friend Folder As MAPIFolder
        Friend EntryID As String = ""
        Friend Created As Date = NoDate
        Friend Modified As Date = NoDate
        Friend Snapshot As String                          ' the item's XML when last saved or loaded
        Friend Dirty As Boolean

        Friend Sub New(owner As Object, raise As Func(Of String, Boolean), folder As MAPIFolder)
            Me.Owner = owner : Me.Raise = raise : Me.Folder = folder
        End Sub

        Friend Shared Function Make(type As OlItemType, folder As MAPIFolder) As Object
            Select Case type
                Case OlItemType.olContactItem : Return New ContactItem(folder)
                Case OlItemType.olAppointmentItem : Return New AppointmentItem(folder)
                Case OlItemType.olTaskItem : Return New TaskItem(folder)
                Case Else : Return New MailItem(folder)
            End Select
        End Function

        Friend Shared Function [Of](item As Object) As ItemCore
            Return DirectCast(item, OutlookItem).C
        End Function

        ''' <summary>False for a new item and after any change since the last Save or load.</summary>
        Friend ReadOnly Property Saved As Boolean
            Get
                Return Not Dirty AndAlso Snapshot IsNot Nothing AndAlso Snapshot = StoreFile.ItemXml(Owner).ToString()
            End Get
        End Property

        Friend Sub Save()
            Dirty = True                                   ' Saved reads False inside the Write handlers
            If Raise("Write") Then Return
            If EntryID = "" Then
                ' The new EntryID is a GUID written as 32 uppercase hex digits. Outlook's EntryIDs
                ' are longer hex strings that encode a MAPI identifier, so no code here should
                ' depend on their length or layout.
                EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant()
                Created = Date.Now
            End If
            Modified = Date.Now
            If Not Folder.L.Contains(Owner) Then Folder.L.Add(Owner)
            MarkSaved()
            Folder.Store.Write()
        End Sub

        Friend Sub MarkSaved()
            Dirty = False
            Snapshot = StoreFile.ItemXml(Owner).ToString()
        End Sub

        Friend Sub Delete()
            ' The item is dropped from the store outright. Outlook's Delete moves an item to the
            ' Deleted Items folder unless it is already there, and this stub never creates that
            ' folder.
            Folder.L.Remove(Owner)
            Folder.Store.Write()
        End Sub

        Friend Function Move(target As MAPIFolder) As Object
            If Snapshot Is Nothing Then Save()
            Folder.L.Remove(Owner)
            target.L.Add(Owner)
            Folder = target
            Folder.Store.Write()
            Return Owner
        End Function

        Friend Sub Display(modal As Object)
            Dim window As New ItemWindow(Me)
            If CBool(modal) Then
                window.ShowDialog()
                window.Dispose()
            Else
                window.Show()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The store file: path from the environment variable OUTLOOK_STORE_FILE, default OutlookStore.xml in the
    ''' program's folder. Read by New Application(), created with "Personal Folders" and its default folders
    ''' when missing, rewritten whole after every Save, Move, Delete and Folders.Add. Format:
    ''' &lt;OutlookStore&gt;&lt;Folder Name=".." DefaultItemType="0" DefaultFolder="6"&gt;
    '''   &lt;Item Class="ContactItem" EntryID=".."&gt;&lt;FirstName&gt;..&lt;/FirstName&gt;..&lt;UserProperty Name=".."&gt;..&lt;/UserProperty&gt;
    '''   &lt;Recipient Name=".." Address=".." Type="1"/&gt;&lt;Attachment FileName=".."&gt;base64&lt;/Attachment&gt;
    '''   &lt;Recurrence RecurrenceType=".." .../&gt;&lt;/Item&gt; ..subfolders..&lt;/Folder&gt;&lt;/OutlookStore&gt;
    ''' Dates are written in round-trip ("o") form without a zone, so their ticks survive exactly.
    ''' </summary>
    Friend Class StoreFile
        Friend ReadOnly FilePath As String
        Friend ReadOnly Roots As New List(Of MAPIFolder)
        Friend Stamp As Integer                            ' counts the writes; Items views refresh on change

        Friend Sub New()
            FilePath = Environment.GetEnvironmentVariable("OUTLOOK_STORE_FILE")
            If String.IsNullOrEmpty(FilePath) Then FilePath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutlookStore.xml")
            If File.Exists(FilePath) Then
                Dim completed As Boolean
                For Each x In XDocument.Load(FilePath).Root.Elements("Folder")
                    Roots.Add(ReadFolder(x, Nothing, completed))
                Next
                If completed Then Write()
            Else
                Dim root As New MAPIFolder(Me, "Personal Folders", OlItemType.olMailItem, Nothing)
                Roots.Add(root)
                For Each d In {OlDefaultFolders.olFolderInbox, OlDefaultFolders.olFolderCalendar, OlDefaultFolders.olFolderContacts, OlDefaultFolders.olFolderTasks, OlDefaultFolders.olFolderDrafts}
                    Dim f = root.Folders.Add(d.ToString().Substring(8), d)
                    f.DefaultFolder = d
                Next
                Write()
            End If
        End Sub

        Friend Sub Write()
            Stamp += 1
            Dim doc As New XDocument(New XElement("OutlookStore", Roots.Select(Function(f) FolderXml(f))))
            ' Line breaks inside values are written as character references, so a CR LF reads back as one.
            Using w = Xml.XmlWriter.Create(FilePath, New Xml.XmlWriterSettings With {.Indent = True, .NewLineHandling = Xml.NewLineHandling.Entitize})
                doc.Save(w)
            End Using
        End Sub

        Private Shared Function FolderXml(f As MAPIFolder) As XElement
            Dim x As New XElement("Folder", New XAttribute("Name", f.Name), New XAttribute("DefaultItemType", CInt(f.DefaultItemType)))
            If f.DefaultFolder <> 0 Then x.Add(New XAttribute("DefaultFolder", f.DefaultFolder))
            If f.AB Then x.Add(New XAttribute("ShowAsOutlookAB", True))
            x.Add(f.L.Select(Function(i) ItemXml(i)), f.Children.Select(Function(c) FolderXml(c)))
            Return x
        End Function

        Friend Shared Function ItemXml(item As Object) As XElement
            Dim core = ItemCore.Of(item)
            Dim x As New XElement("Item", New XAttribute("Class", item.GetType().Name))
            If core.EntryID <> "" Then x.Add(New XAttribute("EntryID", core.EntryID))
            For Each p In DataProperties(item.GetType())
                Dim v = p.GetValue(item, Nothing)
                If v IsNot Nothing AndAlso Not "".Equals(v) Then x.Add(New XElement(p.Name, Text(v)))
            Next
            x.Add(New XElement("CreationTime", Text(core.Created)), New XElement("LastModificationTime", Text(core.Modified)))
            For Each u In core.Props.L
                x.Add(New XElement("UserProperty", New XAttribute("Name", u.Name), u.Value))
            Next
            Dim s = TryCast(item, ScheduledItem)
            If s IsNot Nothing Then
                For Each r In s.Recipients.L
                    x.Add(New XElement("Recipient", New XAttribute("Name", r.Name), New XAttribute("Address", r.Address), New XAttribute("Type", r.Kind)))
                Next
                If s.IsRecurring Then
                    Dim pattern = s.GetRecurrencePattern()
                    x.Add(New XElement("Recurrence", DataProperties(GetType(RecurrencePattern)).Select(Function(p) New XAttribute(p.Name, Text(p.GetValue(pattern, Nothing))))))
                End If
            End If
            If TypeOf item Is MailItem Then
                For Each a In DirectCast(item, MailItem).A.L
                    x.Add(New XElement("Attachment", New XAttribute("FileName", a.FileName), Convert.ToBase64String(a.Data)))
                Next
            End If
            Return x
        End Function

        Private Function ReadFolder(x As XElement, parent As MAPIFolder, ByRef completed As Boolean) As MAPIFolder
            Dim kind = If(x.@DefaultItemType Is Nothing, If(parent Is Nothing, OlItemType.olMailItem, parent.DefaultItemType), Parse(x.@DefaultItemType, GetType(OlItemType)))
            Dim f As New MAPIFolder(Me, x.@Name, kind, parent)
            f.DefaultFolder = If(x.@DefaultFolder Is Nothing, 0, CInt(Parse(x.@DefaultFolder, GetType(OlDefaultFolders))))
            If x.@ShowAsOutlookAB IsNot Nothing Then f.AB = Boolean.Parse(x.@ShowAsOutlookAB)
            For Each e In x.Elements("Item")
                ReadItem(e, f, completed)
            Next
            For Each e In x.Elements("Folder")
                f.Children.Add(ReadFolder(e, f, completed))
            Next
            Return f
        End Function

        ' An item typed in by hand gets its EntryID, CreationTime and LastModificationTime here.
        Private Shared Sub ReadItem(x As XElement, f As MAPIFolder, ByRef completed As Boolean)
            Dim item = ItemCore.Make(If(x.@Class Is Nothing, f.DefaultItemType, Parse("ol" & x.@Class, GetType(OlItemType))), f)
            Dim core = ItemCore.Of(item)
            core.EntryID = If(x.@EntryID, "")
            core.Created = Date.MinValue : core.Modified = Date.MinValue
            For Each e In x.Elements()
                Select Case e.Name.LocalName
                    Case "CreationTime" : core.Created = CDate(Parse(e.Value, GetType(Date)))
                    Case "LastModificationTime" : core.Modified = CDate(Parse(e.Value, GetType(Date)))
                    Case "UserProperty" : core.Props.Add(e.@Name, OlUserPropertyType.olText).Value = e.Value
                    Case "Recipient"
                        If TypeOf item Is ScheduledItem Then DirectCast(item, ScheduledItem).Recipients.Add(e.@Name).Kind = CInt(If(e.@Type, "1"))
                    Case "Attachment"
                        Dim m = DirectCast(item, MailItem)
                        m.A.L.Add(New Attachment(m, e.@FileName, Convert.FromBase64String(e.Value)))
                    Case "Recurrence"
                        Dim pattern = DirectCast(item, ScheduledItem).GetRecurrencePattern()
                        For Each a In e.Attributes()
                            SetValue(pattern, a.Name.LocalName, a.Value)
                        Next
                    Case Else
                        SetValue(item, e.Name.LocalName, e.Value)
                End Select
            Next
            ' A hand-typed item gets its EntryID in the same 32-digit GUID form that Save uses,
            ' not in Outlook's MAPI form.
            If core.EntryID = "" Then core.EntryID = Guid.NewGuid().ToString("N").ToUpperInvariant() : completed = True
            If core.Created = Date.MinValue Then core.Created = Date.Now : completed = True
            If core.Modified = Date.MinValue Then core.Modified = core.Created : completed = True
            f.L.Add(item)
            core.MarkSaved()
        End Sub

        ' The public read/write properties of simple type that are not marked <XmlIgnore>, in declaration order.
        Private Shared Function DataProperties(t As Type) As IEnumerable(Of PropertyInfo)
            Return t.GetProperties().Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso
                (p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Date) OrElse p.PropertyType Is GetType(Boolean) OrElse
                 p.PropertyType Is GetType(Integer) OrElse p.PropertyType.IsEnum) AndAlso Not p.IsDefined(GetType(XmlIgnoreAttribute), True))
        End Function

        Private Shared Sub SetValue(target As Object, name As String, value As String)
            Dim p = target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(target, Parse(value, p.PropertyType), Nothing)
        End Sub

        Private Shared Function Text(v As Object) As String
            If TypeOf v Is Date Then Return Date.SpecifyKind(CDate(v), DateTimeKind.Unspecified).ToString("o", CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Parse(s As String, t As Type) As Object
            If t Is GetType(Date) Then Return Date.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            If t.IsEnum Then Return [Enum].Parse(t, s, True)
            Return Convert.ChangeType(s, t, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
