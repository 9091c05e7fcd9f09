' Stand-in for Syncfusion.XlsIO (the component library's Excel engine), limited to what the forms call:
' open a workbook and turn a worksheet's used range into a DataTable. The file is read with NPOI.
Imports NPOI.SS.UserModel

Namespace Syncfusion.XlsIO

    Public Enum ExcelVersion
        Excel97to2003
        Excel2007
        Excel2010
        Excel2013
        Excel2016
    End Enum

    <Flags> Public Enum ExcelExportDataTableOptions
        None = 0
        ColumnNames = 1
        ComputedFormulaValues = 2
        DetectColumnTypes = 4
    End Enum

    Public Interface IApplication
        Property DefaultVersion As ExcelVersion
        ReadOnly Property Workbooks As IWorkbooks
    End Interface

    Public Interface IWorkbooks
        Function Open(fileName As String) As IWorkbook
    End Interface

    Public Interface IWorkbook
        ReadOnly Property Worksheets(index As Integer) As IWorksheet
        Sub Close()
    End Interface

    Public Interface IRange
        ReadOnly Property Row As Integer
        ReadOnly Property Column As Integer
        ReadOnly Property LastRow As Integer
        ReadOnly Property LastColumn As Integer
    End Interface

    Public Interface IWorksheet
        ReadOnly Property UsedRange As IRange
        Function ExportDataTable(range As IRange, options As ExcelExportDataTableOptions) As DataTable
    End Interface

    Public Class ExcelEngine
        Implements IDisposable
        Private ReadOnly mApp As New XlsApp
        Public ReadOnly Property Excel As IApplication
            Get
                Return mApp
            End Get
        End Property
        ' The workbooks are read into memory and never changed, so there is nothing unsaved to report.
        Public Property ThrowNotSavedOnDestroy As Boolean = True
        ''' <summary>
        ''' ThrowNotSavedOnDestroy is ignored here, so Dispose never throws, where Syncfusion's
        ''' engine with the property True throws on disposal when a workbook was left unsaved.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each b In mApp.Books : b.Close() : Next
            mApp.Books.Clear()
        End Sub
    End Class

    Friend Class XlsApp
        Implements IApplication, IWorkbooks
        Friend ReadOnly Books As New List(Of XlsBook)
        Public Property DefaultVersion As ExcelVersion Implements IApplication.DefaultVersion
        Public ReadOnly Property Workbooks As IWorkbooks Implements IApplication.Workbooks
            Get
                Return Me
            End Get
        End Property
        Public Function Open(fileName As String) As IWorkbook Implements IWorkbooks.Open
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim b As New XlsBook With {.Wb = WorkbookFactory.Create(fs)}
                Books.Add(b)
                Return b
            End Using
        End Function
    End Class

    Friend Class XlsBook
        Implements IWorkbook
        Friend Wb As NPOI.SS.UserModel.IWorkbook
        Public ReadOnly Property Worksheets(index As Integer) As IWorksheet Implements IWorkbook.Worksheets
            Get
                Return New XlsSheet With {.Sh = Wb.GetSheetAt(index)}
            End Get
        End Property
        Public Sub Close() Implements IWorkbook.Close
            If Wb IsNot Nothing Then Wb.Close()
            Wb = Nothing
        End Sub
    End Class

    Friend Class XlsRange
        Implements IRange
        Friend R1, C1, R2, C2 As Integer ' 1-based, as Excel numbers rows and columns
        Public ReadOnly Property Row As Integer Implements IRange.Row
            Get
                Return R1
            End Get
        End Property
        Public ReadOnly Property Column As Integer Implements IRange.Column
            Get
                Return C1
            End Get
        End Property
        Public ReadOnly Property LastRow As Integer Implements IRange.LastRow
            Get
                Return R2
            End Get
        End Property
        Public ReadOnly Property LastColumn As Integer Implements IRange.LastColumn
            Get
                Return C2
            End Get
        End Property
    End Class

    Friend Class XlsSheet
        Implements IWorksheet
        Friend Sh As ISheet
        Private mEval As IFormulaEvaluator

        ' The smallest block holding every cell that is not blank (an empty sheet gives 0 rows).
        Public ReadOnly Property UsedRange As IRange Implements IWorksheet.UsedRange
            Get
                Dim r As New XlsRange With {.R1 = Integer.MaxValue, .C1 = Integer.MaxValue}
                For i = Sh.FirstRowNum To Sh.LastRowNum
                    Dim row = Sh.GetRow(i)
                    If row Is Nothing OrElse row.FirstCellNum < 0 Then Continue For
                    For j = row.FirstCellNum To row.LastCellNum - 1
                        Dim c = row.GetCell(j)
                        If c Is Nothing OrElse c.CellType = CellType.Blank OrElse (c.CellType = CellType.String AndAlso c.StringCellValue = "") Then Continue For
                        r.R1 = Math.Min(r.R1, i + 1) : r.R2 = Math.Max(r.R2, i + 1)
                        r.C1 = Math.Min(r.C1, j + 1) : r.C2 = Math.Max(r.C2, j + 1)
                    Next
                Next
                If r.R2 = 0 Then r.R1 = 1 : r.C1 = 1
                Return r
            End Get
        End Property

        Public Function ExportDataTable(range As IRange, options As ExcelExportDataTableOptions) As DataTable Implements IWorksheet.ExportDataTable
            Dim computed = options.HasFlag(ExcelExportDataTableOptions.ComputedFormulaValues)
            Dim nCols = Math.Max(0, range.LastColumn - range.Column + 1)
            Dim firstData = range.Row
            Dim dt As New DataTable
            Dim names(nCols - 1) As String
            For j = 0 To nCols - 1
                names(j) = "Column" & (j + 1)
            Next
            If options.HasFlag(ExcelExportDataTableOptions.ColumnNames) AndAlso range.LastRow >= range.Row Then
                For j = 0 To nCols - 1
                    Dim v = CellValue(range.Row - 1, range.Column - 1 + j, computed)
                    If Not IsDBNull(v) Then names(j) = v.ToString
                Next
                firstData += 1
            End If
            ' Raw values first, so each column's type can be decided from all of its cells.
            Dim rows As New List(Of Object())
            For i = firstData To range.LastRow
                Dim vals(nCols - 1) As Object
                For j = 0 To nCols - 1
                    vals(j) = CellValue(i - 1, range.Column - 1 + j, computed)
                Next
                rows.Add(vals)
            Next
            For j = 0 To nCols - 1
                Dim t As Type = GetType(String)
                If options.HasFlag(ExcelExportDataTableOptions.DetectColumnTypes) Then
                    Dim jCol = j
                    Dim kinds = rows.Select(Function(r) r(jCol)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType).Distinct.ToList
                    If kinds.Count = 1 AndAlso (kinds(0) Is GetType(Double) OrElse kinds(0) Is GetType(Date)) Then t = kinds(0)
                End If
                dt.Columns.Add(names(j), t)
            Next
            For Each vals In rows
                For j = 0 To nCols - 1
                    If dt.Columns(j).DataType Is GetType(String) AndAlso Not IsDBNull(vals(j)) Then vals(j) = vals(j).ToString
                Next
                dt.Rows.Add(vals)
            Next
            Return dt
        End Function

        ' A cell's value: Double, Date (numbers in a date format), String, Boolean, or DBNull when empty.
        Private Function CellValue(r As Integer, c As Integer, computed As Boolean) As Object
            Dim cell = Sh.GetRow(r)?.GetCell(c)
            If cell Is Nothing Then Return DBNull.Value
            Dim t = cell.CellType
            If t = CellType.Formula Then
                If Not computed Then Return "=" & cell.CellFormula
                If mEval Is Nothing Then mEval = Sh.Workbook.GetCreationHelper().CreateFormulaEvaluator()
                Try
                    t = mEval.EvaluateFormulaCell(cell) ' keeps the result as the cell's cached value
                Catch
                    t = cell.CachedFormulaResultType ' the value Excel saved, when NPOI cannot evaluate the formula
                End Try
            End If
            Select Case t
                Case CellType.Numeric : Return Number(cell, cell.NumericCellValue)
                Case CellType.String : Return If(cell.StringCellValue = "", DBNull.Value, cell.StringCellValue)
                Case CellType.Boolean : Return cell.BooleanCellValue
                Case CellType.Error : Return FormulaError.ForInt(cell.ErrorCellValue).String
            End Select
            Return DBNull.Value
        End Function

        Private Shared Function Number(cell As ICell, d As Double) As Object
            If DateUtil.IsValidExcelDate(d) AndAlso DateUtil.IsADateFormat(cell.CellStyle.DataFormat, cell.CellStyle.GetDataFormatString()) Then Return DateUtil.GetJavaDate(d)
            Return d
        End Function
    End Class

End Namespace
