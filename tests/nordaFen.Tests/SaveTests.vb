Imports nordaFen
Imports Word = Microsoft.Office.Interop.Word

''' <summary>Save as new version (jobs 5, 6 and 12) and the settings reload before an action (14).</summary>
Public Class SaveTests
    Inherits AddInTest

    <Fact>
    Public Sub NewWordDocumentIsStoredClosedAndTempRemoved()
        ' Connects without a Host, so there is no ribbon and the save handler is called directly
        ' with no control.
        Dim app As New Word.Application("14.0")
        Dim addIn As New Connect
        Dim custom As Array = New Object() {}
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, addIn, custom)
        app.Add().Text = "Hello"
        addIn.OnButtonSaveAsNDVersion(Nothing)
        ' The stored file keeps the typed text, the document is closed afterwards, and no .tmp
        ' file is left.
        Assert.Equal("Hello", File.ReadAllText(Path.Combine(Store, Stored().Single())))
        Assert.Equal(0, app.Documents.Count)
        Assert.Empty(Directory.GetFiles(Work, "*.tmp"))
    End Sub

    <Theory>
    <InlineData("Excel", "xlsx")>
    <InlineData("PowerPoint", "pptx")>
    Public Sub NewExcelAndPowerPointDocumentsAreStored(ByVal hostName As String, ByVal extension As String)
        Dim office As New Host(hostName, "14.0")
        office.Execute("new")
        office.Execute("type Figures")
        office.Execute("click nordaFenSaveAs")
        ' A new workbook or presentation is stored under the extension of the default format.
        Assert.EndsWith("." & extension, Stored().Single())
    End Sub

    <Theory>
    <InlineData("No", ".doc")>
    <InlineData("Yes", ".docx")>
    <InlineData("Cancel", Nothing)>
    Public Sub OldFormatIsConvertedOnYesKeptOnNoAndCancelChangesNothing(ByVal answer As String, ByVal storedExtension As String)
        ' A .doc raises one question: Yes stores a .docx copy, No stores the .doc as it is, and
        ' Cancel stores nothing and keeps the document open.
        Dim office As New Host("Word", "14.0")
        office.Execute("open " & NewFile("memo.doc", "Old"))
        Using answers As New Answers(answer)
            office.Execute("click nordaFenSaveAs")
            Assert.Equal(1, answers.Asked)
        End Using
        If storedExtension Is Nothing Then
            Assert.Empty(Stored())
            Assert.Equal(1, CType(office.Application, Word.Application).Documents.Count)
        Else
            Assert.EndsWith(storedExtension, Stored().Single())
        End If
    End Sub

    <Fact>
    Public Sub CancelledUploadRemovesConvertedCopyAndReopensDocument()
        ' A store folder that is a file can't take the upload, so the store cancels it.
        Directory.Delete(Store)
        File.WriteAllText(Store, "")
        Dim office As New Host("Word", "14.0")
        Dim memo As String = NewFile("memo.doc", "Old")
        office.Execute("open " & memo)
        Using answers As New Answers("Yes")
            office.Execute("click nordaFenSaveAs")
        End Using
        Dim app As Word.Application = office.Application
        ' After the refused upload, memo.doc is the active document again and neither the
        ' converted .docx nor a .tmp file is left in the work folder.
        Assert.Equal(Path.GetFullPath(memo), Path.GetFullPath(app.ActiveDocument.FullName))
        Assert.Empty(Directory.GetFiles(Work, "*.docx"))
        Assert.Empty(Directory.GetFiles(Work, "*.tmp"))
    End Sub

    <Fact>
    Public Sub StoredDocumentRunsNativeMacroWithVBProjectAccessPutBack()
        ' Reads AccessVBOM for Word 14.0 under HKLM first; with TemplateProject loaded the native
        ' Ndint.FileSaveAs runs, and the value afterwards must equal the one before, even when it
        ' was absent.
        Dim accessKey As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\Office\14.0\Word\Security"
        Dim before As Object = Microsoft.Win32.Registry.GetValue(accessKey, "AccessVBOM", Nothing)
        Dim office As New Host("Word", "14.0")
        office.Execute("open " & NewFile("store/memo.v1.docx", "Stored"))
        office.Execute("project TemplateProject")
        office.Execute("click nordaFenSaveAs")
        Assert.Contains("macro run: Ndint.FileSaveAs", Output.ToString())
        Assert.Equal(before, Microsoft.Win32.Registry.GetValue(accessKey, "AccessVBOM", Nothing))
    End Sub

    <Fact>
    Public Sub StoredDocumentWithoutMacroGoesThroughSaveAsDialog()
        Dim office As New Host("Word", "14.0")
        office.Execute("open " & NewFile("store/letter.v1.docx", "Stored"))
        ' Without TemplateProject there is no macro to run, so the single dialog, answered Save,
        ' writes letter.v1.docx to My Documents; Finally removes that file even if an assertion
        ' fails.
        Dim saved As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "letter.v1.docx")
        Try
            Using answers As New Answers("Save")
                office.Execute("click nordaFenSaveAs")
                Assert.Equal(1, answers.Asked)
            End Using
            Assert.Equal("Stored", File.ReadAllText(saved))
            Assert.DoesNotContain("macro run", Output.ToString())
        Finally
            File.Delete(saved)
        End Try
    End Sub

    <Theory>
    <InlineData("Word", "10.0", "OLK12", "memo.doc")>
    <InlineData("Excel", "10.0", "OLK12", "book.xls")>
    <InlineData("PowerPoint", "10.0", "OLK12", "deck.ppt")>
    <InlineData("Word", "14.0", "Content.Outlook\AB12", "memo.docx")>
    <InlineData("Excel", "12.0", "Content.Outlook\AB12", "book.xlsx")>
    <InlineData("PowerPoint", "14.0", "Content.Outlook\AB12", "deck.pptx")>
    Public Sub VersionsUpTo14DoNotSaveInOutlookAttachmentFolders(ByVal hostName As String, ByVal version As String, ByVal folder As String, ByVal fileName As String)
        ' For each host and version, a file under an attachment folder beneath Temporary Internet
        ' Files keeps its text through type and save, while a file of the same name in the work
        ' folder takes the typed text, giving Localmore.
        Dim office As New Host(hostName, version)
        Dim attached As String = NewFile("Temporary Internet Files\" & folder & "\" & fileName, "Attached")
        office.Execute("open " & attached)
        office.Execute("type more")
        office.Execute("save")
        office.Execute("open " & NewFile(fileName, "Local"))
        office.Execute("type more")
        office.Execute("save")
        Assert.Equal("Attached", File.ReadAllText(attached.Replace("\"c, "/"c)))
        Assert.Equal("Localmore", File.ReadAllText(Path.Combine(Work, fileName)))
    End Sub

    <Fact>
    Public Sub SettingsSavedAfterLoadApplyToNextAction()
        Dim office As New Host("Word", "14.0")
        ' Settings saved after the host loaded turn USENATIVEND off; the next click must reload
        ' them, so the macro is not run and one dialog appears instead, answered Cancel.
        Settings(Sub() nordaFenCommon.Sys.USENATIVEND_NEW = False)
        office.Execute("open " & NewFile("store/memo.v1.docx", "Stored"))
        office.Execute("project TemplateProject")
        Using answers As New Answers("Cancel")
            office.Execute("click nordaFenSaveAs")
            Assert.Equal(1, answers.Asked)
        End Using
        Assert.DoesNotContain("macro run", Output.ToString())
    End Sub
End Class
