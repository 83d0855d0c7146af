Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports nordaFen
Imports Word = Microsoft.Office.Interop.Word

''' <summary>Load, ribbon, insert button visibility, the legacy button, unload and RenameDlg (jobs 1-4, 15, 16).</summary>
Public Class LoadTests
    Inherits AddInTest

    ''' <summary>
    ''' A ribbon that only records whether the add-in called Invalidate on it.
    ''' </summary>
    Private Class RecordingRibbon
        Implements IRibbonUI
        Public Invalidated As Boolean

        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Invalidated = True
        End Sub
    End Class

    ''' <summary>
    ''' Connects a fresh Connect without a Host: the ribbon goes to OnLoad first, so it is already
    ''' held when OnConnection runs in after-startup mode with an empty custom array.
    ''' </summary>
    Private Shared Function Load(ByVal app As Object, ByVal ribbon As IRibbonUI) As Connect
        Dim addIn As New Connect
        Dim custom As Array = New Object() {}
        addIn.OnLoad(ribbon)
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, addIn, custom)
        Return addIn
    End Function

    <Fact>
    Public Sub KnownHostInvalidatesRibbonAndUnknownHostDoesNothing()
        Dim ribbon As New RecordingRibbon
        Load(New Word.Application("14.0"), ribbon)
        Assert.True(ribbon.Invalidated)
        ribbon = New RecordingRibbon
        ' An anonymous object with only Name and Version is passed as the host; the add-in leaves
        ' the ribbon alone and returns an empty string for the ribbon ID "".
        Dim addIn As Connect = Load(New With {.Name = "Visio", .Version = "14.0"}, ribbon)
        Assert.False(ribbon.Invalidated)
        Assert.Equal("", addIn.GetCustomUI(""))
    End Sub

    <Fact>
    Public Sub HostSwitchedOffGetsNoRibbonAndNoHandler()
        ' USEWORD_NEW is saved False before either host starts: the 14.0 host gets no ribbon XML,
        ' and the 11.0 host's File menu has no such control, so the menu command prints an error
        ' instead of saving.
        Settings(Sub() nordaFenCommon.Sys.USEWORD_NEW = False)
        Dim office As New Host("Word", "14.0")
        Assert.Contains("ribbon Microsoft.Word.Document: none", Output.ToString())
        office = New Host("Word", "11.0")
        office.Execute("menu")
        Assert.Contains("error: No control Save As New NetDocs Version...", Output.ToString())
    End Sub

    <Fact>
    Public Sub RibbonCallbacksAreConnectMethodsForEachHostVersionAndWindow()
        Dim callbacks As String() = GetType(Connect).GetMethods().Select(Function(m) m.Name).ToArray()
        For Each hostName As String In {"Word", "Excel", "PowerPoint", "Outlook"}
            For Each version As String In {"11.0", "12.0", "14.0"}
                ' Each Host already loads its own add-in; a second Connect is connected here to
                ' that host's Application with no ribbon, and its GetCustomUI is read directly.
                Dim addIn As Connect = Load(New Host(hostName, version).Application, Nothing)
                ' Outlook is asked for its mail read and mail compose ribbons; the other hosts are
                ' asked for the empty ID.
                For Each ribbonId As String In If(hostName = "Outlook", {"Microsoft.Outlook.Mail.Read", "Microsoft.Outlook.Mail.Compose"}, {""})
                    Dim xml As String = addIn.GetCustomUI(ribbonId)
                    ' Version 11.0 must give empty XML for every ID, so there is nothing to parse.
                    If version = "11.0" Then
                        Assert.Equal("", xml)
                        Continue For
                    End If
                    ' Collects each onLoad, onAction and getVisible value on the root and all its
                    ' descendants; every one must name a public method of Connect, and OnLoad must
                    ' be among them.
                    Dim names = XElement.Parse(xml).DescendantsAndSelf().SelectMany(Function(e) e.Attributes()).
                        Where(Function(a) {"onLoad", "onAction", "getVisible"}.Contains(a.Name.LocalName)).Select(Function(a) a.Value).ToArray()
                    Assert.Contains("OnLoad", names)
                    Assert.All(names, Sub(name) Assert.Contains(name, callbacks))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub InsertButtonFollowsUseInsertNDPerHost()
        Dim office As New Host("Word", "14.0")
        office.Execute("ribbon")
        Assert.Contains("nordaFenInsert ""Insert from NetDocs"" visible True", Output.ToString())
        ' The four insert settings are saved off after the first host has loaded; each host made
        ' below reads them when it starts.
        Settings(Sub()
                     nordaFenCommon.Sys.USEWORDINSERTND_NEW = False
                     nordaFenCommon.Sys.USEEXCELINSERTND_NEW = False
                     nordaFenCommon.Sys.USEPOWERPOINTINSERTND_NEW = False
                     nordaFenCommon.Sys.USEOUTLOOKINSERTND_NEW = False
                 End Sub)
        For Each hostName As String In {"Word", "Excel", "PowerPoint"}
            ' Clears the captured output so each Contains sees only the listing of the host just
            ' made.
            Output.GetStringBuilder().Clear()
            office = New Host(hostName, "14.0")
            office.Execute("ribbon")
            Assert.Contains("nordaFenInsert ""Insert from NetDocs"" visible False", Output.ToString())
        Next
        office = New Host("Outlook", "14.0")
        ' Outlook's insert button is checked on the compose window: Open replaces the explorer's
        ' buttons with those of the compose ribbon, which ribbon then lists.
        office.Execute("compose Note")
        office.Execute("ribbon")
        Assert.Contains("ndPPOutlookInsert ""Attach from NetDocs"" visible False", Output.ToString())
    End Sub

    <Fact>
    Public Sub LegacyButtonGoesAfterSaveAsOrFirstAndReplacesOlderCopies()
        Dim addIn As New Connect
        Dim bars As New CommandBars("Menu Bar")
        Dim fileMenu As CommandBarPopup = bars("Menu Bar").Controls("&File")
        ' The returned button's Index is its position after Save &As... in the File menu, and 1
        ' when no control has the given caption.
        Assert.Equal(3, addIn.AddMenuButton(fileMenu, "Save &As...").Index)
        Assert.Equal(1, addIn.AddMenuButton(fileMenu, "Missing").Index)
        addIn.AddMenuButton(fileMenu, "Save &As...")
        ' The count stays at three after a third call, and again after three more copies are added
        ' by hand, so each call removes earlier copies of the button before inserting one.
        Assert.Equal(3, fileMenu.Controls.Count)
        For i As Integer = 1 To 3
            fileMenu.Controls.Add(MsoControlType.msoControlButton).Caption = "Save As New NetDocs Version..."
        Next
        addIn.AddMenuButton(fileMenu, "Save &As...")
        Assert.Equal(3, fileMenu.Controls.Count)
    End Sub

    <Fact>
    Public Sub LegacyButtonSavesUntilShutdown()
        ' Version 11.0 uses the legacy File menu button: one .doc is stored before shutdown
        ' begins, and after OnBeginShutdown the same button stores nothing more.
        Dim office As New Host("Word", "11.0")
        office.Execute("new")
        office.Execute("menu")
        Assert.EndsWith(".doc", Stored().Single())
        office.Execute("new")
        Dim custom As Array = New Object() {}
        office.AddIn.OnBeginShutdown(custom)
        office.Execute("menu")
        Assert.Single(Stored())
    End Sub

    <Fact>
    Public Sub RenameDlgTakesOkOnlyWithANameAndCancelGivesNothing()
        ' The first answer presses OK with the name box empty, which must leave the dialog open so
        ' the second answer can type report and press OK; SetExt's extension is then appended,
        ' giving report.pdf.
        Using dialog As New RenameDlg, answers As New Answers("OK", "report|OK")
            dialog.SetExt("pdf")
            Assert.Equal(DialogResult.OK, dialog.ShowDialog())
            Assert.Equal(2, answers.Asked)
            Assert.Equal("report.pdf", dialog.NewName)
        End Using
        ' Pressing Cancel after typing a name still leaves NewName empty.
        Using dialog As New RenameDlg, answers As New Answers("report|Cancel")
            Assert.Equal(DialogResult.Cancel, dialog.ShowDialog())
            Assert.Equal("", dialog.NewName)
        End Using
    End Sub
End Class
