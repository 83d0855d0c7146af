' Stand-in for Word (Microsoft.Office.Interop.Word): documents with a save format, the
' selection's InsertFile, the customization context and DocumentBeforeSave.
Namespace Microsoft.Office.Interop.Word
    Public Class Application
        Inherits OfficeStandIn.HostApplication

        Public Event DocumentBeforeSave(ByVal Doc As Document, ByRef SaveAsUI As Boolean, ByRef Cancel As Boolean)

        Public Property CustomizationContext As Object
        ''' <summary>
        ''' A plain string here, where Word's NormalTemplate gives a Template object.
        ''' </summary>
        Public ReadOnly Property NormalTemplate As Object = "Normal"
        Public ReadOnly Property Documents As OfficeStandIn.Documents(Of Document)
        Public ReadOnly Property Selection As New Selection(Me)

        Public Sub New(ByVal version As String)
            MyBase.New("Microsoft Word", version, "Menu Bar")
            Documents = New OfficeStandIn.Documents(Of Document)(Me)
        End Sub

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Active
            End Get
        End Property

        Protected Overrides ReadOnly Property NewName As String = "Document"

        Protected Overrides Function NewDocument() As OfficeStandIn.HostDocument
            Return New Document
        End Function

        Friend Overrides Function FormatOf(ByVal extension As String) As Integer
            Select Case extension
                Case "doc" : Return 0
                Case "docx" : Return 12
                Case Else : Return If(Val(Version) >= 12, 12, 0)
            End Select
        End Function

        Friend Overrides Function BeforeSave(ByVal doc As OfficeStandIn.HostDocument, ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent DocumentBeforeSave(doc, saveAsUI, cancel)
            Return cancel
        End Function
    End Class

    Public Class Document
        Inherits OfficeStandIn.HostDocument

        Public ReadOnly Property SaveFormat As Integer
            Get
                Return Format
            End Get
        End Property
    End Class

    Public Class Selection
        Private ReadOnly host As Application

        Friend Sub New(ByVal host As Application)
            Me.host = host
        End Sub

        ''' <summary>Puts the file's text into the active document.</summary>
        Public Sub InsertFile(ByVal FileName As String)
            Dim doc As Document = host.ActiveDocument
            ' This stub appends the file's raw text at the end, while Word inserts the file's
            ' converted content at the selection.
            doc.Text &= File.ReadAllText(FileName)
            doc.Saved = False
        End Sub
    End Class
End Namespace
