' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the small objects hanging off an item (user properties, recipients, attachments, inspector).
Namespace Microsoft.Office.Interop.Outlook

    Public Class UserProperties
        Implements IEnumerable
        Friend ReadOnly L As New List(Of UserProperty)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ''' <summary>By name (Nothing when missing) or by 1-based number.</summary>
        Default Public ReadOnly Property Item(Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return L.FirstOrDefault(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Returns the new property (or the existing one of that name).</summary>
        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = True, Optional DisplayFormat As Object = Nothing) As UserProperty
            Dim p = Item(Name)
            If p Is Nothing Then
                p = New UserProperty(Name)
                L.Add(p)
            End If
            Return p
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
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
        Implements IEnumerable
        Friend ReadOnly L As New List(Of Recipient)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Recipient
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Name is the text; Address is the text too when it contains "@", else "".</summary>
        Public Function Add(Name As String) As Recipient
            Dim r As New Recipient(Me, Name, If(Name.Contains("@"), Name, ""))
            L.Add(r)
            Return r
        End Function

        Public Function ResolveAll() As Boolean
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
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
        Implements IEnumerable
        Friend ReadOnly L As New List(Of Attachment)
        Private ReadOnly mMail As MailItem

        Friend Sub New(mail As MailItem)
            mMail = mail
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        ''' <summary>1-based.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Attachment
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Source is a file path; its bytes are kept in the item.</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim a As New Attachment(mMail, System.IO.Path.GetFileName(CStr(Source)), File.ReadAllBytes(CStr(Source)))
            L.Add(a)
            Return a
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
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
