' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the four item kinds. Their read/write String, Date, Boolean, Integer and enum properties are what the
' store file keeps (see StoreFile); <XmlIgnore> marks the ones derived from others, <Browsable(False)> hides
' non-field members from the Display window.
Imports System.Xml.Serialization

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' What every item kind has: identity, times, user properties, Save/Delete/Move/Display and the
    ''' Close and Write events (the stand-in's own base; Outlook's items share these members too).
    ''' </summary>
    Public MustInherit Class OutlookItem
        Friend C As ItemCore
        Public Event Close(ByRef Cancel As Boolean)
        Public Event Write(ByRef Cancel As Boolean)

        Friend Overridable Function Raise(name As String) As Boolean
            Dim cancel As Boolean
            If name = "Write" Then RaiseEvent Write(cancel) Else RaiseEvent Close(cancel)
            Return cancel
        End Function

        <Browsable(False)> Public ReadOnly Property UserProperties As UserProperties
            Get
                Return C.Props
            End Get
        End Property
        Public ReadOnly Property EntryID As String
            Get
                Return C.EntryID
            End Get
        End Property
        Public ReadOnly Property CreationTime As Date
            Get
                Return C.Created
            End Get
        End Property
        Public ReadOnly Property LastModificationTime As Date
            Get
                Return C.Modified
            End Get
        End Property
        Public ReadOnly Property Saved As Boolean
            Get
                Return C.Saved
            End Get
        End Property
        <Browsable(False)> Public ReadOnly Property GetInspector As Inspector
            Get
                Return New Inspector()
            End Get
        End Property
        Public Overridable Sub Save()
            C.Save()
        End Sub
        Public Sub Delete()
            C.Delete()
        End Sub
        Public Function Move(DestFldr As MAPIFolder) As Object
            Return C.Move(DestFldr)
        End Function
        Public Sub Display(Optional Modal As Object = False)
            C.Display(Modal)
        End Sub
    End Class

    ''' <summary>What appointments and tasks have in common (the stand-in's own base): recipients and a recurrence.</summary>
    Public MustInherit Class ScheduledItem
        Inherits OutlookItem
        Friend R As New Recipients()
        Friend Pattern As RecurrencePattern

        <Browsable(False)> Public ReadOnly Property Recipients As Recipients
            Get
                Return R
            End Get
        End Property

        Public ReadOnly Property IsRecurring As Boolean
            Get
                Return Pattern IsNot Nothing
            End Get
        End Property

        Public MustOverride Function GetRecurrencePattern() As RecurrencePattern
    End Class

    Public Class ContactItem
        Inherits OutlookItem

        Friend Sub New(folder As MAPIFolder)
            C = New ItemCore(Me, AddressOf Raise, folder)
        End Sub

        Public Property Body As String = ""
        Public Property Title As String = ""
        Public Property FirstName As String = ""
        Public Property MiddleName As String = ""
        Public Property LastName As String = ""
        Public Property Suffix As String = ""
        Public Property CompanyName As String = ""
        Public Property JobTitle As String = ""
        Public Property Profession As String = ""
        Public Property CustomerID As String = ""
        Public Property BusinessAddress As String = ""
        Public Property BusinessAddressStreet As String = ""
        Public Property BusinessAddressCity As String = ""
        Public Property BusinessAddressState As String = ""
        Public Property BusinessAddressPostalCode As String = ""
        Public Property BusinessAddressCountry As String = ""
        Public Property HomeAddressStreet As String = ""
        Public Property HomeAddressCity As String = ""
        Public Property HomeAddressState As String = ""
        Public Property HomeAddressPostalCode As String = ""
        Public Property HomeAddressCountry As String = ""
        Public Property OtherAddressStreet As String = ""
        Public Property OtherAddressCity As String = ""
        Public Property OtherAddressState As String = ""
        Public Property OtherAddressPostalCode As String = ""
        Public Property OtherAddressCountry As String = ""
        Public Property BusinessTelephoneNumber As String = ""
        Public Property BusinessFaxNumber As String = ""
        Public Property BusinessHomePage As String = ""
        Public Property MobileTelephoneNumber As String = ""
        Public Property HomeTelephoneNumber As String = ""
        Public Property Home2TelephoneNumber As String = ""
        Public Property HomeFaxNumber As String = ""
        Public Property OtherTelephoneNumber As String = ""
        Public Property OtherFaxNumber As String = ""
        Public Property PagerNumber As String = ""
        Public Property CallbackTelephoneNumber As String = ""
        Public Property CompanyMainTelephoneNumber As String = ""
        Public Property PersonalHomePage As String = ""
        Public Property Email1Address As String = ""
        Public Property Email2Address As String = ""
        Public Property Email3Address As String = ""

        Public ReadOnly Property LastFirstSpaceOnly As String
            Get
                Return (LastName & " " & FirstName).Trim()
            End Get
        End Property

    End Class

    Public Class AppointmentItem
        Inherits ScheduledItem
        Friend ReadOnly IsOccurrence As Boolean

        Friend Sub New(folder As MAPIFolder)
            C = New ItemCore(Me, AddressOf Raise, folder)
        End Sub

        ' One occurrence of a recurring master, as listed by an Items view with IncludeRecurrences. It shares the
        ' master's core (EntryID, UserProperties, Save, Delete), recipients and pattern. Saving it saves the master;
        ' deleting it deletes the whole series.
        Private Sub New(master As AppointmentItem, start As Date, minutes As Integer)
            C = master.C : R = master.R : Pattern = master.Pattern : IsOccurrence = True
            Subject = master.Subject : Body = master.Body : AllDayEvent = master.AllDayEvent
            Me.Start = start : Duration = minutes
        End Sub

        Public Property Subject As String = ""
        Public Property Body As String = ""
        ''' <summary>Setting Start keeps the Duration, so End moves along.</summary>
        Public Property Start As Date
        ''' <summary>Minutes; End = Start + Duration.</summary>
        Public Property Duration As Integer = 30

        <XmlIgnore> Public Property [End] As Date
            Get
                Return Start.AddMinutes(Duration)
            End Get
            Set(value As Date)
                Duration = CInt((value - Start).TotalMinutes)
            End Set
        End Property

        Public Property AllDayEvent As Boolean
        Public Property ReminderSet As Boolean

        ''' <summary>";"-joined recipient names; setting it rebuilds Recipients.</summary>
        <XmlIgnore> Public Property OptionalAttendees As String
            Get
                Return String.Join(";", R.L.Select(Function(x) If(x.Name <> "", x.Name, x.Address)))
            End Get
            Set(value As String)
                R.L.Clear()
                For Each part In (value & "").Split(";"c)
                    If part.Trim() <> "" Then R.Add(part.Trim()).Kind = 2
                Next
            End Set
        End Property

        ''' <summary>The first call makes the item recurring (weekly on Start's weekday, no end date).</summary>
        Public Overrides Function GetRecurrencePattern() As RecurrencePattern
            If Pattern Is Nothing Then Pattern = New RecurrencePattern(Start, [End])
            Return Pattern
        End Function

        ' Start = occurrence date + the pattern's StartTime of day; length = EndTime - StartTime (times of day),
        ' or the master's Duration when that is not positive.
        Friend Function Occurrences() As IEnumerable(Of Object)
            Dim minutes = CInt((Pattern.EndTime.TimeOfDay - Pattern.StartTime.TimeOfDay).TotalMinutes)
            If minutes <= 0 Then minutes = Duration
            Return Pattern.Dates().Select(Function(d) CObj(New AppointmentItem(Me, d.Date + Pattern.StartTime.TimeOfDay, minutes)))
        End Function

        ''' <summary>A recurring master is saved with its first occurrence's Start and length, as Outlook keeps it.</summary>
        Public Overrides Sub Save()
            If Pattern IsNot Nothing AndAlso Not IsOccurrence Then
                Dim first = Occurrences().FirstOrDefault()
                If first IsNot Nothing Then
                    Start = DirectCast(first, AppointmentItem).Start : Duration = DirectCast(first, AppointmentItem).Duration
                End If
            End If
            C.Save()
        End Sub
    End Class

    Public Class TaskItem
        Inherits ScheduledItem

        Friend Sub New(folder As MAPIFolder)
            C = New ItemCore(Me, AddressOf Raise, folder)
        End Sub

        Public Property Subject As String = ""
        Public Property Body As String = ""
        ''' <summary>#1/1/4501# (Outlook's "none") while unset.</summary>
        Public Property StartDate As Date = ItemCore.NoDate
        Public Property DueDate As Date = ItemCore.NoDate
        Public Property Status As OlTaskStatus
        Public Property Owner As String = ""
        Public Property ContactNames As String = ""

        ''' <summary>True exactly when Status is olTaskComplete.</summary>
        <XmlIgnore> Public Property Complete As Boolean
            Get
                Return Status = OlTaskStatus.olTaskComplete
            End Get
            Set(value As Boolean)
                If value Then
                    Status = OlTaskStatus.olTaskComplete
                ElseIf Status = OlTaskStatus.olTaskComplete Then
                    Status = OlTaskStatus.olTaskNotStarted
                End If
            End Set
        End Property

        ''' <summary>The first call makes the task recurring, starting at StartDate (or today).</summary>
        Public Overrides Function GetRecurrencePattern() As RecurrencePattern
            Dim first = If(StartDate = ItemCore.NoDate, Date.Today, StartDate)
            If Pattern Is Nothing Then Pattern = New RecurrencePattern(first, first)
            Return Pattern
        End Function

    End Class

    Public Class MailItem
        Inherits OutlookItem
        Friend ReadOnly A As Attachments
        Public Event Send(ByRef Cancel As Boolean)

        Friend Sub New(folder As MAPIFolder)
            C = New ItemCore(Me, AddressOf Raise, folder) : A = New Attachments(Me)
        End Sub

        Friend Overrides Function Raise(name As String) As Boolean
            If name <> "Send" Then Return MyBase.Raise(name)
            Dim cancel As Boolean
            RaiseEvent Send(cancel)
            Return cancel
        End Function

        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property BCC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
        Public Property SentOnBehalfOfName As String = ""
        Public Property MessageClass As String = "IPM.Note"
        <Browsable(False)> Public Property SaveSentMessageFolder As MAPIFolder
        Public Property Sent As Boolean
        ''' <summary>#1/1/4501# while unset, as are ReceivedTime.</summary>
        Public Property SentOn As Date = ItemCore.NoDate
        Public Property ReceivedTime As Date = ItemCore.NoDate

        ''' <summary>Built from To (type 1), CC (2) and BCC (3), split on ";" or ",".</summary>
        <Browsable(False)> Public ReadOnly Property Recipients As Recipients
            Get
                Dim result As New Recipients()
                Dim lines = {[To], CC, BCC}
                For kind = 0 To 2
                    For Each part In (lines(kind) & "").Split(";"c, ","c)
                        If part.Trim() <> "" Then result.Add(part.Trim()).Kind = kind + 1
                    Next
                Next
                Return result
            End Get
        End Property

        <Browsable(False)> Public ReadOnly Property Attachments As Attachments
            Get
                Return A
            End Get
        End Property

        ''' <summary>The folder that holds (or will hold) the mail.</summary>
        <Browsable(False)> Public ReadOnly Property Parent As Object
            Get
                Return C.Folder
            End Get
        End Property

    End Class

End Namespace
