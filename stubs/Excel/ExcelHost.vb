' Stand-in for Excel the program. "/regserver" writes the registry keys that Excel's setup writes.
' Otherwise it loads the add-in, connects it, builds its ribbon from the XML, runs one button or one
' worksheet function on a sheet read from a CSV file, prints the sheet as CSV and disconnects.
Imports System.Reflection
Imports System.Xml
Imports Microsoft.Win32
Imports Extensibility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

Public Module ExcelHost
    Public Const ProgId As String = "xCELLhash.connect"

    Public Function Main(args() As String) As Integer
        If args.Length = 1 AndAlso args(0).ToLower() = "/regserver" Then
            RegServer()
            Return 0
        End If
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: Excel.exe /regserver" & vbNewLine & "       Excel.exe <add-in dll> <sheet.csv> <selection> <button id | =FUNCTION(arguments)>")
            Return 2
        End If

        Dim app As New Application()
        Dim lines = IO.File.ReadAllLines(args(1))
        For r = 1 To lines.Length
            Dim values = lines(r - 1).Split(","c)
            For c = 1 To values.Length
                app.Cells(r, c).Value = values(c - 1)
            Next
        Next

        ' Excel creates the add-in by its ProgId, which is the class's full name.
        Dim addin As Object = Assembly.LoadFrom(args(0)).CreateInstance(ProgId)
        Dim custom As Array = New Object() {}
        Dim connection = DirectCast(addin, IDTExtensibility2)
        connection.OnConnection(app, ext_ConnectMode.ext_cm_Startup, New COMAddIn(ProgId), custom)
        connection.OnStartupComplete(custom)
        Dim ribbon As New Ribbon(addin, DirectCast(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))

        Dim first = ParseCell(args(2).Split(":"c).First(), True), last = ParseCell(args(2).Split(":"c).Last(), False)
        app.Range(app.Cells(first(0), first(1)), app.Cells(last(0), last(1))).Select()
        If args(3).StartsWith("=") Then
            app.Cells(app.Selection.Row, app.Selection.Column).Value = CallFunction(addin, app, args(3))
        ElseIf Not ribbon.Enabled.ContainsKey(args(3)) Then
            Console.WriteLine(args(3) & " is not on the ribbon.")
        ElseIf Not ribbon.Click(args(3)) Then
            Console.WriteLine(args(3) & " is disabled.")
        End If

        Dim used = app.ActiveSheet.UsedRange
        For Each row In Enumerable.Range(1, used.Row + used.Rows.Count - 1)
            Console.WriteLine(String.Join(",", Enumerable.Range(1, used.Column + used.Columns.Count - 1).Select(Function(c) app.Cells(row, c).Value)))
        Next
        connection.OnBeginShutdown(custom)
        connection.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
        Return 0
    End Function

    ''' <summary>The keys of Excel's own setup that the add-in and its installer read.</summary>
    Public Sub RegServer()
        Dim version = New Application().Version
        Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer").SetValue("", "Excel.Application." & version.Split("."c)(0))
        RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).CreateSubKey("SOFTWARE\Microsoft\Office\" & version & "\Excel\InstallRoot").SetValue("Path", AppDomain.CurrentDomain.BaseDirectory)
    End Sub

    ''' <summary>
    ''' A cell address such as "B2" as {row, column}. A part without a row stands for every row and
    ''' one without a column for every column, so "B:B" is a whole column and "2:2" a whole row.
    ''' </summary>
    Private Function ParseCell(address As String, isFirst As Boolean) As Integer()
        Dim letters = New String(address.ToUpper().TakeWhile(AddressOf Char.IsLetter).ToArray())
        Dim digits = address.Substring(letters.Length)
        Dim column = If(letters = "", If(isFirst, 1, Worksheet.ColumnCount), letters.Aggregate(0, Function(n, ch) n * 26 + Asc(ch) - 64))
        Return {If(digits = "", If(isFirst, 1, Worksheet.RowCount), CInt(digits)), column}
    End Function

    ''' <summary>
    ''' Calls the add-in's worksheet function of "=NAME(argument, ...)": quoted text, TRUE, FALSE or a
    ''' cell's value. A failure gives #VALUE!, as in Excel.
    ''' </summary>
    Private Function CallFunction(addin As Object, app As Application, formula As String) As Object
        Dim name = formula.Substring(1, formula.IndexOf("(") - 1)
        Dim inner = formula.Substring(formula.IndexOf("(") + 1).TrimEnd(")"c)
        Dim args As New List(Of Object)
        For Each arg In Text.RegularExpressions.Regex.Matches(inner, "\s*(""[^""]*""|[^,]+)\s*").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value.Trim())
            If arg.StartsWith("""") Then
                args.Add(arg.Trim(""""c))
            ElseIf arg.ToUpper() = "TRUE" OrElse arg.ToUpper() = "FALSE" Then
                args.Add(arg.ToUpper() = "TRUE")
            Else
                Dim cell = ParseCell(arg, True)
                args.Add(If(app.Cells(cell(0), cell(1)).Value, ""))
            End If
        Next
        Try
            Return CallByName(addin, name, CallType.Method, args.ToArray())
        Catch ex As Exception
            Return "#VALUE!"
        End Try
    End Function
End Module

''' <summary>
''' The ribbon Excel builds from an add-in's XML: it calls onLoad with itself, asks each button's
''' getEnabled (again on InvalidateControl) and runs a button's onAction, by the names the XML gives.
''' </summary>
Public Class Ribbon
    Implements IRibbonUI

    Private ReadOnly addin As Object
    Private ReadOnly buttons As New Dictionary(Of String, XmlElement)
    Public ReadOnly Enabled As New Dictionary(Of String, Boolean)

    Public Sub New(addin As Object, customUI As String)
        Me.addin = addin
        If String.IsNullOrEmpty(customUI) Then Return
        Dim doc As New XmlDocument()
        doc.LoadXml(customUI)
        For Each button As XmlElement In doc.GetElementsByTagName("button")
            buttons(button.GetAttribute("id")) = button
        Next
        Dim onLoad = doc.DocumentElement.GetAttribute("onLoad")
        If onLoad <> "" Then CallByName(addin, onLoad, CallType.Method, Me)
        For Each id In buttons.Keys
            InvalidateControl(id)
        Next
    End Sub

    Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
        Dim getEnabled = buttons(ControlID).GetAttribute("getEnabled")
        Enabled(ControlID) = getEnabled = "" OrElse CBool(CallByName(addin, getEnabled, CallType.Method, New RibbonControl(ControlID)))
    End Sub

    ''' <summary>Runs the button's onAction; False, and nothing run, when the button is disabled.</summary>
    Public Function Click(id As String) As Boolean
        If Not Enabled(id) Then Return False
        CallByName(addin, buttons(id).GetAttribute("onAction"), CallType.Method, New RibbonControl(id))
        Return True
    End Function
End Class

Public Class RibbonControl
    Implements IRibbonControl

    Public ReadOnly Property Id As String Implements IRibbonControl.Id

    Public Sub New(id As String)
        Me.Id = id
    End Sub
End Class
