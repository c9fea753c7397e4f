' Gathers identifying facts about the local machine from the registry and WMI, and turns some of
' them into a hash-based machine ID. generateMachineID drives the main path: getExcelVersion reads
' the Excel version, getExcelInstallPathDrive turns it into an install drive, getVolumeSerial
' reads that drive's serial, and myHasher hashes the three values together. Several lookups return
' sentinel strings such as "NOEXCELVERSION" or "NOVOLUMESERIAL" instead of throwing, and these
' sentinels go into the hash, so a missing item still produces an ID. The other functions each
' query one WMI class or registry key on their own and share no state.
Imports System.Configuration.Install
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module modGetSystemInfo
    ''' <summary>
    ''' Returns the uppercase hex digest with no separators; for example, MD5 gives 32 characters.
    ''' On failure it returns message text instead of throwing, so callers get a string either way.
    ''' </summary>
    Friend Function myHasher(sDataToHash As String, bIsFile As Boolean, sHashType As String) As String
        Try

            ' SHA-256 is the default, so any sHashType not listed below, including Nothing, hashes
            ' with SHA-256.
            Dim oHasher As HashAlgorithm = New SHA256Managed()
            Select Case sHashType
                Case "MD5"
                    oHasher = New MD5CryptoServiceProvider()
                Case "SHA1"
                    oHasher = New SHA1Managed()
                Case "SHA256"
                    oHasher = New SHA256Managed()
                Case "SHA384"
                    oHasher = New SHA384Managed()
                Case "SHA512"
                    oHasher = New SHA512Managed()
                Case Else
            End Select

            Dim hData As String = String.Empty
            If bIsFile = True Then
                'ensure input file isnt locked or temporary
                Try
                    If Not File.Exists(sDataToHash) Then
                        Return "File not found. Unable to hash."
                    End If
                    ' Exceptions from these checks are swallowed by the inner Catch, and hashing
                    ' then still tries to open the file.
                    If isFileLocked(sDataToHash) Then
                        Return "File in use. Unable to hash."
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
                ' Only the raw bytes of BaseStream are hashed, so the reader's text decoding plays
                ' no part in the digest.
                Using oStreamReader As New StreamReader(sDataToHash)
                    hData = BitConverter.ToString(oHasher.ComputeHash(oStreamReader.BaseStream)).Replace("-", "")
                End Using
            Else
                ' Text input is hashed as its UTF-8 bytes.
                hData = BitConverter.ToString(oHasher.ComputeHash(Encoding.UTF8.GetBytes(sDataToHash))).Replace("-", "")
            End If
            Return hData
        Catch ex As Exception
            ' Any failure, such as the file becoming unreadable after the checks, returns the full
            ' exception text as the result.
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Treats a file as locked when it cannot be opened read/write with an exclusive share lock;
    ''' any open failure, including a permissions error, counts as locked.
    ''' </summary>
    Private Function isFileLocked(sFileName As String) As Boolean
        If File.Exists(sFileName) Then
            'check readwrite share lock
            Try
                ' FreeFile supplies an unused file number, and the file is closed at once, so the
                ' probe holds no handle.
                Dim Fn As Integer = FreeFile()
                FileOpen(Fn, sFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                FileClose(Fn)
                Return False
            Catch ex As Exception
                Return True
            End Try
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds an ID from the Excel version, a volume serial and sAppName, so the same app on the
    ''' same machine and Excel install gets the same ID.
    ''' </summary>
    Friend Function generateMachineID(sAppName As String) As String
        Dim sExcelVersion As String = getExcelVersion()
        Dim sExcelPath As String = getExcelInstallPathDrive(sExcelVersion, False)
        Dim sVolumeSerial As String = String.Empty
        ' Without Excel, the serial of the Windows system drive is used instead; SystemDirectory
        ' such as "C:\Windows\System32" gives "C:".
        If sExcelVersion <> "NOEXCELVERSION" Then
            sVolumeSerial = getVolumeSerial(sExcelPath)
        Else
            sVolumeSerial = getVolumeSerial(System.Environment.SystemDirectory.Substring(0, 2).ToString)
        End If
        ' The MD5 hex is 32 characters; the first 25 are kept and a dash is inserted at 5, 11, 17
        ' and 23, since each insert shifts later positions by one. The result is five groups of
        ' five, as in XXXXX-XXXXX-XXXXX-XXXXX-XXXXX.
        Return Regex.Replace(myHasher(sExcelVersion + sVolumeSerial + sAppName, False, "MD5"), "[^A-za-z0-9]", "").Substring(0, 25).ToUpper().Insert(5, "-").Insert(11, "-").Insert(17, "-").Insert(23, "-")
    End Function
    ''' <summary>
    ''' Returns 64 only when the OS is 64-bit, the version is 14 or above, and the InstallRoot key
    ''' exists in the 64-bit registry view; every other case returns 32.
    ''' </summary>
    Friend Function getExcelArchitecture(strExcelVersion As String) As Integer
        Dim OfficeArch As Integer
        '"15" = 2013 "14" = 2010 "12" = 2007 "11" = 2003 "10" = XP "9" = 2000
        'check for 64-bit
        strExcelVersion = String.Concat(strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1), ".0")
        Dim RegKeyCheckOfficeExcel As RegistryKey = Nothing
        ' The version is converted with CInt after ".0" is appended, so "15" becomes "15.0" and
        ' compares as 15.
        If System.Environment.Is64BitOperatingSystem = True And CInt(strExcelVersion) >= 14 Then
            RegKeyCheckOfficeExcel = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\Microsoft\Office\" & strExcelVersion & "\Excel\InstallRoot", False)
        End If

        If Not (RegKeyCheckOfficeExcel IsNot Nothing And System.Environment.Is64BitOperatingSystem = True) Then
            OfficeArch = 32
        Else
            OfficeArch = 64
        End If
        Return OfficeArch
    End Function
    ''' <summary>
    ''' Takes the text after the last dot of the CurVer default value, for example "15" from a value
    ''' ending ".15". The "NOEXCELVERSION" sentinel is returned when the key is missing.
    ''' </summary>
    Friend Function getExcelVersion() As String
        On Error Resume Next
        Dim rKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Excel.Application\CurVer", False)
        Return If(Not rKey Is Nothing, rKey.GetValue("").ToString.Substring(rKey.GetValue("").ToString.LastIndexOf(".") + 1), "NOEXCELVERSION")
    End Function
    ''' <summary>
    ''' The version gets ".0" appended to match the Office key name, so "15" becomes "15.0". A
    ''' version without a dot, such as "NOEXCELVERSION", is kept whole, its key is not found, and a
    ''' sentinel is returned.
    ''' </summary>
    Friend Function getExcelInstallPathDrive(strExcelVersion As String, blnFullPath As Boolean) As String
        On Error Resume Next
        Dim RegKeyExcelInstallRoot As RegistryKey
        Dim strExcelInstallPath As String = String.Empty
        strExcelVersion = String.Concat(strExcelVersion.Substring(strExcelVersion.LastIndexOf(".") + 1), ".0")

        '"15" = 2013 "14" = 2010 "12" = 2007 "11" = 2003 "10" = XP "9" = 2000
        'check for 64-bit
        If System.Environment.Is64BitOperatingSystem = True Then
            ' On a 64-bit OS the 64-bit view is read first, and the default view is used only when
            ' no key is found there.
            Dim os64 As RegistryKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
            RegKeyExcelInstallRoot = os64.OpenSubKey("SOFTWARE\Microsoft\Office\" & strExcelVersion & "\Excel\InstallRoot", False)
            'Check XP regkeys for 64-bit RegView conflict
            If RegKeyExcelInstallRoot Is Nothing Then
                RegKeyExcelInstallRoot = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & strExcelVersion & "\Excel\InstallRoot", False)
            End If
        Else
            RegKeyExcelInstallRoot = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & strExcelVersion & "\Excel\InstallRoot", False)
        End If
        If blnFullPath = True Then
            Return If(Not RegKeyExcelInstallRoot Is Nothing, RegKeyExcelInstallRoot.GetValue("Path").ToString, "NOINSTALLPATH")
        Else
            ' The first two characters of Path are the drive, such as "C:", which is the form
            ' getVolumeSerial expects.
            Return If(Not RegKeyExcelInstallRoot Is Nothing, RegKeyExcelInstallRoot.GetValue("Path").ToString.Substring(0, 2), "NOINSTALLDRIVE")
        End If
        Return If(Not RegKeyExcelInstallRoot Is Nothing, RegKeyExcelInstallRoot.GetValue("Path").ToString, "NOINSTALLPATH")
    End Function
    ''' <summary>
    ''' Only the first processor instance is read; if WMI returns no instances, the function returns
    ''' Nothing.
    ''' </summary>
    Friend Function getFirstCPUID() As String
        On Error Resume Next
        Dim strCPUID As String = String.Empty
        Dim managClass As New ManagementClass("Win32_Processor")
        Dim managColl As ManagementObjectCollection = managClass.GetInstances
        For Each obj As ManagementObject In managColl
            If strCPUID = String.Empty Then
                strCPUID = obj("ProcessorId").ToString
            End If
            obj.Dispose()
            Return strCPUID
        Next
    End Function
    ''' <summary>
    ''' Returns the Architecture value of the first processor as a number in text form, or Nothing
    ''' when there are no instances.
    ''' </summary>
    Friend Function getCPUtype() As String
        On Error Resume Next
        Dim strCPUtype As String = String.Empty
        Dim managClass As New ManagementClass("Win32_Processor")
        Dim managColl As ManagementObjectCollection = managClass.GetInstances
        For Each obj As ManagementObject In managColl
            If strCPUtype = String.Empty Then
                strCPUtype = obj("Architecture").ToString
            End If
            obj.Dispose()
            Return strCPUtype
        Next
    End Function
    ''' <summary>
    ''' All adapters are enumerated and disposed, but only the MAC of the first IP-enabled adapter
    ''' is kept; if none qualifies, the result is empty.
    ''' </summary>
    Friend Function getFirstMACaddress() As String
        On Error Resume Next
        Dim managClass As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim managColl As ManagementObjectCollection = managClass.GetInstances
        Dim strMAC As String = String.Empty
        For Each obj As ManagementObject In managColl
            If strMAC = String.Empty Then
                If CBool(obj("IPEnabled")) = True Then strMAC = obj("MacAddress").ToString
            End If
            obj.Dispose()
        Next
        Return strMAC
    End Function
    ''' <summary>
    ''' Returns the first address of the first IP-enabled adapter; splitting on dots and joining
    ''' again gives back the same text. If no adapter qualifies, the result is Nothing.
    ''' </summary>
    Friend Function getIPaddress() As String
        On Error Resume Next
        Dim managClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
        Dim jstrIPaddress() As String
        For Each managObjE As ManagementObject In managClass.GetInstances
            If CBool(managObjE("IPEnabled")) Then
                jstrIPaddress = CStr(managObjE("IPAddress")(0)).Split(CChar("."))
                Return String.Join(".", jstrIPaddress)
            End If
        Next
    End Function
    Friend Function getHardDriveSerial() As String
        On Error Resume Next
        Dim managClass As New ManagementClass("Win32_DiskDrive")
        For Each obj As ManagementObject In managClass.GetInstances()
            ' Only the first disk enumerated is read. A GPT disk has no Signature, so its
            ' SerialNumber is taken instead.
            Return If(obj("Signature"), obj("SerialNumber")).ToString
        Next
    End Function
    ''' <summary>
    ''' Only the first disk enumerated is read; if there are no disks, the result is Nothing.
    ''' </summary>
    Friend Function getHardDriveModel() As String
        On Error Resume Next
        Dim managClass As New ManagementClass("Win32_DiskDrive")
        For Each obj As ManagementObject In managClass.GetInstances()
            Return obj("Model").ToString
        Next
    End Function
    ''' <summary>
    ''' strVolume must be a drive ID such as "C:" to form the WMI path
    ''' Win32_LogicalDisk.DeviceID="C:". Any other value, such as a sentinel, fails and returns
    ''' "NOVOLUMESERIAL".
    ''' </summary>
    Friend Function getVolumeSerial(strVolume As String) As String
        Try
            Return New ManagementObject("Win32_LogicalDisk.DeviceID=""" + strVolume + """").Properties("Volumeserialnumber").Value.ToString
        Catch ex As Exception
            Return "NOVOLUMESERIAL"
        End Try
    End Function
    ''' <summary>
    ''' Each instance overwrites the value, so the last one wins; if the query fails before any
    ''' assignment, "NOWINPROID" is returned.
    ''' </summary>
    Friend Function getWindowsProductID() As String
        Dim strWinProId As String = "NOWINPROID"
        Try
            Dim managClass As New ManagementClass("Win32_OperatingSystem")
            For Each obj As ManagementObject In managClass.GetInstances()
                strWinProId = obj("SerialNumber").ToString
            Next
        Catch ex As Exception
            Return strWinProId
        End Try
        Return strWinProId
    End Function
    ''' <summary>
    ''' Returns Nothing when the key or value is missing, because On Error Resume Next skips the
    ''' failing Return.
    ''' </summary>
    Friend Function getWindowsProductIDreg() As String
        On Error Resume Next
        Dim rKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", False)
        Return rKey.GetValue("ProductId").ToString
    End Function
    Friend Function getOSinfo() As String
        On Error Resume Next
        Dim strOSinfo As String = String.Empty
        Dim managScope As ManagementScope = New ManagementScope("\\.\root\cimv2")
        Dim managSrch As ManagementObjectSearcher = New ManagementObjectSearcher(managScope.Path.ToString, "SELECT * FROM Win32_OperatingSystem")
        For Each obj As ManagementObject In managSrch.Get
            strOSinfo = String.Concat(obj("caption").ToString, " (", obj("version").ToString, "), ", obj("serialnumber").ToString, ", ", obj("organization").ToString, ", ", obj("registereduser").ToString)
            ' The result is only the first character of the version string, for example "6" from
            ' "6.1.7601".
            strOSinfo = obj("version").ToString.Substring(0, 1)
        Next
        Return strOSinfo
    End Function
    ''' <summary>
    ''' Returns the SystemDrive of the last OS instance, such as "C:", or an empty string if the
    ''' query yields nothing.
    ''' </summary>
    Friend Function getSystemDrive() As String
        On Error Resume Next
        Dim strSysDR As String = String.Empty
        Dim managScope As ManagementScope = New ManagementScope("\\.\root\cimv2")
        Dim managSrch As ManagementObjectSearcher = New ManagementObjectSearcher(managScope.Path.ToString, "SELECT * FROM Win32_OperatingSystem")
        For Each obj As ManagementObject In managSrch.Get
            strSysDR = obj("SystemDrive").ToString
        Next
        Return strSysDR
    End Function
End Module
