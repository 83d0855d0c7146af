Imports System.Reflection
Imports nordaFen
Imports nordaFenCommon

''' <summary>
''' The licence-gated jobs (5, 6, 9 to 13), tried unlicensed with their settings stored on: each
''' stops at the gate.
''' </summary>
Public Class LicenceTests
    Inherits AddInTest

    ''' <summary>
    ''' Saves five licence-gated settings as on before any host starts, so each test's add-in loads
    ''' them when it connects; with no licence stored, the tests expect every job they switch on to
    ''' behave as if it were off.
    ''' </summary>
    Public Sub New()
        Settings(Sub()
                     Sys.USEMACPAC_NEW = True
                     Sys.USEWORDNEWMACPAC_NEW = True
                     Sys.USEOUTLOOKSYNC_NEW = True
                     Sys.USECONTACTEASE_NEW = True
                     Sys.FORCEWORDCOMPATABILITY_NEW = True
                 End Sub)
    End Sub

    <Fact>
    Public Sub MacPacButtonHiddenAndMacroNotRun()
        Dim office As New Host("Word", "14.0")
        office.Execute("ribbon")
        ' The ndPPnewMacPac button is listed as not visible: its getVisible callback answers False
        ' although USEMACPAC_NEW was saved as True.
        Assert.Contains("ndPPnewMacPac ""New MacPac Document"" visible False", Output.ToString())
        office.Execute("open " & NewFile("store/memo.v1.docx", "Stored"))
        office.Execute("project mpNDI")
        office.Execute("project TemplateProject")
        ' Even with the mpNDI project loaded beside TemplateProject, the save-as runs
        ' Ndint.FileSaveAs and never mdlFc.FileSaveAs.
        office.Execute("click nordaFenSaveAs")
        Assert.DoesNotContain("mdlFc.FileSaveAs", Output.ToString())
        Assert.Contains("macro run: Ndint.FileSaveAs", Output.ToString())
    End Sub

    <Fact>
    Public Sub CompatibilityIsNotForced()
        Dim office As New Host("Word", "14.0")
        office.Execute("new")
        office.Execute("click nordaFenSaveAs")
        ' The new document is still stored as .docx although FORCEWORDCOMPATABILITY_NEW was saved
        ' on.
        Assert.EndsWith(".docx", Stored().Single())
    End Sub

    <Fact>
    Public Sub WordGuardAsksNothingAndCancels()
        Dim office As New Host("Word", "10.0")
        office.Execute("open " & NewFile("Temporary Internet Files\OLK12\memo.doc", "Attached"))
        office.Execute("type more")
        Using answers As New Answers()
            office.Execute("save")
            ' An Answers with nothing queued closes and counts any dialog, so zero proves the save
            ' raised none; the file under the OLK12 folder then reports not saved.
            Assert.Equal(0, answers.Asked)
        End Using
        Assert.Contains("not saved", Output.ToString())
    End Sub

    <Fact>
    Public Sub OutlookLeavesMailAndContactAsTheyAreAndMakesNoTimer()
        Dim office As New Host("Outlook", "14.0")
        office.Execute("compose Confidential offer")
        office.Execute("send")
        ' The word Confidential in the subject leaves the sensitivity at olNormal, and closing the
        ' contact afterwards prints no save.
        Assert.Contains("sent with sensitivity olNormal", Output.ToString())
        office.Execute("contact private number")
        office.Execute("close")
        Assert.DoesNotContain("contact saved", Output.ToString())
        ' Reads the private olkEventHandler field and its non-public MyTimer property by
        ' reflection; the timer must still be Nothing.
        Dim handler As Object = GetType(Connect).GetField("olkEventHandler", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(office.AddIn)
        Assert.Null(handler.GetType().GetProperty("MyTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(handler))
    End Sub
End Class
