' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: Application, NameSpace, Folders and MAPIFolder.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>Reads the store file (see StoreFile) when created.</summary>
    Public Class Application
        Private ReadOnly mSession As [NameSpace]

        Public Sub New()
            mSession = New [NameSpace](New StoreFile())
        End Sub

        Public Function GetNamespace(Type As String) As [NameSpace]
            Return mSession
        End Function

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return mSession
            End Get
        End Property

        ''' <summary>An unsaved item; Save() puts mail into Drafts, contacts into Contacts, and so on.</summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Dim homes = {OlDefaultFolders.olFolderDrafts, OlDefaultFolders.olFolderCalendar, OlDefaultFolders.olFolderContacts, OlDefaultFolders.olFolderTasks}
            Return ItemCore.Make(ItemType, mSession.GetDefaultFolder(homes(ItemType)))
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly mStore As StoreFile

        Friend Sub New(store As StoreFile)
            mStore = store
        End Sub

        ''' <summary>The store roots, e.g. "Personal Folders".</summary>
        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(mStore, mStore.Roots, Nothing)
            End Get
        End Property

        ''' <summary>The folder of the first store marked with that default-folder number.</summary>
        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return mStore.Roots(0).Children.FirstOrDefault(Function(f) f.DefaultFolder = FolderType)
        End Function
    End Class

    Public Class Folders
        Inherits OutlookList(Of MAPIFolder)
        Private ReadOnly mStore As StoreFile
        Private ReadOnly mOwner As MAPIFolder

        Friend Sub New(store As StoreFile, list As List(Of MAPIFolder), owner As MAPIFolder)
            MyBase.New(list, Function(f) f.Name)
            mStore = store : mOwner = owner
        End Sub

        ''' <summary>Type is an OlDefaultFolders value; missing (or Type.Missing) means the parent's item type.</summary>
        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            Dim kind = If(mOwner Is Nothing, OlItemType.olMailItem, mOwner.DefaultItemType)
            If Type IsNot Nothing AndAlso Not TypeOf Type Is System.Reflection.Missing Then
                Select Case CInt(Type)
                    Case OlDefaultFolders.olFolderInbox, OlDefaultFolders.olFolderDrafts : kind = OlItemType.olMailItem
                    Case OlDefaultFolders.olFolderCalendar : kind = OlItemType.olAppointmentItem
                    Case OlDefaultFolders.olFolderContacts : kind = OlItemType.olContactItem
                    Case OlDefaultFolders.olFolderTasks : kind = OlItemType.olTaskItem
                End Select
            End If
            Dim f As New MAPIFolder(mStore, Name, kind, mOwner)
            L.Add(f)
            mStore.Write()
            Return f
        End Function
    End Class

    Public Class MAPIFolder
        Friend ReadOnly Store As StoreFile
        Friend ReadOnly L As New List(Of Object)              ' the saved items of the folder
        Friend ReadOnly Children As New List(Of MAPIFolder)
        Friend DefaultFolder As Integer                       ' an OlDefaultFolders value, 0 for none
        Private ReadOnly mName As String
        Private ReadOnly mType As OlItemType
        Private ReadOnly mParent As MAPIFolder
        Friend AB As Boolean                                  ' ShowAsOutlookAB, without writing the file

        Friend Sub New(store As StoreFile, name As String, type As OlItemType, parent As MAPIFolder)
            Me.Store = store : mName = name : mType = type : mParent = parent
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(Store, Children, Me)
            End Get
        End Property

        ''' <summary>A new view on every get, so each caller has its own Sort and IncludeRecurrences.</summary>
        Public ReadOnly Property Items As Items
            Get
                Return New Items(Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As OlItemType
            Get
                Return mType
            End Get
        End Property

        ''' <summary>"\\Personal Folders\ArchiOffice\Contact eMails\Doe, John".</summary>
        Public ReadOnly Property FolderPath As String
            Get
                Return If(mParent Is Nothing, "\\" & mName, mParent.FolderPath & "\" & mName)
            End Get
        End Property

        ''' <summary>The parent folder; Nothing for a store root.</summary>
        Public ReadOnly Property Parent As Object
            Get
                Return mParent
            End Get
        End Property

        Public Property ShowAsOutlookAB As Boolean
            Get
                Return AB
            End Get
            Set(value As Boolean)
                AB = value
                Store.Write()
            End Set
        End Property
    End Class

End Namespace
