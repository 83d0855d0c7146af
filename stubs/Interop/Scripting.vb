' Stand-ins for the Scripting runtime's FileSystemObject and for WScript.Shell's registry calls.
Imports Microsoft.Win32

Namespace Scripting
    Public Class FileSystemObject
        ''' <summary>
        ''' Force is ignored and wildcards are not expanded, unlike the Scripting runtime, which
        ''' deletes read-only files when Force is True and accepts wildcards in the last part of the
        ''' path.
        ''' </summary>
        Public Sub DeleteFile(ByVal FileSpec As String, Optional ByVal Force As Boolean = False)
            If Not File.Exists(FileSpec) Then Throw New FileNotFoundException("File not found", FileSpec)
            File.Delete(FileSpec)
        End Sub

        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            File.Copy(Source, Destination, OverWriteFiles)
        End Sub
    End Class
End Namespace

Namespace WScript
    ''' <summary>Registry access by "ROOT\key\value" paths; HKLM and HKCU stand for their roots.</summary>
    <System.Runtime.InteropServices.ProgId("WScript.Shell")>
    Public Class Shell
        Public Function RegRead(ByVal Name As String) As Object
            Dim value As Object = Registry.GetValue(KeyOf(Name), ValueOf(Name), Nothing)
            If value Is Nothing Then Throw New ArgumentException("Unable to open registry key for reading: " & Name)
            Return value
        End Function

        Public Sub RegWrite(ByVal Name As String, ByVal Value As Object, Optional ByVal Type As String = "REG_SZ")
            Registry.SetValue(KeyOf(Name), ValueOf(Name), Value, If(Type = "REG_DWORD", RegistryValueKind.DWord, RegistryValueKind.String))
        End Sub

        Public Sub RegDelete(ByVal Name As String)
            ' A name ending in a backslash deletes the key's default value here, whereas
            ' WScript.Shell deletes the key itself.
            Using key As RegistryKey = OpenKey(KeyOf(Name))
                key.DeleteValue(ValueOf(Name))
            End Using
        End Sub

        Private Shared Function KeyOf(ByVal name As String) As String
            Dim key As String = name.Substring(0, name.LastIndexOf("\"c))
            If key.StartsWith("HKLM\") Then key = "HKEY_LOCAL_MACHINE" & key.Substring(4)
            If key.StartsWith("HKCU\") Then key = "HKEY_CURRENT_USER" & key.Substring(4)
            Return key
        End Function

        Private Shared Function ValueOf(ByVal name As String) As String
            Return name.Substring(name.LastIndexOf("\"c) + 1)
        End Function

        Private Shared Function OpenKey(ByVal key As String) As RegistryKey
            Dim root As RegistryKey = If(key.StartsWith("HKEY_LOCAL_MACHINE"), Registry.LocalMachine, Registry.CurrentUser)
            Dim subKey As RegistryKey = root.OpenSubKey(key.Substring(key.IndexOf("\"c) + 1), True)
            If subKey Is Nothing Then Throw New ArgumentException("Unable to remove registry key " & key)
            Return subKey
        End Function
    End Class
End Namespace
