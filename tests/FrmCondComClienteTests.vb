''' <summary> "Condições de Venda de Cliente" opened as the host opens it (Editar) on the stand-in's demo data.
''' Rows a test writes are of client C003 and are removed again.
''' </summary>
Public Class FrmCondComClienteTests
    Private ReadOnly mUi As New UiHarness

    Private Sub Abre(ByVal sUser As String, ByVal steps As Action(Of FrmCondComCliente))
        mUi.Run(Of FrmCondComCliente)(Function() New FrmCondComCliente(SdkSolutionTests.FichConfig).Editar(sUser), steps)
    End Sub

    ''' <summary>
    ''' Rows come back ordered by GRUPO then FAMILIA, so the arrays from Valores follow group order.
    ''' In the import test, for example, G1 comes before G3 even though the G3 row was inserted
    ''' first.
    ''' </summary>
    Private Shared Function CondC003() As DataTable
        Return HelpDb.CondComClienteGenericGet("CLIENTE='C003'", "GRUPO, FAMILIA")
    End Function

    ''' <summary>
    ''' Deletes every C003 row by its ID. The tests call it from Finally so that the demo data is
    ''' back to the three rows that the grid and export tests count.
    ''' </summary>
    Private Shared Sub ApagaC003()
        For Each oRow As DataRow In CondC003().Rows
            HelpDb.CondComClientesDelete(CInt(oRow("ID")))
        Next
    End Sub

    ''' <summary>
    ''' Returns one column as strings in row order. ToString turns DBNull into an empty string, so a
    ''' NULL and a stored empty value both read as "".
    ''' </summary>
    Private Shared Function Valores(ByVal t As DataTable, ByVal sCol As String) As String()
        Return t.Rows.Cast(Of DataRow)().Select(Function(r) r(sCol).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub EditorMayEditOnlyLetterAndPercentOthersNothing()
        ' An editor keeps the Remover button. Of the columns tried, only PERC takes an edit.
        Abre("Ana", Sub(f)
                        Assert.True(UiHarness.Botao(f, "btCmdRemover").Visible)
                        Dim g = UiHarness.Grid(f)
                        Dim iRow = UiHarness.Linha(g, "CLIENTE=C002")
                        ' The edits to CLIENTE and GRUPO are not asserted as refused. The
                        ' read-back below only shows that the record keeps C002 and G1.
                        UiHarness.Edita(g, iRow, "CLIENTE", "C001")
                        UiHarness.Edita(g, iRow, "GRUPO", "G2")
                        Assert.True(UiHarness.Edita(g, iRow, "PERC", "6"))
                        Assert.Equal({"C002", "G1", "6"}, {"CLIENTE", "GRUPO", "PERC"}.Select(Function(c) g.Table.CurrentRecord.GetValue(c).ToString()))
                    End Sub)
        ' A user without edit rights gets no Remover button, and the PERC edit is dropped. The
        ' record keeps the demo value 5.
        Abre("rui", Sub(f)
                        Assert.False(UiHarness.Botao(f, "btCmdRemover").Visible)
                        Dim g = UiHarness.Grid(f)
                        UiHarness.Edita(g, UiHarness.Linha(g, "CLIENTE=C002"), "PERC", "6")
                        Assert.Equal("5", g.Table.CurrentRecord.GetValue("PERC"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub GridShowsClientConditionsWithNames()
        Abre("rui", Sub(f)
                        ' Each record becomes one slash-joined string. C002 has no LETRA, which
                        ' gives the empty segment in "Dobradiças//5".
                        Dim sRecs = UiHarness.Grid(f).Table.Records.Cast(Of Syncfusion.Grouping.Record)().Select(Function(r) String.Join("/", {"CLIENTE", "CLDESCR", "GRUPO", "GRDESCR", "FAMILIA", "FMDESCR", "LETRA", "PERC"}.Select(Function(c) r.GetValue(c).ToString())))
                        ' The strings are sorted ordinally here, so this test checks only what the
                        ' grid contains, not its order.
                        Assert.Equal({"C001/Alfa Lda/G1/Ferragens/F1/Parafusos/A/2", "C001/Alfa Lda/G2/Tintas/F1/Tintas interiores/B/3+1", "C002/Beta SA/G1/Ferragens/F2/Dobradiças//5"}, sRecs.OrderBy(Function(s) s, StringComparer.Ordinal))
                    End Sub)
    End Sub

    <Fact>
    Public Sub LetterComesFromTheListAndPercentChainsAreChecked()
        Abre("admin", Sub(f)
                          Dim g = UiHarness.Grid(f)
                          Dim iRow = UiHarness.Linha(g, "CLIENTE=C002")
                          ' "C" is one of the letters the import check lists as [A,B,C,D], so the
                          ' grid accepts it.
                          Assert.True(UiHarness.Edita(g, iRow, "LETRA", "C"))
                          Assert.Equal("C", g.Table.CurrentRecord.GetValue("LETRA"))
                          ' The stored row is now flagged S, which marks it as changed for Gravar.
                          Assert.Equal("S", g.Table.CurrentRecord.GetValue("CHANGED"))
                          Assert.True(UiHarness.Edita(g, iRow, "PERC", "12.5"))
                          Assert.True(UiHarness.Edita(g, iRow, "PERC", "10+5"))
                          ' A chain with a non-numeric part is refused. The error text is read
                          ' from the current cell of the DataGridView behind TableControl.
                          Assert.False(UiHarness.Edita(g, iRow, "PERC", "10+x"))
                          Assert.Equal("Dados inválidos na coluna <Desconto>.", CType(g.TableControl, DataGridView).CurrentCell.ErrorText)
                          Assert.Equal("S", g.Table.CurrentRecord.GetValue("CHANGED"))
                          ' After the refused edit, the cell keeps the last accepted value, and
                          ' the row stays flagged S.
                          Assert.Equal("10+5", g.Table.CurrentRecord.GetValue("PERC"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub RemoverMarksSeveralRowsAndGravarUpdatesAndDeletes()
        ' These three rows exist before the form opens, so the grid loads them as stored rows.
        HelpDb.CondComClientesInsert("C003", "G2", "F2", "A", "1")
        HelpDb.CondComClientesInsert("C003", "G3", "F3", "B", "2")
        HelpDb.CondComClientesInsert("C003", "G1", "F1", "C", "3")
        Try
            Abre("admin", Sub(f)
                              Dim g = UiHarness.Grid(f)
                              Dim oDgv = CType(g.TableControl, DataGridView)
                              ' The G1 row is edited, so it should be updated on save and not
                              ' deleted.
                              Assert.True(UiHarness.Edita(g, UiHarness.Linha(g, "CLIENTE=C003", "GRUPO=G1"), "PERC", "4"))
                              ' The grid's rows 0 and 1 (column header, filter bar) are not rows of the DataGridView.
                              oDgv.ClearSelection()
                              ' Both rows are selected together, so one Remover click has to mark
                              ' every selected row.
                              oDgv.Rows(UiHarness.Linha(g, "CLIENTE=C003", "GRUPO=G2") - 2).Selected = True
                              oDgv.Rows(UiHarness.Linha(g, "CLIENTE=C003", "GRUPO=G3") - 2).Selected = True
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              Assert.Equal(2, g.Table.Records.Cast(Of Syncfusion.Grouping.Record)().Count(Function(r) r.GetValue("CHANGED").ToString() = "D"))
                              ' A second click on the same selection removes the mark. The rows go
                              ' back to S, not to unflagged.
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              Assert.Equal(2, g.Table.Records.Cast(Of Syncfusion.Grouping.Record)().Count(Function(r) r.GetValue("CHANGED").ToString() = "S" AndAlso r.GetValue("CLIENTE").ToString() = "C003" AndAlso r.GetValue("GRUPO").ToString() <> "G1"))
                              ' The third click marks both rows again before saving.
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              ' The filter bar hides the marked rows; Gravar still writes them.
                              CType(g.Controls.Find("filter_CLIENTE", True)(0), ComboBox).SelectedItem = "C001"
                              UiHarness.Botao(f, "btCmdGravar").PerformClick()
                          End Sub)
            ' Success is the only message, so Gravar asked nothing before writing.
            Assert.Equal({"Gravação terminou com êxito."}, mUi.Messages)
            ' G2 and G3 were deleted and the G1 row remains.
            Assert.Equal({"G1"}, Valores(CondC003(), "GRUPO"))
            ' The G1 row was updated to the edited PERC value of 4.
            Assert.Equal({"4"}, Valores(CondC003(), "PERC"))
        Finally
            ApagaC003()
        End Try
    End Sub

    <Fact>
    Public Sub ImportarUpdatesExistingAndInsertsNewConditions()
        ' An existing G3/F3 row gives the import something to update.
        HelpDb.CondComClientesInsert("C003", "G3", "F3", "A", "1")
        ' The first data row matches the stored key and changes LETRA to D and PERC to 7+1. The
        ' second is a new key with an empty DESC.
        Dim sFich = UiHarness.Xlsx("importa-cliente", {"CLIENTE", "GRUPO", "FAMILIA", "DESC", "PERC"},
                                   New Object() {"C003", "G3", "F3", "D", "7+1"}, New Object() {"C003", "G1", "F2", Nothing, "3"})
        Try
            ' The harness gives this path as the answer when the form asks for the file to import.
            mUi.Answers.Enqueue(sFich)
            Abre("admin", Sub(f) UiHarness.Botao(f, "btCmdImportar").PerformClick())
            Assert.Equal({"Importação terminou com êxito."}, mUi.Messages)
            Dim t = CondC003()
            Assert.Equal({"G1", "G3"}, Valores(t, "GRUPO"))
            ' The new G1 row has an empty LETRA, taken from the Nothing DESC cell.
            Assert.Equal({"", "D"}, Valores(t, "LETRA"))
            Assert.Equal({"3", "7+1"}, Valores(t, "PERC"))
        Finally
            ApagaC003()
        End Try
    End Sub

    <Fact>
    Public Sub ImportChecksStopTheImportBeforeAnyWrite()
        ' Each failing file puts a valid row before the bad one, so the final row count shows that
        ' no row was written before the check failed.
        Dim sCab = {"CLIENTE", "GRUPO", "FAMILIA", "DESC", "PERC"}
        Dim oBoa = New Object() {"C003", "G3", "F3", "A", "1"}
        ' Each key is a generated workbook and each value is the single message it must produce.
        ' The Familia case uses F3, which belongs to G3 and not to G2.
        Dim oCasos As New Dictionary(Of String, String) From {
            {UiHarness.Xlsx("cli-sem-coluna", {"CLIENTE", "GRUPO", "FAMILIA", "PERC"}, New Object() {"C003", "G3", "F3", "1"}), "Não existe a coluna DESC no ficheiro a importar."},
            {UiHarness.Xlsx("cli-cliente-ma", sCab, oBoa, New Object() {"C999", "G3", "F3", "A", "1"}), "Não existe o Cliente C999."},
            {UiHarness.Xlsx("cli-grupo-ma", sCab, oBoa, New Object() {"C003", "ZZ", "F3", "A", "1"}), "Não existe o Grupo ZZ."},
            {UiHarness.Xlsx("cli-familia-ma", sCab, oBoa, New Object() {"C003", "G2", "F3", "A", "1"}), "Não existe a Familia F3 do Grupo G2."},
            {UiHarness.Xlsx("cli-desc-ma", sCab, oBoa, New Object() {"C003", "G3", "F3", "E", "1"}), "Coluna DESC com valor inválido <E>. Deverá estar contido em [A,B,C,D] ou vazio."},
            {UiHarness.Xlsx("cli-perc-ma", sCab, oBoa, New Object() {"C003", "G3", "F3", "B", "1+y"}), "Coluna PERC com valor inválido <1+y>."}}
        mUi.Importa(Of FrmCondComCliente)(Function() New FrmCondComCliente(SdkSolutionTests.FichConfig).Editar("admin"), oCasos.Keys)
        ' The messages must match the expected texts in the order the files were imported.
        Assert.Equal(oCasos.Values, mUi.Messages)
        Assert.Equal(0, CondC003().Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportarAndImprimirTakeTheClientGrid()
        ' A fresh GUID in the name keeps each run's export file distinct in the temp folder.
        Dim sFich As String = IO.Path.Combine(IO.Path.GetTempPath(), "exporta-cliente-" & Guid.NewGuid().ToString("N") & ".xls")
        Dim sTitulo As String = Nothing
        ' This answers the save-file prompt that Exportar raises.
        mUi.Answers.Enqueue(sFich)
        Abre("admin", Sub(f)
                          UiHarness.Botao(f, "btCmdExportar").PerformClick()
                          UiHarness.Botao(f, "btCmdImprimir").PerformClick()
                          ' The print title assert below relies on Impressao setting sTitulo.
                          UiHarness.Impressao(sTitulo)
                      End Sub)
        Assert.Equal("Condições comerciais de cliente(s)", sTitulo)
        Dim oWs = UiHarness.FolhaXls(sFich)
        ' Cell 1 of the header row is the client name column, which is the second column.
        Assert.Equal("Cli. Nome", oWs.GetRow(0).GetCell(1).StringCellValue)
        ' LastRowNum is zero-based, so 3 means the header plus the three demo rows.
        Assert.Equal(3, oWs.LastRowNum)
    End Sub

    <Fact>
    Public Sub PendingChangesAskYesNoCancelFirst()
        HelpDb.CondComClientesInsert("C003", "G3", "F3", "A", "1")
        Try
            ' The harness uses the answers in queue order: Cancel for the first pending-changes
            ' prompt, No for the second and Yes for the third.
            mUi.Answers.Enqueue("Cancel")
            mUi.Answers.Enqueue("No")
            mUi.Answers.Enqueue("Yes")
            Abre("admin", Sub(f)
                              Dim g = UiHarness.Grid(f)
                              Assert.True(UiHarness.Edita(g, UiHarness.Linha(g, "CLIENTE=C003"), "PERC", "9"))
                              UiHarness.Botao(f, "btCmdImprimir").PerformClick()
                              ' Cancel stops Imprimir before any preview opens.
                              Assert.Empty(Application.OpenForms.OfType(Of PrintPreviewDialog)())
                              UiHarness.Botao(f, "btCmdImprimir").PerformClick()
                              ' No opens the preview without saving, so the database still holds
                              ' PERC 1.
                              Assert.Single(Application.OpenForms.OfType(Of PrintPreviewDialog)())
                              Assert.Equal("1", Valores(CondC003(), "PERC")(0))
                              ' With Yes, the change is saved before Exportar goes on.
                              UiHarness.Botao(f, "btCmdExportar").PerformClick()
                          End Sub)
            ' The log holds four messages: three pending-changes prompts and then the save
            ' confirmation.
            Assert.Equal(4, mUi.Messages.Count)
            Assert.Equal("Gravação terminou com êxito.", mUi.Messages(3))
            Assert.Equal("9", Valores(CondC003(), "PERC")(0))
        Finally
            ApagaC003()
        End Try
    End Sub
End Class
