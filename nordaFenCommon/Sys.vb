' Holds the add-in's settings in shared module fields, stored mostly as text values under a
' per-user registry key with one subkey per Office application. Each setting has a current field,
' read by the rest of the program, and a pending _NEW copy for editing. LoadConfig reads the
' registry into the current fields and, on reset, copies them to the pending ones; SaveConfig
' writes the pending fields back and stamps LastUpdate; ApplyConfig copies pending into current.
' IsPendingChange compares the two sets, and IsConfigChanged compares the stored stamp with the
' one seen at load. ValidateHash sets the full-licence flag that gates several settings as they
' load, so it must run before LoadConfig for those settings to load as on.
Imports Microsoft.Win32
Imports System.Math

Public Module Sys

    ''' <summary>
    ''' Full key path in the form My.Computer.Registry.GetValue and SetValue take, hive name first;
    ''' the four application paths below are subkeys of it.
    ''' </summary>
    Public Const REGISTRYPATH As String = "HKEY_CURRENT_USER\Software\Fabrikam Software\nordaFen\"

    Public Const REGISTRYPATHEXCEL As String = "HKEY_CURRENT_USER\Software\Fabrikam Software\nordaFen\Excel\"
    Public Const REGISTRYPATHOUTLOOK As String = "HKEY_CURRENT_USER\Software\Fabrikam Software\nordaFen\Outlook\"
    Public Const REGISTRYPATHPOWERPOINT As String = "HKEY_CURRENT_USER\Software\Fabrikam Software\nordaFen\PowerPoint\"
    Public Const REGISTRYPATHWORD As String = "HKEY_CURRENT_USER\Software\Fabrikam Software\nordaFen\Word\"

    ''' <summary>
    ''' Defaults are handed to GetValue as their text ("True", "False", "10"), so a missing value
    ''' goes through the same string conversion as a stored one.
    ''' </summary>
    Public Const USEEXCEL_DEFAULT As Boolean = True
    Public Const USEOUTLOOK_DEFAULT As Boolean = True
    Public Const USEPOWERPOINT_DEFAULT As Boolean = True
    Public Const USEWORD_DEFAULT As Boolean = True
    Public Const USEMACPAC_DEFAULT As Boolean = False
    Public Const USENATIVEND_DEFAULT As Boolean = True
    Public Const USECONTACTEASE_DEFAULT As Boolean = False
    Public Const SETPRIVATECONFMAIL_DEFAULT As Boolean = True
    Public Const SETPRIVATECONFCONTACT_DEFAULT As Boolean = True
    ''' <summary>
    ''' Also the fallback LoadConfig uses when the stored interval is below 1.
    ''' </summary>
    Public Const TIMERINTERVAL_DEFAULT As Integer = 10
    Public Const FORCEWORDCOMPATABILITY_DEFAULT As Boolean = False
    Public Const FORCEEXCELCOMPATABILITY_DEFAULT As Boolean = False
    Public Const FORCEPOWERPTCOMPATABILITY_DEFAULT As Boolean = False
    Public Const USEOUTLOOKSYNC_DEFAULT As Boolean = False
    Public Const USERECOVERY_DEFAULT As Boolean = True
    Public Const TIMEOUTND_DEFAULT As Integer = 1200
    Public Const USEEXCELINSERTND_DEFAULT As Boolean = True
    Public Const USEOUTLOOKINSERTND_DEFAULT As Boolean = True
    Public Const USEPOWERPOINTINSERTND_DEFAULT As Boolean = True
    Public Const USEWORDINSERTND_DEFAULT As Boolean = True

    Public Const LICENSEFULL_DEFAULT As Boolean = False

    Public Const USEWORDNEWMACPAC_DEFAULT As Boolean = False

    ''' <summary>
    ''' Current values, set only by LoadConfig and ApplyConfig in this module.
    ''' </summary>
    Public USEEXCEL As Boolean
    Public USEOUTLOOK As Boolean
    Public USEPOWERPOINT As Boolean
    Public USEWORD As Boolean
    Public USEMACPAC As Boolean
    Public USENATIVEND As Boolean
    Public USECONTACTEASE As Boolean
    Public SETPRIVATECONFMAIL As Boolean
    Public SETPRIVATECONFCONTACT As Boolean
    Public TIMERINTERVAL As Integer
    Public FORCEWORDCOMPATABILITY As Boolean
    Public FORCEEXCELCOMPATABILITY As Boolean
    Public FORCEPOWERPTCOMPATABILITY As Boolean
    Public USEOUTLOOKSYNC As Boolean
    Public USERECOVERY As Boolean
    Public TIMEOUTND As Integer
    Public USEEXCELINSERTND As Boolean
    Public USEOUTLOOKINSERTND As Boolean
    Public USEPOWERPOINTINSERTND As Boolean
    Public USEWORDINSERTND As Boolean
    ''' <summary>
    ''' After any LoadConfig these arrays are never Nothing: a missing value becomes the single
    ''' entry "DEFAULT".
    ''' </summary>
    Public SETPRIVATECONFMAILFOLDERS() As String
    Public SETPRIVATECONFCONTACTFOLDERS() As String

    Public LICENSEKEY As String
    Public LICENSEREGISTREE As String
    Public LICENSEQUANTITY As String
    Public LICENSEFULL As Boolean

    Public USEWORDNEWMACPAC As Boolean

    ''' <summary>
    ''' Pending copies: SaveConfig writes these, ApplyConfig copies them into the current fields,
    ''' and IsPendingChange compares the two sets.
    ''' </summary>
    Public USEEXCEL_NEW As Boolean
    Public USEOUTLOOK_NEW As Boolean
    Public USEPOWERPOINT_NEW As Boolean
    Public USEWORD_NEW As Boolean
    Public USEMACPAC_NEW As Boolean
    Public USENATIVEND_NEW As Boolean
    Public USECONTACTEASE_NEW As Boolean
    Public SETPRIVATECONFMAIL_NEW As Boolean
    Public SETPRIVATECONFCONTACT_NEW As Boolean
    Public TIMERINTERVAL_NEW As Integer
    Public FORCEWORDCOMPATABILITY_NEW As Boolean
    Public FORCEEXCELCOMPATABILITY_NEW As Boolean
    Public FORCEPOWERPTCOMPATABILITY_NEW As Boolean
    Public USEOUTLOOKSYNC_NEW As Boolean
    Public USERECOVERY_NEW As Boolean
    Public TIMEOUTND_NEW As Integer
    Public USEEXCELINSERTND_NEW As Boolean
    Public USEOUTLOOKINSERTND_NEW As Boolean
    Public USEPOWERPOINTINSERTND_NEW As Boolean
    Public USEWORDINSERTND_NEW As Boolean
    Public SETPRIVATECONFMAILFOLDERS_NEW() As String
    Public SETPRIVATECONFCONTACTFOLDERS_NEW() As String

    Public LICENSEKEY_NEW As String
    Public LICENSEREGISTREE_NEW As String
    Public LICENSEQUANTITY_NEW As String
    Public LICENSEFULL_NEW As Boolean

    Public USEWORDNEWMACPAC_NEW As Boolean

    ''' <summary>
    ''' The LastUpdate stamp as read by the last LoadConfig; IsConfigChanged uses it as its
    ''' baseline.
    ''' </summary>
    Private LASTUPDATE As String

    Public Sub LoadLicenseConfig(Optional ByVal reset As Boolean = True)
        ' A missing value yields the "" default, but an absent key makes GetValue return Nothing
        ' instead, which the key creation at the top of LoadConfig prevents.
        LICENSEKEY = My.Computer.Registry.GetValue(REGISTRYPATH, "LicenseKey", "")
        LICENSEREGISTREE = My.Computer.Registry.GetValue(REGISTRYPATH, "LicenseOwner", "")
        LICENSEQUANTITY = My.Computer.Registry.GetValue(REGISTRYPATH, "LicenseQuantity", "")
        If reset Then
            LICENSEKEY_NEW = LICENSEKEY
            LICENSEREGISTREE_NEW = LICENSEREGISTREE
            LICENSEQUANTITY_NEW = LICENSEQUANTITY
            ' LICENSEFULL is never read from the registry, so the pending copy takes whatever is
            ' in memory, as last set by ValidateHash or ApplyLicenseConfig.
            LICENSEFULL_NEW = LICENSEFULL
        End If
    End Sub

    Public Sub LoadConfig(Optional ByVal reset As Boolean = True)
        ' An empty value name writes the key's default value, which creates the key if it is
        ' missing, so every GetValue below returns its own default rather than Nothing.
        My.Computer.Registry.SetValue(REGISTRYPATH, "", "")
        My.Computer.Registry.SetValue(REGISTRYPATHEXCEL, "", "")
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "", "")
        My.Computer.Registry.SetValue(REGISTRYPATHPOWERPOINT, "", "")
        My.Computer.Registry.SetValue(REGISTRYPATHWORD, "", "")

        ' The licence strings are refreshed here, but LICENSEFULL keeps its in-memory value for
        ' the masking below.
        LoadLicenseConfig(reset)

        LASTUPDATE = My.Computer.Registry.GetValue(REGISTRYPATH, "LastUpdate", "")
        ' GetValue returns an Object, and assigning it to a Boolean converts the stored text
        ' "True" or "False" late-bound; text that is not a Boolean raises InvalidCastException.
        USEEXCEL = My.Computer.Registry.GetValue(REGISTRYPATH, "UseExcel", USEEXCEL_DEFAULT.ToString)
        USEOUTLOOK = My.Computer.Registry.GetValue(REGISTRYPATH, "UseOutlook", USEOUTLOOK_DEFAULT.ToString)
        USEPOWERPOINT = My.Computer.Registry.GetValue(REGISTRYPATH, "UsePowerpoint", USEPOWERPOINT_DEFAULT.ToString)
        USEWORD = My.Computer.Registry.GetValue(REGISTRYPATH, "UseWord", USEWORD_DEFAULT.ToString)
        ' Licence-gated: with LICENSEFULL False this loads False whatever the registry holds, and
        ' with reset the pending copy is False too, so a later SaveConfig stores False unless it
        ' is edited.
        USEMACPAC = My.Computer.Registry.GetValue(REGISTRYPATH, "UseMacpac", USEMACPAC_DEFAULT.ToString) And LICENSEFULL
        USENATIVEND = My.Computer.Registry.GetValue(REGISTRYPATH, "UseNativeND", USENATIVEND_DEFAULT.ToString)
        USECONTACTEASE = My.Computer.Registry.GetValue(REGISTRYPATH, "UseContactEase", USECONTACTEASE_DEFAULT.ToString) And LICENSEFULL
        USERECOVERY = My.Computer.Registry.GetValue(REGISTRYPATH, "UseRecovery", USERECOVERY_DEFAULT.ToString)
        TIMEOUTND = My.Computer.Registry.GetValue(REGISTRYPATH, "TimeoutND", TIMEOUTND_DEFAULT.ToString)
        FORCEEXCELCOMPATABILITY = My.Computer.Registry.GetValue(REGISTRYPATHEXCEL, "ForceCompatability", FORCEEXCELCOMPATABILITY_DEFAULT.ToString) And LICENSEFULL
        USEEXCELINSERTND = My.Computer.Registry.GetValue(REGISTRYPATHEXCEL, "UseInsertND", USEEXCELINSERTND_DEFAULT.ToString)
        SETPRIVATECONFMAIL = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfMail", SETPRIVATECONFMAIL_DEFAULT.ToString) And LICENSEFULL
        SETPRIVATECONFCONTACT = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfContact", SETPRIVATECONFCONTACT_DEFAULT.ToString) And LICENSEFULL
        TIMERINTERVAL = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "TimeInterval", TIMERINTERVAL_DEFAULT.ToString)
        ' For example, a stored "0" or "-5" becomes 10; TIMEOUTND gets no such check.
        If TIMERINTERVAL < 1 Then TIMERINTERVAL = TIMERINTERVAL_DEFAULT
        USEOUTLOOKSYNC = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "UseSync", USEOUTLOOKSYNC_DEFAULT.ToString) And LICENSEFULL
        USEOUTLOOKINSERTND = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "UseInsertND", USEOUTLOOKINSERTND_DEFAULT.ToString)
        ' Read back as a String array because SaveConfig stores it as MultiString; absent, it
        ' comes back as the Nothing default.
        SETPRIVATECONFMAILFOLDERS = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfMailFolders", Nothing)
        If SETPRIVATECONFMAILFOLDERS Is Nothing Then
            ReDim SETPRIVATECONFMAILFOLDERS(0)
            SETPRIVATECONFMAILFOLDERS(0) = "DEFAULT"
        End If
        SETPRIVATECONFCONTACTFOLDERS = My.Computer.Registry.GetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfContactFolders", Nothing)
        If SETPRIVATECONFCONTACTFOLDERS Is Nothing Then
            ReDim SETPRIVATECONFCONTACTFOLDERS(0)
            SETPRIVATECONFCONTACTFOLDERS(0) = "DEFAULT"
        End If
        FORCEPOWERPTCOMPATABILITY = My.Computer.Registry.GetValue(REGISTRYPATHPOWERPOINT, "ForceCompatability", FORCEPOWERPTCOMPATABILITY_DEFAULT.ToString) And LICENSEFULL
        USEPOWERPOINTINSERTND = My.Computer.Registry.GetValue(REGISTRYPATHPOWERPOINT, "UseInsertND", USEPOWERPOINTINSERTND_DEFAULT.ToString)
        FORCEWORDCOMPATABILITY = My.Computer.Registry.GetValue(REGISTRYPATHWORD, "ForceCompatability", FORCEWORDCOMPATABILITY_DEFAULT.ToString) And LICENSEFULL
        USEWORDINSERTND = My.Computer.Registry.GetValue(REGISTRYPATHWORD, "UseInsertND", USEWORDINSERTND_DEFAULT.ToString)
        ' Depends on USEMACPAC already being loaded and masked, so its read must stay above this
        ' line.
        USEWORDNEWMACPAC = My.Computer.Registry.GetValue(REGISTRYPATHWORD, "UseNewMacpac", USEWORDNEWMACPAC_DEFAULT.ToString) And USEMACPAC And LICENSEFULL

        ' Without reset the pending edits survive while the current fields reflect the registry,
        ' so IsPendingChange then compares edits against stored values.
        If reset Then
            USEEXCEL_NEW = USEEXCEL
            USEOUTLOOK_NEW = USEOUTLOOK
            USEPOWERPOINT_NEW = USEPOWERPOINT
            USEWORD_NEW = USEWORD
            USEMACPAC_NEW = USEMACPAC
            USENATIVEND_NEW = USENATIVEND
            USECONTACTEASE_NEW = USECONTACTEASE
            SETPRIVATECONFMAIL_NEW = SETPRIVATECONFMAIL
            SETPRIVATECONFCONTACT_NEW = SETPRIVATECONFCONTACT
            TIMERINTERVAL_NEW = TIMERINTERVAL
            FORCEWORDCOMPATABILITY_NEW = FORCEWORDCOMPATABILITY
            FORCEEXCELCOMPATABILITY_NEW = FORCEEXCELCOMPATABILITY
            FORCEPOWERPTCOMPATABILITY_NEW = FORCEPOWERPTCOMPATABILITY
            USEOUTLOOKSYNC_NEW = USEOUTLOOKSYNC
            USERECOVERY_NEW = USERECOVERY
            TIMEOUTND_NEW = TIMEOUTND
            USEEXCELINSERTND_NEW = USEEXCELINSERTND
            USEOUTLOOKINSERTND_NEW = USEOUTLOOKINSERTND
            USEPOWERPOINTINSERTND_NEW = USEPOWERPOINTINSERTND
            USEWORDINSERTND_NEW = USEWORDINSERTND
            USEWORDNEWMACPAC_NEW = USEWORDNEWMACPAC

            ' Copied element by element into a fresh array so later edits to the pending array
            ' leave the current one alone; a stored empty list gives ReDim(-1), an empty array.
            ReDim SETPRIVATECONFMAILFOLDERS_NEW(SETPRIVATECONFMAILFOLDERS.Length - 1)
            For i = 0 To SETPRIVATECONFMAILFOLDERS.Length - 1
                SETPRIVATECONFMAILFOLDERS_NEW(i) = SETPRIVATECONFMAILFOLDERS(i)
            Next
            ReDim SETPRIVATECONFCONTACTFOLDERS_NEW(SETPRIVATECONFCONTACTFOLDERS.Length - 1)
            For i = 0 To SETPRIVATECONFCONTACTFOLDERS.Length - 1
                SETPRIVATECONFCONTACTFOLDERS_NEW(i) = SETPRIVATECONFCONTACTFOLDERS(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the pending licence values where LoadLicenseConfig reads them. LICENSEFULL is not
    ''' stored.
    ''' </summary>
    Public Sub SaveLicenseConfig(Optional ByVal apply As Boolean = False)
        My.Computer.Registry.SetValue(REGISTRYPATH, "LicenseKey", LICENSEKEY_NEW)
        My.Computer.Registry.SetValue(REGISTRYPATH, "LicenseOwner", LICENSEREGISTREE_NEW)
        My.Computer.Registry.SetValue(REGISTRYPATH, "LicenseQuantity", LICENSEQUANTITY_NEW)
        ' The round-trip form keeps fractions of a second, so two saves in one second differ.
        My.Computer.Registry.SetValue(REGISTRYPATH, "LastUpdate", Now.ToString("o"))
        If apply Then ApplyLicenseConfig()
    End Sub

    ''' <summary>
    ''' Writes every pending value where LoadConfig reads it, Booleans and Integers as their text,
    ''' then the licence values, which stamps LastUpdate.
    ''' </summary>
    Public Sub SaveConfig(Optional ByVal apply As Boolean = False)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseExcel", USEEXCEL_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseOutlook", USEOUTLOOK_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UsePowerpoint", USEPOWERPOINT_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseWord", USEWORD_NEW.ToString)
        ' The raw pending value is stored; licence masking happens only on the next LoadConfig.
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseMacpac", USEMACPAC_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseNativeND", USENATIVEND_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseContactEase", USECONTACTEASE_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "UseRecovery", USERECOVERY_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATH, "TimeoutND", TIMEOUTND_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHEXCEL, "ForceCompatability", FORCEEXCELCOMPATABILITY_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHEXCEL, "UseInsertND", USEEXCELINSERTND_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfMail", SETPRIVATECONFMAIL_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfContact", SETPRIVATECONFCONTACT_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "TimeInterval", TIMERINTERVAL_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "UseSync", USEOUTLOOKSYNC_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "UseInsertND", USEOUTLOOKINSERTND_NEW.ToString)
        ' MultiString keeps the folder list as an array so LoadConfig reads it back unchanged.
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfMailFolders", SETPRIVATECONFMAILFOLDERS_NEW, RegistryValueKind.MultiString)
        My.Computer.Registry.SetValue(REGISTRYPATHOUTLOOK, "SetPrivateConfContactFolders", SETPRIVATECONFCONTACTFOLDERS_NEW, RegistryValueKind.MultiString)
        My.Computer.Registry.SetValue(REGISTRYPATHPOWERPOINT, "ForceCompatability", FORCEPOWERPTCOMPATABILITY_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHPOWERPOINT, "UseInsertND", USEPOWERPOINTINSERTND_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHWORD, "ForceCompatability", FORCEWORDCOMPATABILITY_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHWORD, "UseInsertND", USEWORDINSERTND_NEW.ToString)
        My.Computer.Registry.SetValue(REGISTRYPATHWORD, "UseNewMacpac", USEWORDNEWMACPAC_NEW.ToString)
        ' Runs last, so the LastUpdate stamp is written after every setting it covers.
        SaveLicenseConfig(False)
        ' ApplyConfig applies the licence values as well, so no separate ApplyLicenseConfig call
        ' is needed.
        If apply Then ApplyConfig()
    End Sub

    ''' <summary>
    ''' Only memory changes; the registry is not touched.
    ''' </summary>
    Public Sub ApplyLicenseConfig()
        LICENSEKEY = LICENSEKEY_NEW
        LICENSEREGISTREE = LICENSEREGISTREE_NEW
        LICENSEQUANTITY = LICENSEQUANTITY_NEW
        LICENSEFULL = LICENSEFULL_NEW
    End Sub

    ''' <summary>
    ''' Unlike LoadConfig, no licence masking is done here: gated flags take their pending values as
    ''' they stand.
    ''' </summary>
    Public Sub ApplyConfig()
        ApplyLicenseConfig()

        USEEXCEL = USEEXCEL_NEW
        USEOUTLOOK = USEOUTLOOK_NEW
        USEPOWERPOINT = USEPOWERPOINT_NEW
        USEWORD = USEWORD_NEW
        USEMACPAC = USEMACPAC_NEW
        USENATIVEND = USENATIVEND_NEW
        USECONTACTEASE = USECONTACTEASE_NEW
        SETPRIVATECONFMAIL = SETPRIVATECONFMAIL_NEW
        SETPRIVATECONFCONTACT = SETPRIVATECONFCONTACT_NEW
        TIMERINTERVAL = TIMERINTERVAL_NEW
        FORCEWORDCOMPATABILITY = FORCEWORDCOMPATABILITY_NEW
        FORCEEXCELCOMPATABILITY = FORCEEXCELCOMPATABILITY_NEW
        FORCEPOWERPTCOMPATABILITY = FORCEPOWERPTCOMPATABILITY_NEW
        USEOUTLOOKSYNC = USEOUTLOOKSYNC_NEW
        USERECOVERY = USERECOVERY_NEW
        TIMEOUTND = TIMEOUTND_NEW
        USEEXCELINSERTND = USEEXCELINSERTND_NEW
        USEOUTLOOKINSERTND = USEOUTLOOKINSERTND_NEW
        USEPOWERPOINTINSERTND = USEPOWERPOINTINSERTND_NEW
        USEWORDINSERTND = USEWORDINSERTND_NEW
        USEWORDNEWMACPAC = USEWORDNEWMACPAC_NEW

        ' Expects both pending arrays to be set, as a LoadConfig with reset leaves them; the copy
        ' gives the current field its own array.
        ReDim SETPRIVATECONFMAILFOLDERS(SETPRIVATECONFMAILFOLDERS_NEW.Length - 1)
        For i = 0 To SETPRIVATECONFMAILFOLDERS_NEW.Length - 1
            SETPRIVATECONFMAILFOLDERS(i) = SETPRIVATECONFMAILFOLDERS_NEW(i)
        Next
        ReDim SETPRIVATECONFCONTACTFOLDERS(SETPRIVATECONFCONTACTFOLDERS_NEW.Length - 1)
        For i = 0 To SETPRIVATECONFCONTACTFOLDERS_NEW.Length - 1
            SETPRIVATECONFCONTACTFOLDERS(i) = SETPRIVATECONFCONTACTFOLDERS_NEW(i)
        Next
    End Sub

    Public Function IsPendingChange() As Boolean
        ' Or, not OrElse, so every comparison and ArrayDifferences are always evaluated. String <>
        ' treats Nothing and "" as equal, so a licence string loaded as Nothing matches a pending
        ' "".
        If USEEXCEL <> USEEXCEL_NEW Or
            USEOUTLOOK <> USEOUTLOOK_NEW Or
            USEPOWERPOINT <> USEPOWERPOINT_NEW Or
            USEWORD <> USEWORD_NEW Or
            USEMACPAC <> USEMACPAC_NEW Or
            USENATIVEND <> USENATIVEND_NEW Or
            USECONTACTEASE <> USECONTACTEASE_NEW Or
            SETPRIVATECONFMAIL <> SETPRIVATECONFMAIL_NEW Or
            SETPRIVATECONFCONTACT <> SETPRIVATECONFCONTACT_NEW Or
            TIMERINTERVAL <> TIMERINTERVAL_NEW Or
            FORCEWORDCOMPATABILITY <> FORCEWORDCOMPATABILITY_NEW Or
            FORCEEXCELCOMPATABILITY <> FORCEEXCELCOMPATABILITY_NEW Or
            FORCEPOWERPTCOMPATABILITY <> FORCEPOWERPTCOMPATABILITY_NEW Or
            USEOUTLOOKSYNC <> USEOUTLOOKSYNC_NEW Or
            USERECOVERY <> USERECOVERY_NEW Or
            TIMEOUTND <> TIMEOUTND_NEW Or
            USEEXCELINSERTND <> USEEXCELINSERTND_NEW Or
            USEOUTLOOKINSERTND <> USEOUTLOOKINSERTND_NEW Or
            USEPOWERPOINTINSERTND <> USEPOWERPOINTINSERTND_NEW Or
            USEWORDINSERTND <> USEWORDINSERTND_NEW Or
            LICENSEKEY <> LICENSEKEY_NEW Or
            LICENSEREGISTREE <> LICENSEREGISTREE_NEW Or
            LICENSEQUANTITY <> LICENSEQUANTITY_NEW Or
            LICENSEFULL <> LICENSEFULL_NEW Or
            USEWORDNEWMACPAC <> USEWORDNEWMACPAC_NEW Or
            ArrayDifferences() Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares the mail folder arrays, then the contact folder arrays, with order mattering:
    ''' {"A","B"} against {"B","A"} counts as a difference. Two Nothing arrays are equal; exactly
    ''' one Nothing, different lengths or any differing element gives True.
    ''' </summary>
    Private Function ArrayDifferences() As Boolean

        ArrayDifferences = False
        If Not SETPRIVATECONFMAILFOLDERS_NEW Is Nothing Then
            If Not SETPRIVATECONFMAILFOLDERS Is Nothing Then
                If SETPRIVATECONFMAILFOLDERS_NEW.Length = SETPRIVATECONFMAILFOLDERS.Length Then
                    For i = 0 To SETPRIVATECONFMAILFOLDERS_NEW.Length - 1
                        If Not SETPRIVATECONFMAILFOLDERS(i) = SETPRIVATECONFMAILFOLDERS_NEW(i) Then
                            ArrayDifferences = True
                            Exit Function
                        End If
                    Next
                Else
                    ArrayDifferences = True
                    Exit Function
                End If
            Else
                ArrayDifferences = True
                Exit Function
            End If
        Else
            If Not SETPRIVATECONFMAILFOLDERS Is Nothing Then
                ArrayDifferences = True
                Exit Function
            End If
        End If

        ' Reached only when the mail arrays matched, so the result so far is False.
        If Not SETPRIVATECONFCONTACTFOLDERS_NEW Is Nothing Then
            If Not SETPRIVATECONFCONTACTFOLDERS Is Nothing Then
                If SETPRIVATECONFCONTACTFOLDERS_NEW.Length = SETPRIVATECONFCONTACTFOLDERS.Length Then
                    For i = 0 To SETPRIVATECONFCONTACTFOLDERS_NEW.Length - 1
                        If Not SETPRIVATECONFCONTACTFOLDERS(i) = SETPRIVATECONFCONTACTFOLDERS_NEW(i) Then
                            ArrayDifferences = True
                            ' Leaving the loop ends the function with True, as nothing follows the
                            ' checks.
                            Exit For
                        End If
                    Next
                Else
                    ArrayDifferences = True
                End If
            Else
                ArrayDifferences = True
            End If
        Else
            If Not SETPRIVATECONFCONTACTFOLDERS Is Nothing Then
                ArrayDifferences = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns True only when the stored LastUpdate is strictly later than fromwhen. If fromwhen is
    ''' empty, the stamp from the last LoadConfig is used. Both stamps go through Date.Parse under
    ''' the current culture. With no stamp stored the result is False; a stamp stored since a load
    ''' that found none counts as a change.
    ''' </summary>
    Public Function IsConfigChanged(Optional ByVal fromwhen As String = Nothing) As Boolean
        IsConfigChanged = False
        ' LASTUPDATE is assigned only in LoadConfig, so after a SaveConfig in this process the
        ' result stays True until the next LoadConfig.
        If String.IsNullOrEmpty(fromwhen) Then fromwhen = LASTUPDATE
        Dim currentLastUpdate As String = My.Computer.Registry.GetValue(REGISTRYPATH, "LastUpdate", "")
        ' GetValue returns Nothing when the key is absent and "" when the value is missing.
        If Not String.IsNullOrEmpty(currentLastUpdate) Then
            If String.IsNullOrEmpty(fromwhen) Then Return True
            ' Date.Parse raises FormatException on text it cannot read as a date.
            Dim dLast As Date = Date.Parse(fromwhen)
            Dim dCurrent As Date = Date.Parse(currentLastUpdate)
            ' For example, a load that saw 10:00:00.1234567 and a stored 10:00:00.5000000 on the
            ' same day give True; equal stamps give False.
            If dLast < dCurrent Then
                IsConfigChanged = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the text before the first dot: "2.1.3" gives "2", and a string with no dot comes
    ''' back whole.
    ''' </summary>
    Public Function GetMajorVersion(ByVal v As String) As String
        Dim vs() As String = Split(v, ".")
        GetMajorVersion = vs(0)
    End Function

    Public Function GenerateHash(ByVal AppName As String, ByVal PrivateKey As String, ByVal S1 As String, ByVal S2 As String, ByVal I1 As Integer) As String
        ' An HMAC-SHA256 keyed by PrivateKey, given as five groups of four hexadecimal digits.
        Using hmac As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(PrivateKey))
            ' The null characters separate the fields so ("ab","c") and ("a","bc") hash
            ' differently; I1 is appended as its decimal text.
            Dim hash As Byte() = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(AppName & vbNullChar & S1 & vbNullChar & S2 & vbNullChar & I1))
            ' Only the first 10 of the 32 hash bytes are kept, giving 20 uppercase hex digits once
            ' BitConverter's dashes are removed.
            Dim hex As String = BitConverter.ToString(hash, 0, 10).Replace("-", "")
            ' For example, "0A1B2C3D4E5F60718293" becomes "0A1B-2C3D-4E5F-6071-8293".
            GenerateHash = String.Join("-", Enumerable.Range(0, 5).Select(Function(i) hex.Substring(i * 4, 4)))
        End Using
    End Function

    ''' <summary>
    ''' A key is valid when it equals the hash made with I1 = 0, or with I1 = 1, which also marks a
    ''' full licence.
    ''' </summary>
    Public Function ValidateHash(ByVal Key As String, ByVal AppName As String, ByVal PrivateKey As String, ByVal S1 As String, ByVal S2 As String) As Boolean
        ' Cleared first so an empty or unmatched key leaves no full licence pending.
        LICENSEFULL_NEW = False

        ' An empty key skips both checks and the function returns its default, False.
        If Key <> "" Then
            If Key = GenerateHash(AppName, PrivateKey, S1, S2, 0) Then
                ValidateHash = True
            ElseIf Key = GenerateHash(AppName, PrivateKey, S1, S2, 1) Then
                ValidateHash = True
                LICENSEFULL_NEW = True
            Else
                ValidateHash = False
            End If
        End If

        ' The current flag is set too, not only the pending one, so the next LoadConfig masks
        ' gated settings by this result and IsPendingChange sees no licence-level difference.
        LICENSEFULL = LICENSEFULL_NEW
    End Function

End Module
