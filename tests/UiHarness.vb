Imports System.Reflection
Imports System.Threading
Imports Syncfusion.Windows.Forms.Grid.Grouping

''' <summary> Opens a dialog as the host does (Editar, modal) on an STA thread, runs the test's steps on it, and
''' answers message boxes and file dialogs from a queue of answers ("Yes", "No", "Cancel", "OK" or a file path).
''' </summary>
Public Class UiHarness
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Messages As New List(Of String)
    Public Result As SdkResult

    ''' <summary> Applies the shipped settings as the host does, so that a test may call HelpDb before the dialog opens.
    ''' </summary>
    Public Sub New()
        Call New SdkSolution().AppDefineParameters(New SdkInAplicacao With {.Empresa = SdkSolutionTests.FichConfig})
    End Sub

    ''' <summary> Runs editar (which shows the form modally), then steps on the open form, then closes it.
    ''' </summary>
    Public Sub Run(Of T As Form)(ByVal editar As Func(Of SdkResult), ByVal steps As Action(Of T))
        Dim oErro As Exception = Nothing
        Dim oThread As New Thread(
            Sub()
                ' A Tick handler does not tick again while it runs, so dialogs get a timer of their own.
                Dim oRespostas As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler oRespostas.Tick, Sub() AnswerDialogs()
                Dim oTimer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler oTimer.Tick,
                    Sub()
                        Dim oForm As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                        If oForm Is Nothing OrElse Not oForm.Visible Then Return
                        oTimer.Stop()
                        Try
                            steps(oForm)
                        Catch ex As Exception
                            oErro = ex
                        End Try
                        oForm.Close()
                    End Sub
                oRespostas.Start()
                oTimer.Start()
                Try
                    Result = editar()
                Catch ex As Exception
                    oErro = ex
                End Try
                oTimer.Stop()
                oRespostas.Stop()
                For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    oForm.Close()
                Next
            End Sub)
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        If Not oThread.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The dialog did not close.")
        If oErro IsNot Nothing Then Throw New Exception(oErro.Message, oErro)
    End Sub

    Private Shared Function Todos(ByVal oPai As Control) As IEnumerable(Of Control)
        Return oPai.Controls.Cast(Of Control)().SelectMany(Function(c) Todos(c).Concat({c}))
    End Function

    ''' <summary> Answers an open message box (recording its text) or file dialog.
    ''' </summary>
    Private Sub AnswerDialogs()
        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not oForm.Visible Then Continue For
            Dim oBotoes = Todos(oForm).OfType(Of Button)().ToList()
            Dim bPath As Boolean = Answers.Count > 0 AndAlso Answers.Peek().Contains(IO.Path.DirectorySeparatorChar)
            If oForm.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(oForm.GetType().GetProperty("UIAMessage", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm)))
                Dim sAnswer As String = If(Answers.Count > 0 AndAlso Not bPath, Answers.Dequeue(), "")
                Dim oButton = If(oBotoes.FirstOrDefault(Function(b) b.Text.Replace("&", "") = sAnswer), oBotoes.FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No"))
                If oButton Is Nothing Then oButton = oBotoes.First()
                oButton.PerformClick()
                Return
            End If
            Dim oNome As ComboBox = Todos(oForm).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If oNome IsNot Nothing AndAlso oForm.GetType().Namespace = "System.Windows.Forms" Then
                If bPath Then
                    oNome.Text = Answers.Dequeue()
                    oBotoes.First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
                Else
                    oBotoes.First(Function(b) b.Text.Replace("&", "") = "Cancel").PerformClick()
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary> Runs the dialog and clicks Importar once for each file, answering the file dialog with it.
    ''' </summary>
    Public Sub Importa(Of T As Form)(ByVal editar As Func(Of SdkResult), ByVal sFicheiros As ICollection(Of String))
        For Each sFich As String In sFicheiros
            Answers.Enqueue(sFich)
        Next
        Run(Of T)(editar, Sub(f)
                              For i As Integer = 1 To sFicheiros.Count
                                  Botao(f, "btCmdImportar").PerformClick()
                              Next
                          End Sub)
    End Sub

    ''' <summary> The open print preview's document and the title HelpGrid prints in its header.
    ''' </summary>
    Public Shared Function Impressao(ByRef sTitulo As String) As Syncfusion.Windows.Forms.Grid.GridPrintDocumentAdv
        Dim oDoc = CType(Application.OpenForms.OfType(Of PrintPreviewDialog)().Single().Document, Syncfusion.Windows.Forms.Grid.GridPrintDocumentAdv)
        Dim oHeader = CType(oDoc.GetType().GetField("DrawGridPrintHeaderEvent", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oDoc), [Delegate])
        sTitulo = CType(oHeader.Target, HelpGrid).mPrinterTitulo
        Return oDoc
    End Function

    ''' <summary> The first sheet of an exported .xls file.
    ''' </summary>
    Public Shared Function FolhaXls(ByVal sFich As String) As NPOI.SS.UserModel.ISheet
        Using oFs As New IO.FileStream(sFich, IO.FileMode.Open)
            Return New NPOI.HSSF.UserModel.HSSFWorkbook(oFs).GetSheetAt(0)
        End Using
    End Function

    Public Shared Function Grid(ByVal oForm As Form) As GridGroupingControl
        Return CType(oForm.Controls.Find("gridGroupingControl1", True)(0), GridGroupingControl)
    End Function

    Public Shared Function Botao(ByVal oForm As Form, ByVal sNome As String) As Button
        Return CType(oForm.Controls.Find(sNome, True)(0), Button)
    End Function

    ''' <summary> Types sTexto into the cell of column sCol on grid row iRow and commits it; False when refused.
    ''' </summary>
    Public Shared Function Edita(ByVal oGrid As GridGroupingControl, ByVal iRow As Integer, ByVal sCol As String, ByVal sTexto As String) As Boolean
        Dim oNomes = oGrid.TableDescriptor.VisibleColumns.Cast(Of Object)().Select(Function(c) CStr(c.Name)).ToList()
        oGrid.TableControl.CurrentCell.MoveTo(iRow, oNomes.IndexOf(sCol) + 1)
        oGrid.TableControl.CurrentCell.Renderer.ControlText = sTexto
        Return oGrid.TableControl.CurrentCell.EndEdit()
    End Function

    ''' <summary> Grid row of the first shown record whose columns hold the given values ("COL=value"); -1 if none.
    ''' </summary>
    Public Shared Function Linha(ByVal oGrid As GridGroupingControl, ParamArray sFiltro As String()) As Integer
        For Each oRec As Syncfusion.Grouping.Record In oGrid.Table.FilteredRecords
            If sFiltro.All(Function(f) oRec.GetValue(f.Split("="c)(0)).ToString() = f.Split("="c)(1)) Then Return oGrid.Table.DisplayElements.IndexOf(oRec)
        Next
        Return -1
    End Function

    ''' <summary> Writes an .xlsx in the temp folder with a header row and text, number or date cells.
    ''' </summary>
    Public Shared Function Xlsx(ByVal sNome As String, ByVal sCabecalho As String(), ParamArray oLinhas As Object()()) As String
        Dim sPath As String = IO.Path.Combine(IO.Path.GetTempPath(), sNome & ".xlsx")
        Dim oWb As New NPOI.XSSF.UserModel.XSSFWorkbook()
        Dim oWs = oWb.CreateSheet("Folha1")
        Dim oEstiloData = oWb.CreateCellStyle()
        oEstiloData.DataFormat = 14
        For i As Integer = 0 To oLinhas.Length
            Dim oValores As Object() = If(i = 0, sCabecalho, oLinhas(i - 1))
            Dim oRow = oWs.CreateRow(i)
            For j As Integer = 0 To oValores.Length - 1
                If TypeOf oValores(j) Is Double Then
                    oRow.CreateCell(j).SetCellValue(CDbl(oValores(j)))
                ElseIf TypeOf oValores(j) Is Date Then
                    oRow.CreateCell(j).SetCellValue(CDate(oValores(j)))
                    oRow.GetCell(j).CellStyle = oEstiloData
                ElseIf oValores(j) IsNot Nothing Then
                    oRow.CreateCell(j).SetCellValue(CStr(oValores(j)))
                End If
            Next
        Next
        Using oFs As New IO.FileStream(sPath, IO.FileMode.Create)
            oWb.Write(oFs)
        End Using
        Return sPath
    End Function
End Class
