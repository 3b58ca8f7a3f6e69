Imports System.Runtime.CompilerServices
Imports NPOI.SS.UserModel

Namespace SelteRen
''' <summary>
''' Small helpers to write and read cells of an NPOI sheet. Rows and cells are created when missing;
''' header cells share one bold, bordered, centred style per workbook.
''' </summary>
Public Module NPOI_Tools

    Private ReadOnly HeaderStyles As New ConditionalWeakTable(Of IWorkbook, ICellStyle)

    ''' <summary>
    ''' The workbook's header style, made on first use: bold, thin borders, centred, light grey fill.
    ''' </summary>
    Private Function HeaderStyle(wb As IWorkbook) As ICellStyle
        Return HeaderStyles.GetValue(wb, Function(w)
                                             Dim Font As IFont = w.CreateFont()
                                             Font.IsBold = True
                                             Dim Style As ICellStyle = w.CreateCellStyle()
                                             Style.SetFont(Font)
                                             Style.Alignment = HorizontalAlignment.Center
                                             Style.VerticalAlignment = VerticalAlignment.Center
                                             Style.BorderTop = BorderStyle.Thin
                                             Style.BorderBottom = BorderStyle.Thin
                                             Style.BorderLeft = BorderStyle.Thin
                                             Style.BorderRight = BorderStyle.Thin
                                             Style.FillForegroundColor = IndexedColors.Grey25Percent.Index
                                             Style.FillPattern = FillPattern.SolidForeground
                                             Return Style
                                         End Function)
    End Function

    Private Function GetOrCreateCell(sheet As ISheet, rowIndex As Integer, colIndex As Integer) As ICell
        Dim Row As IRow = If(sheet.GetRow(rowIndex), sheet.CreateRow(rowIndex))
        Return If(Row.GetCell(colIndex), Row.CreateCell(colIndex))
    End Function

    ''' <summary>
    ''' Writes the texts of the list into cells 0, 1, 2... of the row, each "{0}" replaced by the unit
    ''' name (e.g. "Xg ({0})" with "mm" gives "Xg (mm)"). Header cells get the header style.
    ''' </summary>
    Public Sub FillRow(row As IRow, values As List(Of String), unit As String, isHeader As Boolean)
        For i As Integer = 0 To values.Count - 1
            Dim Cell As ICell = If(row.GetCell(i), row.CreateCell(i))
            Cell.SetCellValue(If(values(i), "").Replace("{0}", If(unit, "")))
            If isHeader Then Cell.CellStyle = HeaderStyle(row.Sheet.Workbook)
        Next
    End Sub

    Public Sub SetCellText(sheet As ISheet, rowIndex As Integer, colIndex As Integer, text As String, isHeader As Boolean)
        Dim Cell As ICell = GetOrCreateCell(sheet, rowIndex, colIndex)
        Cell.SetCellValue(text)
        If isHeader Then Cell.CellStyle = HeaderStyle(sheet.Workbook)
    End Sub

    Public Sub SetCellNumeric(sheet As ISheet, rowIndex As Integer, colIndex As Integer, value As Double, isHeader As Boolean)
        Dim Cell As ICell = GetOrCreateCell(sheet, rowIndex, colIndex)
        Cell.SetCellValue(value)
        If isHeader Then Cell.CellStyle = HeaderStyle(sheet.Workbook)
    End Sub

    ''' <summary>
    ''' Writes a formula, given without its leading "=", e.g. "SUM(B10:B14)".
    ''' </summary>
    Public Sub SetCellFormula(sheet As ISheet, rowIndex As Integer, colIndex As Integer, formula As String)
        GetOrCreateCell(sheet, rowIndex, colIndex).SetCellFormula(formula)
    End Sub

    ''' <summary>
    ''' The number in a cell; a formula cell is evaluated with NPOI's evaluator (references to other
    ''' sheets included). Double.NaN when there is no cell, or it holds no number or an error.
    ''' </summary>
    Public Function GetCellNumericValue(sheet As ISheet, rowIndex As Integer, colIndex As Integer) As Double
        Dim Cell As ICell = sheet?.GetRow(rowIndex)?.GetCell(colIndex)
        If Cell Is Nothing Then Return Double.NaN
        Try
            Select Case Cell.CellType
                Case CellType.Numeric
                    Return Cell.NumericCellValue
                Case CellType.Formula
                    Dim Value As CellValue = sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().Evaluate(Cell)
                    If Value IsNot Nothing AndAlso Value.CellType = CellType.Numeric Then Return Value.NumberValue
            End Select
        Catch ex As Exception
            ' An unparsable or unsupported formula counts as no value.
        End Try
        Return Double.NaN
    End Function

End Module
End Namespace
