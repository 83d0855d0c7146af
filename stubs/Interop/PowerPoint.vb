' Stand-in for PowerPoint (Microsoft.Office.Interop.PowerPoint): presentations and
' PresentationBeforeSave.
Namespace Microsoft.Office.Interop.PowerPoint
    Public Class Application
        Inherits OfficeStandIn.HostApplication

        Public Event PresentationBeforeSave(ByVal Pres As Presentation, ByRef Cancel As Boolean)

        Public ReadOnly Property Presentations As OfficeStandIn.Documents(Of Presentation)

        Public Sub New(ByVal version As String)
            MyBase.New("Microsoft PowerPoint", version, "Menu Bar")
            Presentations = New OfficeStandIn.Documents(Of Presentation)(Me)
        End Sub

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Return Active
            End Get
        End Property

        Protected Overrides ReadOnly Property NewName As String = "Presentation"

        Protected Overrides Function NewDocument() As OfficeStandIn.HostDocument
            Return New Presentation
        End Function

        Friend Overrides Function FormatOf(ByVal extension As String) As Integer
            ' Every presentation gets format 0 whatever its extension, while PowerPoint's SaveAs
            ' takes its own ppSaveAs file type values.
            Return 0
        End Function

        Friend Overrides Function BeforeSave(ByVal doc As OfficeStandIn.HostDocument, ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent PresentationBeforeSave(doc, cancel)
            Return cancel
        End Function
    End Class

    Public Class Presentation
        Inherits OfficeStandIn.HostDocument
    End Class
End Namespace
