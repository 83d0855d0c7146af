' Stand-in for Office: makes the host's Application, loads the add-in nordaFen.Connect by its
' ProgId as Office does, shows its ribbon and takes typed commands, one a line.
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Module Program
    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 OrElse Array.IndexOf({"Word", "Excel", "PowerPoint", "Outlook"}, args(0)) < 0 Then
            Console.WriteLine("usage: OfficeHost <Word|Excel|PowerPoint|Outlook> <10.0|11.0|12.0|14.0>")
            Return 2
        End If
        Dim office As New Host(args(0), args(1))
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso office.Execute(line)
            line = Console.ReadLine()
        End While
        If line Is Nothing Then office.Execute("quit")
        Return 0
    End Function
End Module

''' <summary>One host with the add-in loaded; Execute carries out a typed command.</summary>
Public Class Host
    Public ReadOnly Application As Object
    Public ReadOnly AddIn As Extensibility.IDTExtensibility2
    Private ReadOnly ribbonIds As New Dictionary(Of String, String) From {
        {"Word", "Microsoft.Word.Document"}, {"Excel", "Microsoft.Excel.Workbook"},
        {"PowerPoint", "Microsoft.PowerPoint.Presentation"}, {"Outlook", "Microsoft.Outlook.Explorer"}}
    Private buttons As XElement() = {}
    Private window As Outlook.Inspector

    Public Sub New(ByVal name As String, ByVal version As String)
        Select Case name
            Case "Word" : Application = New Microsoft.Office.Interop.Word.Application(version)
            Case "Excel" : Application = New Microsoft.Office.Interop.Excel.Application(version)
            Case "PowerPoint" : Application = New Microsoft.Office.Interop.PowerPoint.Application(version)
            Case Else : Application = New Outlook.Application(version)
        End Select
        Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nordaFen.dll"))
        AddIn = CreateObject("nordaFen.Connect")
        Dim custom As Array = New Object() {}
        AddIn.OnConnection(Application, Extensibility.ext_ConnectMode.ext_cm_Startup, AddIn, custom)
        ' Office before version 12.0 has no ribbon and never asks an add-in for custom UI, but
        ' this stub calls GetCustomUI, and any onLoad, for every version it is started with.
        LoadRibbon(ribbonIds(name))
        AddIn.OnStartupComplete(custom)
    End Sub

    ''' <summary>Asks the add-in for the ribbon of this ID and, when it gives one, calls its onLoad.</summary>
    Private Sub LoadRibbon(ByVal ribbonId As String)
        Dim xml As String = CType(AddIn, IRibbonExtensibility).GetCustomUI(ribbonId)
        buttons = {}
        If String.IsNullOrEmpty(xml) Then
            Console.WriteLine("ribbon " & ribbonId & ": none")
            Exit Sub
        End If
        Dim ui As XElement = XElement.Parse(xml)
        buttons = ui.Descendants().Where(Function(e) e.Name.LocalName = "button").ToArray()
        Console.WriteLine("ribbon " & ribbonId & ": " & buttons.Length & " buttons")
        If ui.@onLoad IsNot Nothing Then CallByName(AddIn, ui.@onLoad, CallType.Method, New Ribbon)
    End Sub

    ''' <summary>Carries out one command; False after quit.</summary>
    Public Function Execute(ByVal line As String) As Boolean
        Dim parts As String() = line.Trim().Split({" "c}, 2)
        Dim rest As String = If(parts.Length > 1, parts(1), "")
        Dim app As OfficeStandIn.HostApplication = TryCast(Application, OfficeStandIn.HostApplication)
        Dim mail As Outlook.MailItem = If(window Is Nothing, Nothing, TryCast(window.CurrentItem, Outlook.MailItem))
        Try
            Select Case parts(0)
                Case ""
                Case "quit"
                    Dim custom As Array = New Object() {}
                    AddIn.OnBeginShutdown(custom)
                    AddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    Console.WriteLine("add-in unloaded")
                    Return False
                Case "ribbon"
                    For Each button As XElement In buttons
                        Console.WriteLine(button.@id & " """ & button.@label & """ visible " & Visible(button))
                    Next
                Case "click"
                    Dim button As XElement = buttons.FirstOrDefault(Function(b) b.@id = rest)
                    If button Is Nothing OrElse Not Visible(button) Then Throw New ArgumentException("no visible button " & rest)
                    CallByName(AddIn, button.@onAction, CallType.Method, New RibbonControl(button))
                    Console.WriteLine("clicked " & rest)
                Case "menu"
                    Dim bars As CommandBars = If(app Is Nothing, window?.CommandBars, app.CommandBars)
                    Dim bar As String = If(TypeOf Application Is Microsoft.Office.Interop.Excel.Application, "Worksheet Menu Bar", "Menu Bar")
                    Dim fileMenu As CommandBarPopup = bars(bar).Controls("&File")
                    CType(fileMenu.Controls("Save As New NetDocs Version..."), CommandBarButton).Execute()
                    Console.WriteLine("pressed Save As New NetDocs Version...")
                Case "new"
                    Console.WriteLine("new " & app.Add().Name)
                Case "open"
                    Console.WriteLine("opened " & app.Open(rest).FullName)
                Case "type"
                    app.Active.Text &= rest
                    app.Active.Saved = False
                Case "save"
                    app.Active.Save()
                    Console.WriteLine(If(app.Active.Saved, "saved ", "not saved ") & app.Active.FullName)
                Case "docs"
                    For Each doc As OfficeStandIn.HostDocument In app.OpenDocuments
                        Dim format As Object = If(TypeOf doc Is Microsoft.Office.Interop.Word.Document, CallByName(doc, "SaveFormat", CallType.Get),
                            If(TypeOf doc Is Microsoft.Office.Interop.Excel.Workbook, CallByName(doc, "FileFormat", CallType.Get), "by name"))
                        Console.WriteLine(doc.FullName & " format " & format.ToString() & " saved " & doc.Saved)
                    Next
                Case "project"
                    app.VBE.VBProjects.Add(New OfficeStandIn.VBProject With {.Name = rest})
                    Console.WriteLine("VBA project " & rest & " loaded")
                Case "mail", "compose"
                    Dim words As String() = rest.Split(" "c)
                    mail = New Outlook.MailItem With {.Subject = If(parts(0) = "mail", words(0), rest)}
                    If parts(0) = "mail" Then
                        For Each attached As String In words.Skip(1)
                            mail.Attachments.Add(attached)
                        Next
                    End If
                    Open(mail, If(parts(0) = "mail", "Microsoft.Outlook.Mail.Read", "Microsoft.Outlook.Mail.Compose"))
                    mail.OnOpen()
                Case "contact"
                    Dim contact As New Outlook.ContactItem With {.Body = rest}
                    Open(contact, "Microsoft.Outlook.Contact")
                    contact.OnOpen()
                Case "send"
                    Console.WriteLine(If(mail.OnSend(), "send cancelled", "sent with sensitivity " & mail.Sensitivity.ToString()))
                Case "close"
                    TryCast(window.CurrentItem, Outlook.ContactItem)?.OnClose()
                    window.OnClose()
                    window = Nothing
                    buttons = {}
                    Console.WriteLine("closed")
                Case "attachments"
                    For Each attachment As Outlook.Attachment In mail.Attachments
                        Console.WriteLine(attachment.DisplayName)
                    Next
                Case Else
                    Console.WriteLine("unknown command " & parts(0))
            End Select
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
        End Try
        Return True
    End Function

    Private Sub Open(ByVal item As Object, ByVal ribbonId As String)
        window = CType(Application, Outlook.Application).Inspectors.Add(item)
        LoadRibbon(ribbonId)
        Console.WriteLine("opened " & item.GetType().Name)
    End Sub

    Private Function Visible(ByVal button As XElement) As Boolean
        ' Office keeps a getVisible answer until the ribbon or that control is invalidated, but
        ' this stub asks the add-in again on every listing and every click, and its Invalidate
        ' only prints a line.
        Return button.@getVisible Is Nothing OrElse CBool(CallByName(AddIn, button.@getVisible, CallType.Method, New RibbonControl(button)))
    End Function

    ''' <summary>The ribbon handed to onLoad.</summary>
    Private Class Ribbon
        Implements IRibbonUI

        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Console.WriteLine("ribbon invalidated")
        End Sub
    End Class

    ''' <summary>The control handed to a callback: the button's id and tag.</summary>
    Private Class RibbonControl
        Implements IRibbonControl

        Public Sub New(ByVal button As XElement)
            Id = button.@id
            Tag = button.@tag
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
    End Class
End Class
