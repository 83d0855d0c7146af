' Stand-in for Outlook (Microsoft.Office.Interop.Outlook): inspectors, mails with attachments,
' contacts, the MAPI namespace's folders and Outlook's enums with their own values.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlObjectClass
        olContact = 40
        olMail = 43
    End Enum

    Public Enum OlSensitivity
        olNormal = 0
        olPrivate = 2
        olConfidential = 3
    End Enum

    Public Enum OlDefaultFolders
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderContacts = 10
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olContactItem = 2
    End Enum

    Public Class Application
        Private ReadOnly mapi As New [NameSpace]

        Public ReadOnly Property Name As String = "Outlook"
        Public ReadOnly Property Version As String
        Public ReadOnly Property Inspectors As New Inspectors

        Public Sub New(ByVal version As String)
            Me.Version = version
        End Sub

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return mapi
        End Function
    End Class

    Public Class Inspectors
        Public Event NewInspector(ByVal Inspector As Inspector)

        ''' <summary>Opens a window on the item, as Outlook does when a mail or contact is opened.</summary>
        Public Function Add(ByVal item As Object) As Inspector
            Dim window As New Inspector With {.CurrentItem = item}
            RaiseEvent NewInspector(window)
            Return window
        End Function
    End Class

    Public Class Inspector
        Public Event Close()

        Public Property CurrentItem As Object
        Public ReadOnly Property CommandBars As New CommandBars("Menu Bar")

        Public Sub OnClose()
            RaiseEvent Close()
        End Sub
    End Class

    Public Class MailItem
        Public Event Open(ByRef Cancel As Boolean)
        Public Event ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean)
        Public Event Send(ByRef Cancel As Boolean)

        Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olMail
        Public Property Subject As String = ""
        Public Property Sensitivity As OlSensitivity = OlSensitivity.olNormal
        Public ReadOnly Property Attachments As New Attachments

        Public Sub Save()
            ' This stub only prints the sensitivity, where Outlook's MailItem.Save stores the item
            ' in its folder.
            Console.WriteLine("mail saved: " & Sensitivity.ToString())
        End Sub

        ''' <summary>Raises Open; True when a handler cancels it.</summary>
        Public Function OnOpen() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent Open(cancel)
            Return cancel
        End Function

        Public Function OnSend() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent Send(cancel)
            Return cancel
        End Function
    End Class

    Public Class Attachments
        Implements IEnumerable
        Private ReadOnly items As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>Copies the file's content into the mail, so the file may be deleted next.</summary>
        Public Function Add(ByVal Source As String) As Attachment
            Dim item As New Attachment With {.DisplayName = Path.GetFileName(Source), .Content = File.ReadAllBytes(Source)}
            items.Add(item)
            Return item
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class Attachment
        Friend Content As Byte()
        Public Property DisplayName As String

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, Content)
        End Sub
    End Class

    Public Class ContactItem
        Public Event Open(ByRef Cancel As Boolean)
        Public Event Close(ByRef Cancel As Boolean)

        Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olContact
        Public Property Body As String = ""
        Public Property Sensitivity As OlSensitivity = OlSensitivity.olNormal
        Public Property User4 As String = ""

        Public Sub Save()
            ' Only the sensitivity is printed, where Outlook's ContactItem.Save stores the contact
            ' in its folder.
            Console.WriteLine("contact saved: " & Sensitivity.ToString())
        End Sub

        Public Function OnOpen() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent Open(cancel)
            Return cancel
        End Function

        Public Function OnClose() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent Close(cancel)
            Return cancel
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly defaults As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            ' Each default folder starts empty and is made on first request, while Outlook's
            ' default folders hold the profile's stored items.
            If Not defaults.ContainsKey(FolderType) Then
                defaults(FolderType) = New MAPIFolder With {.DefaultItemType = If(FolderType = OlDefaultFolders.olFolderContacts, OlItemType.olContactItem, OlItemType.olMailItem)}
            End If
            Return defaults(FolderType)
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String) As MAPIFolder
            ' Every entry ID throws here, unlike Outlook, which returns the folder that has that
            ' ID.
            Throw New ArgumentException("No folder has the entry ID " & EntryIDFolder)
        End Function
    End Class

    Public Class MAPIFolder
        Public Property DefaultItemType As OlItemType
        Public ReadOnly Property Items As New List(Of Object)
        Public ReadOnly Property Folders As New List(Of MAPIFolder)
    End Class
End Namespace
