' Stand-in for Office's shared library (Microsoft.Office.Core): the ribbon interfaces, the
' command bars of the versions before 12 and the Save As file dialog.
Imports System.Windows.Forms

Namespace Microsoft.Office.Core
    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoFileDialogType
        msoFileDialogSaveAs = 2
    End Enum

    ''' <summary>The host's bars by name; each holds a File menu with Save and Save As.</summary>
    Public Class CommandBars
        Private ReadOnly bars As New Dictionary(Of String, CommandBar)

        Public Sub New(ByVal menuBarName As String)
            Dim bar As New CommandBar
            Dim fileMenu As New CommandBarPopup With {.Caption = "&File"}
            bar.Controls.Insert(fileMenu, 1)
            fileMenu.Controls.Insert(New CommandBarButton With {.Caption = "&Save"}, 1)
            fileMenu.Controls.Insert(New CommandBarButton With {.Caption = "Save &As..."}, 2)
            ' This stub holds a single bar whose only control is a File menu with Save and Save
            ' As, while Office hosts expose many named bars and menus.
            bars(menuBarName) = bar
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As String) As CommandBar
            Get
                Return bars(Index)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Private ReadOnly items As New List(Of CommandBarControl)

        ''' <summary>By 1-based position or by caption; a missing control is an error.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is String Then
                    Dim found As CommandBarControl = items.Find(Function(c) c.Caption = CStr(Index))
                    If found Is Nothing Then Throw New ArgumentException("No control " & CStr(Index))
                    Return found
                End If
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function Add(Optional ByVal Type As MsoControlType = MsoControlType.msoControlButton, Optional ByVal Id As Object = Nothing,
                            Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing) As CommandBarControl
            ' The Type, Id and Parameter arguments are ignored, so each call adds a blank button,
            ' unlike Office, where Type picks the control kind and Id copies a built-in control.
            Return Insert(New CommandBarButton, If(Before Is Nothing, items.Count + 1, CInt(Before)))
        End Function

        Friend Function Insert(ByVal control As CommandBarControl, ByVal position As Integer) As CommandBarControl
            items.Insert(Math.Min(position, items.Count + 1) - 1, control)
            control.Parent = Me
            Return control
        End Function

        Friend Sub Remove(ByVal control As CommandBarControl)
            items.Remove(control)
        End Sub

        Friend Function IndexOf(ByVal control As CommandBarControl) As Integer
            Return items.IndexOf(control) + 1
        End Function
    End Class

    Public Class CommandBarControl
        Friend Parent As CommandBarControls
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property OnAction As String = ""

        Public ReadOnly Property Index As Integer
            Get
                Return Parent.IndexOf(Me)
            End Get
        End Property

        Public Sub Delete()
            Parent.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>Presses the button, as a click in the menu does.</summary>
        Public Sub Execute()
            Dim cancel As Boolean = False
            ' Only the Click handlers run, and CancelDefault is read by nothing, whereas Office's
            ' Execute on a built-in button such as Save also performs that command unless a
            ' handler cancels it.
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    ''' <summary>
    ''' The Save As dialog: Show asks for a name in a window, starting in the folder of
    ''' InitialFileName; Execute saves the active document under the name chosen.
    ''' </summary>
    Public Class FileDialog
        Private ReadOnly documentName As String
        Private ReadOnly saveAs As Action(Of String)
        Private chosen As String

        Public Property InitialFileName As String = ""

        Friend Sub New(ByVal documentName As String, ByVal saveAs As Action(Of String))
            Me.documentName = documentName
            Me.saveAs = saveAs
        End Sub

        Public Function Show() As Integer
            Using dialog As New SaveFileDialog
                Dim initial As String = InitialFileName.Replace("\"c, Path.DirectorySeparatorChar)
                dialog.InitialDirectory = If(initial.EndsWith(Path.DirectorySeparatorChar), initial, Path.GetDirectoryName(initial))
                dialog.FileName = documentName
                chosen = If(dialog.ShowDialog() = DialogResult.OK, dialog.FileName, Nothing)
            End Using
            Return If(chosen Is Nothing, 0, -1)
        End Function

        Public Sub Execute()
            If chosen IsNot Nothing Then saveAs(chosen)
        End Sub
    End Class
End Namespace
