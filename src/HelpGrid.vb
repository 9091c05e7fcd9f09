Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.GroupingGridExcelConverter
Imports Syncfusion.GridExcelConverter
Imports Syncfusion.GridHelperClasses
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Class HelpGrid
    ''' <summary>
    ''' Built once, when the instance is created, from the current year; the footer handler prints
    ''' it on every page.
    ''' </summary>
    Private mCopyright As String = String.Format(ChrW(169) & " Copyright 2005 - {0}   LorveNo, Lda", Year(Now()))

    ''' <summary>
    ''' Informação a ser impressa no topo (Cabeçalho) de cada um das folhas do papel
    ''' </summary>
    Public mPrinterTitulo As String = String.Empty
    ''' <summary>
    ''' Localização do ficheiro com logotipo a usar no cabeçalho da impressão
    ''' </summary>
    Public mPrinterLogoFile As String = String.Empty


    ''' <summary>
    ''' A cancelled dialog exits without doing anything. The converter is disposed in the Finally
    ''' block even when the export throws, and the outer Catch then reports the error.
    ''' </summary>
    Public Sub FuncExportExcel(ByVal grd As GridGroupingControl)
        Try

            Dim saveFileDlg As New SaveFileDialog
            saveFileDlg.Filter = "Files(*.XLS)|*.XLS"
            saveFileDlg.AddExtension = True
            saveFileDlg.DefaultExt = ".XLS"
            If saveFileDlg.ShowDialog() = DialogResult.OK And saveFileDlg.CheckPathExists = True Then
                Cursor.Current = Cursors.WaitCursor
                Dim exp As GroupingGridExcelConverterControl
                exp = New GroupingGridExcelConverterControl
                exp.ExportBorders = True		                'Exporting  Border
                ' Only borders are exported, not cell styles; preview rows and plus/minus glyphs
                ' are left out so the sheet holds just the grid's data.
                exp.ExportStyle = False     		            'Exporting  Style
                exp.ExportPreviewRows = False
                exp.ExportGroupPlusMinus = False
                exp.ExportRecordPlusMinus = False

                Try
                    exp.GroupingGridToExcel(grd, saveFileDlg.FileName, ConverterOptions.Default)		    'Exporting GridGroupingControl to MS Excel
                Finally
                    exp.Dispose()
                End Try
                Cursor.Current = Cursors.Default
                If (MessageBox.Show("Pretende consultar o ficheiro xls?", "Exportação para Excel", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                    Dim p As New Process
                    ' Only the file name is given, so opening it relies on the system's
                    ' association for .XLS files.
                    p.StartInfo.FileName = saveFileDlg.FileName
                    p.Start()
                    p.Dispose()
                End If
            End If

        Catch ex As Exception
            ' The exception may be thrown while the wait cursor is showing, so the cursor is
            ' restored here as well.
            Cursor.Current = Cursors.Default

            ' The outer and inner exception messages are joined, with the inner one appended
            ' directly after the outer.
            Dim strMsg As String = "Surgiram problemas na exportação para Excel." & vbCrLf
            strMsg &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                strMsg &= ex.InnerException.Message
            End If
            MsgBox(strMsg, MsgBoxStyle.Exclamation, "Exportação para Excel")
        End Try
    End Sub

    Public Sub FuncImprimir(ByVal grd As GridGroupingControl)
        Try
            ' This setting is changed on the grid's own table model, so it stays in effect after
            ' printing.
            grd.TableModel.Properties.PrintFrame = False

            Dim pd As GridPrintDocumentAdv
            pd = New GridPrintDocumentAdv(grd.TableControl)
            ' Margins are given in hundredths of an inch, so each side gets a quarter inch.
            pd.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(25, 25, 25, 25)
            pd.HeaderHeight = 70
            pd.FooterHeight = 50
            pd.ScaleColumnsToFitPage = True

            ' These handlers are called for the header and footer band of every printed page.
            AddHandler pd.DrawGridPrintHeader, AddressOf pd_DrawGridPrintHeader
            AddHandler pd.DrawGridPrintFooter, AddressOf pd_DrawGridPrintFooter

            Dim PrintPreviewDialog As PrintPreviewDialog
            PrintPreviewDialog = New PrintPreviewDialog()
            PrintPreviewDialog.Document = pd
            ' Show is modeless and returns at once, so errors raised later while pages are drawn
            ' are not caught by this Try.
            PrintPreviewDialog.Show()
        Catch ex As Exception
            Dim strMsg As String = "Surgiram problemas impressão" & vbCrLf
            strMsg &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                strMsg &= ex.InnerException.Message
            End If
            MsgBox(strMsg, MsgBoxStyle.Exclamation, "Impressão")

        End Try
    End Sub

    Private Sub pd_DrawGridPrintHeader(ByVal sender As Object, ByVal e As GridPrintHeaderFooterTemplateArgs)
        'Draw Header.
        Dim box As Rectangle = e.DrawRectangle

        ' The logo is drawn only when a path is set; the bitmap is loaded again for each page and
        ' disposed right after drawing.
        If mPrinterLogoFile.Length > 0 Then
            'Draw Logo Image.
            Dim sizf As New SizeF(box.Width / 3, box.Height * (0.8F))
            Dim ptf As New PointF(((e.DrawRectangle.Width - sizf.Width) - 20), (box.Y + 5))
            Dim bmp As New Bitmap(mPrinterLogoFile)
            e.Graphics.DrawImage(bmp, New RectangleF(ptf, sizf))
            bmp.Dispose()
        End If

        Dim clr As Color = System.Drawing.Color.FromArgb(44, 71, 120)
        Dim brush As SolidBrush = New SolidBrush(clr)
        Dim font As Font = New Font("Helvetica", 20, FontStyle.Bold)
        Dim strFormat As StringFormat = New StringFormat

        'TITULO
        strFormat.Alignment = StringAlignment.Near
        strFormat.LineAlignment = StringAlignment.Near
        ' The title starts 20 units in from the band's top-left corner; text that runs past the
        ' rectangle is wrapped or clipped by it.
        e.Graphics.DrawString(Me.mPrinterTitulo, font, brush, New RectangleF(box.Location.X + 20, box.Location.Y + 20, e.DrawRectangle.Width, e.DrawRectangle.Height), strFormat)

        'Draw any extra line to form a border 
        Dim pen As New System.Drawing.Pen(System.Drawing.Color.DarkBlue, 0.8F)
        'top lines
        e.Graphics.DrawLine(pen, New System.Drawing.Point(box.Left, box.Top + 2), _
    New System.Drawing.Point(box.Right, box.Top + 2))
        ' Each pair of lines sits 3 units apart, giving a double rule at the top and at the bottom
        ' of the header.
        e.Graphics.DrawLine(pen, New System.Drawing.Point(box.Left, box.Top + 5), _
                New System.Drawing.Point(box.Right, box.Top + 5))
        'bottom lines
        e.Graphics.DrawLine(pen, New System.Drawing.Point(box.Left, box.Bottom - 8), _
                New System.Drawing.Point(box.Right, box.Bottom - 8))
        e.Graphics.DrawLine(pen, New System.Drawing.Point(box.Left, box.Bottom - 5), _
                New System.Drawing.Point(box.Right, box.Bottom - 5))

        ' The drawing objects are created on every call, so they are released here to avoid
        ' leaking GDI handles across pages.
        font.Dispose()
        strFormat.Dispose()
        pen.Dispose()
        brush.Dispose()
    End Sub
    Public Sub pd_DrawGridPrintFooter(ByVal sender As Object, ByVal e As GridPrintHeaderFooterTemplateArgs)
        Dim box As Rectangle = e.DrawRectangle
        'Draw Copyright String.
        Dim strFormat As StringFormat = New StringFormat

        strFormat.LineAlignment = StringAlignment.Center
        strFormat.Alignment = StringAlignment.Center

        Dim font As Font = New Font("Helvetica", 8)
        Dim brush As SolidBrush = New SolidBrush(Color.Black)

        e.Graphics.DrawString(Me.mCopyright, font, brush, GridUtil.CenterPoint(box), strFormat)

        'Draw Page Number.
        strFormat.LineAlignment = StringAlignment.Far
        strFormat.Alignment = StringAlignment.Far

        ' With Far alignment the point is the text's bottom-right corner, so "Pág. 2 de 5" ends
        ' 100 units left of the band's right edge and 20 units above its bottom.
        e.Graphics.DrawString(String.Format("Pág. {0} de {1}", e.PageNumber, e.PageCount), font, brush, New Point(box.Right - 100, box.Bottom - 20), strFormat)

        strFormat.Dispose()
        font.Dispose()
        brush.Dispose()

    End Sub
End Class
