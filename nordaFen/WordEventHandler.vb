' Intercepts Word's DocumentBeforeSave event for documents stored in Outlook's temporary
' attachment folders, then either prompts the user or cancels the save depending on
' nordaFenCommon.Sys.USEMACPAC. It can also switch Word's CustomizationContext to the Normal
' template and later restore it, keeping the earlier context in oldContext between calls.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word

Public Class WordEventHandler
    Private Const OFFICE2003 As Integer = 10
    Private Const OFFICE2007 As Integer = 12
    Private Const OFFICE2010 As Integer = 14
    Dim connectObject As Connect
    Dim oldContext As Object
    Private WithEvents applicationObject As Application

    ''' <summary>
    ''' Assigning the WithEvents field connects the DocumentBeforeSave handler below to this
    ''' Application.
    ''' </summary>
    Sub New(ByRef appObj As Application, ByRef conObj As Connect)
        applicationObject = appObj
        connectObject = conObj
    End Sub
    ''' <summary>
    ''' True saves the current context and switches to Normal; False restores whatever
    ''' SetContextNormal(True) saved, so the True call must come first. On Error Resume Next skips
    ''' any failing assignment.
    ''' </summary>
    Public Sub SetContextNormal(ByVal notreset As Boolean)
        On Error Resume Next

        If notreset = False Then
            applicationObject.CustomizationContext = oldContext
        Else
            oldContext = applicationObject.CustomizationContext
            applicationObject.CustomizationContext = applicationObject.NormalTemplate
        End If
    End Sub
    Private Sub applicationObject_DocumentBeforeSave(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByRef SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles applicationObject.DocumentBeforeSave
        Dim Ans As MsgBoxResult
        ' Save As dialogs are left alone, and only versions up to OFFICE2010 (14) are checked
        ' here.
        If SaveAsUI = True Or connectObject.GetApplicationVersion() > OFFICE2010 Then
            Exit Sub
        End If
        ' Binary comparison makes both path checks case-sensitive.
        If InStr(Doc.Path, "Temporary Internet Files\OLK", CompareMethod.Binary) > 0 Or InStr(Doc.Path, "Temporary Internet Files\Content.Outlook", CompareMethod.Binary) > 0 Then
            If nordaFenCommon.Sys.USEMACPAC = True Then
                Ans = MsgBox("Do you want to save this document into NetDocs?", MsgBoxStyle.YesNoCancel)
                ' Answering Yes here lets the save go ahead; Cancel, or No to both questions,
                ' cancels it.
                If Ans = MsgBoxResult.Cancel Then
                    Cancel = True
                    Exit Sub
                End If
                If Ans = MsgBoxResult.No Then
                    Ans = MsgBox("Do you want to save this document to ""My Documents""?", MsgBoxStyle.YesNo)
                    If Ans = MsgBoxResult.No Then
                        Cancel = True
                        Exit Sub
                    End If
                End If
            Else
                ' When USEMACPAC is off, saves from these folders are cancelled without any
                ' prompt.
                Cancel = True
                Exit Sub
            End If
        End If
    End Sub


End Class
