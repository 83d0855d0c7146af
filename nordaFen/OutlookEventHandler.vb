' Tracks the mail and contact opened in Outlook inspectors, plus a repeating timer, to apply
' sensitivity rules. Mails whose subject mentions "confidential" or "private" get that
' sensitivity, and contacts are kept in step with a leading keyword in their body. NewInspector
' stores the newest mail or contact and its inspector in WithEvents fields, so their Open, Send
' and Close events reach this class until the inspector closes and the fields are cleared. Before
' OFFICE2007 an opened mail gets a File menu button that saves chosen attachments to TEMP and
' hands each to Connect as a new version. When sync and a rule are enabled, the timer walks
' configured folder trees, applying the same rules to stored items.
Imports System.Timers
Imports System.Runtime.InteropServices

Public Class OutlookEventHandler
    Const OFFICE2007 As Integer = 12

    Private connectObject As Connect
    Private applicationObject As Microsoft.Office.Interop.Outlook.Application
    Private WithEvents objInspectors As Microsoft.Office.Interop.Outlook.Inspectors
    Private WithEvents objMailInspector As Microsoft.Office.Interop.Outlook.Inspector
    Private WithEvents objContactInspector As Microsoft.Office.Interop.Outlook.Inspector
    Private WithEvents objMailItem As Microsoft.Office.Interop.Outlook.MailItem
    Private WithEvents objContactItem As Microsoft.Office.Interop.Outlook.ContactItem
    ''' <summary>
    ''' Holds only the most recently added menu button; assigning a new one moves the Click handler
    ''' to it.
    ''' </summary>
    Private WithEvents MyButton As Microsoft.Office.Core.CommandBarButton
    Private WithEvents MyTimer As System.Timers.Timer
    ''' <summary>
    ''' Major version parsed from the first two characters of the version string, e.g. "14.0.6023"
    ''' gives 14; compared with OFFICE2007.
    ''' </summary>
    Private applicationVersion As Integer
    ''' <summary>
    ''' Set while a timer scan runs, so ticks that arrive meanwhile return at once instead of
    ''' scanning the same folders again.
    ''' </summary>
    Private TimerMUTEX As Boolean

    Public Sub New(ByRef appObj As Microsoft.Office.Interop.Outlook.Application, _
                   ByRef conObj As Connect)
        applicationObject = appObj
        connectObject = conObj
        objInspectors = applicationObject.Inspectors

        applicationVersion = CInt(Mid(applicationObject.Version, 1, 2))

        ' The timer is created only when sync is on and at least one rule applies; otherwise it
        ' stays Nothing and no background scan happens.
        If nordaFenCommon.Sys.USEOUTLOOKSYNC = True And (nordaFenCommon.Sys.SETPRIVATECONFCONTACT = True Or nordaFenCommon.Sys.SETPRIVATECONFMAIL = True) Then
            TimerMUTEX = False
            ' TIMERINTERVAL is in seconds, e.g. 30 becomes 30000 ms; AutoReset makes the timer
            ' fire again after every interval.
            MyTimer = New System.Timers.Timer(nordaFenCommon.Sys.TIMERINTERVAL * 1000)
            MyTimer.AutoReset = True
            MyTimer.Enabled = True
            MyTimer.Start()
        Else
            MyTimer = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Reloads configuration for each new inspector, then keeps only the newest mail or contact.
    ''' Opening a second mail replaces the earlier references, so the first mail's events stop
    ''' reaching this class. Other item classes are ignored.
    ''' </summary>
    Private Sub objInspectors_NewInspector(ByVal Inspector As Microsoft.Office.Interop.Outlook.Inspector) Handles objInspectors.NewInspector
        connectObject.UpdateConfig()
        Select Case Inspector.CurrentItem.Class
            Case Microsoft.Office.Interop.Outlook.OlObjectClass.olMail
                objMailItem = Inspector.CurrentItem
                objMailInspector = Inspector
            Case Microsoft.Office.Interop.Outlook.OlObjectClass.olContact
                objContactItem = Inspector.CurrentItem
                objContactInspector = Inspector
        End Select
    End Sub

    ''' <summary>
    ''' Clearing both fields detaches their handlers, so OnActionSaveAsNDVersion and
    ''' OnActionInsertFromND need another mail to be opened first.
    ''' </summary>
    Private Sub objMailInspector_Close() Handles objMailInspector.Close
        objMailInspector = Nothing
        objMailItem = Nothing
    End Sub

    Private Sub objContactInspector_Close() Handles objContactInspector.Close
        objContactInspector = Nothing
        objContactItem = Nothing
    End Sub

    ''' <summary>
    ''' Only versions before OFFICE2007 get the button, placed on the File menu of the inspector's
    ''' classic command bars.
    ''' </summary>
    Private Sub objMailItem_Open(ByRef Cancel As Boolean) Handles objMailItem.Open
        If applicationVersion < OFFICE2007 Then
            'Outlook 2003, 2002, 2000, 97
            Me.MyButton = connectObject.AddMenuButton(objMailInspector.CommandBars("Menu Bar").Controls("&File"), _
                            "Save &As...")
        Else
            'Outlook 2007, 2010
        End If

    End Sub

    Private Sub objMailItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles objMailItem.ReplyAll

    End Sub

    ''' <summary>
    ''' Runs before the mail leaves, so the subject rule sets the sensitivity on the item as it is
    ''' sent.
    ''' </summary>
    Private Sub objMailItem_Send(ByRef Cancel As Boolean) Handles objMailItem.Send
        If nordaFenCommon.Sys.SETPRIVATECONFMAIL = True Then
            ProtectMail(objMailItem)
        End If
    End Sub

    ''' <summary>
    ''' The same rule runs on close as on open, so a body edited while the contact was open is
    ''' checked again as it closes.
    ''' </summary>
    Private Sub objContactItem_Close(ByRef Cancel As Boolean) Handles objContactItem.Close
        ProtectContact(objContactItem)
    End Sub

    Private Sub objContactItem_Open(ByRef Cancel As Boolean) Handles objContactItem.Open
        ProtectContact(objContactItem)
    End Sub

    Private Sub MyButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
                               ByRef CancelDefault As Boolean) _
                               Handles MyButton.Click
        OnActionSaveAsNDVersion()
    End Sub

    Public Sub OnActionSaveAsNDVersion()
        ' Needs an open tracked mail; with no attachments nothing is asked.
        If objMailItem.Attachments.Count = 0 Then Exit Sub
        Dim objAtt As Microsoft.Office.Interop.Outlook.Attachment
        Dim adWrapper As ActiveDocumentWrapper
        For Each objAtt In objMailItem.Attachments
            ' Asks once per attachment: Yes profiles it, No skips it, Cancel stops the whole loop.
            Select Case MsgBox("Profile """ & objAtt.DisplayName & """ as a new version" & vbCrLf & _
                                "to a profiled document in NetDocuments?", _
                                MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Yes
                    ' GetFileName keeps only the last path part of the display name. Names left
                    ' empty after trimming dots and spaces, e.g. ".." or " . ", are skipped before
                    ' any file is written.
                    Dim attName As String = System.IO.Path.GetFileName(objAtt.DisplayName)
                    If attName Is Nothing OrElse attName.Trim("."c, " "c) = "" Then Continue For
                    adWrapper = New ActiveDocumentWrapper
                    With adWrapper
                        .Name = attName
                        .Path = Environ("TEMP")
                        .FullName = .Path & "\" & .Name
                        .Saved = True
                    End With
                    ' The wrapper goes to Connect first, then the attachment is written to its
                    ' FullName. Only then is SaveAsNewNDVersion called, so the file exists when
                    ' that call runs.
                    connectObject.SetActiveDocument(adWrapper)
                    objAtt.SaveAsFile(adWrapper.FullName)
                    connectObject.SaveAsNewNDVersion("", 0, "", 0, False, False, False)
                    adWrapper = Nothing
                Case MsgBoxResult.No
                    'Nothing to do
                Case MsgBoxResult.Cancel
                    'Cancel everything, also interrupt For Each
                    Exit Sub
            End Select
        Next
    End Sub

    Public Sub OnActionInsertFromND(ByVal file As String)
        ' Attaches the given file to the mail last tracked; objMailItem is Nothing when no mail
        ' inspector is open.
        objMailItem.Attachments.Add(file)
    End Sub

    Private Sub ProtectMail(ByVal mail As Microsoft.Office.Interop.Outlook.MailItem)
        ' Matching ignores case and finds the word anywhere in the subject. "confidential" is
        ' tested first, so "Private and Confidential" yields olConfidential. A subject with
        ' neither word leaves the sensitivity unchanged, so it is never lowered.
        Dim subjectLCase As String = LCase(mail.Subject)
        If InStr(subjectLCase, "confidential") > 0 Then
            mail.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential
        ElseIf InStr(subjectLCase, "private") > 0 Then
            mail.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olPrivate
        End If
    End Sub

    ''' <summary>
    ''' A body starting with "private" or "confidential" sets the matching sensitivity. A private or
    ''' confidential contact whose body starts with neither gets the word of its sensitivity added.
    ''' Any failure ends the pass for this contact without rethrowing.
    ''' </summary>
    Private Sub ProtectContact(ByVal contact As Microsoft.Office.Interop.Outlook.ContactItem)
        If nordaFenCommon.Sys.SETPRIVATECONFCONTACT = True Then
            Dim bodyLCase As String
            Dim mustSave As Boolean = False
            Try
                ' TrimStart lets leading whitespace pass, so "  Private note" still counts as
                ' starting with "private". InStr = 1 is a prefix test, so "privately" also
                ' matches.
                bodyLCase = LCase(contact.Body).TrimStart()
                If InStr(bodyLCase, "private") <> 1 And InStr(bodyLCase, "confidential") <> 1 And _
                    (contact.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential Or _
                     contact.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olPrivate) Then
                    ' With USECONTACTEASE on, the keyword is added only when User4 already reads
                    ' "Private"; with it off, every private or confidential contact qualifies.
                    If (nordaFenCommon.Sys.USECONTACTEASE = True And contact.User4 = "Private") Or _
                        nordaFenCommon.Sys.USECONTACTEASE = False Then
                        ' Example: a confidential contact with body "Call Monday" becomes
                        ' "confidential", CRLF, "Call Monday" and is saved. Later passes then take
                        ' the prefix branches below.
                        Dim keyword As String = IIf(contact.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential, "confidential", "private")
                        bodyLCase = keyword + vbCrLf + bodyLCase
                        contact.Body = keyword + vbCrLf + contact.Body
                        mustSave = True
                    End If
                ElseIf InStr(bodyLCase, "private") = 1 Then
                    contact.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olPrivate
                    ' The ContactEase marker is "Private" for both private and confidential
                    ' contacts.
                    If nordaFenCommon.Sys.USECONTACTEASE = True Then contact.User4 = "Private"
                    mustSave = True
                ElseIf InStr(bodyLCase, "confidential") = 1 Then
                    contact.Sensitivity = Microsoft.Office.Interop.Outlook.OlSensitivity.olConfidential
                    If nordaFenCommon.Sys.USECONTACTEASE = True Then contact.User4 = "Private"
                    mustSave = True
                End If
                ' The prefix branches always set mustSave, so a contact whose body starts with a
                ' keyword is saved again on every pass.
                If mustSave Then contact.Save()
            Catch ex As System.Exception
            End Try

        End If

    End Sub

    Private Sub MyTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyTimer.Elapsed
        If TimerMUTEX = True Then Exit Sub
        TimerMUTEX = True
        ' Finally frees the flag even when a scan fails, so later ticks still run.
        Try
        ' Configuration is reloaded on every tick, so changed folder lists and switches take
        ' effect. If sync was turned off meanwhile, the tick does nothing.
        connectObject.UpdateConfig()
        If nordaFenCommon.Sys.USEOUTLOOKSYNC = True Then
            Dim olNameSpace As Microsoft.Office.Interop.Outlook.NameSpace
            Dim path As String
            olNameSpace = applicationObject.GetNamespace("mapi")
            If nordaFenCommon.Sys.SETPRIVATECONFCONTACT = True Then
                ' Each configured entry has its own Try, so a bad folder ID skips only that entry.
                ' "DEFAULT" means the default Contacts folder; any other value is taken as a
                ' folder entry ID.
                For Each path In nordaFenCommon.Sys.SETPRIVATECONFCONTACTFOLDERS
                    Try
                        If path = "DEFAULT" Then
                            EnumerateFolders(olNameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts))
                        Else
                            EnumerateFolders(olNameSpace.GetFolderFromID(path))
                        End If
                    Catch ex As System.Exception
                    End Try
                Next
            End If

            If nordaFenCommon.Sys.SETPRIVATECONFMAIL = True Then
                For Each path In nordaFenCommon.Sys.SETPRIVATECONFMAILFOLDERS
                    Try
                        ' For mail, "DEFAULT" covers four folders inside one Try, so a failure in
                        ' Drafts also skips Outbox, Sent Items and Inbox for that entry.
                        If path = "DEFAULT" Then
                            EnumerateFolders(olNameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts))
                            EnumerateFolders(olNameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderOutbox))
                            EnumerateFolders(olNameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail))
                            EnumerateFolders(olNameSpace.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
                        Else
                            EnumerateFolders(olNameSpace.GetFolderFromID(path))
                        End If
                    Catch ex As System.Exception
                    End Try
                Next
            End If
        End If
        Finally
            TimerMUTEX = False
        End Try
    End Sub

    Private Sub EnumerateFolders(ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder)
        Dim objItem As Object
        Dim objFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        ' Items are handled only by the folder's default item type; folders of any type are still
        ' descended into below.
        Select Case folder.DefaultItemType
            Case Microsoft.Office.Interop.Outlook.OlItemType.olContactItem
                For Each objItem In folder.Items
                    Dim contact As Microsoft.Office.Interop.Outlook.ContactItem
                    ' Items that are not contacts fail the cast or the class check and are
                    ' skipped; the per-item Try keeps one failing item from ending the folder.
                    Try
                        contact = CType(objItem, Microsoft.Office.Interop.Outlook.ContactItem)
                        If contact.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olContact Then
                            ProtectContact(contact)
                        End If
                        ' Pauses 100 ms per item on the timer's thread, so a folder of 600
                        ' contacts takes at least a minute per scan.
                        Sleep(100)
                    Catch ex As System.Exception
                    End Try

                Next
            Case Microsoft.Office.Interop.Outlook.OlItemType.olMailItem
                For Each objItem In folder.Items
                    Dim mail As Microsoft.Office.Interop.Outlook.MailItem
                    Try
                        mail = CType(objItem, Microsoft.Office.Interop.Outlook.MailItem)
                        If mail.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olMail Then
                            ' A stored mail keeps the new sensitivity only once it is saved.
                            Dim sensitivity As Microsoft.Office.Interop.Outlook.OlSensitivity = mail.Sensitivity
                            ProtectMail(mail)
                            If mail.Sensitivity <> sensitivity Then mail.Save()
                        End If
                        Sleep(100)
                    Catch ex As System.Exception
                    End Try

                Next
        End Select
        ' Recurses depth-first into every subfolder, so a configured root covers its whole tree.
        For Each objFolder In folder.Folders
            EnumerateFolders(objFolder)
        Next
    End Sub

    'Pausiert die aktuelle Ausführung die gegebene Anzahl von MS.
    <DllImport("kernel32")> _
    Private Overloads Shared Sub Sleep(ByVal dwMilliseconds As Integer)
    End Sub

End Class
