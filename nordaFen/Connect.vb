' Connects one COM add-in class to Word, Excel, PowerPoint or Outlook and offers two commands:
' saving the open document as a new version and inserting a document chosen through the
' ndActiveDoc component. OnConnection stores the host object, name and major version and loads the
' license and main configuration. OnStartupComplete then creates the matching event handler and,
' for hosts before version 12, a File menu button. From version 12, GetCustomUI supplies ribbon
' XML instead. The menu button and the ribbon callbacks both lead to OnActionSaveAsNDVersion or
' OnActionInsertFromND, which set the shared ActiveDocument field and pick formats before
' SaveAsNewNDVersion or InsertFromND does the file work.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports nordaFenCommon.Sys

''' <summary>
''' The ProgId here is the same text the menu button's OnAction string names, which ties a clicked
''' CommandBar button back to this add-in.
''' </summary>
<ProgId("nordaFen.Connect"), Guid("064B5132-032D-4BC9-9534-AF734C80F03F")>
Public Class Connect
    Implements Extensibility.IDTExtensibility2
    Implements IRibbonExtensibility

#Region " MODULE-LEVEL VARIABLES "
    ''' <summary>
    ''' Used as the caption and the tag of the menu button, and as the caption RemoveMenuButton
    ''' searches for. Buttons created under an earlier caption would not be found and removed after
    ''' this text changes.
    ''' </summary>
    Const MENUCAPTION As String = "Save As New NetDocs Version..."
    ''' <summary>
    ''' Passed as the first argument of ndActiveDoc.SelectDoc in InsertFromND.
    ''' </summary>
    Const SELECTDOC_PageWorklist As Integer = 1
    ''' <summary>
    ''' Major version numbers, compared with applicationVersion to choose between the CommandBar
    ''' menu and the ribbon, and between the old and OpenXML formats.
    ''' </summary>
    Const OFFICE2003 As Integer = 10
    Const OFFICE2007 As Integer = 12
    Const OFFICE2010 As Integer = 14
    ''' <summary>
    ''' Late-bound host application, so the same calls (Documents, Workbooks, Presentations,
    ''' CommandBars, Run, VBE) reach whichever host loaded the add-in. It is set in OnConnection and
    ''' cleared in OnDisconnection.
    ''' </summary>
    Dim applicationObject As Object
    Dim addInInstance As Object
    ''' <summary>
    ''' The Document, Workbook or Presentation being worked on. The action methods set it through
    ''' SetActiveDocument before calling GetDocState, RetrieveDocAttribute, ConvertDocument or
    ''' SaveAsNewNDVersion, which all read it.
    ''' </summary>
    Dim ActiveDocument As Object
    ''' <summary>
    ''' Filled by SetVBProjects right before CheckProjects walks it. It holds whatever collection
    ''' was read last.
    ''' </summary>
    Dim VBProjects As Object
    Dim applicationName As String
    ''' <summary>
    ''' Integer major version taken from the first two characters of the host's Version string in
    ''' OnConnection. It stays 0 until then.
    ''' </summary>
    Dim applicationVersion As Integer
    Dim parentMenu As CommandBarPopup
    Dim wrdEventHandler as WordEventHandler
    Dim olkEventHandler As OutlookEventHandler
    Dim xlsEventHandler as ExcelEventHandler
    Dim pptEventHandler as PowerpointEventHandler
    ''' <summary>
    ''' Stays Nothing until Office calls OnLoad. Hosts that never load the ribbon XML keep it
    ''' Nothing, and OnStartupComplete checks for that before invalidating.
    ''' </summary>
    Dim ribbon As IRibbonUI = Nothing
    Dim browserID As Integer = 0

    ''' <summary>
    ''' Declared WithEvents so that MyButton_Click's Handles clause follows whichever button is
    ''' assigned. Setting it to Nothing in OnBeginShutdown stops the click events.
    ''' </summary>
    WithEvents MyButton As CommandBarButton
#End Region

#Region " IDTExtensibility2 IMPLEMENTATION "
    ''' <summary>
    ''' Drops the references to the per-host handlers and the button. On Error Resume Next lets
    ''' every later release still run if one assignment fails.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        On Error Resume Next
        olkEventHandler = Nothing
        wrdEventHandler = Nothing
        xlsEventHandler = Nothing
        pptEventHandler = Nothing
        MyButton = Nothing
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' Creates the event handler for the host named in applicationName, provided its USE flag from
    ''' the loaded configuration is on. An unknown host exits before the ribbon refresh.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        On Error Resume Next

        Select Case applicationName
            Case "Microsoft Word", "Word"
                ' USEWORD and the other USE flags come from the configuration LoadConfig read in
                ' OnConnection, so OnConnection must have run first.
                If USEWORD
                    wrdEventHandler = New WordEventHandler(applicationObject, Me)
                    ' in Word 2007, there is a context menu for normal.dot that interferes with this handler
                    If applicationVersion < OFFICE2007 Then
                        ' SetContextNormal(True) and SetContextNormal(False) bracket the menu
                        ' change, so the Word handler must exist before this point.
                        wrdEventHandler.SetContextNormal(True)
                        ' Menus are located by their captions, including the "&" accelerator. The
                        ' new button is placed after the control captioned "Save &As...".
                        parentMenu = applicationObject.CommandBars("Menu Bar").Controls("&File")
                        SetMyButton(AddMenuButton(parentMenu, "Save &As..."))
                        wrdEventHandler.SetContextNormal(False)
                    End If
                    OpenBrowser()
                End If
            Case "Microsoft Excel", "Excel"
                If USEEXCEL 
                    xlsEventHandler = New ExcelEventHandler(applicationObject, Me)
                    If applicationVersion < OFFICE2007 Then
                        parentMenu = applicationObject.CommandBars("Worksheet Menu Bar").Controls("&File")
                        SetMyButton(AddMenuButton(parentMenu, "Save &As..."))
                    End If
                    OpenBrowser()
                End If
            Case "Microsoft Outlook", "Outlook"
                If USEOUTLOOK
                    olkEventHandler = New OutlookEventHandler(applicationObject, Me)
                    OpenBrowser()
                End If
            Case "Microsoft PowerPoint", "PowerPoint"
                If USEPOWERPOINT 
                    pptEventHandler = New PowerpointEventHandler(applicationObject, Me)
                    If applicationVersion < OFFICE2007 Then
                        parentMenu = applicationObject.CommandBars("Menu Bar").Controls("&File")
                        SetMyButton(AddMenuButton(parentMenu, "Save &As..."))
                    End If
                    OpenBrowser()
                End If
            Case Else
                Exit Sub
        End Select

        ' Invalidate makes Office ask the ribbon callbacks again, so visibility reflects the
        ' configuration and the handlers that now exist.
        If Not (ribbon Is Nothing) Then
            ribbon.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' OnBeginShutdown is called here only when the add-in is removed while the host keeps running.
    ''' A host shutdown is excluded, and the host object is released in both cases.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, _
        ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

        On Error Resume Next

        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            OnBeginShutdown(custom)
        End If
        applicationObject = Nothing

    End Sub

    ''' <summary>
    ''' Records the host and loads the configuration. The host is queried before any other method
    ''' runs, because every other method branches on applicationName and applicationVersion.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, _
        ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, _
        ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection

        On Error Resume Next

        applicationObject = application
        addInInstance = addInInst
        applicationName = applicationObject.Name
        ' Mid$ keeps the first two characters and the assignment converts them to Integer. For
        ' example, "14.0" gives "14", which is 14, and "12.0" gives 12.
        applicationVersion = Mid$(applicationObject.Version, 1, 2)
        
        'validate the configuration
        LoadLicenseConfig(True)
        ' The license configuration is loaded, its hash is checked against the assembly's product
        ' and company names, and then the main configuration is loaded. UpdateConfig repeats this
        ' same order.
        ValidateHash(LICENSEKEY, AssemblyInfoAccessor.GetProductName(), AssemblyInfoAccessor.GetCompanyName(), LICENSEREGISTREE, LICENSEQUANTITY)
        LoadConfig(True)
        
        ' IDTExtensibility2 raises OnStartupComplete only for add-ins loaded during host startup.
        ' When the add-in is loaded later, for example from the COM add-ins dialog, the startup
        ' work is run directly.
        If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
            OnStartupComplete(custom)
        End If

    End Sub
#End Region


#Region "CODE ADDED BY THE WIZARD WHEN DEFINING THE BUTTON "

    ''' <summary>
    ''' Returns the major version computed in OnConnection, or 0 if OnConnection has not yet run.
    ''' </summary>
    Function GetApplicationVersion() as Integer
        Return applicationVersion
    End Function

    ''' <summary>
    ''' Assigning to the WithEvents field moves the Click subscription from the previous button to
    ''' buttonObj.
    ''' </summary>
    Sub SetMyButton(ByRef buttonObj As CommandBarButton)
        On Error Resume Next
        
        MyButton = buttonObj
    
    End Sub
    
    Sub SetActiveDocument(ByVal docObj As object)
        ActiveDocument = docObj
    End Sub

    Sub SetVBProjects(ByVal vbprojObj As Object)
        VBProjects = vbprojObj
    End Sub

    ''' <summary>
    ''' Removes earlier copies of this add-in's button, then adds one new button directly after the
    ''' control captioned afterButton and returns it. With On Error Resume Next, a failed Add
    ''' returns Nothing.
    ''' </summary>
    Function AddMenuButton(ByRef commandBarContainer As CommandBarPopup, _
                           ByVal afterButton As String) As CommandBarButton

        On Error Resume Next
        Dim returnObj As CommandBarButton
        Dim position As Integer
        
        'delete the existing menu button
        RemoveMenuButton(commandBarContainer)
        
        'add the new menu button
        returnObj = commandBarContainer.Controls(afterButton)
        ' When afterButton is not found, the lookup error is resumed and returnObj stays Nothing,
        ' so the button goes to position 1. For example, an anchor at Index 5 places the new
        ' button at 6.
        If Not (returnObj Is Nothing) Then
            position = returnObj.Index + 1
        Else
            position = 1
        End If
        ' Cleared before Add so that a failed Add leaves Nothing here, instead of the With block
        ' below renaming the anchor control.
        returnObj = Nothing
        returnObj = commandBarContainer.Controls.Add(MsoControlType.msoControlButton, _
            , , position)
        With returnObj
            .Caption = MENUCAPTION
            .Tag = MENUCAPTION
            .Enabled = True
            .Visible = True
            ' The "!<ProgId>" form of OnAction routes clicks to this COM add-in rather than to a
            ' macro name.
            .OnAction = "!<nordaFen.Connect>"
        End With
        
        Return returnObj
        
    End Function

    ''' <summary>
    ''' Deletes controls whose caption equals MENUCAPTION from commandBarContainer. Matches that lie
    ''' beyond the tenth control are not reached.
    ''' </summary>
    Function RemoveMenuButton(ByRef commandBarContainer As CommandBarPopup) As Boolean

        On Error Resume Next

        Dim bFound As Boolean
        Dim i As Integer
        Dim ii As Integer
        Dim attempts As Integer
        
        ' At most 10 passes, each checking the first 10 controls.
        attempts = 10
        Do
            ' ii counts down from 10, so a pass stops after looking at the tenth control.
            ii = 10
            bFound = False
            For i = 1 To commandBarContainer.Controls.Count
                If commandBarContainer.Controls(i).Caption = MENUCAPTION Then
                    commandBarContainer.Controls(i).Delete()
                    bFound = True
                    ' Stops the pass after one deletion, because deleting shifts the indices of
                    ' the remaining controls. The next pass scans again from the first control.
                    Exit For
                End If
                ii = ii - 1
                If ii = 0 Then
                    Exit For
                End If
            Next
            attempts = attempts - 1
        Loop While bFound And attempts > 0
        
    End Function


    ''' <summary>
    ''' Runs the same save action as the ribbon button. CancelDefault is left unchanged.
    ''' </summary>
    Private Sub MyButton_Click(ByVal Ctrl As CommandBarButton, _
        ByRef CancelDefault As Boolean) Handles MyButton.Click
        On Error Resume Next
        OnActionSaveAsNDVersion()
    End Sub

#End Region

    ''' <summary>
    ''' Works out the current and target file format for the active document, possibly asking the
    ''' user about conversion, and hands them to SaveAsNewNDVersion. With no open document, or with
    ''' an unknown host, nothing happens.
    ''' </summary>
    Sub OnActionSaveAsNDVersion()

        On Error Resume Next

        'ensure that the current config is applied
        UpdateConfig()

        Dim tryMacPac, tryNativeND, recoverFromCancel As Boolean
        Dim extensionDefault, oldExtension As String
        Dim formatDefault, oldFormat As Integer
        
        tryMacPac = False
        tryNativeND = False
        ' Whether a temporary backup copy is kept and removed afterwards comes from the
        ' USERECOVERY setting.
        recoverFromCancel = USERECOVERY

        extensionDefault = ""
        oldExtension = ""
        Select Case applicationName
            Case "Microsoft Word", "Word"
                ' With no open document, there is nothing to save and the method returns.
                If applicationObject.Documents.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActiveDocument)
                formatDefault = ActiveDocument.SaveFormat
                oldFormat = formatDefault
                extensionDefault = GetWordFileExtension(formatDefault)
                oldExtension = extensionDefault
                ' From version 12 on, the format chosen depends on the compatibility setting. For
                ' example, a file whose SaveFormat maps to "docx" with FORCEWORDCOMPATABILITY True
                ' becomes format 0, which GetWordFileExtension maps to "doc".
                If applicationVersion >= OFFICE2007 Then
                    If extensionDefault = "docx" And FORCEWORDCOMPATABILITY = True Then
                        formatDefault = 0
                        extensionDefault = "doc"
                    ElseIf extensionDefault <> "docx" And FORCEWORDCOMPATABILITY = False Then
                        ' Reached for non-"docx" files when compatibility is not forced. Yes
                        ' switches to format 12 ("docx"), No keeps the current format, and Cancel
                        ' abandons the whole action.
                        Select Case MsgBox ("Do you want to convert this file from " _
                                            & UCase(extensionDefault) _
                                            & " to DOCX OpenXML format?", vbYesNoCancel, "nordaFen")
                        Case vbYes
                            formatDefault = 12
                            extensionDefault = "docx"
                        ' Keeping the current format leaves formatDefault equal to oldFormat, so
                        ' SaveAsNewNDVersion later skips ConvertDocument.
                        Case vbNo
                        Case vbCancel
                            Exit Sub
                        End Select
                    End If
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            Case "Microsoft Excel", "Excel"
                If applicationObject.Workbooks.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActiveWorkbook)
                formatDefault = ActiveDocument.FileFormat
                oldFormat = formatDefault
                extensionDefault = GetExcelFileExtension(formatDefault)
                oldExtension = extensionDefault
                If applicationVersion >= OFFICE2007 Then
                    If extensionDefault = "xlsx" And FORCEEXCELCOMPATABILITY = True Then
                        ' Format 56 is what GetExcelFileExtension maps to "xls", and 51 maps to
                        ' "xlsx" in the Yes branch below.
                        formatDefault = 56
                        extensionDefault = "xls"
                    ElseIf extensionDefault <> "xlsx" And FORCEEXCELCOMPATABILITY = False Then
                        Select Case MsgBox("Do you want to convert this file from " _
                                            & UCase(extensionDefault) _
                                            & " to XLSX OpenXML format?", vbYesNoCancel, "nordaFen")
                        Case vbYes
                            formatDefault = 51
                            extensionDefault = "xlsx"
                        Case vbNo
                        Case vbCancel
                            Exit Sub
                        End Select
                    End If
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            Case "Microsoft PowerPoint", "PowerPoint"
                If applicationObject.Presentations.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActivePresentation)
                ' PowerPoint's format comes from the file name's extension through
                ' GetPowerPtFileFormat, not from a property of the presentation.
                formatDefault = GetPowerPtFileFormat(ActiveDocument.Name)
                oldFormat = formatDefault
                extensionDefault = GetPowerPtFileExtension(formatDefault)
                oldExtension = extensionDefault
                If applicationVersion >= OFFICE2007 Then
                    If extensionDefault = "pptx" And FORCEPOWERPTCOMPATABILITY = True Then
                        ' Format 11 maps back to "pptx" in GetPowerPtFileExtension and 24 maps to
                        ' "xml". The extension string set alongside each value is what is later
                        ' used to name files.
                        formatDefault = 11
                        extensionDefault = "ppt"
                    ElseIf extensionDefault <> "pptx" And FORCEPOWERPTCOMPATABILITY = False Then
                        Select Case MsgBox("Do you want to convert this file from " _
                                            & UCase(extensionDefault) _
                                            & " to PPTX OpenXML format?", vbYesNoCancel, "nordaFen")
                        Case vbYes
                            formatDefault = 24
                            extensionDefault = "pptx"
                        Case vbNo
                        Case vbCancel
                            Exit Sub
                        End Select
                    End If
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            ' Outlook passes empty extensions, format 0 and both try flags False to
            ' SaveAsNewNDVersion.
            Case "Outlook", "Microsoft Outlook"
                'do nothing for now
            Case Else
                Exit Sub
        End Select

        ' By this point ActiveDocument is set for Word, Excel and PowerPoint. SaveAsNewNDVersion
        ' relies on that field rather than a parameter.
        SaveAsNewNDVersion(extensionDefault, formatDefault, oldExtension, oldFormat, tryMacPac, tryNativeND, recoverFromCancel)

    End Sub


    ''' <summary>
    ''' Sets ActiveDocument for the document hosts and builds the comma-separated extension filter
    ''' that InsertFromND passes to SelectDoc. From version 12 the filter admits both the old and
    ''' the OpenXML extension.
    ''' </summary>
    Sub OnActionInsertFromND()

        On Error Resume Next
        
        'ensure that the current config is applied
        UpdateConfig()

        Dim tryMacPac, tryNativeND, recoverFromCancel As Boolean
        Dim extensionsAllowed As String
        
        tryMacPac = False
        tryNativeND = False
        recoverFromCancel = USERECOVERY
        extensionsAllowed = ""
        Select Case applicationName
            Case "Microsoft Word", "Word"
                If applicationObject.Documents.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActiveDocument)
                If applicationVersion >= OFFICE2007 Then
                    ' For example, Word at version 14 offers "doc,docx", while Word at version 11
                    ' offers only "doc".
                    extensionsAllowed = "doc,docx"
                Else
                    extensionsAllowed = "doc"
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            Case "Microsoft Excel", "Excel"
                If applicationObject.Workbooks.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActiveWorkbook)
                If applicationVersion >= OFFICE2007 Then
                    extensionsAllowed = "xls,xlsx"
                Else
                    extensionsAllowed = "xls"
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            Case "Microsoft PowerPoint", "PowerPoint"
                If applicationObject.Presentations.Count = 0 Then Exit Sub
                SetActiveDocument(applicationObject.ActivePresentation)
                If applicationVersion >= OFFICE2007 Then
                    extensionsAllowed = "ppt,pptx"
                Else
                    extensionsAllowed = "ppt"
                End If
                tryMacPac = USEMACPAC
                tryNativeND = USENATIVEND
            ' Outlook needs no open document, and the empty filter is passed on unchanged.
            Case "Outlook", "Microsoft Outlook"
                extensionsAllowed = ""
            'do nothing for now
            Case Else
            Exit Sub
        End Select

        InsertFromND(extensionsAllowed)

    End Sub

    ''' <summary>
    ''' Asks ndActDoc for the named attribute of the active document's full path. If the call fails,
    ''' the error is resumed and the result is Nothing, whose Len is 0.
    ''' </summary>
    Function RetrieveDocAttribute(ByVal ndActDoc As NEWEBCLLib.ndActiveDoc, ByVal attrName As String) as String
        On Error Resume Next
        
        Dim value as Object
        Dim FullName as String

        FullName = ActiveDocument.FullName
        value = ndActDoc.DocAttribute(FullName, attrName)
        Return value
    End Function
    
    ''' <summary>
    ''' Returns the active document's name without its extension, its full path and whether it has
    ''' unsaved changes through the ByRef arguments.
    ''' </summary>
    Private Sub GetDocState(ByRef docPath As String, ByRef docName As String, ByRef docModified As Boolean)
        On Error Resume Next
        
        docName = ActiveDocument.name
        Dim i As integer = InStrRev(docName, ".")
        ' "Memo.docx" yields "Memo". A name with no dot, such as a never-saved "Document1", or one
        ' whose only dot is the first character yields "".
        If i > 1 Then
            docName = Left(docName, i - 1)
        Else
            docName = ""
        End If
        
        docPath = ActiveDocument.FullName
        docModified = Not ActiveDocument.Saved

    End Sub

    ''' <summary>
    ''' A document with a non-empty "VERALLOWED" attribute is treated as already associated and is
    ''' saved through a shared macro or a Save As dialog. Any other document is saved, optionally
    ''' converted, closed and passed to AppendVersion, then reopened when recovery is on. Temporary
    ''' copies are deleted at the end when recoverFromCancel is set.
    ''' </summary>
    Sub SaveAsNewNDVersion(ByVal extensionDefault As String, _
                           ByVal formatDefault As Integer, _
                           ByVal oldExtension As String, _
                           ByVal oldFormat As Integer, _
                           ByVal tryMacPac As Boolean, _
                           ByVal tryNativeND As Boolean, _
                           ByVal recoverFromCancel As Boolean)

        On Error Resume Next

        Dim isNew, isModified As Boolean
        Dim Filename1, Filename2, ExtMsg, OldFullName As String
        Dim OldFullNameTemp, OldFullNameTemp2 As String
        ' A fresh ndActiveDoc is created for each call, and the same instance carries
        ' AppendVersion and WaitForCompletion.
        Dim ndActDoc1 As New NEWEBCLLib.ndActiveDoc
        Dim bCoAdded As Boolean = False
        Dim i As Integer
        Dim iRet As NEWEBCLLib.AsyncStatus
        Dim bDone, bSuccess As Boolean

        Dim handledBySharedApp As Boolean
        handledBySharedApp = True
        
        'ensure that the current config is applied
        UpdateConfig()

        ' Seeds Rnd from the timer, so the random numbers in the temporary file names differ
        ' between runs.
        Randomize()
        GetDocState(OldFullName, Filename1, isModified)
        isNew = Len(Filename1) = 0
        ' bCoAdded is True only when the attribute is exactly "Y". bSuccess only needs the
        ' attribute to be non-empty.
        Dim assocs As String = RetrieveDocAttribute(ndActDoc1, "VERALLOWED")
        bCoAdded = (assocs = "Y")
        ' assocs <> "" means that it is an existing associated file.
        bSuccess = Len(assocs) > 0

        OldFullName = ActiveDocument.FullName

        Dim ret1, ret2 As Boolean

        ' Existing associated document: the shared macros or the dialog handle the save, and the
        ' method then exits without the temporary-file cleanup at its end.
        If bSuccess Then

            If tryMacPac Then
                ' ret1 is True only if VBProject access was already on. Only then is the setting
                ' left alone afterwards, so the access is switched off again whenever this call
                ' turned it on.
                ret1 = TrustAccessToVBProject(True)
                ' CheckProjects reads the VBProjects field, so the host's project list is stored
                ' first.
                SetVBProjects(applicationObject.VBE.VBProjects)
                If CheckProjects("mpNDI") Then
                    ' Runs the public macro by name in the host. handledBySharedApp is cleared
                    ' only when the project exists.
                    applicationObject.Run ("mdlFc.FileSaveAs")            ' call Public Sub decalred
                    handledBySharedApp = False
                End If
                If Not ret1 Then
                    TrustAccessToVBProject(False)
                End If
            End If
            
            If tryNativeND Then
                ret2 = TrustAccessToVBProject(True)
                SetVBProjects(applicationObject.VBE.VBProjects)
                ' Checked after the first project as well, so when both flags are on and both
                ' projects exist, both macros run.
                If CheckProjects("TemplateProject") Then
                    applicationObject.Run ("Ndint.FileSaveAs")            ' call Public Sub decalred
                    handledBySharedApp = False
                End If
                If Not ret2 Then
                    TrustAccessToVBProject(False)
                End If
            End If
        
            If handledBySharedApp Then
                ' default to native showing a file save dialog.
                Dim dlgFile As Microsoft.Office.Core.FileDialog = applicationObject.FileDialog(MsoFileDialogType.msoFileDialogSaveAs)
                ' Starts the dialog in the user's Documents folder. The trailing backslash makes
                ' the dialog open that folder rather than suggest it as a file name.
                dlgFile.InitialFileName = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\"
                ' Show gives -1 when the user pressed Save; Execute then carries out the save with
                ' the name chosen in the dialog. A cancelled dialog saves nothing.
                If dlgFile.Show() = -1 Then dlgFile.Execute()
                dlgFile = Nothing
            End If
            Exit Sub
        Else
            ' new file, no existing version
            If recoverFromCancel Then
                Dim TempDir As String
                ' Prefers the TMP variable and falls back to TEMP. If both are empty, the
                ' temporary names below are built next to the document instead.
                TempDir = IIf(Environ("tmp") <> "", Environ("tmp"), Environ("temp"))
                ' An empty Path means the document has never been saved, so it is first saved
                ' under a random name with the target format.
                If ActiveDocument.Path = "" Then
                    ' if there is no underlying file, make one.
                    
                    'need to set the filename even if there is no temp directory
                    If TempDir <> "" Then
                        ' For example, "Document1" with TMP "C:\Temp", Rnd 0.4267 and extension
                        ' "docx" gives "C:\Temp\Document1.426.docx". Int(1000*Rnd()) ranges from 0
                        ' to 999.
                        OldFullName = TempDir & "\" & ActiveDocument.Name & "." & Int(1000 * Rnd()) & "." & extensionDefault
                    Else
                        OldFullName = ActiveDocument.FullName & "." & Int(1000 * Rnd()) & "." & extensionDefault
                    End If
                    
                    ' SaveAs rebinds the open document to the new file. Old and target formats are
                    ' set equal and the full name is re-read, so no conversion follows for this
                    ' file.
                    ActiveDocument.SaveAs(FileName:=OldFullName, FileFormat:=formatDefault)
                    oldExtension = extensionDefault
                    oldFormat = formatDefault
                    OldFullName = ActiveDocument.FullName
                End If

                If (TempDir <> "") Then
                    ' The backup name uses ActiveDocument.Name after any SaveAs above, which gives
                    ' a name such as "Memo.docx.57.tmp".
                    OldFullNameTemp = TempDir & "\" & ActiveDocument.Name & "." & Int(1000 * Rnd()) & ".tmp"
                Else
                    OldFullNameTemp = OldFullName & "." & Int(1000 * Rnd()) & ".tmp"
                End If
                ActiveDocument.Save()
                ' Save writes the document to its current path first. SaveAs then writes the
                ' backup copy and rebinds the open document to that .tmp file, so later reads of
                ' FullName point at the copy.
                ActiveDocument.SaveAs(OldFullNameTemp)
            Else
                ActiveDocument.Save()
            End If

            ' If the save did not complete, Saved is False and the ndCanceled status is used in
            ' place of a version upload.
            If ActiveDocument.Saved Then

                If Not (formatDefault = oldFormat) Then
                    OldFullNameTemp2 = OldFullName
                    ' OldFullNameTemp2 keeps the pre-conversion path so that it can be restored
                    ' after the converted file is deleted. OldFullName becomes the converted file
                    ' returned by ConvertDocument.
                    OldFullName = ConvertDocument(formatDefault, extensionDefault, "", True)
                Else
                    OldFullNameTemp2 = ""
                End If

                ' The document is closed before its file is passed to AppendVersion. The reopen
                ' steps below bring it back when recovery is on.
                ActiveDocument.Close()

                ' appendversion will save the original back to the associated folder
                ndActDoc1.AppendVersion(OldFullName, 1, "Select Original Document", "open")
                ' WaitForCompletion blocks for up to TIMEOUTND and returns the AsyncStatus that
                ' decides whether the document is reopened.
                iRet = ndActDoc1.WaitForCompletion(TIMEOUTND)

            Else
                ' unable to get a file name so cancel.
                iRet = NEWEBCLLib.AsyncStatus.ndCanceled
            End If
            
            ' A nonzero status reopens the document. A zero status only arranges the Outlook
            ' cleanup.
            If iRet Then
                If Not (formatDefault = oldFormat) Then
                    ' if we changed formats, delete the temp version.
                    Dim DeleteFSO As New Scripting.FileSystemObject
                    ' The converted file is deleted and OldFullName points back at the
                    ' pre-conversion path before the reopen.
                    DeleteFSO.DeleteFile(OldFullName, False)
                    OldFullName = OldFullNameTemp2
                End If

                Select Case applicationName
                    Case "Microsoft Word", "Word"
                        If recoverFromCancel  Then
                            ' reopen the file, after saving and closing it.
                            Dim tempDoc
                            ' Opens the saved file again. If that fails the error is resumed and
                            ' tempDoc stays Nothing, so the backup copy is opened and saved back
                            ' under the original name.
                            tempDoc = applicationObject.Documents.Open(OldFullName)
                            If tempDoc Is Nothing Then
                                tempDoc = applicationObject.Documents.Open(OldFullNameTemp)
                                tempDoc.SaveAs(OldFullName)
                            End If
                            tempDoc.Activate()
                        End If
                    Case "Microsoft Excel", "Excel"
                        If recoverFromCancel  Then
                            ' reopen the file, after saving and closing it.
                            Dim tempDoc
                            tempDoc = applicationObject.Workbooks.Open(OldFullName)
                            If tempDoc Is Nothing Then
                                tempDoc = applicationObject.Workbooks.Open(OldFullNameTemp)
                                tempDoc.SaveAs(OldFullName)
                            End If
                            tempDoc.Activate()
                        End If
                    Case "Microsoft PowerPoint", "PowerPoint"
                        If recoverFromCancel  Then
                            ' reopen the file, after saving and closing it.
                            Dim tempDoc
                            tempDoc = applicationObject.Presentations.Open(OldFullName)
                            If tempDoc Is Nothing Then
                                tempDoc = applicationObject.Presentations.Open(OldFullNameTemp)
                                tempDoc.SaveAs(OldFullName)
                            End If
                            ' PowerPoint activates the application window through the
                            ' presentation's Application, unlike the Word and Excel branches.
                            tempDoc.Application.Activate()
                        End If
                    Case "Outlook", "Microsoft Outlook"
                        OldFullNameTemp = OldFullName
                        ' For Outlook, OldFullNameTemp is aimed at OldFullName and the recovery
                        ' flag is forced on, so the delete below removes that file.
                        recoverFromCancel = True
                    Case Else
                End Select
            Else
                Select Case applicationName
                    Case "Microsoft Word", "Word", "Microsoft Excel", "Excel", "Microsoft PowerPoint", "PowerPoint"
                    Case "Outlook", "Microsoft Outlook"
                        OldFullNameTemp = OldFullName
                        recoverFromCancel = True
                End Select 
            End If

        End If
        ' Removes the backup copy, or for Outlook the file set above. On Error Resume Next ignores
        ' a file that is already gone.
        If recoverFromCancel Then
            Dim DeleteFSO2 As New Scripting.FileSystemObject
            DeleteFSO2.DeleteFile(OldFullNameTemp, False)
        End If
        
    End Sub

    ''' <summary>
    ''' Lets the user pick a document through SelectDoc, receives it in the temp folder and,
    ''' depending on the host, inserts it at Word's selection or renames it and hands it to the
    ''' Outlook handler. The temp file is deleted at the end in both cases.
    ''' </summary>
    Sub InsertFromND(ByVal extensionsAllowed As String)

        On Error Resume Next

        ' ensure that the current config is applied
        Dim isNew, isModified As Boolean
        Dim Filename1, Filename2, ExtMsg, InsertFullName As String
        Dim ndActDoc1 As New NEWEBCLLib.ndActiveDoc
        Dim bCoAdded As Boolean = False
        Dim i As Integer
        Dim iRet As NEWEBCLLib.AsyncStatus
        Dim bDone, bSuccess As Boolean
        Dim extensions() As String
        Dim tempName, tempDir As String
        
        UpdateConfig()
        
        Randomize()
        GetDocState(InsertFullName, Filename1, isModified)
        isNew = Len(Filename1) = 0
        extensions = Split(extensionsAllowed, ",")
         
        ' Uses only the TEMP variable, unlike the TMP-then-TEMP choice in SaveAsNewNDVersion.
        tempDir = Environ("TEMP")
        ' For example, Rnd 0.427 gives "ndpp427". The base name has no extension, which is why the
        ' file is looked up by pattern below.
        tempName = "ndpp" & Int(1000 * Rnd())
        InsertFullName = tempDir & "\" & tempName
        
        ' Passes extensionsAllowed, such as "doc,docx", as the filter, and the extensionless temp
        ' path as the target.
        ndActDoc1.SelectDoc( SELECTDOC_PageWorklist, _
            "Select Document To Insert", _
            InsertFullName, _
            extensionsAllowed )
        ' Blocks until SelectDoc finishes or the given wait expires, returning an AsyncStatus.
        iRet = ndActDoc1.WaitForCompletion(36000000)
        
        ' A nonzero status only brings the Word or Outlook window forward. The temp-file handling
        ' happens only for a zero status.
        If iRet Then         
            Select Case applicationName
                Case "Microsoft Word", "Word"
                    AppActivate("Microsoft Word")
                Case "Outlook", "Microsoft Outlook"
                    AppActivate("Microsoft Outlook")
                Case Else
                    Exit Sub
            End Select
            Exit Sub
        Else
            Dim foundFilename as String    
            ' Finds the received file whatever extension it was given. If several files match
            ' "ndpp427.*", the last one enumerated is used.
            For Each foundFilename In My.Computer.FileSystem.GetFiles _
               (tempDir, FileIO.SearchOption.SearchTopLevelOnly, tempName & ".*")
               InsertFullName = foundFilename
            Next foundFilename
            
            'only partially handled by shared app.
            Select Case applicationName
                Case "Microsoft Word", "Word"
                    ' Inserts the file's content at the current selection of the active Word
                    ' document.
                    applicationObject.Selection.InsertFile(InsertFullName)
                    AppActivate("Microsoft Word")
                Case "Outlook", "Microsoft Outlook"
                    Dim renameDialog As New RenameDlg()
                    Dim offset As Integer       'offset = starting position of extension;
                                                    
                    ' offset is the character after the last dot. For "C:\Temp\ndpp427.pdf" the
                    ' dot is at 16, so offset is 17 and Mid returns "pdf".
                    offset = InStrRev(InsertFullName, ".") + 1
                    Dim extension As String     'extension = the extension, without any .'s
                    Dim renameTo As String      'this will be set to the final output
                    extension = Mid(InsertFullName, offset, Len(InsertFullName) - offset + 1)
                    renameDialog.SetExt(extension)
                    If renameDialog.ShowDialog() = DialogResult.OK Then
                        renameTo = renameDialog.NewName
                        ' RenameFile takes only the new name, so the full path is rebuilt from
                        ' tempDir and renameTo for the Outlook handler.
                        My.Computer.FileSystem.RenameFile(InsertFullName, renameTo)
                        InsertFullName = tempDir & "\" & renameTo
                       
                        olkEventHandler.OnActionInsertFromND(InsertFullName)
                    End If
                    AppActivate("Microsoft Outlook")
                Case Else
            End Select
                          
            Dim DeleteFSO1 As New Scripting.FileSystemObject        
            ' Deletes the file after use. Outlook gets the renamed path, and a cancelled rename
            ' deletes the file under its received name.
            DeleteFSO1.DeleteFile(InsertFullName, False)
        
        End If
    End Sub
    
    ''' <summary>
    ''' Maps a Word SaveFormat value to the extension used in the conversion checks and the
    ''' temporary file names. Several values share an extension, so the mapping cannot be reversed.
    ''' </summary>
    Private Function GetWordFileExtension(ByVal fileFormat As Integer) As String
        On Error Resume Next

        Select Case fileFormat
            Case 0
                Return "doc"
            Case 12, 16
                Return "docx"
            Case 2, 3, 4, 5, 7
                Return "txt"
            Case 8, 10
                Return "html"
            Case 23
                Return "odt"
            Case 17
                Return "pdf"
            Case 6
                Return "rtf"
            Case 1
                'on MacOS thise will return wt if the original file was wt (Microsoft Works text document)
                'but on native Word this will return dotx which means it was changed to a 2007 template
                'this issue is taken care of expclusively on mac
                Return "dotx"
            Case 9
                Return "mhtml"
            Case 19, 20, 21, 22
                Return "xml"
            Case 18
                Return "xps"
            ' An unlisted value falls back to the host's native default: "docx" from version 12
            ' and "doc" before that.
            Case else
                'unanticipated file format.  for OOXML victory assume its docx
                If applicationVersion >= OFFICE2007 then
                    Return "docx"
                Else
                    Return "doc"
                End if       
        End Select

    End Function

    ''' <summary>
    ''' Maps an Excel FileFormat value to an extension. Several codes share one result, for example
    ''' 18 and 55 both give "xlam" and 36 and 52 both give "xlsm".
    ''' </summary>
    Private Function GetExcelFileExtension(ByVal fileFormat As Integer) As String
        On Error Resume Next

        Select Case fileFormat
            Case 51
                Return "xlsx"
            Case 50
                Return "xlsb"
            ' All of these codes, including the negative one, give "xls". OnActionSaveAsNDVersion
            ' compares the result against "xlsx" only.
            Case 56, 39, 16, 43, 33, 29, 27, -4143
                Return "xls"
            Case 35
                Return "xlw"
            Case 18
                Return "xlam"
            Case 6, 24, 23, 22
                Return "csv"
            Case -4158, 19, 20, 21, 42
                Return "txt"
            Case 8, 7, 11
                Return "dbf"
            Case 9
                Return "dif"
            Case 44
                Return "html"
            Case 26
                Return "xla"
            Case 25
                Return "xlm"
            Case 60
                Return "ods"
            Case 55
                Return "xlam"
            Case 54
                Return "xltx"
            Case 53
                Return "xltm"
            Case 52
                Return "xlsm"
            Case 2
                Return "slk"
            Case 17
                Return "xlt"
            Case 36
                Return "xlsm"
            Case 45
                Return "mhtml"
            Case 41, 40
                Return "wk3"
            Case 30, 31, 5
                Return "wk1"
            Case 15, 32
                Return "wk3"
            Case 38
                Return "wk4"
            Case 4
                Return "wks"
            Case 34
                Return "wq1"
            Case 46
                Return "xml"
            Case else
                'unanticipated file format.  for OOXML victory assume its xlsx
                If applicationVersion >= OFFICE2007 then
                    Return "xlsx"
                Else
                    Return "xls"
                End If 
        End Select

    End Function

    ''' <summary>
    ''' Maps a PowerPoint format number to an extension. The numbers are the ones
    ''' GetPowerPtFileFormat produces from a file name.
    ''' </summary>
    Private Function GetPowerPtFileExtension(ByVal fileFormat As Integer) As String

        On Error Resume Next

        Select Case fileFormat
            Case 1, 2, 3, 4, 10
                Return "ppt"
            Case 11
                Return "pptx"
            Case 8
                Return "ppa"
            Case 19
                Return "bmp"
            Case 23
                Return "emf"
            Case 16
                Return "gif"
            Case 12, 13, 14
                Return "html"
            Case 17
                Return "jpg"
            Case 15
                Return "wmf"
            Case 35
                Return "odp"
            Case 30
                Return "ppam"
            Case 24, 34
                Return "xml"
            Case 25
                Return "pptm"
            Case 28
                Return "ppsx"
            Case 29
                Return "ppsm"
            Case 5, 26
                Return "potx"
            Case 27
                Return "potm"
            Case 31
                Return "thmx"
            Case 32
                Return "pdf"
            Case 18
                Return "png"
            Case 6
                Return "rtf"
            Case 7
                Return "ppsx"
            Case 21
                Return "tif"
            Case 20
                Return "mhtml"
            Case 33
                Return "xps"
            Case else
                'unanticipated file format.  for OOXML victory assume its pptx
                If applicationVersion >= OFFICE2007 then
                    Return "pptx"
                Else
                    Return "ppt"
                End If 
        End Select

    End Function

    ''' <summary>
    ''' Turns a presentation's file name into a format number, the reverse of
    ''' GetPowerPtFileExtension for the extensions listed. For example, "Deck.pptx" gives 11, which
    ''' maps back to "pptx".
    ''' </summary>
    Private Function GetPowerPtFileFormat(ByVal fileName As String) As Integer
        
        On Error Resume Next
        
        Dim ext As String
        ext = ""
        ' InStr returns 0 when there is no dot, which counts as False. The text after the last dot
        ' becomes ext.
        If fileName <> "" And InStr(fileName, ".") Then
            ext = Mid(fileName, InStrRev(fileName, ".") + 1)
        End If
        
        ' The comparison is case-sensitive, so "Deck.PPTX" does not match here and falls to the
        ' version-based default, 11 from version 12.
        Select Case ext
            Case "ppt"
                Return 1
            Case "pptx"
                Return 11
            Case "ppa"
                Return 8
            Case "bmp"
                Return 19
            Case "emf"
                Return 23
            Case "gif"
                Return 16
            Case "html"
                Return 12
            Case "jpg"
                Return 17
            Case "wmf"
                Return 15
            Case "odp"
                Return 35
            Case "ppam"
                Return 30
            Case "xml"
                Return 34
            Case "pptm"
                Return 25
            Case "ppsx"
                Return 28
            Case "ppsm"
                Return 29
            Case "potx"
                Return 5
            Case "potm"
                Return 27
            Case "thmx"
                Return 31
            Case "pdf"
                Return 32
            Case "png"
                Return 18
            Case "rtf"
                Return 6
            Case "tif"
                Return 21
            Case "mhtml"
                Return 20
            Case "xps"
                Return 33
            Case Else
                If applicationVersion >= OFFICE2007 Then
                    Return 11
                Else
                    Return 1
                End If
        End Select

    End Function

    ''' <summary>
    ''' Saves the active document in the given format to a temporary file, optionally deletes the
    ''' file it was bound to, and copies the temporary file to the old path with its extension
    ''' replaced. It returns that new path.
    ''' </summary>
    Private Function ConvertDocument(ByVal format As Integer, ByVal extension As String, Optional ByVal docPath As String = "", Optional ByVal deleteOriginal As Boolean = False) As String
        ' convert the current document to a given file format and return the new filename.

        On Error Resume Next
        Dim returnVal, TempPath, TempDir As String
        Dim TempFSO As New Scripting.FileSystemObject

        ' A non-empty docPath returns Nothing at once. SaveAsNewNDVersion passes "" so that the
        ' active document's own path is used.
        If docPath <> "" Then
            Exit Function
        Else
            docPath = ActiveDocument.FullName
        End If

        TempDir = IIf(Environ("tmp") <> "", Environ("tmp"), Environ("temp"))
        If TempDir <> "" Then
            TempPath = TempDir & "\" & ActiveDocument.Name & "." & Int(1000 * Rnd()) & ".tmp"
        Else
            TempPath = docPath & "." & Int(1000 * Rnd()) & ".tmp"
        End If
        
        ' SaveAs also rebinds the open document to TempPath. The file at the original path is
        ' therefore no longer held open when it is deleted next.
        ActiveDocument.SaveAs(FileName:=TempPath, FileFormat:=format)

        If deleteOriginal Then TempFSO.DeleteFile(docPath, false)

        ' The text up to and including the last dot is kept and the new extension is appended. For
        ' example, "C:\Docs\Memo.doc" with "docx" becomes "C:\Docs\Memo.docx".
        docPath = Left(docPath, InStrRev(docPath, ".")) & extension

        ' Overwrite is True, so an existing file with the new name is replaced. The temporary copy
        ' is removed afterwards.
        TempFSO.CopyFile(TempPath, docPath, True)
        TempFSO.DeleteFile(TempPath, False)

        Return docPath
    End Function

    ''' <summary>
    ''' Returns True when a project in the VBProjects field has exactly this name. The comparison is
    ''' case-sensitive, and SetVBProjects must have been called first.
    ''' </summary>
    Private Function CheckProjects(ByVal name As String) As Boolean
        On Error Resume Next
        
        Dim returnval as Boolean = False
        
        Dim project As Object
        For Each project In VBProjects
            If (project.name = name) Then
                returnval = True
                Exit For
            End If
        Next

        Return returnval
    End Function

    ''' <summary>
    ''' Returns True only when the AccessVBOM value already read 1. In that case the caller skips
    ''' the later call with enable False.
    ''' </summary>
    Private Function TrustAccessToVBProject(ByVal enable As Boolean) As Boolean
        On Error Resume Next

        ' this function enables access to the VBProjects for the specific application
        ' it must be disabled again after using in case its still turned on. The return
        ' value indicates if the value was already turned on, in which case we do not
        ' need to change it back.

        ' Changing this value forces a low security setting, therefore I've implemented it
        ' in such a way that access is explicity enabled only for this Application, only
        ' until the point at which it is used in the MacPac code, and after that, this value
        ' is reverts to disabled or the original value.

        Dim appName, regKey As String
        Dim regVal As Integer
        Dim retVal As Boolean

        retVal = False

        If enable Then
            regVal = 1
        Else
            regVal = 0
        End If

        Select Case applicationName
            Case "Microsoft Word", "Word"
                appName = "Word"
            Case "Microsoft PowerPoint", "PowerPoint"
                appName = "PowerPoint"
            Case "Microsoft Excel", "Excel"
                appName = "Excel"
            Case Else
                Return retVal
                
        End Select

        ' The full host Version string is used. For example, Word "14.0" gives
        ' "HKLM\Software\Microsoft\Office\14.0\Word\Security\AccessVBOM".
        regKey = "HKLM\Software\Microsoft\Office\" & applicationObject.Version & "\" & appName & "\Security\AccessVBOM"

        With CreateObject("WScript.Shell")
            If enable Then
                ' Get and set the value for the RegKey in one Step
                regVal = 0
                ' If the value is missing or cannot be read, the error is resumed and regVal stays
                ' 0, so the value is written as 1.
                regVal = .RegRead(regKey)
                If regVal = 1 Then
                    ' the registry value was already set so return true because we will not need to reset it.
                    retVal = True
                    Return retVal
                Else
                    ' turn on the switch
                    .RegWrite(regKey, 1, "REG_DWORD")
                    Exit Function
                End If
            Else
                ' Disabling deletes the value rather than writing 0.
                .RegDelete(regKey)
                Exit Function
            End If
        End With
        
    End Function
    
    ' supports OOXML Ribbon
    Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' Returns embedded ribbon XML chosen by host and exact major version. Only versions 12 and
        ' 14 have markup, and every other version or disabled host gets "".
        On Error Resume Next

        Select Case applicationName
            Case "Microsoft Word", "Word"
                If USEWORD Then
                    If applicationVersion = OFFICE2007 Then
                        Return GetResourceText("nordaFen.Ribbon2007.xml")
                    ElseIf applicationVersion = OFFICE2010 Then
                        Return GetResourceText("nordaFen.Ribbon2010.xml")
                    End If
                End If
            Case "Microsoft Excel", "Excel"
                If USEEXCEL Then
                    If applicationVersion = OFFICE2007 Then
                        Return GetResourceText("nordaFen.Ribbon2007.xml")
                    ElseIf applicationVersion = OFFICE2010 Then
                        Return GetResourceText("nordaFen.Ribbon2010.xml")
                    End If
                End If
            Case "Microsoft PowerPoint", "PowerPoint"
                If USEPOWERPOINT Then
                    If applicationVersion = OFFICE2007 Then
                        Return GetResourceText("nordaFen.Ribbon2007.xml")
                    ElseIf applicationVersion = OFFICE2010 Then
                        Return GetResourceText("nordaFen.Ribbon2010.xml")
                    End If
                End If
            Case "Microsoft Outlook", "Outlook"
                If USEOUTLOOK
                    ' Outlook asks per inspector type, so read and compose windows each receive
                    ' their own markup. Any other ribbonID gets "".
                    If ribbonID = "Microsoft.Outlook.Mail.Read" Then
                        If applicationVersion = OFFICE2007 Then
                            Return GetResourceText("nordaFen.Ribbon2007OLK.xml")
                        ElseIf applicationVersion = OFFICE2010 Then
                            Return GetResourceText("nordaFen.Ribbon2010OLK.xml")
                        End If
                    End If
                    If ribbonID = "Microsoft.Outlook.Mail.Compose" Then
                        If applicationVersion = OFFICE2007 Then
                            Return GetResourceText("nordaFen.Ribbon2007OLK2.xml")
                        ElseIf applicationVersion = OFFICE2010 Then
                            Return GetResourceText("nordaFen.Ribbon2010OLK2.xml")
                        End If
                    End If
                End If
            Case Else
                Return ""
        End Select
        ' Reached when the host is enabled but no version or ribbon ID matched.
        Return ""
    End Function

    ' supports OOXML Ribbon
    Sub OnLoad(ByVal ribbonUI As IRibbonUI)
        ' Keeps the ribbon object so that OnStartupComplete can call Invalidate on it.
        On Error Resume Next
        
        ribbon = ribbonUI
    End Sub

    ' supports OOXML Ribbon
    Sub OnButtonSaveAsNDVersion(ByVal control As IRibbonControl)
        On Error Resume Next
        
        OnActionSaveAsNDVersion()
    End Sub

    ''' <summary>
    ''' Outlook's save is handled by its event handler, so this callback needs olkEventHandler to
    ''' exist, which OnStartupComplete arranges when USEOUTLOOK is set.
    ''' </summary>
    Sub OnButtonSaveAsNDVersionOLK(ByVal control As IRibbonControl)
        On Error Resume Next
        
        olkEventHandler.OnActionSaveAsNDVersion()
    End Sub

    ' supports OOXML Ribbon
    Function OnTabInsertGetVisible(ByVal control As IRibbonControl) As Boolean
        ' Shows the insert control when its Tag names a host whose USE flag and insert flag are
        ' both on. Otherwise it returns False.
        On Error Resume Next
        
        OnTabInsertGetVisible = False
        ' The control's Tag, not its id, decides which setting applies. Unknown tags keep the
        ' False set above.
        Select Case control.Tag
            Case "nordaFenInsert"
                Select Case applicationName
                    Case "Microsoft Word", "Word"
                        If USEWORD Then
                            OnTabInsertGetVisible = USEWORDINSERTND
                        End If
                    Case "Microsoft Excel", "Excel"
                        If USEEXCEL Then
                            OnTabInsertGetVisible = USEEXCELINSERTND
                        End If
                    Case "Microsoft PowerPoint", "PowerPoint"
                        If USEPOWERPOINT Then
                            OnTabInsertGetVisible = USEPOWERPOINTINSERTND
                        End If
                    Case Else
                        OnTabInsertGetVisible = ""
                End Select
            ' For the Outlook tag, only USEOUTLOOKINSERTND is consulted.
            Case "ndPPOutlookInsert"
                OnTabInsertGetVisible = USEOUTLOOKINSERTND
        End Select
    End Function

    Sub OnButtonInsertFromND(ByVal control As IRibbonControl)
        On Error Resume Next
        
        OnActionInsertFromND()
    End Sub

    ''' <summary>
    ''' Runs the named macro in the host. If no such macro exists, the error is resumed.
    ''' </summary>
    Sub OnFileNewMacPac(ByVal control As IRibbonControl)
        On Error Resume Next

        applicationObject.Run("zzmpCreateNewDocument")
        
    End Sub

    ''' <summary>
    ''' Only the "ndPPnewMacPac" tag can be shown, and only when USEWORDNEWMACPAC is on.
    ''' </summary>
    Function OnFileNewMacPacGetVisible(ByVal control As IRibbonControl) As Boolean
        On Error Resume Next

        OnFileNewMacPacGetVisible = False
        Select Case control.Tag
            Case "ndPPnewMacPac"
                OnFileNewMacPacGetVisible = USEWORDNEWMACPAC
        End Select
    End Function

    ''' <summary>
    ''' Reads an embedded resource as text for GetCustomUI. Shared because it uses only the
    ''' executing assembly.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        On Error Resume Next

        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames As String() = asm.GetManifestResourceNames()
        Dim i As Integer
        For i = 0 To resourceNames.Length - 1
            ' Names are compared case-insensitively and include the namespace prefix, as in
            ' "nordaFen.Ribbon2010.xml". Nothing is returned when no resource matches.
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The Using block disposes the reader, and with it the resource stream, after
                ' ReadToEnd returns.
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))

                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        ' GetCustomUI returns this Nothing to Office when the named resource is missing.
        Return Nothing
        
    End Function                    

    Sub OpenBrowser()
    End Sub

    ''' <summary>
    ''' Reloads the license and main configuration only when IsConfigChanged reports a change, in
    ''' the same order as OnConnection. It returns whether a reload happened.
    ''' </summary>
    Function UpdateConfig() as boolean
        If IsConfigChanged(Nothing) Then
            LoadLicenseConfig(True)
            ValidateHash(LICENSEKEY, AssemblyInfoAccessor.GetProductName(), AssemblyInfoAccessor.GetCompanyName(), LICENSEREGISTREE, LICENSEQUANTITY)
            LoadConfig(True)
            return True
        Else
            Return False
        End If
    End Function
End Class
