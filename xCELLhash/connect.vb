' Loads into Excel as a COM add-in, supplies a ribbon, and exposes public functions that
' worksheets can call as formulas. On connection it adds itself to the user's Excel Options OPEN
' values, keeps the Excel application object, runs initialize and then a trial-count check. Each
' ribbon hash command runs myLicChecker first and then myDataSelector, which widens a whole-row or
' whole-column selection to the data and overwrites each non-empty cell with its hash from
' myHasher. myFile writes the hash of a file picked in Form2 into one empty cell. Ribbon state
' lives in g_Ribbon and the enabled flags read by myGetEnabled, and the code shares g_Settings,
' g_FileToHash and g_SelectedHash with the rest of the program.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Extensibility
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The class is COM-visible with an automatically generated dual interface, so Excel can reach its
''' public members by name: the ribbon callbacks and the underscore worksheet functions.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class connect
    Implements Extensibility.IDTExtensibility2
    Implements IRibbonExtensibility

#Region " Declarations "

    ''' <summary>
    ''' Set in OnConnection and released in OnDisconnection; every ribbon routine and worksheet
    ''' function goes through it, so none of them work before connection or after disconnection.
    ''' </summary>
    Dim WithEvents applicationObject As Excel.Application
    Dim addInInstance As Object
    ''' <summary>
    ''' Set only by FSStoolsInitialize; InvalidateControl on it makes Excel call myGetEnabled again
    ''' for the named button.
    ''' </summary>
    Private g_Ribbon As IRibbonUI
    ''' <summary>
    ''' The six enabled flags start False, become True in FSStoolsInitialize and go back to False
    ''' when myLicChecker finds the trial used up.
    ''' </summary>
    Private bMD5Enabled As Boolean
    Private bSHA1Enabled As Boolean
    Private bSHA256Enabled As Boolean
    Private bSHA384Enabled As Boolean
    Private bSHA512Enabled As Boolean
    Private bFileEnabled As Boolean
    ''' <summary>
    ''' Passed to Application.Volatile by each worksheet function, so Excel recalculates those cells
    ''' on every recalculation, not only when their inputs change.
    ''' </summary>
    Private bAppVolatile As Boolean = True

#End Region

#Region " IDTExtensibility2 Implementation "

    ''' <summary>
    ''' Handles addins updated.
    ''' </summary>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    ''' <summary>
    ''' Handles the host application beginning to shut down.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements IDTExtensibility2.OnBeginShutdown
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' Handles addin connection. This method will be called when the add-in is being
    ''' loaded.
    ''' </summary>
    Public Sub OnConnection(ByVal Application As Object, _
                            ByVal ConnectMode As Extensibility.ext_ConnectMode, _
                            ByVal AddInInst As Object, _
                            ByRef custom As System.Array) _
                            Implements IDTExtensibility2.OnConnection
        ' Registration runs before anything else; a failure only shows a message and connection
        ' continues.
        Try
            regAutomationAddin()
        Catch ex As Exception
            MsgBox("An error occured attempting to register the user defined functions.", vbCritical, "xCELLhash")
        End Try
        Try
            ' The host arrives as Object; a failed cast lands in the Catch below, which reacts
            ' only to messages tagged "[1" or "[2" and ignores every other error.
            applicationObject = CType(Application, Excel.Application)
            addInInstance = AddInInst
            initialize()
            ' If we are the main add-in, check trial.  The user may be loading the addin via RegOpen key and the ConnectMode will not be ext_cm_Startup
            If AddInInst.ToString = "xCELLhash.connect" Then
                ' When the check fails, OnStartupComplete is skipped, but the add-in stays
                ' connected.
                If Not myLicChecker() Then
                    Exit Sub
                End If
            End If

            ' Excel calls OnStartupComplete itself only for add-ins loaded at startup, so a later
            ' load, for example from the add-ins dialog, has to call it here.
            If ConnectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
                OnStartupComplete(custom)
            End If
        Catch ex As Exception
            ' A "[1" tag is treated as an installation fault and unloads the add-in; a "[2" tag
            ' shows the license form Form1 modally, then unloads.
            If ex.Message.Contains("[1") Then
                MsgBox(ex.Message & vbNewLine & vbNewLine & "If the problem persists, please re-install the application.", vbCritical, "xCELLhash")
                OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, custom)
            ElseIf ex.Message.Contains("[2") Then
                Dim licenseForm As New Form1
                MsgBox(ex.Message, vbOKOnly, "xCELLhash")
                licenseForm.ShowDialog()
                OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, custom)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles addin disconnection. This method will be called when the addin is 
    ''' unloaded.
    ''' </summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, _
                               ByRef custom As System.Array) _
                               Implements IDTExtensibility2.OnDisconnection
        ' Errors are suppressed so that releasing an object that was never set does not stop the
        ' unload.
        On Error Resume Next

        ' Excel itself calls OnBeginShutdown only when the host is closing, so for other removals
        ' it is called here to keep the same shutdown order.
        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            OnBeginShutdown(custom)
        End If

        ' Releasing the COM reference lets Excel close without this add-in keeping it alive.
        Runtime.InteropServices.Marshal.ReleaseComObject(applicationObject)
        applicationObject = Nothing
    End Sub

    ''' <summary>
    ''' Handles startup complete.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility2.OnStartupComplete
        On Error Resume Next

    End Sub

#End Region

#Region " IRibbonExtensibility Implementation"
    ''' <summary>
    ''' Returns UI ribbon definition from embedded resources if Excel is newer than 2003.
    ''' </summary>
    Private Function GetCustomUI(ByVal RibbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        Try
            ' The ribbon needs Excel 12 or later; the version string (for example "14.0") is
            ' converted to an integer, and any conversion failure or missing application object
            ' ends in the empty Catch and returns Nothing.
            If CType(applicationObject.Version, Integer) >= 12 Then
                Return My.Resources.ribbon
            End If
        Catch ex As Exception

        End Try
        ' Force Excel to fallback to default menus.
        Return Nothing
    End Function

    ''' Initialize the ribbon UI.
    ''' <param name="ribbon">Pass in the ribbon user interface reference</param>
    Public Sub FSStoolsInitialize(ByVal ribbon As IRibbonUI)

        ' Stores the ribbon and enables all six buttons, then invalidates each button id so Excel
        ' asks myGetEnabled again and shows the new state.
        g_Ribbon = ribbon
        bMD5Enabled = True
        bSHA1Enabled = True
        bSHA256Enabled = True
        bSHA384Enabled = True
        bSHA512Enabled = True
        bFileEnabled = True

        g_Ribbon.InvalidateControl("btnMD5")
        g_Ribbon.InvalidateControl("btnSHA1")
        g_Ribbon.InvalidateControl("btnSHA256")
        g_Ribbon.InvalidateControl("btnSHA384")
        g_Ribbon.InvalidateControl("btnSHA512")
        g_Ribbon.InvalidateControl("btnFile")
    End Sub

    ''' <summary>
    ''' Shows the license form modally; the ribbon control argument is not read.
    ''' </summary>
    Public Sub myFormLauncher(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Dim licenseForm As New Form1()
        licenseForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Maps a ribbon button id to its flag; an id not listed here falls through, and the function
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Function myGetEnabled(control As Microsoft.Office.Core.IRibbonControl) As Boolean
        Select Case control.Id
            Case "btnMD5"
                Return bMD5Enabled
            Case "btnSHA1"
                Return bSHA1Enabled
            Case "btnSHA256"
                Return bSHA256Enabled
            Case "btnSHA384"
                Return bSHA384Enabled
            Case "btnSHA512"
                Return bSHA512Enabled
            Case "btnFile"
                Return bFileEnabled
        End Select
    End Function

    ''' <summary>
    ''' Non-trial licenses pass at once. A trial passes while TryCnt is below LicRestrict, and each
    ''' pass uses up one count, so every ribbon hash click and every connection counts once.
    ''' </summary>
    Private Function myLicChecker() As Boolean
        ' Check for trial license. If trial expired, disable buttons on the ribbon and notify the user.  Otherwise, allow to continue and increment restriction.
        If g_Settings("LicType").Equals("Trial") Then
            ' Example: TryCnt "04" and LicRestrict "30" give 4 < 30, so the trial continues and
            ' the count is raised.
            If CInt(g_Settings("TryCnt")) < CInt(g_Settings("LicRestrict")) Then
                Try
                    ' Continuing the example, "04" becomes 5, and the next step pads it to "05";
                    ' counts of 10 and above are stored without padding.
                    g_Settings("TryCnt") += 1
                    If CInt(g_Settings("TryCnt")) < 10 Then
                        g_Settings("TryCnt") = "0" & g_Settings("TryCnt").ToString
                    End If

                    ' The new count is written to user.dat and read back, so the value in memory
                    ' matches the file.
                    saveSettingsFile(g_SetFold & "\user.dat")

                    g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
                    ' After the reload, LicRestrict is taken again from license.xml, and only when
                    ' that file still names a Trial license.
                    Dim tempLicDict As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")

                    If tempLicDict("LicenseType").Equals("Trial") Then
                        g_Settings.Add("LicRestrict", tempLicDict("TrialRestriction"))
                    End If
                Catch ex As Exception
                    ' Any failure while counting, saving or reloading shows error [400] and
                    ' returns False, so the calling hash command does not run.
                    MsgBox("Your xCELLhash settings file appears to be corrupt." & vbNewLine & vbNewLine & "Please re-install the application. [400]", vbCritical, "xCELLhash")
                    Return False
                End Try

                Return True
            Else
                ' Expired trial: all six buttons are disabled and refreshed, then error [202] is
                ' shown, followed by the license form.
                bMD5Enabled = False
                bSHA1Enabled = False
                bSHA256Enabled = False
                bSHA384Enabled = False
                bSHA512Enabled = False
                bFileEnabled = False
                g_Ribbon.InvalidateControl("btnMD5")
                g_Ribbon.InvalidateControl("btnSHA1")
                g_Ribbon.InvalidateControl("btnSHA256")
                g_Ribbon.InvalidateControl("btnSHA384")
                g_Ribbon.InvalidateControl("btnSHA512")
                g_Ribbon.InvalidateControl("btnFile")
                Dim promptForm As New Form1
                MsgBox("Your xCELLhash trial period has expired." & vbNewLine & vbNewLine & "Please purchase a license to continue use or uninstall the application. [202]", vbOKOnly, "xCELLhash")
                promptForm.ShowDialog()
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Registers automation addin in the system in order to provide user defined functionality.
    ''' </summary>
    Private Sub regAutomationAddin()
        Dim sExcelVersion As String
        Dim regUserOptions As Microsoft.Win32.RegistryKey
        ' Example: a version string ending in ".14" gives the key segment "14.0" (the text after
        ' the last dot, plus ".0").
        sExcelVersion = getExcelVersion()
        sExcelVersion = sExcelVersion.Substring(sExcelVersion.LastIndexOf(".") + 1) & ".0"
        ' The current user's Options key is not redirected to Wow6432Node, so Excel reads it at
        ' this one path on a 32- or 64-bit OS, and it is created when Excel has not written it yet.
        regUserOptions = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\" & sExcelVersion & "\Excel\Options\", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ' maxIndex counts the OPEN values: -1 means none. With OPEN and OPEN1 present it ends at
        ' 1, and the new entry becomes OPEN2, so existing names are assumed to be numbered without
        ' gaps.
        Dim maxIndex As Integer = -1
        For Each valID As String In regUserOptions.GetValueNames
            If valID.StartsWith("OPEN") Then
                maxIndex = maxIndex + 1
                ' When any OPEN value already names the add-in, nothing is written and no restart
                ' message appears, so the message shows only on first registration.
                If CBool(regUserOptions.GetValue(valID).contains("xCELLhash.connect")) Then
                    regUserOptions.Close()
                    Exit Sub
                End If
            End If
        Next
        If maxIndex = -1 Then
            ' The value holds /A followed by the quoted ProgID, the form in which Excel's OPEN
            ' entries load an automation add-in, which makes the underscore functions callable
            ' from formulas.
            regUserOptions.SetValue("OPEN", "/A ""xCELLhash.connect""", Microsoft.Win32.RegistryValueKind.String)
        ElseIf maxIndex >= 0 Then
            maxIndex += 1
            regUserOptions.SetValue("OPEN" & maxIndex.ToString(), "/A ""xCELLhash.connect""", Microsoft.Win32.RegistryValueKind.String)
        End If
        regUserOptions.Close()
        MsgBox("To complete installation you will need to restart Microsoft Office Excel.", vbOKOnly, "xCELLhash: Please restart Excel")
    End Sub

#End Region

#Region " Routines "

    ''' <summary>
    ''' Returns True if Excel in edit mode.
    ''' </summary>
    Private Function IsEditing() As Boolean
        ' When Interactive is already False, the add-in cannot probe, so it reports no edit mode.
        If applicationObject.Interactive = False Then
            Return False
        End If

        ' Excel rejects changes to Interactive while a cell is being edited, so an exception here
        ' means edit mode; otherwise the value is put back to True.
        Try
            applicationObject.Interactive = False
            applicationObject.Interactive = True
        Catch
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Select data to hash based on the cell / selection type.
    ''' </summary>
    Private Sub myDataSelector(ByVal sHashType As String)
        Dim iFirst As Long, iOffset As Long, iStart As Long, iEnd As Long, iLast As Long

        ' Answering No leaves the sheet untouched; cell values are overwritten with their hashes
        ' and cannot be restored.
        If MsgBox("WARNING! Hashing of data is a destructive process and cannot be undone." & vbNewLine & "You should only continue if you have a copy of your data." & vbNewLine & vbNewLine & "Do you want to proceed?", MsgBoxStyle.YesNo, "Proceed with data hashing?") = MsgBoxResult.No Then
            Exit Sub
        End If

        If IsEditing() Then
            If applicationObject.Selection.count = 1 Then
                ' Ctrl+Enter commits the entry being typed and keeps the cell selected, so the
                ' committed text is what gets hashed.
                SendKeys.SendWait("^{Enter}")
            Else
                MsgBox("xCELLhash cannot hash a large selection where you have a cell in edit mode.", vbOKOnly, "xCELLhash")
                Exit Sub
            End If
        End If

        ' A whole-sheet selection shrinks to the used range; whole columns or whole rows are
        ' trimmed to their data in the branches below.
        If applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count And _
            applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
            applicationObject.ActiveSheet.usedrange.select()
        ElseIf applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count Then
            With applicationObject
                For iOffset = 0 To .Selection.Columns.Count - 1
                    ' End(xlDown) from the column's first cell works like Ctrl+Down. Example: a
                    ' column with data in rows 3–10 and 20 gives iFirst 3, and the xlUp search
                    ' from the bottom gives iLast 20, so rows 3–20 are kept.
                    iFirst = .Range(.Cells(1, .Selection.Column + iOffset), .Cells(.Rows.Count, .Selection.Column + iOffset)).End(Excel.XlDirection.xlDown).Row
                    iLast = .Cells(.Rows.Count, .Selection.Column + iOffset).End(Excel.XlDirection.xlUp).Row
                    ' iStart starts at 0, so the first column always sets it. After that iStart keeps
                    ' the smallest start row and iEnd the largest end row across the selected columns.
                    If iFirst < iStart Or iStart = 0 Then iStart = iFirst
                    If iLast > iEnd Or iEnd = 1 Then iEnd = iLast
                    Try
                        ' An empty row-1 cell has a Nothing value, so ToString throws and the
                        ' start row stays as found; a non-empty first cell forces the range to
                        ' start at row 1.
                        If .Cells(1, .Selection.column + iOffset).value.ToString <> String.Empty Then
                            iStart = 1
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' A selection that begins in column A always starts at row 1.
                If .Selection.Column = 1 Then iStart = 1
                .Range(.Cells(iStart, .Selection.Column), .Cells(iEnd, .Selection.Column + .Selection.Columns.Count - 1)).Select()
            End With
        ElseIf applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
            With applicationObject
                For iOffset = 0 To .Selection.Rows.Count - 1
                    ' The same trimming as for columns, applied across each selected row:
                    ' xlToRight finds the first used column and xlToLeft the last.
                    iFirst = .Range(.Cells(.Selection.Row + iOffset, 1), .Cells(.Selection.Row + iOffset, .Columns.Count)).End(Excel.XlDirection.xlToRight).Column
                    iLast = .Cells(.Selection.Row + iOffset, .Columns.Count).End(Excel.XlDirection.xlToLeft).Column
                    If iFirst < iStart Or iStart = 0 Then iStart = iFirst
                    If iLast > iEnd Or iEnd = 1 Then iEnd = iLast
                    Try
                        If .Cells(.Selection.row + iOffset, 1).value.ToString <> String.Empty Then
                            iStart = 1
                        End If
                    Catch ex As Exception
                    End Try
                Next
                If .Selection.row = 1 Then iStart = 1
                .Range(.Cells(.Selection.Row, iStart), .Cells(.Selection.Row + .Selection.Rows.Count - 1, iEnd)).Select()
            End With
        End If


        ' Screen updating is off while cells are rewritten. Each cell has its own Try, so an empty
        ' cell (Nothing.ToString throws) or a failed hash skips that cell only; text is hashed
        ' with False as the second argument, while file paths pass True.
        applicationObject.ScreenUpdating = False
        For Each cell In applicationObject.Selection
            Try
                If cell.Value.ToString <> String.Empty Then
                    cell.Value = myHasher(cell.value.ToString, False, sHashType)
                End If
            Catch ex As Exception

            End Try
        Next
        applicationObject.ScreenUpdating = True
    End Sub

    ''' <summary>
    ''' Writes MD5 hash for selected cell / cells
    ''' </summary>
    Public Sub myMD5(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        ' Every ribbon hash command goes through myLicChecker first; the optional control lets the
        ' same routine run without a ribbon.
        If myLicChecker() Then
            myDataSelector("MD5")
        End If
    End Sub

    ''' <summary>
    ''' Writes SHA1 hash for selected cell / cells
    ''' </summary>
    Public Sub mySHA1(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        If myLicChecker() Then
            myDataSelector("SHA1")
        End If
    End Sub

    ''' <summary>
    ''' Writes SHA256 hash for selected cell / cells
    ''' </summary>
    Public Sub mySHA256(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        If myLicChecker() Then
            myDataSelector("SHA256")
        End If
    End Sub

    ''' <summary>
    ''' Writes SHA384 hash for selected cell / cells
    ''' </summary>
    Public Sub mySHA384(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        If myLicChecker() Then
            myDataSelector("SHA384")
        End If
    End Sub

    ''' <summary>
    ''' Writes SHA512 hash for selected cell / cells
    ''' </summary>
    Public Sub mySHA512(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        If myLicChecker() Then
            myDataSelector("SHA512")
        End If
    End Sub

    ''' <summary>
    '''  Writes a user selected hash for a selected file on the users system.
    ''' </summary>
    Public Sub myFile(Optional ByVal control As Microsoft.Office.Core.IRibbonControl = Nothing)
        If myLicChecker() Then
            ' Only the first cell of the selection is used; the loop always ends after one pass,
            ' also when the dialog is cancelled or hashing fails. A file is hashed only into an
            ' empty cell.
            For Each cell In applicationObject.Selection
                Try
                    ' An empty cell has a Nothing value, which IsNullOrEmpty treats as empty.
                    If String.IsNullOrEmpty(cell.Value) Then
                        ' The modal Form2 sets g_FileToHash and g_SelectedHash, which the next
                        ' lines read.
                        Dim fHashFile As New Form2
                        fHashFile.ShowDialog()
                        Dim fiTemp As New System.IO.FileInfo(g_FileToHash)
                        ' 20971520 bytes is 20 × 1024 × 1024, the 20-megabyte limit; answering No
                        ' leaves the cell empty.
                        If fiTemp.Length > 20971520 Then
                            If MsgBox("The selected file is greater than 20 megabytes and could take several minutes to hash." & vbNewLine & vbNewLine & "Do you want to continue?", MsgBoxStyle.YesNo, "xCELLhash") = MsgBoxResult.No Then Exit Sub
                        End If
                        Cursor.Current = Cursors.WaitCursor
                        cell.Value = myHasher(g_FileToHash, True, g_SelectedHash)
                        Cursor.Current = Cursors.Default
                        ' Both choices are cleared after use so the next run cannot pick up an
                        ' earlier file or algorithm.
                        g_SelectedHash = String.Empty
                        g_FileToHash = String.Empty
                    Else
                        MsgBox("Please select an empty cell to write hashed data to.", vbOKOnly, "xCELLhash")
                    End If
                Catch ex As Exception
                    ' Any failure, including a path FileInfo cannot use, restores the cursor and
                    ' leaves the cell unchanged.
                    Cursor.Current = Cursors.Default
                End Try
                Exit For
            Next
        End If
    End Sub
#End Region

#Region " UDF "
    ''' <summary>
    ''' Worksheet functions hash the text they are given. Each call marks itself volatile, so the
    ''' hash is recomputed on every recalculation.
    ''' </summary>
    Public Function _MD5(ByVal CellToMD5 As String) As String
        applicationObject.Volatile(bAppVolatile)
        Return myHasher(CellToMD5.ToString(), False, "MD5")
    End Function

    Public Function _SHA1(ByVal CellToSHA1 As String) As String
        applicationObject.Volatile(bAppVolatile)
        Return myHasher(CellToSHA1.ToString(), False, "SHA1")
    End Function

    Public Function _SHA256(ByVal CellToSHA256 As String) As String
        applicationObject.Volatile(bAppVolatile)
        Return myHasher(CellToSHA256.ToString(), False, "SHA256")
    End Function

    Public Function _SHA384(ByVal CellToSHA384 As String) As String
        applicationObject.Volatile(bAppVolatile)
        Return myHasher(CellToSHA384.ToString(), False, "SHA384")
    End Function

    Public Function _SHA512(ByVal CellToSHA512 As String) As String
        applicationObject.Volatile(bAppVolatile)
        Return myHasher(CellToSHA512.ToString(), False, "SHA512")
    End Function

    ''' <summary>
    ''' Provides a method to allow users to hash directly from the formula bar, to write hashed value for directly in another cell, or using VBA.
    ''' </summary>
    Public Function _HASHFILE(ByVal PathOfFileToHash As String, ByVal HashAlgorithm As String, Optional ByVal IgnoreFileSize As Boolean = False) As String
        Dim sHash As String
        applicationObject.Volatile(bAppVolatile)

        ' Upper-casing makes the algorithm name case-insensitive, so "sha256" is accepted as
        ' "SHA256".
        HashAlgorithm = HashAlgorithm.ToUpper()
        If HashAlgorithm = "MD5" Or HashAlgorithm = "SHA1" Or HashAlgorithm = "SHA256" Or _
            HashAlgorithm = "SHA384" Or HashAlgorithm = "SHA512" Then
            Dim fiTemp As New System.IO.FileInfo(PathOfFileToHash)
            ' Files over 20 MB return a message string instead of a hash unless IgnoreFileSize is
            ' True; a missing file makes Length throw, and the error goes back to Excel.
            If fiTemp.Length > 20971520 And Not IgnoreFileSize Then
                Return "Selected file is greater than 20 megabytes. Set IgnoreFileSize to 'True' if you want to hash large files."
            Else
                Cursor.Current = Cursors.WaitCursor
                sHash = myHasher(PathOfFileToHash, True, HashAlgorithm)
                Cursor.Current = Cursors.Default
                Return sHash
            End If
        Else
            ' Bad input is reported as text in the cell rather than as an Excel error value.
            Return "Please enter a hash algorithm (e.g. MD5, SHA1, SHA256, SHA384, or SHA512)."
        End If
    End Function
#End Region

    ''' <summary>
    ''' Runs when the assembly is registered for COM; Excel lists a class as an automation add-in
    ''' only when its CLSID has a Programmable subkey.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal type As Type)
        Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(GetSubKeyName(type))
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal type As Type)
        ' Removes the same Programmable subkey when the assembly is unregistered.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(GetSubKeyName(type))
    End Sub

    Private Shared Function GetSubKeyName(ByVal type As Type) As String
        Dim sbKeyName As New System.Text.StringBuilder()
        sbKeyName.Append("CLSID\{")
        ' The class GUID is written in upper case inside braces, giving the key path
        ' CLSID\{GUID}\Programmable.
        sbKeyName.Append(type.GUID.ToString().ToUpper())
        sbKeyName.Append("}\Programmable")

        Return sbKeyName.ToString()
    End Function

    ''' <summary>
    ''' Hiding the Object overrides from COM keeps them out of the generated dual interface, so
    ''' Excel does not offer ToString, Equals or GetHashCode as add-in functions.
    ''' </summary>
    <ComVisibleAttribute(False)> _
    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function

    <ComVisibleAttribute(False)> _
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return MyBase.Equals(obj)
    End Function

    <ComVisibleAttribute(False)> _
    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function


End Class
