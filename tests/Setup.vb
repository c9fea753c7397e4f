Imports System.Windows.Forms
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the add-in's folder (where the tests install it, as its Settings folder is
''' found beside its DLL), installing and connecting there, and the registry keys involved.
''' </summary>
Friend Module Setup
    Friend ReadOnly Folder As String = Path.GetDirectoryName(GetType(xCELLhash.connect).Assembly.Location) & "/"
    Friend ReadOnly Settings As String = Folder & "Settings/"
    Friend ReadOnly Shipped As String = File.ReadAllText(Folder & "license.xml")
    ' Spelt as the add-in spells it: Mono keeps one copy of a key's values for each spelling.
    Friend Const OptionsKey As String = "SOFTWARE\Microsoft\Office\16.0\Excel\Options\"
    Friend Const AddinsKey As String = "SOFTWARE\Microsoft\Office\Excel\Addins\xCELLhash.Connect"
    Friend ReadOnly ProgrammableKey As String = "CLSID\{" & GetType(xCELLhash.connect).GUID.ToString().ToUpper() & "}\Programmable"

    ''' <summary>No earlier install, kept licence or registration is left; Excel's own keys are there.</summary>
    Friend Sub Fresh()
        ExcelHost.RegServer()
        If Directory.Exists(Settings) Then
            For Each f In Directory.GetFiles(Settings)
                File.SetAttributes(f, FileAttributes.Normal)
            Next
            Directory.Delete(Settings, True)
        End If
        File.Delete(Environment.GetEnvironmentVariable("temp") & "/xCELLhash.xml")
    End Sub

    ''' <summary>
    ''' Installs the add-in where it is, through the Windows Installer stand-in, with the shipped
    ''' licence and the given files beside the installer.
    ''' </summary>
    Friend Sub Install(ParamArray besideInstaller() As String)
        File.WriteAllText(Folder & "license.xml", Shipped)
        Dim source = NewFolder()
        For i = 0 To besideInstaller.Length - 1 Step 2
            File.WriteAllText(source & besideInstaller(i), besideInstaller(i + 1))
        Next
        WindowsInstaller.Install(Folder, source)
    End Sub

    Friend Function NewFolder() As String
        Dim name = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(name)
        Return name
    End Function

    Friend Function License(type As String, Optional restriction As Integer = 25) As String
        Return Shipped.Replace(">Trial<", ">" & type & "<").Replace(">25<", ">" & restriction & "<")
    End Function

    Friend Function TryCnt() As String
        Return CustomSetupActions.modSettingsFile.ReadSettingsFromFile(Settings & "user.dat")("TryCnt")
    End Function

    ''' <summary>Connects the add-in to Excel as Excel does at startup.</summary>
    Friend Function Connect(app As Microsoft.Office.Interop.Excel.Application) As xCELLhash.connect
        Dim addin As New xCELLhash.connect
        Dim custom As Array = New Object() {}
        addin.OnConnection(app, ext_ConnectMode.ext_cm_Startup, New COMAddIn(ExcelHost.ProgId), custom)
        Return addin
    End Function

    Friend Function LoadRibbon(addin As xCELLhash.connect) As Ribbon
        Return New Ribbon(addin, CType(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
    End Function

    Friend Function Key(hive As RegistryHive, name As String) As RegistryKey
        Return RegistryKey.OpenBaseKey(hive, RegistryView.Registry64).OpenSubKey(name)
    End Function
End Module

''' <summary>
''' Answers the modal dialogs shown while it is open: a WinForms timer on the test's thread finds each
''' new dialog, notes its text and gives it the first answer whose key its text contains, else OK.
''' </summary>
Friend Class Dialogs
    Implements IDisposable, IEnumerable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly answers As New List(Of KeyValuePair(Of String, Action(Of Form)))
    Private ReadOnly handled As New HashSet(Of Form)
    Private WithEvents timer As New Timer With {.Interval = 50, .Enabled = True}

    Public Sub Add(match As String, answer As Action(Of Form))
        answers.Add(New KeyValuePair(Of String, Action(Of Form))(match, answer))
    End Sub

    Public Sub Add(match As String, result As DialogResult)
        Add(match, Sub(f) f.DialogResult = result)
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Not handled.Add(f) Then Continue For
            ' Mono's message box draws its text, kept in this field, instead of showing it in a control.
            Dim message = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim text = f.Text & ": " & If(message?.GetValue(f), "") & String.Join(" ", f.Controls.Cast(Of Control)().Select(Function(c) c.Text))
            Seen.Add(text)
            Dim answer = answers.FirstOrDefault(Function(a) text.Contains(a.Key)).Value
            If answer Is Nothing Then f.DialogResult = DialogResult.OK Else answer(f)
        Next
    End Sub

    Public Function Saw(part As String) As Boolean
        Return Seen.Any(Function(s) s.Contains(part))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub

    Private Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return answers.GetEnumerator()
    End Function
End Class
