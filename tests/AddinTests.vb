Imports Microsoft.Win32
Imports Excel = Microsoft.Office.Interop.Excel
Imports xCELLhash.modGetSystemInfo

''' <summary>The add-in, connected to the Excel stand-in after an install.</summary>
Public Class AddinTests
    Private ReadOnly app As New Excel.Application

    ''' <summary>
    ''' Fresh removes any earlier Settings folder and kept licence before Install, so every test
    ''' starts from a new install whose trial count is "00".
    ''' </summary>
    Public Sub New()
        Fresh()
        Install()
    End Sub

    ''' <summary>
    ''' Gives the expected digest for a test: False makes myHasher hash the string itself rather
    ''' than treat it as a file path.
    ''' </summary>
    Private Function Hash(text As String, algorithm As String) As String
        Return myHasher(text, False, algorithm)
    End Function

    ''' <summary>
    ''' Each call uses a new temporary folder. The file begins with "abc" and, when longer than 3
    ''' bytes, SetLength pads it with zero bytes. So NewFile(3) hashes exactly like the text "abc".
    ''' </summary>
    Private Function NewFile(length As Long) As String
        Dim name = NewFolder() & "data.bin"
        File.WriteAllText(name, "abc")
        If length > 3 Then
            Using fs = File.OpenWrite(name)
                fs.SetLength(length)
            End Using
        End If
        Return name
    End Function

    <Fact>
    Public Sub ConnectionRegistersTheAddinOnceAndCountsAUse()
        ' Every Options value is removed and OPEN is taken by another add-in, so the add-in has to
        ' choose the next free name, OPEN1, rather than overwrite OPEN.
        Dim options = Registry.CurrentUser.CreateSubKey(OptionsKey)
        For Each name In options.GetValueNames()
            options.DeleteValue(name)
        Next
        options.SetValue("OPEN", "/A ""Other.connect""")
        Using dialogs As New Dialogs
            ' Connecting twice must register only once: only the first connection shows the
            ' restart prompt.
            Connect(app)
            Connect(app)
            Assert.Equal(1, dialogs.Seen.Count)
            Assert.True(dialogs.Saw("restart Microsoft Office Excel"))
        End Using
        ' Mono drops every handle of a key when the add-in closes its own, so it is opened again.
        options = Registry.CurrentUser.OpenSubKey(OptionsKey, True)
        Assert.Equal({"OPEN", "OPEN1"}, options.GetValueNames().OrderBy(Function(n) n))
        Assert.Equal("/A ""xCELLhash.connect""", options.GetValue("OPEN1"))
        ' Each connection still counts a use, so the two connections take the fresh count from
        ' "00" to "02".
        Assert.Equal("02", TryCnt())

        ' Without Excel's native InstallRoot key the value still goes where Excel reads it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Office\16.0\Excel\InstallRoot")
        ' OPEN1 is removed so that the third connection has to write it again, now without the
        ' InstallRoot key.
        options.DeleteValue("OPEN1")
        Using New Dialogs
            Connect(app)
        End Using
        Assert.Equal("/A ""xCELLhash.connect""", Registry.CurrentUser.OpenSubKey(OptionsKey).GetValue("OPEN1"))
    End Sub

    <Fact>
    Public Sub AMissingSettingsFileEndsTheConnection()
        ' Fresh after the constructor's install removes the Settings folder, so user.dat cannot be
        ' read. The add-in reports error 101 and the ribbon enables nothing, leaving Enabled
        ' without entries.
        Fresh()
        Using dialogs As New Dialogs
            Dim addin = Connect(app)
            Assert.True(dialogs.Saw("Unable to read your xCELLhash settings file. [101]"))
            Assert.Null(LoadRibbon(addin).Enabled.Keys.FirstOrDefault())
        End Using
    End Sub

    <Fact>
    Public Sub RibbonCallsBackByTheNamesInItsXml()
        Using New Dialogs
            Dim addin = Connect(app)
            Dim ribbon = LoadRibbon(addin)
            ' The ribbon XML names these seven buttons in this order, and a normal trial start
            ' enables every one.
            Assert.Equal({"btnMD5", "btnSHA1", "btnSHA256", "btnSHA384", "btnSHA512", "btnFile", "btnLicense"}, ribbon.Enabled.Keys)
            Assert.All(ribbon.Enabled.Values, Sub(enabled) Assert.True(enabled))
            ' With an Excel version of 11.0, GetCustomUI gives Nothing, so no ribbon is supplied
            ' for that host.
            app.Version = "11.0"
            Assert.Null(CType(addin, Microsoft.Office.Core.IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
        End Using
    End Sub

    <Fact>
    Public Sub EachButtonHashesTheSelectionInPlaceLeavingEmptyCells()
        ' Row r is hashed with button r. Column A holds "abc", column C holds "row r" and column B
        ' stays empty. One click therefore shows both that filled cells are replaced by their
        ' digest and that empty cells are skipped.
        Dim buttons = {"btnMD5", "btnSHA1", "btnSHA256", "btnSHA384", "btnSHA512"}
        For r = 1 To buttons.Length
            app.Cells(r, 1).Value = "abc"
            app.Cells(r, 3).Value = "row " & r
        Next
        ' The confirmation before hashing a range is answered Yes; any other dialog gets OK.
        Using dialogs As New Dialogs From {{"Do you want to proceed?", DialogResult.Yes}}
            Dim ribbon = LoadRibbon(Connect(app))
            For r = 1 To buttons.Length
                app.Range(app.Cells(r, 1), app.Cells(r, 3)).Select()
                ribbon.Click(buttons(r - 1))
                ' Dropping the "btn" prefix gives the algorithm name, e.g. "btnSHA256" becomes
                ' "SHA256".
                Dim algorithm = buttons(r - 1).Substring(3)
                Assert.Equal({Hash("abc", algorithm), Nothing, Hash("row " & r, algorithm)}, {app.Cells(r, 1).Value, app.Cells(r, 2).Value, app.Cells(r, 3).Value})
            Next
        End Using
    End Sub

    <Fact>
    Public Sub WholeColumnsRowsAndSheetAreNarrowedToTheUsedCells()
        ' Each pair holds a selection as first row, first column, last row and last column, then
        ' the expected narrowed selection as row, column, row count and column count. With values
        ' in B3, B5 and C4: all of column B narrows to B3:B5 (3,2,3,1), all of row 4 to C4
        ' (4,3,1,1), and the whole sheet to B3:C5 (3,2,3,2).
        Dim selections = {({1, 2, Excel.Worksheet.RowCount, 2}, {3, 2, 3, 1}), ({4, 1, 4, Excel.Worksheet.ColumnCount}, {4, 3, 1, 1}),
                          ({1, 1, Excel.Worksheet.RowCount, Excel.Worksheet.ColumnCount}, {3, 2, 3, 2})}
        Using New Dialogs From {{"Do you want to proceed?", DialogResult.Yes}}
            For Each selection In selections
                ' A new application is used for each selection, because the previous click
                ' replaced the three values with digests.
                Dim sheet As New Excel.Application
                sheet.Cells(3, 2).Value = "B3"
                sheet.Cells(5, 2).Value = "B5"
                sheet.Cells(4, 3).Value = "C4"
                Dim ribbon = LoadRibbon(Connect(sheet))
                Dim whole = selection.Item1
                sheet.Range(sheet.Cells(whole(0), whole(1)), sheet.Cells(whole(2), whole(3))).Select()
                ribbon.Click("btnMD5")
                Dim s = sheet.Selection
                Assert.Equal(selection.Item2, {s.Row, s.Column, CInt(s.Rows.Count), CInt(s.Columns.Count)})
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AFileIsHashedIntoTheSelectedEmptyCell()
        Dim name = NewFile(3)
        ' The file dialog is filled in as a user would. Form2 copies the path and SHA1 into its
        ' globals when it closes with OK, and the empty B2 receives the digest.
        Using dialogs As New Dialogs From {{"Hash a file", Sub(f)
                                                               f.Controls("txtFile").Text = name
                                                               f.Controls("cboHash").Text = "SHA1"
                                                               f.DialogResult = DialogResult.OK
                                                           End Sub}}
            Dim ribbon = LoadRibbon(Connect(app))
            app.Cells(2, 2).Select()
            ribbon.Click("btnFile")
            Assert.Equal(Hash("abc", "SHA1"), app.Cells(2, 2).Value)
        End Using
    End Sub

    <Fact>
    Public Sub AFileIsNotHashedIntoAFullCellNorPast20MBWhenDeclined()
        ' A1 is filled and the first click comes before any Select. It is refused with the
        ' empty-cell message, and the file dialog never opens.
        app.Cells(1, 1).Value = "full"
        Using dialogs As New Dialogs From {{"Hash a file", Sub(f)
                                                               ' 20971521 bytes is one byte over 20 megabytes (20 ×
                                                               ' 1048576 = 20971520), so the size prompt appears;
                                                               ' answering No leaves A2 empty.
                                                               f.Controls("txtFile").Text = NewFile(20971521)
                                                               f.DialogResult = DialogResult.OK
                                                           End Sub},
                                           {"greater than 20 megabytes", DialogResult.No}}
            Dim ribbon = LoadRibbon(Connect(app))
            ribbon.Click("btnFile")
            Assert.True(dialogs.Saw("Please select an empty cell"))
            Assert.False(dialogs.Saw("Hash a file"))
            app.Cells(2, 1).Select()
            ribbon.Click("btnFile")
            Assert.True(dialogs.Saw("greater than 20 megabytes"))
            Assert.Null(app.Cells(2, 1).Value)
        End Using
        ' Cancelled with several empty cells selected: the dialog is shown once.
        Using dialogs As New Dialogs From {{"Hash a file", DialogResult.Cancel}}
            app.Range(app.Cells(2, 1), app.Cells(3, 2)).Select()
            LoadRibbon(Connect(app)).Click("btnFile")
            Assert.Equal(1, dialogs.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WorksheetFunctionsGiveHashesOrTheirMessages()
        Dim addin As xCELLhash.connect
        Using New Dialogs
            addin = Connect(app)
        End Using
        Assert.Equal({Hash("abc", "MD5"), Hash("abc", "SHA1"), Hash("abc", "SHA256"), Hash("abc", "SHA384"), Hash("abc", "SHA512")},
                     {addin._MD5("abc"), addin._SHA1("abc"), addin._SHA256("abc"), addin._SHA384("abc"), addin._SHA512("abc")})
        ' The worksheet function accepts the algorithm name in lower case as well.
        Assert.Equal(Hash("abc", "SHA384"), addin._HASHFILE(NewFile(3), "sha384"))
        Assert.StartsWith("Please enter a hash algorithm", addin._HASHFILE(NewFile(3), "CRC32"))
        ' Unlike the button, the worksheet function shows no prompt over 20 megabytes and returns
        ' the message as its value.
        Assert.StartsWith("Selected file is greater than 20 megabytes", addin._HASHFILE(NewFile(20971521), "MD5"))
    End Sub

    <Fact>
    Public Sub EachUseIsCountedWithTwoDigits()
        ' Declining the confirmation still counts the click. Connect takes the fresh count to "01"
        ' and each of the four clicks adds one, always written with two digits.
        Using New Dialogs From {{"Do you want to proceed?", DialogResult.No}}
            Dim ribbon = LoadRibbon(Connect(app))
            For Each expected In {"02", "03", "04", "05"}
                ribbon.Click("btnMD5")
                Assert.Equal(expected, TryCnt())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AtTheTrialLimitEveryButtonIsDisabledAndNothingHashed()
        Fresh()
        ' A trial licence allowing one use; Connect spends it, taking the count to "01".
        Install("license.xml", License("Trial", 1))
        app.Cells(1, 1).Value = "abc"
        Using dialogs As New Dialogs
            Dim ribbon = LoadRibbon(Connect(app))
            ' At the limit, the click shows error 202 and the usage but hashes nothing. It
            ' disables every button but btnLicense and does not count itself, so the count stays
            ' "01".
            Assert.True(ribbon.Click("btnMD5"))
            Assert.True(dialogs.Saw("[202]"))
            Assert.True(dialogs.Saw("Trial uses: 1 of 1"))
            Assert.Equal("abc", app.Cells(1, 1).Value)
            Assert.All(ribbon.Enabled.Where(Function(b) b.Key <> "btnLicense"), Sub(b) Assert.False(b.Value))
            Assert.Equal("01", TryCnt())
            ' The licence button still works and shows Form1, whose label repeats the usage, so
            ' two dialogs contain it.
            ribbon.Click("btnLicense")
            Assert.Equal(2, dialogs.Seen.Where(Function(s) s.Contains("Trial uses: 1 of 1")).Count())
        End Using
    End Sub
End Class
