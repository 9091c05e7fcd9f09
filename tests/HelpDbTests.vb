''' <summary>Points HelpDb at the SQL Server stand-in (started with fresh demo data before the tests run).</summary>
Public Class HelpDbFixture
    ''' <summary>
    ''' xUnit builds this fixture once before the class's tests run, and it writes HelpDb's shared
    ''' connection settings. Those settings are shared, so every later HelpDb call in the process
    ''' uses them until other code overwrites them.
    ''' </summary>
    Public Sub New()
        HelpDb.DbServer = "127.0.0.1,14330"
        HelpDb.DbDataBase = "EMPRESA"
        HelpDb.DbUserId = "erp"
        HelpDb.DbPassword = "Demo2026"
    End Sub
End Class

''' <summary>HelpDb's public calls through System.Data.SqlClient against the stand-in's demo data
''' (stubs/sqlserver/demo.sql), one test per purpose group.</summary>
Public Class HelpDbTests
    Implements IClassFixture(Of HelpDbFixture)

    ''' <summary>
    ''' The fixture is taken only so that xUnit creates it first. Nothing is stored because the
    ''' settings already live in HelpDb.
    ''' </summary>
    Public Sub New(ByVal oFixture As HelpDbFixture)
    End Sub

    ''' <summary>The values of one column, joined by "|" (DBNull as "NULL"), in row order.</summary>
    Private Shared Function Col(ByVal t As DataTable, ByVal sCol As String) As String
        ' The invariant culture keeps decimals with a dot, for example 84.5 rather than 84,5, on
        ' any regional setting. DBNull becomes the text NULL so that an empty cell can be checked
        ' inside one joined string.
        Return String.Join("|", t.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r(sCol)), "NULL", Convert.ToString(r(sCol), Globalization.CultureInfo.InvariantCulture))))
    End Function

    ''' <summary>
    ''' Each section inserts its own rows and deletes them at the end, so the demo data read by the
    ''' other tests stays the same. A failure midway can leave a row behind.
    ''' </summary>
    <Fact>
    Public Sub SalesConditionsAreInsertedReadUpdatedAndDeleted()
        ' Demo conditions in the grid: ordered by group and family, names joined by group and family together.
        Dim tGrid = HelpDb.CondComGeraisGenericToGridGet("", "GRUPO ASC, FAMILIA ASC")
        ' Each key is group then family joined by a slash. Comparing the list with its ordinal
        ' sort shows that the order clause reached the query.
        Dim sKeys = tGrid.Rows.Cast(Of DataRow)().Select(Function(r) r("GRUPO").ToString() & "/" & r("FAMILIA").ToString()).ToList()
        Assert.Equal(sKeys.OrderBy(Function(s) s, StringComparer.Ordinal).ToList(), sKeys)
        ' DataTable.Select takes a filter expression, and indexing (0) throws when no row matches,
        ' which fails the test.
        Dim oG2F1 = tGrid.Select("GRUPO='G2' AND FAMILIA='F1'")(0)
        Assert.Equal("Tintas", oG2F1("GRDESCR"))
        Assert.Equal("Tintas interiores", oG2F1("FMDESCR"))
        ' The ENTVIGOR column must be typed DateTime so that the equality check against a DateTime
        ' value below can hold.
        Assert.Equal(GetType(DateTime), tGrid.Columns("ENTVIGOR").DataType)

        ' General conditions: own row in a group no other test uses, found by the importer's date filter.
        Dim sWhere = "(ENTVIGOR = CONVERT(DATETIME, '2030-05-01 00:00:00', 102)) AND FAMILIA='F3' AND GRUPO='G3' "
        ' The four condition values are passed as text, not numbers.
        HelpDb.CondComGeraisInsert(New DateTime(2030, 5, 1), "G3", "F3", "1", "2", "3", "4")
        Dim t = HelpDb.CondComGeraisGenericGet(sWhere, "")
        Assert.Equal(1, t.Rows.Count)
        ' The generated ID is read back and becomes the key for the grid read, the update and the
        ' delete that follow.
        Dim iId = CInt(t.Rows(0)("ID"))
        Assert.Equal(New DateTime(2030, 5, 1), t.Rows(0)("ENTVIGOR"))
        ' The grid query aliases the conditions table as CC, so a filter on its columns needs the
        ' CC prefix.
        Dim oRow = HelpDb.CondComGeraisGenericToGridGet("CC.ID=" & iId, "").Rows(0)
        ' The grid join adds the group and family descriptions for G3 and F3 next to the four
        ' values inserted above.
        Assert.Equal("Madeiras|Pinho|1|2|3|4", String.Join("|", oRow("GRDESCR"), oRow("FMDESCR"), oRow("A"), oRow("B"), oRow("C"), oRow("D")))
        ' B gets Nothing and C gets an empty string. The check below reads both back as empty, and
        ' a DBNull also joins as empty. The D value 1+1 is stored as text, not evaluated.
        HelpDb.CondComGeraisUpdate(iId, "9", Nothing, "", "1+1")
        t = HelpDb.CondComGeraisGenericGet("ID=" & iId, "")
        ' The expected string is 9, empty, empty and 1+1, joined by bars.
        Assert.Equal("9||" & "|1+1", String.Join("|", t.Rows(0)("A"), t.Rows(0)("B"), t.Rows(0)("C"), t.Rows(0)("D")))
        HelpDb.CondComGeraisDelete(iId)
        ' The same date filter used to find the row now confirms that the delete removed it.
        Assert.Equal(0, HelpDb.CondComGeraisGenericGet(sWhere, "").Rows.Count)

        ' Client conditions: own row for client C004, which has none in the demo data.
        HelpDb.CondComClientesInsert("C004", "G3", "F3", "C", "7")
        t = HelpDb.CondComClienteGenericGet("CLIENTE='C004'", "")
        Assert.Equal(1, t.Rows.Count)
        iId = CInt(t.Rows(0)("ID"))
        oRow = HelpDb.CondComClienteGenericToGridGet("CC.ID=" & iId, "").Rows(0)
        ' The client grid adds the client name, group and family descriptions to the stored letter
        ' and percentage.
        Assert.Equal("Delta Lda|Madeiras|Pinho|C|7", String.Join("|", oRow("CLDESCR"), oRow("GRDESCR"), oRow("FMDESCR"), oRow("LETRA"), oRow("PERC")))
        Dim tCli = HelpDb.CondComClientesDistintosToGridGet("", "CC.CLIENTE")
        Assert.Equal("Delta Lda", tCli.Select("Cliente='C004'")(0)("Nome"))
        ' Every client appears once: the row count must equal the count of distinct codes.
        Assert.Equal(tCli.Rows.Count, Col(tCli, "Cliente").Split("|"c).Distinct().Count())
        HelpDb.CondComClientesUpdate(iId, "D", "8+2")
        t = HelpDb.CondComClienteGenericGet("ID=" & iId, "")
        ' The percentage 8+2 is kept as text, like the general condition's D value.
        Assert.Equal("D/8+2", t.Rows(0)("LETRA").ToString() & "/" & t.Rows(0)("PERC").ToString())
        HelpDb.CondComClientesDelete(iId)
        Assert.Equal(0, HelpDb.CondComClienteGenericGet("CLIENTE='C004'", "").Rows.Count)
        ' After the delete, C004 also leaves the distinct-client list, so that list only holds
        ' clients that have condition rows.
        Assert.Empty(HelpDb.CondComClientesDistintosToGridGet("CC.CLIENTE='C004'", "").Rows)
    End Sub

    <Fact>
    Public Sub LookupsAndDocumentsHonourWhereAndOrder()
        ' The string is built from the four HelpDb settings, with lower-case keys and a trailing
        ' semicolon. The match is exact, so changing the key order or case breaks it.
        Assert.Equal("data source=127.0.0.1,14330;initial catalog=EMPRESA;persist security info=True;user id=erp;password=Demo2026;", HelpDb.DbBuildConnectionString())
        Assert.Equal("x", HelpDb.NotNull(Of String)(Nothing, "x"))
        ' NotNull gives the fallback for DBNull as well as for Nothing. Otherwise it returns the
        ' value itself, as the next line checks.
        Assert.Equal(5, HelpDb.NotNull(Of Object)(DBNull.Value, 5))
        Assert.Equal("y", HelpDb.NotNull("y", "x"))
        ' Each property is listed as name, equals sign, value and a trailing space.
        Assert.Contains("Minor = 2 ", HelpDb.DataClassToString(GetType(Version), New Version(1, 2)))

        Assert.Equal("C001|C002|C003|C004", Col(HelpDb.ClientesGenericGet("", "CODIGO"), "CODIGO"))
        Assert.Equal("Beta SA", Col(HelpDb.ClientesGenericGet("CODIGO='C002'", ""), "NOME"))
        ' A filter that matches nothing gives an empty table, not an error.
        Assert.Empty(HelpDb.ClientesGenericGet("CODIGO='X'", "").Rows)
        Assert.Equal("G3|G2|G1", Col(HelpDb.GruposGenericGet("", "COD DESC"), "COD"))
        ' Where text is passed on as written, so a trailing space does no harm.
        Assert.Equal("Ferragens", Col(HelpDb.GruposGenericGet("COD='G1' ", ""), "DESCR"))
        Dim tList = HelpDb.GruposToListGet("", "COD")
        ' GruposToListGet returns COD and DESCR under the names Codigo and Nome, ordered here by
        ' code.
        Assert.Equal("G1|G2|G3", Col(tList, "Codigo"))
        Assert.Equal("Ferragens|Tintas|Madeiras", Col(tList, "Nome"))
        ' A family is keyed by code and group: F1 exists in G1 and G2 with other names, F3 only in G3.
        Assert.Equal("Tintas interiores", Col(HelpDb.FamiliasGenericGet("COD='F1' AND GRUPO ='G2' ", ""), "DESCR"))
        Assert.Empty(HelpDb.FamiliasGenericGet("COD='F3' AND GRUPO='G1' ", "").Rows)
        Assert.Equal(5, HelpDb.FamiliasGenericGet("", "").Rows.Count)
        ' The discount letters start with a one-space code before A to D.
        Assert.Equal(" |A|B|C|D", Col(HelpDb.LetrasDescontoGet(), "Código"))
        Assert.Equal("Guia de remessa", Col(HelpDb.TpDocGenericGet("CODIGO='GR'", ""), "DESCR"))
        Assert.Equal("VFT|VNC", Col(HelpDb.TpDocGenericGet("CODIGO LIKE 'V%'", "CODIGO"), "CODIGO"))

        Dim tDoc = HelpDb.DocGcCabGenericGet("TPDOC='FT'", "NNUMDOC DESC")
        ' NNUMDOC DESC puts 2 first, so row index 1 is document 1.
        Assert.Equal("2|1", Col(tDoc, "NNUMDOC"))
        Assert.Equal(New DateTime(2026, 1, 20), tDoc.Rows(1)("DATA"))
        Assert.Equal(30, HelpDb.DocGcCabGenericGet("", "").Rows.Count)
        ' No order clause is given here, so this check relies on the order the server returns.
        Assert.Equal("RE|RE|PG", Col(HelpDb.DocCcCabGenericGet("", ""), "TPDOC"))
        ' 84.5 is the 91 debit minus the 6.5 credit for C001.
        Assert.Equal("84.5", Col(HelpDb.DocCcCabGenericGet("TERCEIRO='C001'", ""), "VALOR"))
    End Sub

    <Fact>
    Public Sub ClientBalanceSumsOpenItemsPerPortfolioWithSign()
        ' C001: current account 91 debit - 6.5 credit; bills 100; the cheque item of 0 and the supplier's items are left out.
        Dim t = HelpDb.PendentesCliente("C001")
        Assert.Equal("Conta corrente|Letras", Col(t, "CARTEIRA"))
        ' Current account: 91 - 6.5 = 84.5. Bills: 100. Items of zero value and the supplier's
        ' items add nothing.
        Assert.Equal("84.5|100", Col(t, "TOTAL"))
        Assert.Equal("25", Col(HelpDb.PendentesCliente("C002"), "TOTAL"))
        Assert.Empty(HelpDb.PendentesCliente("C004").Rows)
        ' A Nothing client gives an empty table rather than an exception.
        Assert.Empty(HelpDb.PendentesCliente(Nothing).Rows)
    End Sub

    <Fact>
    Public Sub SettlementsListTheDocumentsAReceiptPaid()
        ' The receipt is identified by type, series, number and year.
        Dim t = HelpDb.LinhasLiquidacoes("RE", "A", 1, 2026)
        ' DOCKEY joins type, series, number and year of each settled document with dashes.
        Assert.Equal("FT-A-1-2026|NC-A-1-2026", Col(t, "DOCKEY"))
        Assert.Equal("Fatura|Nota de crédito", Col(t, "DESCR"))
        ' The credit note is paid with a negative value, so the receipt nets 91 - 6.5.
        Assert.Equal("91|-6.5", Col(t, "VLPAGO"))
        Assert.Equal("FT|1|A|2026", String.Join("|", t.Rows(0)("TPDOC"), t.Rows(0)("NNUMDOC"), t.Rows(0)("SERIE"), t.Rows(0)("ANO")))
        Assert.Equal("Fatura de fornecedor", Col(HelpDb.LinhasLiquidacoes("PG", "A", 1, 2026), "DESCR"))
        Assert.Empty(HelpDb.LinhasLiquidacoes("RE", "A", 1, 2025).Rows)
        ' A different year or series finds nothing, so all four parts must match.
        Assert.Empty(HelpDb.LinhasLiquidacoes("RE", "B", 1, 2026).Rows)
    End Sub

    <Fact>
    Public Sub TraceabilityGivesOriginsItselfAndDestinationsWithinAYear()
        ' Quote -> order -> delivery note GR 1 -> invoice -> credit note; DI 2 (2027) also comes from GR 1 but over a year later.
        Dim t = HelpDb.RastreabilidadeDocumento("GR", "A", 1, 2026)
        Assert.Equal("ORC|ECL|GR|FT|NC", Col(t, "TPDOC"))
        ' NIVEL counts steps from the document: negative for origins, 0 for itself, positive for
        ' destinations.
        Assert.Equal("-2|-1|0|1|2", Col(t, "NIVEL"))
        Assert.Equal("Origem|Origem|Proprio|Destino|Destino", Col(t, "REL"))
        Assert.Equal("Armazém", t.Rows(2)("MBORI"))
        Assert.Equal(New DateTime(2026, 2, 10), t.Rows(4)("DATA"))
        ' From DI 2: its origin GR 1, but not GR 1's own origins (dated over a year before).
        t = HelpDb.RastreabilidadeDocumento("DI", "A", 2, 2027)
        ' Starting from DI 2, GR 1 is kept as its origin. GR 1's own origins fall outside the year
        ' window and are dropped.
        Assert.Equal("GR-1-2026|DI-2-2027", String.Join("|", t.Rows.Cast(Of DataRow)().Select(Function(r) r("TPDOC") & "-" & r("NNUMDOC") & "-" & r("ANO"))))
        ' A document without links is only itself.
        Assert.Equal("Proprio", Col(HelpDb.RastreabilidadeDocumento("GT", "A", 1, 2026), "REL"))
    End Sub

    <Fact>
    Public Sub SalesLinesFilterByKindClientArticleAndTop()
        ' Invoices only (credit note and the delivery note are other kinds; a zero-quantity line is left out), newest first.
        Dim t = HelpDb.LinhasVendaCliente(0, "", "", "", "", "")
        ' Results are newest first; invoice 1 has three lines.
        Assert.Equal("FT-A-2|FT-A-1|FT-A-1|FT-A-1", Col(t, "KEYDOC"))
        Assert.Equal("12.5|2|7.2|11.67", Col(t, "PRUNITLIQ"))
        Assert.Equal("Alfa, Lda", t.Rows(1)("TERNOME"))
        ' A cap of 2 keeps only the first two of the four invoice lines.
        Assert.Equal(2, HelpDb.LinhasVendaCliente(2, "", "", "", "", "").Rows.Count)
        t = HelpDb.LinhasVendaCliente(5, "S1", "5001%", "C0%", "A%", "%inox%")
        Assert.Equal("A200", Col(t, "ARTCODIGO"))
        ' Series S2 with client C001 matches no line.
        Assert.Empty(HelpDb.LinhasVendaCliente(0, "S2", "", "C001", "", "").Rows)

        ' Orders for an article: the cancelled order 3 is left out; the name comes from the document.
        t = HelpDb.LinhasEncomendasClienteArtigo(0, "", "A100")
        Assert.Equal("ECL-A-2|ECL-A-1", Col(t, "KEYDOC"))
        Assert.Equal("Beta, SA|Alfa, Lda", Col(t, "CLINOME"))
        ' QTDRES follows the same newest-first order as KEYDOC.
        Assert.Equal("1|4", Col(t, "QTDRES"))
        Assert.Equal("ECL-A-1", Col(HelpDb.LinhasEncomendasClienteArtigo(1, "S1", "A100"), "KEYDOC"))

        t = HelpDb.LinhasVndGuiasRemessaCliente(0, "", "", "", "", "")
        Assert.Equal("GR-A-1|GR-A-1", Col(t, "KEYDOC"))
        ' Unlike the invoice list, delivery notes keep a zero-price line.
        Assert.Equal("2|0", Col(t, "PRUNITLIQ"))
        Assert.Equal("GT-A-1", Col(HelpDb.LinhasVndGuiasTransporteCliente(0, "", "", "", "", ""), "KEYDOC"))
        Assert.Equal("A100|A200", Col(HelpDb.LinhasVndEncomendasCliente(0, "", "", "C001", "", ""), "ARTCODIGO"))
        t = HelpDb.LinhasVndOrcamentosCliente(0, "", "", "C002", "", "")
        Assert.Equal("ORC-A-2", Col(t, "KEYDOC"))
        Assert.Equal("12", Col(t, "PRUNITLIQ"))
        t = HelpDb.LinhasVndDocInternosCliente(0, "", "", "", "", "")
        ' The internal documents come out newest year first.
        Assert.Equal("2027|2026", Col(t, "ANO"))
        Assert.Equal("2|0", Col(t, "PRUNITLIQ"))
    End Sub

    <Fact>
    Public Sub PurchaseLinesFilterByKindSupplierAndArticle()
        Dim t = HelpDb.LinhasEncomendasFornecedorArtigo(0, "", "A100")
        Assert.Equal("EF-A-1|Fornecedor Norte", Col(t, "KEYDOC") & "|" & Col(t, "FORNOME"))
        ' Series S2 with article B100 selects the second supplier order.
        Assert.Equal("EF-A-2", Col(HelpDb.LinhasEncomendasFornecedorArtigo(0, "S2", "B100"), "KEYDOC"))
        ' Purchases of an article: the supplier's credit note (other sign) is left out.
        t = HelpDb.LinhasCompraArtigo(0, "", "A100")
        Assert.Equal("VFT|FN 2026/15", Col(t, "TPDOC") & "|" & Col(t, "VNUMDOC"))
        Assert.Empty(HelpDb.LinhasCompraArtigo(0, "S2", "A100").Rows)

        t = HelpDb.CmpLinhasCompraFornecedor(0, "", "", "", "", "")
        ' The supplier credit note VNC appears here, though the per-article purchase list leaves
        ' it out.
        Assert.Equal("VNC-A-1|VFT-A-2|VFT-A-1|VFT-A-1", Col(t, "KEYDOC"))
        Assert.Equal("0.95|6|0.95|6", Col(t, "PRUNITLIQ"))
        Assert.Equal("VFT-A-2", Col(HelpDb.CmpLinhasCompraFornecedor(0, "", "", "F002", "", ""), "KEYDOC"))
        ' The third filter argument matches three of the four lines.
        Assert.Equal(3, HelpDb.CmpLinhasCompraFornecedor(0, "", "509000111", "", "", "").Rows.Count)
        Assert.Equal(1, HelpDb.CmpLinhasCompraFornecedor(1, "", "", "", "", "").Rows.Count)
        t = HelpDb.CmpLinhasGuiasEntrada(0, "", "", "", "A1%", "")
        Assert.Equal("GE-A-1|0.95", Col(t, "KEYDOC") & "|" & Col(t, "PRUNITLIQ"))
        t = HelpDb.CmpLinhasGuiasTransporte(0, "", "", "", "", "")
        Assert.Equal("GTF-A-1|0", Col(t, "KEYDOC") & "|" & Col(t, "PRUNITLIQ"))
        Assert.Equal("EF-A-2|EF-A-1", Col(HelpDb.CmpLinhasEncomendas(0, "", "", "", "", ""), "KEYDOC"))
        Assert.Equal("B100", Col(HelpDb.CmpLinhasEncomendas(0, "", "", "", "", "%tinta%"), "ARTCODIGO"))
        ' Supplier quotes: the one of another status (TPFSTC) is left out.
        Assert.Equal("OF-A-1", Col(HelpDb.CmpLinhasOrcamentos(0, "", "", "", "", ""), "KEYDOC"))
    End Sub

    <Fact>
    Public Sub StockGivesWarehousesComponentsAndMovementsByKind()
        Dim t = HelpDb.StkExistenciasNosArmazens("A100")
        Assert.Equal("1|2", Col(t, "ARMAZEM"))
        Assert.Equal("36|15", Col(t, "DISPONIVEL"))
        ' PRAZO differs from DISPONIVEL in warehouse 1 (44 against 36) but not in warehouse 2.
        Assert.Equal("44|15", Col(t, "PRAZO"))
        Assert.Empty(HelpDb.StkExistenciasNosArmazens("ZZZ").Rows)

        t = HelpDb.StkLinhasComponentes("K1")
        ' FACTOR holds component codes here, including X999, which has no name (NULL) and gives 0
        ' in MAXFAB.
        Assert.Equal("A100|A200|X999", Col(t, "FACTOR"))
        ' MAXFAB can be fractional, as 13.75 shows.
        Assert.Equal("13.75|7|0", Col(t, "MAXFAB"))
        Assert.Equal("Parafuso 4x40|Dobradiça inox|NULL", Col(t, "NOME"))

        Assert.Equal("OP-A-1-2026|PE-A-1-2026", Col(HelpDb.LinhasStkProducaoEntradas(0, "", "", ""), "KEYDOC"))
        Assert.Equal("PE-A-1-2026", Col(HelpDb.LinhasStkProducaoEntradas(0, "S1", "K%", ""), "KEYDOC"))
        Assert.Equal("20|10", Col(HelpDb.LinhasStkProducaoConsumos(0, "", "", ""), "QUANT"))
        Assert.Equal("1", Col(HelpDb.LinhasStkTransfArmazens(0, "", "", ""), "NUMLINHA"))
        Assert.Equal("GTS-A-1-2026", Col(HelpDb.LinhasStkGuiasTransporte(0, "", "", ""), "KEYDOC"))
        Assert.Equal("OE-A-1-2026", Col(HelpDb.LinhasStkOutrasEntradas(0, "", "", ""), "KEYDOC"))
        Assert.Equal("OS-A-1-2026", Col(HelpDb.LinhasStkOutrasSaidas(0, "", "", ""), "KEYDOC"))
        Assert.Equal("50|20|10", Col(HelpDb.LinhasStkInventInicial(0, "", "", ""), "QUANT"))
        ' A cap of 2 with series S1 and the pattern % keeps two of the three opening-stock lines.
        Assert.Equal(2, HelpDb.LinhasStkInventInicial(2, "S1", "%", "").Rows.Count)
        Assert.Equal("3", Col(HelpDb.LinhasStkInventInicial(0, "", "", "%tinta%"), "NUMLINHA"))
        ' True returns the production entry; False returns the two PC lines.
        Assert.Equal("PE-A-1-2026", Col(HelpDb.LinhasStocks(0, "", "", "", True), "KEYDOC"))
        Assert.Equal("PC-A-1-2026|PC-A-1-2026", Col(HelpDb.LinhasStocks(0, "", "", "", False), "KEYDOC"))
        ' No stock line uses series S2, so the list is empty.
        Assert.Empty(HelpDb.LinhasStocks(0, "S2", "", "", False).Rows)
    End Sub
End Class
