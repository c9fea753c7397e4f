' Installer custom actions for an Excel add-in that keep its license and trial data across
' reinstalls. Install reads any existing user.dat into fields so the trial count can be carried
' over. Commit then builds the Settings folder with write access for ordinary users and writes a
' fresh user.dat. It places license.xml from up to three sources, where the last copy wins, and
' marks it read-only. On 64-bit Excel it registers the add-in and runs 64-bit regasm, then tries
' web registration. Uninstall saves a non-trial license to the temp folder for a later Commit to
' restore, then removes Settings and the registration.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Windows.Forms
Imports Microsoft.Win32

<RunInstaller(True)> Public Partial Class CustomInstaller
    Inherits Installer

    Private Const g_sAppDesc As String = "Microsoft Office Excel 2007/2010/2013/2016 Add-In that allows selected cell(s) value to be hashed."

    ''' <summary>
    ''' Trial count written into user.dat by createSettingsFile; it stays "00" unless Install finds
    ''' a TryCnt value in an existing settings file.
    ''' </summary>
    Private g_slicTryCnt As String = "00"
    Private g_Settings As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Public Overrides Sub Install(stateSaver As IDictionary)
        MyBase.Install(stateSaver)

        ' Remove drops the last backslash and everything after it, and the names below are
        ' appended directly, so the kept part must end in a separator: C:\App\\ becomes C:\App\.
        ' With no backslash, LastIndexOf returns -1 and Remove throws.
        Dim sAppPath As String = Context.Parameters("DfltLocation").Remove(Context.Parameters("DfltLocation").LastIndexOf("\"))

        ' The read-only flag set by Commit is cleared, because File.Copy with overwrite fails on a
        ' read-only target.
        If File.Exists(sAppPath & "Settings\license.xml") Then File.SetAttributes(sAppPath & "Settings\license.xml", FileAttribute.Normal)
        If File.Exists(sAppPath & "Settings\user.dat") Then
            Try
                g_Settings = ReadSettingsFromFile(sAppPath & "Settings\user.dat")
                ' If the file is unreadable or lacks TryCnt, the catch leaves g_slicTryCnt at its
                ' default.
                g_slicTryCnt = g_Settings.Item("TryCnt")
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides Sub Commit(savedState As IDictionary)
        MyBase.Commit(savedState)

        Dim sAppPath As String = String.Empty
        Dim sInPath As String = String.Empty
        Try
            sAppPath = Context.Parameters("DfltLocation").Remove(Context.Parameters("DfltLocation").LastIndexOf("\"))
            sInPath = Context.Parameters("InstPth").Remove(Context.Parameters("InstPth").LastIndexOf("\"))
        Catch ex As Exception
        End Try

        ' Directory.CreateDirectory does nothing if Settings already exists, so a reinstall keeps
        ' the folder.
        Directory.CreateDirectory(sAppPath & "Settings")
        Try
            Set_Folder_Permissions(sAppPath & "Settings")
        Catch ex As Exception
        End Try

        Try
            ' Recreating user.dat resets every key to trial defaults except TryCnt, which comes
            ' from the value read in Install.
            createSettingsFile(sAppPath & "Settings\user.dat")
        Catch ex As Exception
        End Try

        ' These two calls have no catch, so a missing license.xml in the app folder makes Commit
        ' itself fail.
        File.Copy(sAppPath & "license.xml", sAppPath & "Settings\license.xml", True)
        File.Delete(sAppPath & "license.xml")

        Dim sLicFileInTemp As String = Environment.GetEnvironmentVariable("temp") & "\" & g_sAppName & ".xml"
        If File.Exists(sLicFileInTemp) Then
            Try
                ' A license left in temp by Uninstall replaces the packaged one. If g_Settings
                ' holds no TransID, the lookup below throws after the copy and delete, so only
                ' TID.txt is skipped.
                File.Copy(sLicFileInTemp, sAppPath & "Settings\license.xml", True)
                File.Delete(sLicFileInTemp)

                'If TID was entered then save it in Settings for v1.0.2 and above 
                If g_Settings.Item("TransID").Length > 0 Then
                    File.WriteAllText(sAppPath & "Settings\TID.txt", g_Settings.Item("TransID"))
                End If
            Catch ex As Exception
            End Try
        End If

        'Try to find a license file in the install location and copy it
        Try
            ' A license beside the installer source runs last, so it overrides both earlier
            ' copies.
            If File.Exists(sInPath & "license.xml") Then
                File.Copy(sInPath & "license.xml", sAppPath & "Settings\license.xml", True)
                'one way to be allow installing via command line to set the TransID
                If File.Exists(sInPath & "TID.txt") Then
                    File.Copy(sInPath & "TID.txt", sAppPath & "Settings\TID.txt", True)
                End If
            End If
        Catch ex As Exception
        End Try


        ' This is set only after every copy, since each copy above overwrites this file.
        If File.Exists(sAppPath & "Settings\license.xml") Then File.SetAttributes(sAppPath & "Settings\license.xml", FileAttributes.ReadOnly)

        'WMI not returning 64/bit Ofiice rather the OS - before we get into WMI madness get the Architecture
        'Added the addin to the Registry - Win7 32bit & higher
        If Environment.Is64BitOperatingSystem Then
            Try
                ' Registration runs only for 64-bit Excel whose add-in DLL is present. Any failure
                ' here is swallowed.
                If getExcelArchitecture(getExcelVersion) = 64 And File.Exists(sAppPath & g_sAppName & ".dll") Then
                    '32/64 early bind 32/64 clean work around key to wow6432Node...
                    'http://support.microsoft.com/kb/554409 "This issue does not occur on 64-bit versions of Windows Vista or Windows 7."
                    Dim regAddin As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).CreateSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    regAddin.SetValue("FriendlyName", g_sAppName, RegistryValueKind.String)
                    regAddin.SetValue("Description", g_sAppDesc, RegistryValueKind.String)
                    regAddin.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)

                    ' The 64-bit regasm path is derived from the running framework directory, e.g.
                    ' ...\Framework\<version>\ becomes ...\Framework64\<version>\Regasm.exe.
                    Dim sRegAsm64Loc = RuntimeEnvironment.GetRuntimeDirectory().Replace("Framework", "Framework64") & "Regasm.exe"
                    Dim myPSI As New ProcessStartInfo(sRegAsm64Loc)
                    myPSI.UseShellExecute = False
                    myPSI.RedirectStandardOutput = True
                    myPSI.RedirectStandardError = True
                    ' /CODEBASE records the DLL's full path in the COM registration, so the quoted
                    ' path must point at the installed file.
                    myPSI.Arguments = "/SILENT /NOLOGO /CODEBASE " & ControlChars.Quote & sAppPath & g_sAppName & ".dll" & ControlChars.Quote
                    myPSI.WindowStyle = ProcessWindowStyle.Hidden
                    myPSI.CreateNoWindow = True
                    Dim NewProcess As New Process()
                    NewProcess.StartInfo = myPSI
                    NewProcess.Start()
                    Dim sReturnString As New StringBuilder
                    ' The collected output is not inspected, and WaitForExit blocks Commit until
                    ' regasm ends.
                    sReturnString.Append(NewProcess.StandardOutput.ReadToEnd())
                    sReturnString.Append(NewProcess.StandardError.ReadToEnd())
                    NewProcess.WaitForExit()
                End If
            Catch ex As Exception
            End Try
        End If

        ' The pattern *.tmp* also matches names like a.tmp1. There is no catch here, so a locked
        ' file aborts Commit.
        For Each sFile As String In Directory.GetFiles(sAppPath, "*.tmp*")
            File.Delete(sFile)
        Next


        Try
            ' No transaction ID is sent at install time. webRegister already turns failures into
            ' False, and that result is ignored.
            webRegister("")
        Catch ex As Exception
            'not concerned if error as the registration wasn't successful then a request will be sent elsewhere
        End Try

    End Sub

    Friend Sub createSettingsFile(sSetFile As String)
        Try
            ' File.Create truncates any existing file. Disposing it at once releases the handle
            ' before writeSettingsFile reopens the path, and its creation time is recorded below.
            Using fs As FileStream = File.Create(sSetFile)
            End Using

            writeSettingsFile(sSetFile, New Dictionary(Of String, String) From {{"TryCnt", g_slicTryCnt}, {"LicType", "Trial"}, {"TransID", ""}, {"FileCreateDate", File.GetCreationTime(sSetFile).ToString}})

        Catch ex As Exception
            ' Errors are rewrapped with a prefix. Commit swallows them, so user.dat may be missing
            ' afterwards.
            Throw New ApplicationException("SETTING FILE FAILURE " & ex.Message)
        End Try
    End Sub

    Friend Function webRegister(sTransID As String) As Boolean
        Dim chkProxyResult As String
        Try
            ' Throwing sends control to the catch, so a missing connection returns False without a
            ' request.
            If CheckConnection() = False Then Throw New Exception("Network connection Not found.")

            chkProxyResult = checkProxyServer()
            Dim sProxySplit() As String = {Nothing, Nothing}
            Dim sCreds() As String = {Nothing, Nothing}
            If chkProxyResult IsNot Nothing Then
                ' The proxy check result is "address" or "address,flag"; a missing flag is read as
                ' empty. With no proxy, both parts stay Nothing and are passed on as such.
                sProxySplit = (chkProxyResult & ",").Split(",")

                ' With "host:8080,AUTHENTICATE" the padded split gives
                ' {"host:8080","AUTHENTICATE",""}. With "host:8080" it gives {"host:8080",""}, so
                ' no prompt appears.
                If sProxySplit(1) = "AUTHENTICATE" Then
                    ' ServiceNotification shows the box on the active desktop even when the
                    ' installer runs without one.
                    MessageBox.Show("xCELLhash needs To connect To the Internet To complete installation.", g_sAppName, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)

                    Dim fProxyAuth As New frmProxyAuth With {.PassedText = sProxySplit(0)}
                    fProxyAuth.Activate()
                    fProxyAuth.TopMost = True
                    fProxyAuth.ShowDialog()

                    ' The dialog returns "user,password", or "CANCEL" as the first field, which
                    ' ends registration. Only the first comma splits, so the password may hold more.
                    Dim sCredentials() = fProxyAuth.PassedText.Split({","c}, 2)
                    If sCredentials(0).Equals("CANCEL") Then Throw New Exception("Proxy Credentials Cancelled.")

                    sCreds(0) = sCredentials(0)
                    ' A reply without a comma has no second element, so this throws and
                    ' webRegister returns False.
                    sCreds(1) = sCredentials(1)
                End If
            End If

            ' The machine ID has its hyphens removed and is followed by three upper-cased
            ' characters of g_sAppName from index 5, so the name must be at least eight characters
            ' long. Credentials and proxy address stay Nothing when there is no proxy or no
            ' prompt.
            getWebRequest("http://downloads.example/thankyou.html?MID=" & generateMachineID(g_sAppName).Replace("-", "") & g_sAppName.Substring(5, 3).ToUpper, False, "GET", Nothing, "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0)", sCreds(0), sCreds(1), sProxySplit(0))

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Set_Folder_Permissions(ByVal strFolder As String)
        'Under Windows 7, C:\Users\All Users (C:\Documents and Settings\All Users) 
        Try
            Dim dirSecurity As DirectorySecurity = Directory.GetAccessControl(strFolder, AccessControlSections.Access)
            ' BuiltinUsersSid is not a domain SID, so this null SID only fills the required domain
            ' argument.
            Dim myIdentifier As New System.Security.Principal.SecurityIdentifier("S-1-0-0")
            Dim builtInUsers As New System.Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.BuiltinUsersSid, myIdentifier)
            ' Modify for BUILTIN\Users with ObjectInherit covers the folder and files created in
            ' it, but not subfolders. This lets non-admin users update user.dat.
            Dim myRule As New FileSystemAccessRule(builtInUsers, FileSystemRights.Modify, InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
            dirSecurity.AddAccessRule(myRule)
            Directory.SetAccessControl(strFolder, dirSecurity)
        Catch ex As Exception
            Throw New ApplicationException("SETPERM FAILURE " & ex.Message)
        End Try
    End Sub
    Public Overrides Sub Rollback(savedState As IDictionary)
        MyBase.Rollback(savedState)
        Dim sAppPath As String = Context.Parameters("DfltLocation").Remove(Context.Parameters("DfltLocation").LastIndexOf("\"))
    End Sub

    Public Overrides Sub Uninstall(savedState As IDictionary)
        MyBase.Uninstall(savedState)
        Dim sAppPath As String = Context.Parameters("DfltLocation").Remove(Context.Parameters("DfltLocation").LastIndexOf("\"))

        If File.Exists(sAppPath & "Settings\user.dat") Then
            Try
                g_Settings = ReadSettingsFromFile(sAppPath & "Settings\user.dat")
            Catch ex As Exception
            End Try
        End If

        'copy licence to temp folder during uninstall.
        Try
            Dim sLicPath = sAppPath & "Settings\license.xml"

            ' If user.dat could not be read, g_Settings has no LicType and this throws. The catch
            ' then skips the copy, so trial licenses and unknown types are never saved to temp.
            If File.Exists(sLicPath) And Not g_Settings.Item("LicType").Equals("Trial") Then
                File.SetAttributes(sLicPath, FileAttribute.Normal)
                File.Copy(sLicPath, Environment.GetEnvironmentVariable("temp") & "\" & g_sAppName & ".xml", True)
            End If
        Catch ex As Exception
        End Try

        'now we can remove the "Settings" folder
        If Directory.Exists(sAppPath & "Settings") Then
            ' Recursive Directory.Delete fails on read-only files, so the flag set in Commit is
            ' cleared first.
            If File.Exists(sAppPath & "Settings\license.xml") Then File.SetAttributes(sAppPath & "Settings\license.xml", FileAttribute.Normal)
            Directory.Delete(sAppPath & "Settings", True)
        End If

        'COM Unregister library
        'uninstall Add-In registry added @ install, only for later versions
        If Environment.Is64BitOperatingSystem Then
            Try
                If getExcelArchitecture(getExcelVersion) = 64 And File.Exists(sAppPath & g_sAppName & ".dll") Then
                    '32/64 clean work around http://support.microsoft.com/kb/554409  
                    RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).DeleteSubKeyTree("SOFTWARE\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect")
                    Dim sRegAsm64Loc = RuntimeEnvironment.GetRuntimeDirectory().Replace("Framework", "Framework64") & "Regasm.exe"
                    Dim myPSI As New ProcessStartInfo(sRegAsm64Loc)
                    myPSI.UseShellExecute = False
                    ' /unregister undoes the /CODEBASE registration done in Commit, and it uses
                    ' the same DLL path.
                    myPSI.Arguments = "/SILENT /NOLOGO /unregister " & ControlChars.Quote & sAppPath & g_sAppName & ".dll" & ControlChars.Quote
                    myPSI.WindowStyle = ProcessWindowStyle.Hidden
                    myPSI.CreateNoWindow = True
                    Dim cmd64Process As New Process
                    cmd64Process.StartInfo = myPSI
                    cmd64Process.Start()
                    cmd64Process.WaitForExit()
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
End Class
