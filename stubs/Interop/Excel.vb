' Stand-in for Excel (Microsoft.Office.Interop.Excel): workbooks with a file format and
' WorkbookBeforeSave.
Namespace Microsoft.Office.Interop.Excel
    Public Class Application
        Inherits OfficeStandIn.HostApplication

        Public Event WorkbookBeforeSave(ByVal Wb As Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)

        Public ReadOnly Property Workbooks As OfficeStandIn.Documents(Of Workbook)

        Public Sub New(ByVal version As String)
            MyBase.New("Microsoft Excel", version, "Worksheet Menu Bar")
            Workbooks = New OfficeStandIn.Documents(Of Workbook)(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' With no workbook open this stub throws InvalidOperationException, unlike Excel,
                ' whose ActiveWorkbook then returns Nothing.
                Return Active
            End Get
        End Property

        Protected Overrides ReadOnly Property NewName As String = "Book"

        Protected Overrides Function NewDocument() As OfficeStandIn.HostDocument
            Return New Workbook
        End Function

        Friend Overrides Function FormatOf(ByVal extension As String) As Integer
            Select Case extension
                Case "xls" : Return 56
                Case "xlsx" : Return 51
                Case Else : Return If(Val(Version) >= 12, 51, 56)
            End Select
        End Function

        Friend Overrides Function BeforeSave(ByVal doc As OfficeStandIn.HostDocument, ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeSave(doc, saveAsUI, cancel)
            Return cancel
        End Function
    End Class

    Public Class Workbook
        Inherits OfficeStandIn.HostDocument

        Public ReadOnly Property FileFormat As Integer
            Get
                Return Format
            End Get
        End Property
    End Class
End Namespace
