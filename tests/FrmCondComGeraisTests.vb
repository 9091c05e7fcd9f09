Imports Syncfusion.Windows.Forms.Grid.Grouping

''' <summary> "Condições de Venda Gerais" opened as the host opens it (Editar) on the stand-in's demo data.
''' Rows a test writes use group G3 and are removed again.
''' </summary>
Public Class FrmCondComGeraisTests
    Private ReadOnly mUi As New UiHarness

    ''' <summary>
    ''' If no ini path is given, the shared test config is used. This lets one test open the form on
    ''' a copy of that config with no editors listed.
    ''' </summary>
    Private Sub Abre(ByVal sUser As String, ByVal steps As Action(Of FrmCondComGerais), Optional ByVal sIni As String = Nothing)
        Dim sFich As String = If(sIni, SdkSolutionTests.FichConfig)
        mUi.Run(Of FrmCondComGerais)(Function() New FrmCondComGerais(sFich).Editar(sUser), steps)
    End Sub

    ''' <summary>
    ''' The rows are ordered by ENTVIGOR, so the date-by-date asserts read the conditions in
    ''' effective-date order.
    ''' </summary>
    Private Shared Function CondG3() As DataTable
        Return HelpDb.CondComGeraisGenericGet("GRUPO='G3'", "ENTVIGOR")
    End Function

    Private Shared Sub ApagaG3()
        For Each oRow As DataRow In CondG3().Rows
            HelpDb.CondComGeraisDelete(CInt(oRow("ID")))
        Next
    End Sub

    <Fact>
    Public Sub EditorGetsToolbarAndOthersAReadOnlyGrid()
        ' Upper-case "ADMIN" still gets the toolbar, so the user name is matched without regard to
        ' case.
        Abre("ADMIN", Sub(f)
                          Assert.True(UiHarness.Botao(f, "btCmdGravar").Visible)
                          Dim g = UiHarness.Grid(f)
                          Assert.True(UiHarness.Edita(g, UiHarness.Linha(g, "GRUPO=G1", "FAMILIA=F2"), "A", "13"))
                          Assert.Equal("13", g.Table.CurrentRecord.GetValue("A"))
                      End Sub)
        ' "adm" is only a prefix of a listed user and gets the read-only grid. A partial name does
        ' not grant edit rights.
        For Each sUser As String In {"rui", "adm"}
            Abre(sUser, Sub(f)
                            Assert.False(UiHarness.Botao(f, "btCmdGravar").Visible)
                            Assert.False(UiHarness.Botao(f, "btCmdImportar").Visible)
                            Dim g = UiHarness.Grid(f)
                            UiHarness.Edita(g, UiHarness.Linha(g, "GRUPO=G1", "FAMILIA=F2"), "A", "13")
                            ' The refused edit leaves the demo value 12 in place.
                            Assert.Equal("12", g.Table.CurrentRecord.GetValue("A"))
                        End Sub)
        Next
        Dim sVazia As String = IO.Path.Combine(IO.Path.GetTempPath(), "sem-utilizadores.ini")
        ' A copy of the config with an empty editor list is written to the temp folder.
        IO.File.WriteAllText(sVazia, IO.File.ReadAllText(SdkSolutionTests.FichConfig).Replace("Utilizadores=admin;ana", "Utilizadores="))
        ' With no editors listed, even admin gets no Gravar button.
        Abre("admin", Sub(f) Assert.False(UiHarness.Botao(f, "btCmdGravar").Visible), sVazia)
        ' The form still opens with a success result when no editors are listed.
        Assert.Equal(SdkResult.EnumResultType.success, mUi.Result.ResTipo)
    End Sub

    <Fact>
    Public Sub GridShowsStoredConditionsOrderedWithNames()
        Abre("admin", Sub(f)
                          Dim g = UiHarness.Grid(f)
                          ' Each record becomes one slash-joined string built from group, family,
                          ' their names and column A.
                          Dim sRecs = g.Table.Records.Cast(Of Syncfusion.Grouping.Record)().Select(Function(r) String.Join("/", {"GRUPO", "GRDESCR", "FAMILIA", "FMDESCR", "A"}.Select(Function(c) r.GetValue(c).ToString()))).ToList()
                          Assert.Equal({"G1/Ferragens/F1/Parafusos/10+5", "G1/Ferragens/F1/Parafusos/15", "G1/Ferragens/F2/Dobradiças/12", "G2/Tintas/F1/Tintas interiores/8"}, sRecs.OrderBy(Function(s) s, StringComparer.Ordinal))
                          ' The grid order must equal the order by GRUPO then FAMILIA, for example
                          ' G1F1, G1F1, G1F2, G2F1. The two G1/F1 rows share a key, so their order
                          ' relative to each other is not checked.
                          Assert.Equal(sRecs.Select(Function(s) s.Substring(0, 2) & s.Split("/"c)(2)).OrderBy(Function(s) s, StringComparer.Ordinal), sRecs.Select(Function(s) s.Substring(0, 2) & s.Split("/"c)(2)))
                          ' The column name is read late-bound through Object.
                          Dim sVisiveis = g.TableDescriptor.VisibleColumns.Cast(Of Object)().Select(Function(c) CStr(c.Name)).ToList()
                          Assert.DoesNotContain("ID", sVisiveis)
                          Assert.DoesNotContain("CHANGED", sVisiveis)
                          ' Display elements 0 and 1 are the column header and the filter bar, so
                          ' index 2 means the first record is current when the grid opens.
                          Assert.Equal(2, g.Table.DisplayElements.IndexOf(g.Table.CurrentRecord))
                      End Sub)
    End Sub

    <Fact>
    Public Sub DiscountChainsAreAcceptedAndTextRefused()
        Abre("admin", Sub(f)
                          Dim g = UiHarness.Grid(f)
                          Dim iRow = UiHarness.Linha(g, "GRUPO=G2", "FAMILIA=F1")
                          ' Each accepted input is also passed as the assert message, which names
                          ' the one that fails. The empty string and the doubled plus in "10++5"
                          ' both pass.
                          For Each sBom As String In {"10+5", "2.5", "10++5", ""}
                              Assert.True(UiHarness.Edita(g, iRow, "B", sBom), sBom)
                          Next
                          Assert.Equal("S", g.Table.CurrentRecord.GetValue("CHANGED"))
                          ' A chain with a non-numeric part is refused. The error names the
                          ' column, and A keeps its demo value 8.
                          Assert.False(UiHarness.Edita(g, iRow, "A", "10+x"))
                          Assert.Equal("Dados inválidos na coluna <A>.", CType(g.TableControl, DataGridView).CurrentCell.ErrorText)
                          Assert.Equal("8", g.Table.CurrentRecord.GetValue("A"))
                      End Sub)
    End Sub

    <Fact>
    Public Sub EnterWalksTheEditableCells()
        Abre("admin", Sub(f)
                          Dim g = UiHarness.Grid(f)
                          Dim oCell = g.TableControl.CurrentCell
                          Dim sPassos As New List(Of String)
                          ' Column 1 of the first record row is ENTVIGOR.
                          oCell.MoveTo(2, 1)
                          For i As Integer = 1 To 7
                              ' A WM_KEYDOWN message (&H100) for Enter is sent through
                              ' PreProcessMessage, as if the key were pressed.
                              g.TableControl.PreProcessMessage(Message.Create(g.TableControl.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero))
                              sPassos.Add(oCell.RowIndex & ":" & g.TableControl.GetTableViewStyleInfo(oCell.RowIndex, oCell.ColIndex).TableCellIdentity.Column.Name)
                          Next
                          ' Enter moves through GRUPO, FAMILIA and A to D, skipping the two name
                          ' columns. After D it wraps to ENTVIGOR on the next row.
                          Assert.Equal({"2:GRUPO", "2:FAMILIA", "2:A", "2:B", "2:C", "2:D", "3:ENTVIGOR"}, sPassos)
                      End Sub)
    End Sub

    <Fact>
    Public Sub NewRowIsValidatedAndGravarInsertsIt()
        Try
            Abre("admin", Sub(f)
                              Dim g = UiHarness.Grid(f)
                              ' The record count plus the two header rows gives the index of the
                              ' empty row for a new condition.
                              Dim iRow = g.Table.Records.Count + 2
                              Assert.True(UiHarness.Edita(g, iRow, "ENTVIGOR", "2027-03-01"))
                              Assert.False(UiHarness.Edita(g, iRow, "GRUPO", "ZZ"))
                              Assert.Equal("Grupo inválido ou não existe.", CType(g.TableControl, DataGridView).CurrentCell.ErrorText)
                              ' Lower-case "g3" is accepted and fills the group name. The saved
                              ' row is checked below as "G3".
                              Assert.True(UiHarness.Edita(g, iRow, "GRUPO", "g3"))
                              Assert.Equal("Madeiras", g.Table.CurrentRecord.GetValue("GRDESCR"))
                              ' F1 is refused because it is not a family of G3, even though it
                              ' exists under G1 and G2.
                              Assert.False(UiHarness.Edita(g, iRow, "FAMILIA", "F1"))
                              Assert.True(UiHarness.Edita(g, iRow, "FAMILIA", "F3"))
                              Assert.Equal("Pinho", g.Table.CurrentRecord.GetValue("FMDESCR"))
                              Assert.True(UiHarness.Edita(g, iRow, "A", "7"))
                              UiHarness.Botao(f, "btCmdGravar").PerformClick()
                              ' After saving, the grid holds the four demo records plus the
                              ' inserted one.
                              Assert.Equal(5, g.Table.Records.Count)
                          End Sub)
            Assert.Contains("Gravação terminou com êxito.", mUi.Messages)
            Dim oRow = CondG3().Rows(0)
            Assert.Equal({"G3", "F3", "7", "2027-03-01"}, {oRow("GRUPO"), oRow("FAMILIA"), oRow("A"), CDate(oRow("ENTVIGOR")).ToString("yyyy-MM-dd")})
        Finally
            ApagaG3()
        End Try
    End Sub

    <Fact>
    Public Sub RemoverTogglesTheMarkAndGravarDeletesUpdatesAndInsertsRedatedRows()
        ' The three G3/F3 conditions take effect on the first of January, February and March 2028.
        ' VB date literals are month-first.
        HelpDb.CondComGeraisInsert(#1/1/2028#, "G3", "F3", "1", "", "", "")
        HelpDb.CondComGeraisInsert(#2/1/2028#, "G3", "F3", "2", "", "", "")
        HelpDb.CondComGeraisInsert(#3/1/2028#, "G3", "F3", "3", "", "", "")
        Try
            Abre("admin", Sub(f)
                              ' A day-first culture writes dates with slashes.
                              Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-PT")
                              Dim g = UiHarness.Grid(f)
                              Dim iRow = UiHarness.Linha(g, "GRUPO=G3", "A=1")
                              g.TableControl.CurrentCell.MoveTo(iRow, 1)
                              ' Remover acts on the current cell's row. Marked rows are flagged D
                              ' and shown in red.
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              Assert.Equal("D", g.Table.CurrentRecord.GetValue("CHANGED"))
                              Assert.Equal(Color.Red, g.TableControl.GetTableViewStyleInfo(iRow, 1).Interior.BackColor)
                              ' A second click removes the mark and leaves the row flagged S.
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              Assert.Equal("S", g.Table.CurrentRecord.GetValue("CHANGED"))
                              ' A third click marks the row again, so the January row is deleted
                              ' on save.
                              UiHarness.Botao(f, "btCmdRemover").PerformClick()
                              Assert.True(UiHarness.Edita(g, UiHarness.Linha(g, "GRUPO=G3", "A=2"), "B", "3+1"))
                              Dim iNova = UiHarness.Linha(g, "GRUPO=G3", "A=3")
                              ' A new date on a stored row turns it into a new condition, flagged
                              ' N. The March 1 row stays stored and a March 15 copy is inserted.
                              Assert.True(UiHarness.Edita(g, iNova, "ENTVIGOR", "2028-03-15"))
                              Assert.Equal("N", g.Table.CurrentRecord.GetValue("CHANGED"))
                              Assert.Equal(Color.FromArgb(102, 110, 152), g.TableControl.GetTableViewStyleInfo(iNova, 1).Interior.BackColor)
                              ' The filter bar hides the marked rows; Gravar still writes them.
                              CType(g.Controls.Find("filter_GRUPO", True)(0), ComboBox).SelectedItem = "G1"
                              UiHarness.Botao(f, "btCmdGravar").PerformClick()
                              ' Every CHANGED flag is cleared after saving. Max of an empty
                              ' sequence gives Nothing, which NotNull maps to "".
                              Assert.Equal("", HelpDb.NotNull(g.Table.Records.Cast(Of Syncfusion.Grouping.Record)().Select(Function(r) r.GetValue("CHANGED").ToString()).Max(), ""))
                          End Sub)
            Dim t = CondG3()
            ' January was deleted and February updated with B 3+1. March 1 is unchanged and March
            ' 15 was inserted.
            Assert.Equal({"2028-02-01/2/3+1", "2028-03-01/3/", "2028-03-15/3/"}, t.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r("ENTVIGOR")).ToString("yyyy-MM-dd") & "/" & r("A").ToString() & "/" & r("B").ToString()))
        Finally
            ApagaG3()
        End Try
    End Sub

    <Fact>
    Public Sub ImportarInsertsNewAndUpdatesExistingConditions()
        ' An existing May 2 row lets the first import update a stored condition.
        HelpDb.CondComGeraisInsert(#5/2/2028#, "G3", "F3", "1", "", "", "")
        Dim sCab = {"DATA", "GRUPO", "FAMILIA", "A", "B", "C", "D"}
        ' The dates here are text cells. This import inserts May 1 with A 5 and updates May 2 to A
        ' 9 and B 1.
        Dim sFich = UiHarness.Xlsx("importa-gerais", sCab, New Object() {"2028-05-01", "G3", "F3", "5", "", "", ""}, New Object() {"2028-05-02", "G3", "F3", "9", "1", "", ""})
        ' These dates are real date cells. May 1 matches the row the first import added, and May 3
        ' is new.
        Dim sDatas = UiHarness.Xlsx("importa-gerais-datas", sCab, New Object() {#5/1/2028#, "G3", "F3", "4", "", "", ""}, New Object() {#5/3/2028#, "G3", "F3", "6", "", "", ""})
        Try
            mUi.Answers.Enqueue(sFich)
            mUi.Answers.Enqueue(sDatas)
            Abre("admin", Sub(f)
                              UiHarness.Botao(f, "btCmdImportar").PerformClick()
                              ' The grid is reloaded after the import, so the inserted row with A
                              ' 5 shows at once.
                              Assert.NotEqual(-1, UiHarness.Linha(UiHarness.Grid(f), "GRUPO=G3", "A=5"))
                              ' Date cells, read in a day-first culture.
                              Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-PT")
                              UiHarness.Botao(f, "btCmdImportar").PerformClick()
                          End Sub)
            Assert.Equal({"Importação terminou com êxito.", "Importação terminou com êxito."}, mUi.Messages)
            Dim t = CondG3()
            ' The May 1 row was updated from 5 to 4 by the second import and not duplicated, so
            ' rows are matched on date, group and family.
            Assert.Equal({"2028-05-01/4", "2028-05-02/9", "2028-05-03/6"}, t.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r("ENTVIGOR")).ToString("yyyy-MM-dd") & "/" & r("A").ToString()))
            Assert.Equal("1", t.Rows(1)("B"))
        Finally
            ApagaG3()
        End Try
    End Sub

    <Fact>
    Public Sub ChangedGroupAndFamilyOfAStoredRowAreSavedAsANewCondition()
        ' One stored G3/F3 condition dated April 1 2028.
        HelpDb.CondComGeraisInsert(#4/1/2028#, "G3", "F3", "4", "", "", "")
        Try
            Abre("admin", Sub(f)
                              Dim g = UiHarness.Grid(f)
                              Dim iRow = UiHarness.Linha(g, "GRUPO=G3")
                              Assert.True(UiHarness.Edita(g, iRow, "GRUPO", "G2"))
                              ' Changing GRUPO clears FAMILIA, since the old family may not belong
                              ' to the new group.
                              Assert.Equal("", g.Table.CurrentRecord.GetValue("FAMILIA"))
                              Assert.True(UiHarness.Edita(g, iRow, "FAMILIA", "F2"))
                              ' A stored row with a new group and family is flagged N, so it is
                              ' saved as a new condition.
                              Assert.Equal("N", g.Table.CurrentRecord.GetValue("CHANGED"))
                              UiHarness.Botao(f, "btCmdGravar").PerformClick()
                          End Sub)
            Dim t = HelpDb.CondComGeraisGenericGet("GRUPO='G2' AND FAMILIA='F2'", "")
            ' The saved G2/F2 row keeps the original date and the value of A.
            Assert.Equal({"2028-04-01/4"}, t.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r("ENTVIGOR")).ToString("yyyy-MM-dd") & "/" & r("A").ToString()))
        Finally
            ApagaG3()
            ' The G2/F2 row this test created is also removed, so the demo data is unchanged.
            For Each oRow As DataRow In HelpDb.CondComGeraisGenericGet("GRUPO='G2' AND FAMILIA='F2'", "").Rows
                HelpDb.CondComGeraisDelete(CInt(oRow("ID")))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ImportChecksStopTheImportBeforeAnyWrite()
        Dim sCab = {"DATA", "GRUPO", "FAMILIA", "A", "B", "C", "D"}
        Dim oBoa = New Object() {"2028-07-01", "G3", "F3", "5", "", "", ""}
        Dim oCasos As New Dictionary(Of String, String) From {
            {UiHarness.Xlsx("sem-coluna", {"DATA", "GRUPO", "FAMILIA", "A", "B", "C"}, oBoa.Take(6).ToArray()), "Não existe a coluna D no ficheiro a importar."},
            {UiHarness.Xlsx("data-ma", sCab, oBoa, New Object() {"2028-13-45", "G3", "F3", "", "", "", ""}), "Data Inválida <2028-13-45>."},
            {UiHarness.Xlsx("grupo-ma", sCab, oBoa, New Object() {"2028-07-01", "ZZ", "F3", "", "", "", ""}), "Não existe o Grupo ZZ."},
            {UiHarness.Xlsx("familia-ma", sCab, oBoa, New Object() {"2028-07-01", "G3", "F1", "", "", "", ""}), "Não existe a Familia F1 do Grupo G3."},
            {UiHarness.Xlsx("desconto-ma", sCab, oBoa, New Object() {"2028-07-01", "G3", "F3", "", "", "10+x", ""}), "Coluna <C> com valor inválido <10+x>."}}
        mUi.Importa(Of FrmCondComGerais)(Function() New FrmCondComGerais(SdkSolutionTests.FichConfig).Editar("admin"), oCasos.Keys)
        Assert.Equal(oCasos.Values, mUi.Messages)
        Assert.Equal(0, CondG3().Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportarWritesTheGridRowsToAnXlsFile()
        Dim sFich As String = IO.Path.Combine(IO.Path.GetTempPath(), "exporta-gerais-" & Guid.NewGuid().ToString("N") & ".xls")
        mUi.Answers.Enqueue(sFich)
        ' "No" answers the question about opening the exported file.
        mUi.Answers.Enqueue("No")
        Abre("admin", Sub(f) UiHarness.Botao(f, "btCmdExportar").PerformClick())
        Assert.Equal({"Pretende consultar o ficheiro xls?"}, mUi.Messages)
        Dim oWs = UiHarness.FolhaXls(sFich)
        ' The header has the grid's visible columns in order, with ENTVIGOR titled "Data" and no
        ' ID or CHANGED column.
        Assert.Equal({"Data", "Grupo", "Grupo Nome", "Familia", "Familia Nome", "A", "B", "C", "D"}, oWs.GetRow(0).Cells.Select(Function(c) c.StringCellValue))
        ' LastRowNum is zero-based, so 4 means the header plus the four demo rows.
        Assert.Equal(4, oWs.LastRowNum)
        ' Cell 4 of each data row is the family name column.
        Assert.Contains("Dobradiças", Enumerable.Range(1, 4).Select(Function(i) oWs.GetRow(i).GetCell(4).StringCellValue))
    End Sub

    <Fact>
    Public Sub ImprimirShowsThePrintPreviewWithTitleAndPageNumbers()
        Dim sTitulo As String = Nothing, oPaginas As New List(Of String)
        Abre("admin", Sub(f)
                          UiHarness.Botao(f, "btCmdImprimir").PerformClick()
                          ' Impressao returns the print document and sets sTitulo to the preview
                          ' title.
                          Dim oDoc = UiHarness.Impressao(sTitulo)
                          ' Each footer drawn records its page number and page count.
                          AddHandler oDoc.DrawGridPrintFooter, Sub(s, e) oPaginas.Add(e.PageNumber & "/" & e.PageCount)
                          ' A PreviewPrintController renders the pages without sending them to a
                          ' printer.
                          oDoc.PrintController = New System.Drawing.Printing.PreviewPrintController()
                          oDoc.Print()
                      End Sub)
        Assert.Equal("Condições venda gerais", sTitulo)
        ' The four demo rows fit on one page.
        Assert.Equal({"1/1"}, oPaginas)
    End Sub

    <Fact>
    Public Sub PendingChangesAskYesNoCancelFirst()
        Dim sPendente As String = "Existem alterações pendentes de gravação." & vbCrLf & "Pretende gravar?"
        Try
            mUi.Answers.Enqueue("Cancel")
            mUi.Answers.Enqueue("No")
            mUi.Answers.Enqueue("Yes")
            Abre("admin", Sub(f)
                              Dim g = UiHarness.Grid(f)
                              ' This edit leaves one pending change, so each of the three commands
                              ' below asks first.
                              Assert.True(UiHarness.Edita(g, UiHarness.Linha(g, "GRUPO=G1", "FAMILIA=F2"), "D", "1"))
                              ' Cancel on the first prompt stops Exportar.
                              UiHarness.Botao(f, "btCmdExportar").PerformClick()
                              Assert.Empty(Application.OpenForms.OfType(Of PrintPreviewDialog)())
                              UiHarness.Botao(f, "btCmdImprimir").PerformClick()
                              ' No lets Imprimir open its preview without saving, so the row is
                              ' still flagged S.
                              Assert.Single(Application.OpenForms.OfType(Of PrintPreviewDialog)())
                              Assert.Equal("S", g.Table.Records.Cast(Of Syncfusion.Grouping.Record)().Single(Function(r) r.GetValue("FAMILIA").ToString() = "F2").GetValue("CHANGED"))
                              ' Yes makes Importar save the change first.
                              UiHarness.Botao(f, "btCmdImportar").PerformClick()
                          End Sub)
            Assert.Equal({sPendente, sPendente, sPendente, "Gravação terminou com êxito."}, mUi.Messages)
            Assert.Equal("1", HelpDb.CondComGeraisGenericGet("GRUPO='G1' AND FAMILIA='F2'", "").Rows(0)("D"))
        Finally
            Dim oRow = HelpDb.CondComGeraisGenericGet("GRUPO='G1' AND FAMILIA='F2'", "").Rows(0)
            ' A is put back to the demo value 12 and B to D are cleared, so other tests find the
            ' G1/F2 row as the demo data has it.
            HelpDb.CondComGeraisUpdate(CInt(oRow("ID")), "12", "", "", "")
        End Try
    End Sub
End Class
