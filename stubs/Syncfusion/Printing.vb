' Stand-in for the component library's grid printing (Syncfusion.Windows.Forms.Grid.GridPrintDocumentAdv,
' its header/footer event arguments and GridUtil.CenterPoint), written from HelpGrid.FuncImprimir.
Imports System.Drawing.Printing
Imports Syncfusion.Windows.Forms.Grid.Grouping

Namespace Syncfusion.Windows.Forms.Grid

    Public Class GridPrintHeaderFooterTemplateArgs
        Inherits EventArgs
        Public Property DrawRectangle As Rectangle
        Public Property Graphics As Graphics
        Public Property PageNumber As Integer
        Public Property PageCount As Integer
    End Class

    Public Delegate Sub GridPrintHeaderFooterTemplateHandler(sender As Object, e As GridPrintHeaderFooterTemplateArgs)

    Public Class GridUtil
        Public Shared Function CenterPoint(r As Rectangle) As Point
            Return New Point(r.Left + r.Width \ 2, r.Top + r.Height \ 2)
        End Function
    End Class

    ' Prints the visible columns' header texts and the filtered records as a table, in pages between a
    ' header box (HeaderHeight) and a footer box (FooterHeight) that the handlers of the two events draw.
    ' Page units are hundredths of an inch; a grid pixel counts as one unit unless scaled to the page.
    Public Class GridPrintDocumentAdv
        Inherits PrintDocument
        Private ReadOnly mTc As GridTableControl
        Public Property HeaderHeight As Integer
        Public Property FooterHeight As Integer
        Public Property ScaleColumnsToFitPage As Boolean
        Public Event DrawGridPrintHeader As GridPrintHeaderFooterTemplateHandler
        Public Event DrawGridPrintFooter As GridPrintHeaderFooterTemplateHandler

        Private mHeads As New List(Of String), mFormats As New List(Of String), mWidths As New List(Of Single)
        Private mRows As New List(Of Object())
        Private mFont As Font, mBold As Font
        Private mRowH, mPerPage, mPage, mPageCount As Integer
        Private mArea As Rectangle

        Public Sub New(tableControl As GridTableControl)
            mTc = tableControl
        End Sub

        ' Takes the grid's columns and records and counts the pages, so PageCount is known on page 1.
        Protected Overrides Sub OnBeginPrint(e As PrintEventArgs)
            MyBase.OnBeginPrint(e)
            Dim g = mTc.GroupingControl, td = g.TableDescriptor
            Dim names As New List(Of String)
            mHeads.Clear() : mFormats.Clear() : mWidths.Clear() : mRows.Clear()
            For Each vc In td.VisibleColumns
                Dim cd = td.Columns(vc.Name)
                names.Add(vc.Name)
                mHeads.Add(If(String.IsNullOrEmpty(cd.HeaderText), vc.Name, cd.HeaderText))
                mFormats.Add(cd.Appearance.AnyRecordFieldCell.Format)
                mWidths.Add(If(cd.Width > 0, cd.Width, 100))
            Next
            For Each r In g.Table.FilteredRecords
                mRows.Add(names.Select(Function(n) r.GetValue(n)).ToArray)
            Next
            ' From the paper size: Mono's PageSettings.Bounds already leaves the margins out.
            Dim ps = DefaultPageSettings, m = ps.Margins, pw = ps.PaperSize.Width, ph = ps.PaperSize.Height
            If ps.Landscape Then pw = ph : ph = ps.PaperSize.Width
            mArea = New Rectangle(m.Left, m.Top, pw - m.Left - m.Right, ph - m.Top - m.Bottom)
            Dim total = Math.Max(1.0F, mWidths.Sum), s = If(ScaleColumnsToFitPage, mArea.Width / total, 1.0F)
            For i = 0 To mWidths.Count - 1
                mWidths(i) *= s
            Next
            Dim f = g.Font
            mFont = New Font(f.FontFamily, f.Size * Math.Min(1.0F, s), f.Style)
            mBold = New Font(mFont, FontStyle.Bold)
            mRowH = CInt(Math.Ceiling(mFont.GetHeight(100))) + 6
            mPerPage = Math.Max(1, (mArea.Height - HeaderHeight - FooterHeight) \ mRowH - 1)
            mPageCount = Math.Max(1, (mRows.Count + mPerPage - 1) \ mPerPage)
            mPage = 0
        End Sub

        Protected Overrides Sub OnPrintPage(e As PrintPageEventArgs)
            MyBase.OnPrintPage(e)
            mPage += 1
            Dim gr = e.Graphics, a = mArea
            RaiseEvent DrawGridPrintHeader(Me, New GridPrintHeaderFooterTemplateArgs With {.DrawRectangle = New Rectangle(a.Left, a.Top, a.Width, HeaderHeight), .Graphics = gr, .PageNumber = mPage, .PageCount = mPageCount})
            Dim first = (mPage - 1) * mPerPage, last = Math.Min(mRows.Count, first + mPerPage) - 1
            Dim y = a.Top + HeaderHeight
            ' Text goes at points and is shortened by hand: Mono's printer graphics drop text drawn into a
            ' layout rectangle or a clip region.
            Dim far As New StringFormat With {.Alignment = StringAlignment.Far}
            Using pen As New Pen(Color.Gray, 1), back As New SolidBrush(Color.Gainsboro)
                For i = first - 1 To last ' first - 1 stands for the column header row
                    Dim x As Single = a.Left
                    For j = 0 To mWidths.Count - 1
                        Dim w = Math.Min(mWidths(j), a.Right - x)
                        If w <= 0 Then Exit For
                        ' Every cell is drawn with one font (bold for the header row), black text
                        ' and a gray border, whereas Syncfusion's print document draws each cell
                        ' with the grid's own styles and renderers, so colors and per-cell fonts
                        ' set in the grid do not reach the page here.
                        Dim v = If(i < first, mHeads(j), mRows(i)(j)), f = If(i < first, mBold, mFont)
                        If i < first Then gr.FillRectangle(back, x, y, w, mRowH)
                        gr.DrawRectangle(pen, x, y, w, mRowH)
                        Dim t = CellText(v, mFormats(j))
                        If gr.MeasureString(t, f).Width > w - 6 Then
                            Do While t.Length > 0 AndAlso gr.MeasureString(t & "…", f).Width > w - 6
                                t = t.Remove(t.Length - 1)
                            Loop
                            t &= "…"
                        End If
                        ' Only numeric values are right-aligned and everything else is
                        ' left-aligned, whatever alignment the column's appearance sets, where
                        ' Syncfusion prints each cell with the alignment of its grid style.
                        If i >= first AndAlso IsNumeric(v) AndAlso Not TypeOf v Is String Then
                            gr.DrawString(t, f, Brushes.Black, x + w - 3, y + 3, far)
                        Else
                            gr.DrawString(t, f, Brushes.Black, x + 3, y + 3)
                        End If
                        x += mWidths(j)
                    Next
                    y += mRowH
                Next
            End Using
            If mTc.GroupingControl.TableModel.Properties.PrintFrame Then
                gr.DrawRectangle(Pens.Black, a.Left, a.Top + HeaderHeight, Math.Min(mWidths.Sum, a.Width), y - a.Top - HeaderHeight)
            End If
            RaiseEvent DrawGridPrintFooter(Me, New GridPrintHeaderFooterTemplateArgs With {.DrawRectangle = New Rectangle(a.Left, a.Bottom - FooterHeight, a.Width, FooterHeight), .Graphics = gr, .PageNumber = mPage, .PageCount = mPageCount})
            e.HasMorePages = mPage < mPageCount
        End Sub

        Private Shared Function CellText(v As Object, fmt As String) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If Not String.IsNullOrEmpty(fmt) AndAlso TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(fmt, Nothing)
            Return v.ToString
        End Function
    End Class

End Namespace
