Imports Word = Microsoft.Office.Interop.Word

''' <summary>Insert from ND (job 7), Outlook's attachments (8) and its legacy button (4).</summary>
Public Class OutlookAndInsertTests
    Inherits AddInTest

    ''' <summary>
    ''' Writes a file straight into the store and sets its write time minutesAgo minutes back, so a
    ''' test fixes which file is newest: ages 3, 2 and 1 make the last file written the newest.
    ''' </summary>
    Private Sub StoreDocument(ByVal name As String, ByVal text As String, ByVal minutesAgo As Integer)
        File.WriteAllText(Path.Combine(Store, name), text)
        File.SetLastWriteTimeUtc(Path.Combine(Store, name), DateTime.UtcNow.AddMinutes(-minutesAgo))
    End Sub

    <Fact>
    Public Sub WordInsertsNewestAllowedDocumentOrNothing()
        StoreDocument("old.v1.docx", "Old", 3)
        StoreDocument("new.v1.docx", "New", 2)
        StoreDocument("scan.v1.pdf", "Scan", 1)
        ' scan.v1.pdf is the newest file, yet Word 14.0 inserts the text of new.v1.docx, the
        ' newest .docx, rather than old.v1.docx.
        Dim office As New Host("Word", "14.0")
        office.Execute("new")
        office.Execute("click nordaFenInsert")
        Dim app As Word.Application = office.Application
        Assert.Equal("New", app.ActiveDocument.Text)
        ' Under 11.0 the click inserts nothing, and neither host leaves an ndpp file in the work
        ' folder.
        office = New Host("Word", "11.0")
        office.Execute("new")
        office.Execute("click nordaFenInsert")
        Assert.Equal("", CType(office.Application, Word.Application).ActiveDocument.Text)
        Assert.Empty(Directory.GetFiles(Work, "ndpp*"))
    End Sub

    <Theory>
    <InlineData("Excel")>
    <InlineData("PowerPoint")>
    Public Sub ExcelAndPowerPointFetchAndDeleteTheFile(ByVal hostName As String)
        StoreDocument("sheet.v1.xlsx", "Cells", 1)
        StoreDocument("deck.v1.pptx", "Slides", 1)
        Dim office As New Host(hostName, "14.0")
        office.Execute("new")
        office.Execute("click nordaFenInsert")
        ' Excel and PowerPoint fetch a file, but their active document's text stays empty and the
        ' fetched ndpp copy is deleted.
        Assert.Equal("", CType(office.Application, OfficeStandIn.HostApplication).Active.Text)
        Assert.Empty(Directory.GetFiles(Work, "ndpp*"))
    End Sub

    <Fact>
    Public Sub ComposeMailGetsNewestDocumentUnderTheNameGiven()
        StoreDocument("old.v1.docx", "Old", 2)
        StoreDocument("scan.v1.pdf", "Scan", 1)
        Dim office As New Host("Outlook", "14.0")
        office.Execute("compose Offer")
        ' One dialog names the attachment: the newest file, scan.v1.pdf, is attached as offer.pdf,
        ' keeping the stored file's extension, and no offer copy stays in the work folder.
        Using answers As New Answers("offer|OK")
            office.Execute("click ndPPOutlookInsert")
            Assert.Equal(1, answers.Asked)
        End Using
        office.Execute("attachments")
        ' Carriage returns are removed so the check holds with either line ending.
        Assert.EndsWith("offer.pdf" & vbLf, Output.ToString().Replace(vbCr, ""))
        Assert.Empty(Directory.GetFiles(Work, "offer*"))
    End Sub

    <Fact>
    Public Sub AttachmentsAreStoredOnYesSkippedOnNoAndCancelStopsTheRest()
        Dim files As String() = {"a.txt", "b.txt", "c.txt", "d.txt"}.Select(Function(f) NewFile("in/" & f, f)).ToArray()
        Dim office As New Host("Outlook", "14.0")
        office.Execute("mail Files " & String.Join(" ", files))
        ' Yes stores a.txt as a.v1.txt, No skips b.txt, and Cancel on c.txt ends the loop, so
        ' d.txt is never asked about; no .txt copy remains in the work folder.
        Using answers As New Answers("Yes", "No", "Cancel")
            office.Execute("click nordaFenSaveAttachments")
            Assert.Equal(3, answers.Asked)
        End Using
        Assert.Equal({"a.v1.txt"}, Stored())
        Assert.Empty(Directory.GetFiles(Work, "*.txt"))
    End Sub

    <Fact>
    Public Sub OldOutlookGivesEachOpenedMailTheLegacyButton()
        Dim office As New Host("Outlook", "11.0")
        ' The first mail is closed and a second opened, so the 11.0 legacy button acts on the
        ' window now open: only b.txt is stored.
        office.Execute("mail First " & NewFile("in/a.txt", "A"))
        office.Execute("close")
        office.Execute("mail Second " & NewFile("in/b.txt", "B"))
        Using answers As New Answers("Yes")
            office.Execute("menu")
        End Using
        Assert.Equal({"b.v1.txt"}, Stored())
    End Sub
End Class
