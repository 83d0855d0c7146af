' Stand-in for what Word, Excel and PowerPoint share: documents that are real files (their text),
' the open list, the File menu, the loaded VBA projects, macros and the Save As dialog.
Imports Microsoft.Office.Core

Namespace OfficeStandIn
    Public MustInherit Class HostApplication
        Public ReadOnly OpenDocuments As New List(Of HostDocument)
        Private created As Integer

        Public ReadOnly Property Name As String
        Public ReadOnly Property Version As String
        Public ReadOnly Property CommandBars As CommandBars
        Public ReadOnly Property VBE As New VBE

        Protected Sub New(ByVal name As String, ByVal version As String, ByVal menuBarName As String)
            Me.Name = name
            Me.Version = version
            CommandBars = New CommandBars(menuBarName)
        End Sub

        ''' <summary>The new document's base name, such as "Document", and its format for an extension.</summary>
        Protected MustOverride ReadOnly Property NewName As String
        Protected MustOverride Function NewDocument() As HostDocument
        Friend MustOverride Function FormatOf(ByVal extension As String) As Integer
        ''' <summary>Raises the host's before-save event; True when a handler cancels the save.</summary>
        Friend MustOverride Function BeforeSave(ByVal doc As HostDocument, ByVal saveAsUI As Boolean) As Boolean

        Public ReadOnly Property Active As HostDocument
            Get
                If OpenDocuments.Count = 0 Then Throw New InvalidOperationException("No document is open")
                Return OpenDocuments(OpenDocuments.Count - 1)
            End Get
        End Property

        Public Sub Run(ByVal Macro As String)
            ' This stub only prints the macro name, whereas Office's Application.Run runs the
            ' named macro and can return its result.
            Console.WriteLine("macro run: " & Macro)
        End Sub

        Public Function FileDialog(ByVal Type As MsoFileDialogType) As FileDialog
            Dim doc As HostDocument = Active
            ' The Type argument is ignored here, so every call gives a Save As dialog for the
            ' document active at this call, unlike Office, which gives a dialog of the requested
            ' type.
            Return New FileDialog(doc.Name, Sub(fileName) doc.Write(fileName, doc.Format, True))
        End Function

        ''' <summary>
        ''' An empty body in this stub, where Office's Activate brings the application window to the
        ''' front.
        ''' </summary>
        Public Sub Activate()
        End Sub

        Public Function Add() As HostDocument
            created += 1
            Return Attach(NewDocument(), NewName & created, "", FormatOf(""))
        End Function

        Public Function Open(ByVal FileName As String) As HostDocument
            Dim full As String = IO.Path.GetFullPath(FileName)
            If Not File.Exists(full) Then Throw New FileNotFoundException("This file could not be found.", FileName)
            Dim doc As HostDocument = Attach(NewDocument(), IO.Path.GetFileName(full), full, FormatOf(IO.Path.GetExtension(full).TrimStart("."c)))
            doc.Text = File.ReadAllText(full)
            Return doc
        End Function

        Private Function Attach(ByVal doc As HostDocument, ByVal name As String, ByVal fullName As String, ByVal format As Integer) As HostDocument
            doc.Owner = Me
            doc.Name = name
            doc.FullName = If(fullName = "", name, WindowsPath(fullName))
            doc.Path = If(fullName = "", "", WindowsPath(IO.Path.GetDirectoryName(fullName)))
            doc.Format = format
            OpenDocuments.Add(doc)
            Return doc
        End Function
    End Class

    ''' <summary>The open documents of a host, as Connect's late-bound calls reach them.</summary>
    Public Class Documents(Of T As HostDocument)
        Private ReadOnly host As HostApplication

        Friend Sub New(ByVal host As HostApplication)
            Me.host = host
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return host.OpenDocuments.Count
            End Get
        End Property

        Public Function Open(ByVal FileName As String) As T
            Return host.Open(FileName)
        End Function
    End Class

    Public MustInherit Class HostDocument
        Friend Owner As HostApplication
        Friend Format As Integer

        Public Property Name As String
        Public Property FullName As String
        Public Property Path As String
        Public Property Saved As Boolean = True
        Public Property Text As String = ""

        Public ReadOnly Property Application As HostApplication
            Get
                Return Owner
            End Get
        End Property

        Public Sub Save()
            ' A never-saved document throws here, unlike Word, whose Save on a new document shows
            ' the Save As dialog.
            If Path = "" Then Throw New InvalidOperationException(Name & " has no file yet: use Save As")
            Write(FullName, Format, False)
        End Sub

        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As Object = Nothing)
            Write(FileName, If(FileFormat Is Nothing, Format, CInt(FileFormat)), False)
        End Sub

        ''' <summary>Raises the before-save event, then writes the text and moves the document to the file.</summary>
        Friend Sub Write(ByVal fileName As String, ByVal fileFormat As Integer, ByVal saveAsUI As Boolean)
            If Owner.BeforeSave(Me, saveAsUI) Then Exit Sub
            Dim full As String = IO.Path.GetFullPath(fileName)
            File.WriteAllText(full, Text)
            FullName = WindowsPath(full)
            Path = WindowsPath(IO.Path.GetDirectoryName(full))
            Name = IO.Path.GetFileName(full)
            Format = fileFormat
            Saved = True
        End Sub

        Public Sub Close()
            ' This stub only drops the document from the open list, with no prompt for unsaved
            ' changes, whereas Office's Close without arguments asks whether to save a changed
            ' document.
            Owner.OpenDocuments.Remove(Me)
        End Sub

        Public Sub Activate()
            Owner.OpenDocuments.Remove(Me)
            Owner.OpenDocuments.Add(Me)
        End Sub
    End Class

    Friend Module Paths
        ''' <summary>A path as Office on Windows gives it, with backslashes (MONO_IOMAP maps them back).</summary>
        Friend Function WindowsPath(ByVal path As String) As String
            Return path.Replace(IO.Path.DirectorySeparatorChar, "\"c)
        End Function
    End Module

    Public Class VBE
        Public ReadOnly Property VBProjects As New List(Of VBProject)
    End Class

    Public Class VBProject
        Public Property Name As String
    End Class
End Namespace
