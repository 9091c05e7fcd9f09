' Stand-in for the component library's grid-to-Excel export (Syncfusion.GroupingGridExcelConverter.
' GroupingGridExcelConverterControl and Syncfusion.GridExcelConverter.ConverterOptions), written from
' HelpGrid.FuncExportExcel. The .xls file (BIFF8) is written with NPOI's HSSF.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports Syncfusion.GridExcelConverter
Imports Syncfusion.Windows.Forms.Grid.Grouping

Namespace Syncfusion.GridExcelConverter
    Public Enum ConverterOptions
        [Default] = 0
    End Enum
End Namespace

Namespace Syncfusion.GroupingGridExcelConverter

    ' Sheet "Sheet1": row 1 holds the visible columns' header texts, then one row per filtered record.
    ' Only ExportBorders changes the output; the other switches are accepted.
    Public Class GroupingGridExcelConverterControl
        Implements IDisposable
        Public Property ExportBorders As Boolean
        Public Property ExportStyle As Boolean
        Public Property ExportPreviewRows As Boolean
        Public Property ExportGroupPlusMinus As Boolean
        Public Property ExportRecordPlusMinus As Boolean

        ''' <summary>
        ''' The options argument is never read, so every call writes the same header row and visible
        ''' columns. Syncfusion's converter uses ConverterOptions to choose things such as whether
        ''' row and column headers are written.
        ''' </summary>
        Public Sub GroupingGridToExcel(grid As GridGroupingControl, fileName As String, options As ConverterOptions)
            Dim wb As New HSSFWorkbook, sh = wb.CreateSheet("Sheet1")
            Dim td = grid.TableDescriptor
            Dim names As New List(Of String)
            For Each vc In td.VisibleColumns
                names.Add(vc.Name)
            Next
            Dim plain = NewStyle(wb, Nothing), dates As New List(Of ICellStyle)
            Dim head = sh.CreateRow(0)
            For j = 0 To names.Count - 1
                Dim cd = td.Columns(names(j))
                Dim c = head.CreateCell(j)
                c.SetCellValue(If(String.IsNullOrEmpty(cd.HeaderText), names(j), cd.HeaderText))
                c.CellStyle = plain
                Dim fmt As String = cd.Appearance.AnyRecordFieldCell.Format
                ' A .NET date pattern such as yyyy/MM/dd reads the same in Excel once lower-cased.
                dates.Add(NewStyle(wb, If(String.IsNullOrEmpty(fmt), "yyyy-mm-dd", fmt.ToLowerInvariant)))
                sh.SetColumnWidth(j, Math.Min(255, Math.Max(cd.Width, 20) \ 7 + 1) * 256)
            Next
            Dim i = 1
            For Each r In grid.Table.FilteredRecords
                Dim row = sh.CreateRow(i)
                For j = 0 To names.Count - 1
                    Dim v = r.GetValue(names(j)), c = row.CreateCell(j)
                    c.CellStyle = plain
                    If v Is Nothing OrElse IsDBNull(v) Then
                    ElseIf TypeOf v Is Date Then
                        c.SetCellValue(CDate(v)) : c.CellStyle = dates(j)
                    ElseIf TypeOf v Is Boolean Then
                        c.SetCellValue(CBool(v))
                    ElseIf TypeOf v IsNot String AndAlso IsNumeric(v) Then
                        c.SetCellValue(CDbl(v))
                    Else
                        c.SetCellValue(v.ToString)
                    End If
                Next
                i += 1
            Next
            Using fs As New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
                wb.Write(fs)
            End Using
            wb.Close()
        End Sub

        Private Function NewStyle(wb As HSSFWorkbook, dateFormat As String) As ICellStyle
            Dim s = wb.CreateCellStyle
            If ExportBorders Then
                s.BorderTop = BorderStyle.Thin : s.BorderBottom = BorderStyle.Thin
                s.BorderLeft = BorderStyle.Thin : s.BorderRight = BorderStyle.Thin
            End If
            If dateFormat IsNot Nothing Then s.DataFormat = wb.CreateDataFormat.GetFormat(dateFormat)
            Return s
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
