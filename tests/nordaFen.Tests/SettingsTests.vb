Imports nordaFenCommon

''' <summary>The settings library (jobs 17 to 22) and AssemblyInfoAccessor (23).</summary>
Public Class SettingsTests
    Inherits AddInTest

    ''' <summary>
    ''' This constant hides System.IO.Path inside the class, so Path here is the product's registry
    ''' path.
    ''' </summary>
    Private Const Path As String = Sys.REGISTRYPATH

    <Fact>
    Public Sub NewProfileLoadsDefaultsAndGatedSettingsStayOffUnlicensed()
        ' AddInTest deleted the product key, so LoadConfig sees a new profile and gives the
        ' defaults: Word on, TIMEOUTND 1200, mail folders {"DEFAULT"}, private mail off.
        Sys.LoadConfig()
        Assert.True(Sys.USEWORD)
        Assert.Equal(1200, Sys.TIMEOUTND)
        Assert.Equal({"DEFAULT"}, Sys.SETPRIVATECONFMAILFOLDERS)
        Assert.False(Sys.SETPRIVATECONFMAIL)
        Settings(Sub() Sys.USEMACPAC_NEW = True)
        Sys.LoadConfig()
        ' The stored value is the text "True", yet USEMACPAC loads as False because no licence is
        ' stored.
        Assert.Equal("True", Microsoft.Win32.Registry.GetValue(Path, "UseMacpac", Nothing))
        Assert.False(Sys.USEMACPAC)
    End Sub

    <Fact>
    Public Sub SavedValuesLoadBack()
        ' Covers a boolean, a number, text and two arrays through a save and a load.
        Settings(Sub()
                     Sys.USEEXCEL_NEW = False
                     Sys.TIMERINTERVAL_NEW = 30
                     Sys.USEWORDINSERTND_NEW = False
                     Sys.SETPRIVATECONFMAILFOLDERS_NEW = {"Inbox", "Sent"}
                     Sys.SETPRIVATECONFCONTACTFOLDERS_NEW = {"Partners"}
                     Sys.LICENSEREGISTREE_NEW = "Owner"
                 End Sub)
        Sys.LoadConfig()
        Assert.False(Sys.USEEXCEL)
        Assert.Equal(30, Sys.TIMERINTERVAL)
        Assert.False(Sys.USEWORDINSERTND)
        Assert.Equal({"Inbox", "Sent"}, Sys.SETPRIVATECONFMAILFOLDERS)
        Assert.Equal({"Partners"}, Sys.SETPRIVATECONFCONTACTFOLDERS)
        Assert.Equal("Owner", Sys.LICENSEREGISTREE)
    End Sub

    <Fact>
    Public Sub PendingEditsShowUntilApplied()
        Sys.LoadConfig()
        Assert.False(Sys.IsPendingChange())
        ' Changing one element in place counts as a pending change, so the pending array cannot be
        ' the same array as the applied one.
        Sys.SETPRIVATECONFCONTACTFOLDERS_NEW(0) = "Partners"
        Assert.True(Sys.IsPendingChange())
        Sys.USEPOWERPOINT_NEW = False
        ' ApplyConfig makes the pending values the applied ones; the licence key needs its own
        ' ApplyLicenseConfig.
        Sys.ApplyConfig()
        Assert.False(Sys.IsPendingChange())
        Assert.False(Sys.USEPOWERPOINT)
        Sys.LICENSEKEY_NEW = "KEY"
        Sys.ApplyLicenseConfig()
        Assert.Equal("KEY", Sys.LICENSEKEY)
        Assert.False(Sys.IsPendingChange())
    End Sub

    <Fact>
    Public Sub StoredChangeIsNoticedAndNoStampIsNoChange()
        Sys.LoadConfig()
        ' Right after a load nothing has changed; the test expects SaveConfig to store a stamp
        ' that differs from the loaded one until the next load.
        Assert.False(Sys.IsConfigChanged())
        Sys.SaveConfig()
        Assert.True(Sys.IsConfigChanged())
        Sys.LoadConfig()
        Dim before As String = Microsoft.Win32.Registry.GetValue(Path, "LastUpdate", "")
        Assert.False(Sys.IsConfigChanged())
        ' Waits so that SaveLicenseConfig writes a stamp different from the one read before;
        ' IsConfigChanged(before) compares against that passed stamp.
        Threading.Thread.Sleep(20)
        Sys.SaveLicenseConfig()
        Assert.True(Sys.IsConfigChanged(before))
    End Sub

    <Fact>
    Public Sub LicenceKeyIsRefusedWhenEmptyOrWrong()
        ' Neither key validates for these product, company, registree and count values, and
        ' LICENSEFULL stays False.
        Assert.False(Sys.ValidateHash("", "nordaFen", "Fabrikam Software", "Owner", "5"))
        Assert.False(Sys.ValidateHash("0000-0000-0000-0000-0000", "nordaFen", "Fabrikam Software", "Owner", "5"))
        Assert.False(Sys.LICENSEFULL)
        ' GenerateHash gives the same key for the same inputs, a different one when its last
        ' argument changes, and always five hyphen-joined groups of four uppercase hex digits.
        Dim basic As String = Sys.GenerateHash("nordaFen", "Fabrikam Software", "Owner", "5", 0)
        Assert.Equal(basic, Sys.GenerateHash("nordaFen", "Fabrikam Software", "Owner", "5", 0))
        Assert.NotEqual(basic, Sys.GenerateHash("nordaFen", "Fabrikam Software", "Owner", "5", 1))
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){4}$", basic)
    End Sub

    <Fact>
    Public Sub MajorVersionIsTextBeforeFirstDot()
        ' "14.0.4760" gives "14", and text with no dot comes back whole.
        Assert.Equal("14", Sys.GetMajorVersion("14.0.4760"))
        Assert.Equal("12", Sys.GetMajorVersion("12"))
    End Sub

    <Fact>
    Public Sub AssemblyInfoNamesTheAddIn()
        Assert.Equal("nordaFen", nordaFen.AssemblyInfoAccessor.GetProductName())
        Assert.Equal("Fabrikam Software", nordaFen.AssemblyInfoAccessor.GetCompanyName())
        Assert.Equal("nordaFen", nordaFen.AssemblyInfoAccessor.GetTitle())
        Assert.StartsWith("Saves Office documents", nordaFen.AssemblyInfoAccessor.GetDescription())
        Assert.Equal("Copyright © Fabrikam Software", nordaFen.AssemblyInfoAccessor.GetCopyright())
        ' GetAssemblyName is the full assembly name, which starts with the name, then Version= and
        ' the text from GetVersion.
        Assert.StartsWith("nordaFen, Version=" & nordaFen.AssemblyInfoAccessor.GetVersion(), nordaFen.AssemblyInfoAccessor.GetAssemblyName())
    End Sub
End Class
