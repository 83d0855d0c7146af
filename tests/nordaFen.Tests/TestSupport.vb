Imports System.Windows.Forms
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs on a new profile: the product's registry key is kept aside and put back after,
''' the temp folder and the store are new, and what the host prints is kept in Output.
''' </summary>
Public MustInherit Class AddInTest
    Implements IDisposable
    Private Const ProductKey As String = "Software\Fabrikam Software\nordaFen"
    Private ReadOnly savedValues As New List(Of Tuple(Of String, String, Object, RegistryValueKind))
    Private ReadOnly console As TextWriter = System.Console.Out
    Protected ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "nordaFen-test-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Store As String = Path.Combine(Work, "store")
    Protected ReadOnly Output As New StringWriter

    Protected Sub New()
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(ProductKey)
            If key IsNot Nothing Then Keep(key, ProductKey)
        End Using
        Registry.CurrentUser.DeleteSubKeyTree(ProductKey, False)
        Directory.CreateDirectory(Store)
        For Each name As String In {"TEMP", "TMP", "tmp"}
            Environment.SetEnvironmentVariable(name, Work)
        Next
        Environment.SetEnvironmentVariable("NDSTORE", Store)
        System.Console.SetOut(Output)
    End Sub

    Private Sub Keep(ByVal key As RegistryKey, ByVal keyPath As String)
        For Each name As String In key.GetValueNames()
            savedValues.Add(Tuple.Create(keyPath, name, key.GetValue(name), key.GetValueKind(name)))
        Next
        For Each subName As String In key.GetSubKeyNames()
            Using subKey As RegistryKey = key.OpenSubKey(subName)
                Keep(subKey, keyPath & "\" & subName)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Console.SetOut(console)
        Registry.CurrentUser.DeleteSubKeyTree(ProductKey, False)
        For Each value In savedValues
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(value.Item1)
                key.SetValue(value.Item2, value.Item3, value.Item4)
            End Using
        Next
        Directory.Delete(Work, True)
    End Sub

    ''' <summary>Stores settings as the settings library does: load, edit the pending values, save.</summary>
    Protected Shared Sub Settings(ByVal edit As Action)
        nordaFenCommon.Sys.LoadConfig()
        edit()
        nordaFenCommon.Sys.SaveConfig()
    End Sub

    Protected Function NewFile(ByVal name As String, ByVal text As String) As String
        Dim file As String = Path.Combine(Work, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    Protected Function Stored() As String()
        Return Directory.GetFiles(Store).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function
End Class

''' <summary>
''' Answers the dialogs a test raises, in order: each answer is the text of the button to press,
''' or "text|button" to type into the dialog's text box first. A dialog beyond the answers is
''' closed. Asked counts the answers given.
''' </summary>
Public Class Answers
    Implements IDisposable
    Private ReadOnly timer As New Timer With {.Interval = 50}
    Private ReadOnly pending As Queue(Of String)
    Public Asked As Integer

    Public Sub New(ParamArray answers As String())
        pending = New Queue(Of String)(answers)
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
        If dialog Is Nothing Then Exit Sub
        Asked += 1
        If pending.Count = 0 Then
            dialog.Close()
            Exit Sub
        End If
        Dim parts As String() = pending.Dequeue().Split("|"c)
        If parts.Length = 2 Then Controls(dialog).OfType(Of TextBox)().First().Text = parts(0)
        Controls(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = parts.Last()).PerformClick()
    End Sub

    Private Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
