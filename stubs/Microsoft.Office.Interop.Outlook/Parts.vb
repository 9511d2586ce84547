' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the small objects hanging off an item (user properties, recipients, attachments, inspector).
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' What the stand-in's collections share (its own base): Count, Item by 1-based number or, where the
    ''' collection names its members, by name (Nothing when missing), and For Each over a copy.
    ''' </summary>
    Public MustInherit Class OutlookList(Of T)
        Implements IEnumerable
        Friend ReadOnly L As List(Of T)
        Private ReadOnly mNameOf As Func(Of T, String)

        Friend Sub New(list As List(Of T), Optional name As Func(Of T, String) = Nothing)
            L = list : mNameOf = name
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                If mNameOf IsNot Nothing AndAlso TypeOf Index Is String Then Return L.FirstOrDefault(Function(x) String.Equals(mNameOf(x), CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
        End Function
    End Class

    Public Class UserProperties
        Inherits OutlookList(Of UserProperty)

        Friend Sub New()
            MyBase.New(New List(Of UserProperty), Function(p) p.Name)
        End Sub

        ''' <summary>Returns the new property (or the existing one of that name).</summary>
        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = True, Optional DisplayFormat As Object = Nothing) As UserProperty
            Dim p = Item(Name)
            If p Is Nothing Then
                p = New UserProperty(Name)
                L.Add(p)
            End If
            Return p
        End Function
    End Class

    Public Class UserProperty
        Private ReadOnly mName As String
        Private mValue As String = ""

        Friend Sub New(name As String)
            mName = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        ''' <summary>Kept as text (olText): an Integer set reads back as its string, an unset value as "".</summary>
        Public Property Value As Object
            Get
                Return mValue
            End Get
            Set(value As Object)
                mValue = If(value Is Nothing, "", CStr(value))
            End Set
        End Property
    End Class

    Public Class Recipients
        Inherits OutlookList(Of Recipient)

        Friend Sub New()
            MyBase.New(New List(Of Recipient))
        End Sub

        ''' <summary>Name is the text; Address is the text too when it contains "@", else "".</summary>
        Public Function Add(Name As String) As Recipient
            Dim r As New Recipient(Me, Name, If(Name.Contains("@"), Name, ""))
            L.Add(r)
            Return r
        End Function

        Public Function ResolveAll() As Boolean
            Return True
        End Function
    End Class

    Public Class Recipient
        Private ReadOnly mOwner As Recipients
        Private ReadOnly mName As String
        Private ReadOnly mAddress As String
        Friend Kind As Integer = 1                      ' 1 To/required, 2 CC/optional, 3 BCC

        Friend Sub New(owner As Recipients, name As String, address As String)
            mOwner = owner : mName = name : mAddress = address
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return mAddress
            End Get
        End Property

        Public ReadOnly Property Resolved As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AddressEntry As AddressEntry
            Get
                Return New AddressEntry()
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(mAddress)
            End Get
        End Property

        Public Sub Delete()
            mOwner.L.Remove(Me)
        End Sub
    End Class

    Public Class AddressEntry
        Friend Sub New()
        End Sub

        Public ReadOnly Property Type As String
            Get
                Return "SMTP"
            End Get
        End Property
    End Class

    Public Class PropertyAccessor
        Private ReadOnly mAddress As String

        Friend Sub New(address As String)
            mAddress = address
        End Sub

        ''' <summary>Whatever is asked for, the answer is the recipient's SMTP address.</summary>
        Public Function GetProperty(SchemaName As String) As Object
            Return mAddress
        End Function
    End Class

    Public Class Attachments
        Inherits OutlookList(Of Attachment)
        Private ReadOnly mMail As MailItem

        Friend Sub New(mail As MailItem)
            MyBase.New(New List(Of Attachment))
            mMail = mail
        End Sub

        ''' <summary>Source is a file path; its bytes are kept in the item.</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim a As New Attachment(mMail, System.IO.Path.GetFileName(CStr(Source)), File.ReadAllBytes(CStr(Source)))
            L.Add(a)
            Return a
        End Function
    End Class

    Public Class Attachment
        Friend ReadOnly Data As Byte()
        Private ReadOnly mMail As MailItem
        Private ReadOnly mFileName As String

        Friend Sub New(mail As MailItem, fileName As String, data As Byte())
            mMail = mail : mFileName = fileName : Me.Data = data
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return mFileName
            End Get
        End Property

        ''' <summary>The mail the attachment belongs to.</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return mMail
            End Get
        End Property

        Public Sub SaveAsFile(Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub
    End Class

    ''' <summary>Activate() shows nothing; it only has to exist.</summary>
    Public Class Inspector
        Friend Sub New()
        End Sub

        Public Sub Activate()
        End Sub
    End Class

End Namespace
