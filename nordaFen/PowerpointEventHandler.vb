Public Class PowerpointEventHandler
    Const OFFICE2003 As Integer = 10
    Const OFFICE2007 As Integer = 12
    Const OFFICE2010 As Integer = 14

    Private connectObject As Connect
    Private WithEvents applicationObject As Microsoft.Office.Interop.PowerPoint.Application

    Public Sub New(ByRef appObj As Microsoft.Office.Interop.PowerPoint.Application, _
                   ByRef conObj As Connect)
        applicationObject = appObj
        connectObject = conObj
    End Sub
    
    ''' <summary>
    ''' Runs only up to OFFICE2010.
    ''' </summary>
    Private Sub applicationObject_PresentationBeforeSave(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                                         ByRef Cancel As Boolean) _
                                                         Handles applicationObject.PresentationBeforeSave
        '-----------------------------
        'Wir behandeln nur Dokumente, bei denen kein SaveAs Dialog angezeigt wird.
        'Außerdem wird hier in der Outlook Temp gesucht. Dort stehen alle Anhänge.
        'In Office 2007 Floss die Suche auch im ContentOutlook-Verzeichnis
        '------------------------
        If connectObject.GetApplicationVersion > OFFICE2010 Then Exit Sub
        ' This event has no SaveAsUI flag, so a Save As of a presentation lying in an Outlook
        ' attachment temp folder is cancelled as well as a plain save.
        If InStr(Pres.Path, "Temporary Internet Files\OLK") > 0 Or InStr(Pres.Path, "Temporary Internet Files\Content.Outlook") > 0 Then
            Cancel = True
        End If
    End Sub
End Class
