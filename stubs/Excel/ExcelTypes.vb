' Stand-in for Excel's type libraries (Extensibility, Microsoft.Office.Core and
' Microsoft.Office.Interop.Excel): only the members the add-in calls, working on one worksheet held
' in memory. Excel itself can't run here; ExcelHost.vb does its part.

Namespace Extensibility
    Public Enum ext_ConnectMode
        ext_cm_Startup
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown
        ext_dm_UserClosed
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(Application As Object, ConnectMode As ext_ConnectMode, AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(RemoveMode As ext_DisconnectMode, ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
    End Interface
End Namespace

Namespace Microsoft.Office.Core
    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub InvalidateControl(ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    ''' <summary>The add-in object Excel hands to OnConnection; its text is the ProgId.</summary>
    Public Class COMAddIn
        Public ReadOnly Property ProgId As String

        Public Sub New(progId As String)
            Me.ProgId = progId
        End Sub

        Public Overrides Function ToString() As String
            Return ProgId
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlDirection
        xlDown
        xlUp
        xlToRight
        xlToLeft
    End Enum

    Public Class Application
        Public ReadOnly Property ActiveSheet As Worksheet
        Public ReadOnly Property Selection As Range
        ''' <summary>
        ''' Version is "16.0" unless set, whereas Excel reports its installed version.
        ''' ScreenUpdating and Interactive below are only stored and change nothing here, unlike
        ''' Excel, which stops redrawing or blocks user input while they are False.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property ScreenUpdating As Boolean = True
        Public Property Interactive As Boolean = True

        Public Sub New()
            ActiveSheet = New Worksheet(Me)
            ActiveSheet.Cells(1, 1).Select()
        End Sub

        Friend Sub SetSelection(range As Range)
            _Selection = range
        End Sub

        Public Function Cells(row As Integer, column As Integer) As Range
            Return ActiveSheet.Cells(row, column)
        End Function

        Public Function Range(cell1 As Range, cell2 As Range) As Range
            Return New Range(ActiveSheet, Math.Min(cell1.Row, cell2.Row), Math.Min(cell1.Column, cell2.Column), Math.Max(cell1.Row, cell2.Row), Math.Max(cell1.Column, cell2.Column))
        End Function

        Public ReadOnly Property Rows As Range
            Get
                Return ActiveSheet.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return ActiveSheet.Columns
            End Get
        End Property

        ''' <summary>Recalculation is not simulated: a function's result is written once.</summary>
        Public Sub Volatile(Optional volatile As Boolean = True)
        End Sub
    End Class

    Public Class Worksheet
        Public Const RowCount As Integer = 1048576
        Public Const ColumnCount As Integer = 16384
        Public ReadOnly Property Application As Application
        Private ReadOnly values As New Dictionary(Of Long, Object)

        Friend Sub New(application As Application)
            Me.Application = application
        End Sub

        Public Function Cells(row As Integer, column As Integer) As Range
            Return New Range(Me, row, column, row, column)
        End Function

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, RowCount, ColumnCount).Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, RowCount, ColumnCount).Columns
            End Get
        End Property

        ''' <summary>The smallest range that holds every filled cell, or A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If values.Count = 0 Then Return Cells(1, 1)
                Dim rows = values.Keys.Select(Function(k) CInt(k \ ColumnCount) + 1)
                Dim columns = values.Keys.Select(Function(k) CInt(k Mod ColumnCount) + 1)
                Return New Range(Me, rows.Min(), columns.Min(), rows.Max(), columns.Max())
            End Get
        End Property

        Friend Property Value(row As Integer, column As Integer) As Object
            Get
                Dim v As Object = Nothing
                values.TryGetValue(KeyOf(row, column), v)
                Return v
            End Get
            Set(v As Object)
                If v Is Nothing OrElse v.ToString() = String.Empty Then
                    values.Remove(KeyOf(row, column))
                Else
                    values(KeyOf(row, column)) = v
                End If
            End Set
        End Property

        ''' <summary>A cell's key in values; UsedRange turns keys back into rows and columns.</summary>
        Private Shared Function KeyOf(row As Integer, column As Integer) As Long
            Return CLng(row - 1) * ColumnCount + column - 1
        End Function
    End Class

    ''' <summary>
    ''' A rectangle of cells. Count counts cells, or rows for Rows and columns for Columns.
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly sheet As Worksheet
        Private ReadOnly lastRow, lastColumn As Integer
        Private ReadOnly countBy As String
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        Friend Sub New(sheet As Worksheet, row As Integer, column As Integer, lastRow As Integer, lastColumn As Integer, Optional countBy As String = "cells")
            Me.sheet = sheet
            Me.Row = row
            Me.Column = column
            Me.lastRow = lastRow
            Me.lastColumn = lastColumn
            Me.countBy = countBy
        End Sub

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(sheet, Row, Column, lastRow, lastColumn, "rows")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(sheet, Row, Column, lastRow, lastColumn, "columns")
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                Dim nRows As Long = lastRow - Row + 1, nColumns As Long = lastColumn - Column + 1
                Return If(countBy = "rows", nRows, If(countBy = "columns", nColumns, nRows * nColumns))
            End Get
        End Property

        ''' <summary>The value of the range's first cell; Nothing when it is empty.</summary>
        Public Property Value As Object
            Get
                ' Only the first cell is read or written, even for a range of many cells. Excel
                ' returns a two-dimensional array for such a range and writes an assigned value
                ' into every cell.
                Return sheet.Value(Row, Column)
            End Get
            Set(v As Object)
                sheet.Value(Row, Column) = v
            End Set
        End Property

        Public Sub [Select]()
            sheet.Application.SetSelection(Me)
        End Sub

        ''' <summary>
        ''' Ctrl+arrow from the first cell: to the end of a block of filled cells, else to the next
        ''' filled cell, else to the sheet's edge.
        ''' </summary>
        Public ReadOnly Property [End](direction As XlDirection) As Range
            Get
                Dim dRow = If(direction = XlDirection.xlDown, 1, If(direction = XlDirection.xlUp, -1, 0))
                Dim dColumn = If(direction = XlDirection.xlToRight, 1, If(direction = XlDirection.xlToLeft, -1, 0))
                Dim r = Row, c = Column
                Dim onSheet = Function() r + dRow >= 1 AndAlso r + dRow <= Worksheet.RowCount AndAlso c + dColumn >= 1 AndAlso c + dColumn <= Worksheet.ColumnCount
                Dim filled = Function(fr As Integer, fc As Integer) sheet.Value(fr, fc) IsNot Nothing
                If onSheet() AndAlso filled(r, c) AndAlso filled(r + dRow, c + dColumn) Then
                    Do While onSheet() AndAlso filled(r + dRow, c + dColumn)
                        r += dRow : c += dColumn
                    Loop
                Else
                    Do While onSheet()
                        r += dRow : c += dColumn
                        If filled(r, c) Then Exit Do
                    Loop
                End If
                Return sheet.Cells(r, c)
            End Get
        End Property

        ''' <summary>
        ''' Cells are yielded one at a time, row by row, even for a range taken from Rows or
        ''' Columns. Excel yields each whole row or column as a range there.
        ''' </summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For r = Row To lastRow
                For c = Column To lastColumn
                    Yield sheet.Cells(r, c)
                Next
            Next
        End Function
    End Class
End Namespace
