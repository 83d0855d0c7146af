''' <summary>
''' Plain holder for a document's name, folder, full path and saved flag.
''' </summary>
Public Class ActiveDocumentWrapper
    Public Name As String
    Public FullName As String
    Public Path As String
    Public Saved As Boolean
End Class
