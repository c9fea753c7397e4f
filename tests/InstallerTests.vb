Imports Microsoft.Win32
Imports CustomSetupActions

''' <summary>The installer's custom actions, run by the Windows Installer stand-in.</summary>
Public Class InstallerTests

    ''' <summary>
    ''' Each test starts with no Settings folder, no kept licence in the temp folder, and Excel's
    ''' own registry keys in place.
    ''' </summary>
    Public Sub New()
        Fresh()
    End Sub

    <Fact>
    Public Sub InstallKeepsTheTrialCountOfAnEarlierUserDat()
        ' The count is set to "07" between two installs; the second install over the existing
        ' user.dat must keep it rather than reset it.
        Install()
        xCELLhash.modGlobals.initialize()
        xCELLhash.modGlobals.g_Settings("TryCnt") = "07"
        xCELLhash.modGlobals.saveSettingsFile(Settings & "user.dat")
        Install()
        Assert.Equal("07", TryCnt())
    End Sub

    <Fact>
    Public Sub AnUnreadableUserDatCountsFromZero()
        Directory.CreateDirectory(Settings)
        ' A user.dat that is not a settings file is replaced, and the count starts again at "00".
        File.WriteAllText(Settings & "user.dat", "not a settings file")
        Install()
        Assert.Equal("00", TryCnt())
    End Sub

    <Fact>
    Public Sub CommitPlacesSettingsLicenceAndExcelRegistration()
        ' A stray .tmp1 file in the add-in folder must be gone after Commit.
        File.WriteAllText(Folder & "left.tmp1", "")
        Install()
        Dim dictSet = modSettingsFile.ReadSettingsFromFile(Settings & "user.dat")
        ' user.dat holds exactly these keys in this order, with a trial count of "00", licence
        ' type Trial and an empty TransID.
        Assert.Equal({"TryCnt", "LicType", "TransID", "FileCreateDate"}, dictSet.Keys)
        Assert.Equal({"00", "Trial", ""}, dictSet.Values.Take(3))
        ' The licence is moved from the add-in folder into Settings unchanged and made read-only.
        Assert.Equal(Shipped, File.ReadAllText(Settings & "license.xml"))
        Assert.True(File.GetAttributes(Settings & "license.xml").HasFlag(FileAttributes.ReadOnly))
        Assert.False(File.Exists(Folder & "license.xml"))
        Assert.False(File.Exists(Folder & "left.tmp1"))
        Dim addins = Key(RegistryHive.LocalMachine, AddinsKey)
        ' The add-in is registered under the Excel Addins key with LoadBehavior 3, and its class
        ' gets a Programmable key.
        Assert.Equal({"xCELLhash", "3"}, {addins.GetValue("FriendlyName"), addins.GetValue("LoadBehavior").ToString()})
        Assert.StartsWith("Microsoft Office Excel", addins.GetValue("Description").ToString())
        Assert.NotNull(Key(RegistryHive.ClassesRoot, ProgrammableKey))
    End Sub

    <Fact>
    Public Sub ALicenceBesideTheInstallerReplacesTheShippedOne()
        ' Files beside the installer are given as name and content pairs. A Full licence there
        ' replaces the shipped one, and TID.txt is copied into Settings.
        Install("license.xml", License("Full"), "TID.txt", "T-123")
        Assert.Equal(License("Full"), File.ReadAllText(Settings & "license.xml"))
        Assert.Equal("T-123", File.ReadAllText(Settings & "TID.txt"))
    End Sub

    <Fact>
    Public Sub NoLicenceToShipFailsAfterRollback()
        ' With no licence in the add-in folder and none in the new source folder, the custom
        ' actions fail. WindowsInstaller.Install rolls back and rethrows the
        ' FileNotFoundException.
        File.Delete(Folder & "license.xml")
        Assert.Throws(Of FileNotFoundException)(Sub() WindowsInstaller.Install(Folder, NewFolder()))
    End Sub

    <Fact>
    Public Sub UninstallKeepsAPaidLicenceForTheNextInstallAndRemovesTheRest()
        ' With a Full licence and LicType Full in user.dat, uninstall removes Settings and both
        ' registry keys but keeps the licence as xCELLhash.xml in the temp folder.
        Install("license.xml", License("Full"))
        xCELLhash.modGlobals.initialize()
        xCELLhash.modGlobals.g_Settings("LicType") = "Full"
        xCELLhash.modGlobals.saveSettingsFile(Settings & "user.dat")
        WindowsInstaller.Uninstall(Folder)
        Assert.False(Directory.Exists(Settings))
        Assert.Null(Key(RegistryHive.LocalMachine, AddinsKey))
        Assert.Null(Key(RegistryHive.ClassesRoot, ProgrammableKey))
        Dim kept = Environment.GetEnvironmentVariable("temp") & "/xCELLhash.xml"
        Assert.Equal(License("Full"), File.ReadAllText(kept))

        ' The next install takes the kept licence instead of the shipped one and deletes the temp
        ' copy.
        Install()
        Assert.Equal(License("Full"), File.ReadAllText(Settings & "license.xml"))
        Assert.False(File.Exists(kept))
    End Sub

    <Fact>
    Public Sub UninstallOfATrialKeepsNoLicence()
        ' A trial install leaves nothing behind in the temp folder after uninstall.
        Install()
        WindowsInstaller.Uninstall(Folder)
        Assert.False(Directory.Exists(Settings))
        Assert.False(File.Exists(Environment.GetEnvironmentVariable("temp") & "/xCELLhash.xml"))
    End Sub
End Class

''' <summary>The web registration, through the registration server stand-in as the proxy.</summary>
Public Class RegistrationTests
    ''' <summary>
    ''' The registration server listens on the port of the http_proxy address, so requests the
    ''' installer sends through the proxy reach it.
    ''' </summary>
    Private ReadOnly port As Integer = New Uri(Environment.GetEnvironmentVariable("http_proxy")).Port
    Private ReadOnly mid As String

    Public Sub New()
        ExcelHost.RegServer()
        ' The expected registration is the machine ID with its dashes removed, followed by "HAS".
        mid = modGetSystemInfo.generateMachineID("xCELLhash").Replace("-", "") & "HAS"
    End Sub

    <Fact>
    Public Sub RegistrationArrivesThroughAProxyWithoutCredentials()
        Using server As New RegistrationServer(port)
            Assert.True(New CustomInstaller().webRegister(""))
            Assert.Equal({mid}, server.Registrations)
            ' 28 characters: 25 from the machine ID without dashes plus the 3 of "HAS".
            Assert.Equal(28, mid.Length)
        End Using
    End Sub

    <Fact>
    Public Sub ProxyCredentialsAreAskedForAndUsed()
        ' The server demands proxy credentials. The authentication dialog, which shows the proxy
        ' address, is filled with the matching user and password.
        Using server As New RegistrationServer(port, "alice:s3cret"), dialogs As New Dialogs From {
                {"Proxy Authentication", Sub(f)
                                             f.Controls("txtUser").Text = "alice"
                                             f.Controls("txtPassword").Text = "s3cret"
                                             f.DialogResult = DialogResult.OK
                                         End Sub}}
            Assert.True(New CustomInstaller().webRegister(""))
            Assert.True(dialogs.Saw("Proxy server: " & Environment.GetEnvironmentVariable("http_proxy")))
            Assert.Equal({mid}, server.Registrations)
        End Using

        ' Cancelling the credential dialog makes webRegister return False, and nothing is
        ' registered.
        Using server As New RegistrationServer(port, "alice:s3cret"), dialogs As New Dialogs From {{"Proxy Authentication", DialogResult.Cancel}}
            Assert.False(New CustomInstaller().webRegister(""))
            Assert.True(dialogs.Saw("Proxy Authentication"))
            Assert.Empty(server.Registrations)
        End Using
    End Sub
End Class
