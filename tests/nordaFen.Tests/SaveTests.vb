Imports Word = Microsoft.Office.Interop.Word

Public Class SaveTests
    <Fact>
    Public Sub NewWordDocumentIsStoredClosedAndTempRemoved()
        Dim app As New Word.Application("14.0")
        Dim addIn As New nordaFen.Connect
        Dim custom As Array = New Object() {}
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, addIn, custom)
        Dim doc = app.Add()
        doc.Text = "Hello"
        addIn.OnButtonSaveAsNDVersion(Nothing)
        Assert.Equal(0, app.Documents.Count)
    End Sub
End Class
