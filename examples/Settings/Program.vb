' The settings library's example: loads the settings, sets pending values given as NAME=VALUE
' (Sys field names, such as USEWORD=False) and saves them; "licence KEY OWNER QUANTITY" stores
' licence values and shows what the licence check makes of them.
Imports nordaFenCommon

Module Program
    Function Main(ByVal args As String()) As Integer
        Sys.LoadConfig()
        If args.Length = 4 AndAlso args(0) = "licence" Then
            Sys.LICENSEKEY_NEW = args(1)
            Sys.LICENSEREGISTREE_NEW = args(2)
            Sys.LICENSEQUANTITY_NEW = args(3)
            Sys.SaveLicenseConfig(True)
            Console.WriteLine("licence valid: " & Sys.ValidateHash(Sys.LICENSEKEY, "nordaFen", "Fabrikam Software", Sys.LICENSEREGISTREE, Sys.LICENSEQUANTITY) & ", full: " & Sys.LICENSEFULL)
            Return 0
        End If
        Print("active")
        For Each arg As String In args
            Dim pair As String() = arg.Split({"="c}, 2)
            Dim field As FieldInfo = GetType(Sys).GetField(pair(0) & "_NEW")
            ' Licence values are set only through "licence", where the licence check runs.
            If pair.Length <> 2 OrElse field Is Nothing OrElse pair(0).StartsWith("LICENSE") Then
                Console.WriteLine("not a setting: " & arg)
                Return 2
            End If
            field.SetValue(Nothing, If(field.FieldType.IsArray, CObj(pair(1).Split(","c)), Convert.ChangeType(pair(1), field.FieldType)))
        Next
        Console.WriteLine("pending change: " & Sys.IsPendingChange())
        Sys.SaveConfig(True)
        Print("saved")
        Return 0
    End Function

    Private Sub Print(ByVal heading As String)
        Console.WriteLine(heading & ":")
        For Each field As FieldInfo In GetType(Sys).GetFields()
            If field.IsLiteral OrElse field.Name.EndsWith("_NEW") OrElse field.Name.StartsWith("LICENSE") Then Continue For
            Dim value As Object = field.GetValue(Nothing)
            Console.WriteLine("  " & field.Name & " = " & If(TypeOf value Is String(), String.Join(",", CType(value, String())), value))
        Next
    End Sub
End Module
