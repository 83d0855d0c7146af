Public Class ExcelEventHandler
    Const OFFICE2003 As Integer = 10
    Const OFFICE2007 As Integer = 12
    Const OFFICE2010 As Integer = 14

    Private connectObject As Connect
    Private WithEvents applicationObject As Microsoft.Office.Interop.Excel.Application

    Public Sub New(ByRef appObj As Microsoft.Office.Interop.Excel.Application, _
                   ByRef conObj As Connect)
        applicationObject = appObj
        connectObject = conObj
    End Sub
    
    ''' <summary>
    ''' Only plain saves are checked. Saves that show the Save As dialog, and any version above
    ''' OFFICE2010, return before the path test.
    ''' </summary>
    Private Sub applicationObject_WorkbookBeforeSave(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, _
                                                        ByVal SaveAsUI As Boolean, _
                                                        ByRef Cancel As Boolean) _
                                                        Handles applicationObject.WorkbookBeforeSave
        '-----------------------------
        'Wir behandeln nur Dokumente, bei denen kein SaveAs Dialog angezeigt wird.
        'Außerdem wird hier in der Outlook Temp gesucht. Dort stehen alle Anhänge.
        'In Office 2007 Floss die Suche auch im ContentOutlook-Verzeichnis
        '---------------------
        If SaveAsUI Or connectObject.GetApplicationVersion > OFFICE2010 Then Exit Sub
        ' A workbook whose path lies in either Outlook attachment temp folder has its save
        ' cancelled, so edits are not written to the temp copy.
        If InStr(Wb.Path, "Temporary Internet Files\OLK") > 0 Or InStr(Wb.Path, "Temporary Internet Files\Content.Outlook") > 0 Then
            Cancel = True
        End If
    End Sub
End Class
