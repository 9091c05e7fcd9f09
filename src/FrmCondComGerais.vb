' Shows and edits general sale conditions in a Syncfusion grouping grid: one row per start date,
' group and family, with discount columns A to D. Editar reads the connection settings and the
' list of users allowed to edit from the ini file, points HelpDb at the database, hides the
' editing buttons for other users, then builds the grid and shows the form modally. A hidden
' CHANGED column tracks each row's state: "" untouched, "S" changed, "N" to be inserted as a new
' row, "D" marked for deletion. The validation handlers and OperRemover set these marks, and
' OperGravar turns every marked record into an insert, update or delete. Export, print and import
' first offer to save pending marks; import validates a whole xlsx sheet before writing to the
' database, and the grid is then rebuilt from the database.
Imports Syncfusion.GridHelperClasses
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping

Partial Public Class FrmCondComGerais
    ''' <summary>
    ''' Caption for every message box the form shows.
    ''' </summary>
    Const cTituloForm As String = "Condições de Venda Gerais"
    Const cCliTodosKey As String = "## TODOS ##"
    Const cCliTodosNom As String = "Todos os clientes"

    ''' <summary>
    ''' Header names that an imported sheet must contain. OperImportar checks each one by name
    ''' before reading any row; the date column is DATA in the sheet but ENTVIGOR in the grid.
    ''' </summary>
    Dim mCamposCondGerais() As String = {"DATA", "GRUPO", "FAMILIA", "A", "B", "C", "D"}
    Dim mDescontos() As String = {"", "A", "B", "C", "D"}

    ''' <summary>
    ''' Ini file path given to the constructor; it is read only when Editar runs.
    ''' </summary>
    Dim mFichConfig As String
    ''' <summary>
    ''' Grid data source, reloaded on every GridDiagBuild with the CHANGED column added.
    ''' ExistemAlteracoesPendentes reads it back through the grid's DataSource.
    ''' </summary>
    Dim mDtConGerais As DataTable
    Dim mDtLetrasDesc As DataTable
    Dim mDtClientes As DataTable
    Dim mDtGrupos As DataTable
    Dim mLoading As Boolean
    ''' <summary>
    ''' A single filter instance, wired to the grid again on each rebuild.
    ''' </summary>
    Dim mfilter As New GridDynamicFilter
    ''' <summary>
    ''' Set only in Editar, and True only when the user is in the ini list. It drives button
    ''' visibility, column read-only state, cell activation, the add-new row and the navigation
    ''' bar's add button.
    ''' </summary>
    Dim mPermiteEdicao As Boolean = False
    '
    Sub New(ByVal FichConfiguracao As String)
        MyBase.New()
        Me.InitializeComponent()
        ' The path is only stored here, so Editar must run before the form has a connection or a
        ' grid.
        mFichConfig = FichConfiguracao
    End Sub
    '
    Public Function Editar(ByVal sUtilizador As String) As SdkResult
        ' Returns success unless something throws before or during ShowDialog. In that case the
        ' message is also shown to the user.
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "")

        Try
            Dim oEncripta As New isiKernel2022S.Encriptacao
            Dim oIni As New isiKernel2022S.IniFile(mFichConfig)
            Dim sSvr As String = oIni.Read("Servidor", "Ligação")
            Dim sEmp As String = oIni.Read("Empresa", "Ligação")
            Dim sUsr As String = oIni.Read("Username", "Ligação")
            Dim sPwd As String = oIni.Read("PassWord", "Ligação")
            Dim sUtilizadores As String

            ' Semicolon-separated list of the user names that may edit.
            sUtilizadores = oIni.Read("Utilizadores", "Descontos")

            ' HelpDb is configured from the ini values, and the stored password is decrypted
            ' before it is handed over.
            HelpDb.DbServer = sSvr
            HelpDb.DbDataBase = sEmp
            HelpDb.DbUserId = sUsr
            HelpDb.DbPassword = oEncripta.Desencripta(sPwd)

            ' Wrapping both strings in ";" makes InStr match only a whole entry. For example, the
            ' list "ANA;RUI" becomes ";ANA;RUI;", user "rui" becomes ";RUI;" and is found, but
            ' "RU" becomes ";RU;" and is not. ToUpper makes the match case-insensitive.
            If sUtilizadores.Length > 0 Then
                sUtilizadores = ";" & sUtilizadores.ToUpper & ";"
                sUtilizador = ";" & sUtilizador.ToUpper & ";"
                If InStr(sUtilizadores, sUtilizador) > 0 Then
                    mPermiteEdicao = True
                End If
            Else
                ' With no list in the ini file, nobody can edit.
                mPermiteEdicao = False
            End If

            ' Read-only users lose every button that changes or extracts data, and Panel2 is
            ' hidden. The grid itself is made read-only later, in GridDiagBuild, which reads the
            ' same flag.
            If mPermiteEdicao = False Then
                btCmdExportar.Visible = False
                btCmdGravar.Visible = False
                btCmdImportar.Visible = False
                btCmdImprimir.Visible = False
                btCmdRemover.Visible = False
                Panel2.Visible = False
            End If

            '
            ' Construção da grelha
            '
            GridDiagBuild()
            '
            ShowDialog()
        Catch ex As Exception
            ' GridDiagBuild catches and shows its own errors, so only failures in reading the
            ' settings, configuring HelpDb or showing the form land here.
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Condições de Venda Gerais:: Editar" & vbCrLf
            oRes.ResMensagem &= ex.Message & vbCrLf
            If Not IsNothing(ex.InnerException) Then
                oRes.ResMensagem &= ex.InnerException.Message
            End If
            MsgBox(oRes.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
        End Try

        Return oRes
    End Function
    '
    Private Sub btCmdGravar_Click(sender As Object, e As EventArgs) Handles btCmdGravar.Click
        ' Saves the marked rows, reports the result and then reloads the grid from the database.
        ' The reload also runs after a failed save, so the grid then shows the database state and
        ' its CHANGED marks are gone.
        Try
            Dim oRes As SdkResult

            Cursor.Current = Cursors.WaitCursor

            ' OperGravar catches its own exceptions and returns them as an error result.
            oRes = OperGravar(gridGroupingControl1)
            If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                MsgBox(oRes.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
            Else
                MsgBox(oRes.ResMensagem, MsgBoxStyle.Information, cTituloForm)

            End If

            ' The cursor is reset before the rebuild as well as in Finally, so it is restored on
            ' every path.
            Cursor.Current = Cursors.Default
            ' Reconstroi a grelha na posição actual
            '
            GridDiagBuild()

        Catch ex As Exception

        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Only toggles the delete mark on the selected records. Nothing is removed from the database
    ''' until the user saves, and the grid is not rebuilt, so the red conditional format stays
    ''' visible.
    ''' </summary>
    Private Sub btCmdRemover_Click(sender As Object, e As EventArgs) Handles btCmdRemover.Click
        Dim oRes As SdkResult

        ' OperRemover reports only failures, so a successful toggle shows no message.
        oRes = OperRemover(gridGroupingControl1)
        If oRes.ResTipo <> SdkResult.EnumResultType.success Then
            MsgBox(oRes.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Yes saves first and exports the reloaded grid, No exports the grid as it stands with its
    ''' pending marks, and Cancel aborts. A Yes/No/Cancel box returns nothing else, so Case Else
    ''' does not occur.
    ''' </summary>
    Private Sub btCmdExportar_Click(sender As Object, e As EventArgs) Handles btCmdExportar.Click
        Dim oExp As New HelpGrid
        Dim bOKGrid As Boolean = False
        Dim iMr As MsgBoxResult = MsgBoxResult.No

        If ExistemAlteracoesPendentes() Then
            ' With no pending changes iMr stays No and the export goes ahead without asking.
            iMr = MsgBox("Existem alterações pendentes de gravação." & vbCrLf & _
                         "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
        End If
        Select Case iMr
            Case MsgBoxResult.Yes
                ' PerformClick runs the save handler, including its grid rebuild, before execution
                ' continues here.
                btCmdGravar.PerformClick()
                bOKGrid = True
            Case MsgBoxResult.No
                bOKGrid = True
            Case MsgBoxResult.Cancel
                bOKGrid = False
            Case Else
        End Select

        If bOKGrid Then
            oExp.FuncExportExcel(gridGroupingControl1)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same save-first prompt as export, then prints the grid under a fixed title
    ''' through HelpGrid.
    ''' </summary>
    Private Sub btCmdImprimir_Click(sender As Object, e As EventArgs) Handles btCmdImprimir.Click
        Dim oPrn As New HelpGrid
        Dim bOKGrid As Boolean = False
        Dim iMr As MsgBoxResult = MsgBoxResult.No

        If ExistemAlteracoesPendentes() Then
            iMr = MsgBox("Existem alterações pendentes de gravação." & vbCrLf & _
                         "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
        End If
        Select Case iMr
            Case MsgBoxResult.Yes
                btCmdGravar.PerformClick()
                bOKGrid = True
            Case MsgBoxResult.No
                bOKGrid = True
            Case MsgBoxResult.Cancel
                bOKGrid = False
            Case Else
        End Select

        If bOKGrid Then
            oPrn.mPrinterTitulo = "Condições venda gerais"
            oPrn.mPrinterLogoFile = ""
            oPrn.FuncImprimir(gridGroupingControl1)
        End If

    End Sub
    '
    Private Sub btCmdImportar_Click(sender As Object, e As EventArgs) Handles btCmdImportar.Click
        Try
            Dim oRes As SdkResult
            Dim bOKGrid As Boolean = False
            Dim iMr As MsgBoxResult = MsgBoxResult.No

            If ExistemAlteracoesPendentes() Then
                iMr = MsgBox("Existem alterações pendentes de gravação." & vbCrLf & _
                             "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
            End If
            Select Case iMr
                Case MsgBoxResult.Yes
                    btCmdGravar.PerformClick()
                    bOKGrid = True
                Case MsgBoxResult.No
                    bOKGrid = True
                Case MsgBoxResult.Cancel
                    bOKGrid = False
                Case Else
            End Select

            If bOKGrid Then
                Dim oDial = New OpenFileDialog

                oDial.DefaultExt = ".XLS"
                oDial.Filter = "Files(*.XLSX)|*.XLSX"
                oDial.Title = "Selecione ficheiro a importar"
                oDial.AddExtension = True
                ' This later assignment is the default extension in effect, and the filter lists
                ' only .XLSX files.
                oDial.DefaultExt = ".XLSX"

                If oDial.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Cursor.Current = Cursors.WaitCursor
                    oRes = OperImportar(oDial.FileName)
                    Cursor.Current = Cursors.Default

                    If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                        MsgBox(oRes.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
                    Else
                        MsgBox(oRes.ResMensagem, MsgBoxStyle.Information, cTituloForm)
                        ' Reconstroi a grelha na posição actual
                        '
                        GridDiagBuild()

                    End If
                End If
            End If


        Catch ex As Exception

        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    '
    ' Construção da grelha
    '
    Private Sub GridDiagBuild()
        ' Reloads the data sorted by group then family, and reapplies every column, filter, format
        ' and permission setting. It runs when the form opens, after a save and after a successful
        ' import.
        Try
            '
            mDtConGerais = HelpDb.CondComGeraisGenericToGridGet("", "GRUPO ASC, FAMILIA ASC")
            ' CHANGED is added on the client side only. Its default value "" starts every loaded
            ' row, and every row added through the grid, as untouched.
            Dim dcCH As DataColumn = New DataColumn("CHANGED", GetType(String))
            '
            dcCH.DefaultValue = ""
            mDtConGerais.Columns.Add(dcCH)
            mDtLetrasDesc = HelpDb.LetrasDescontoGet
            ' Group codes offered by the GRUPO combo box, with "Codigo" used as both the displayed
            ' text and the stored value.
            mDtGrupos = HelpDb.GruposToListGet("", "COD")
            '
            ' Estabelecimento do datasource
            '
            gridGroupingControl1.DataSource = Nothing
            gridGroupingControl1.DataSource = mDtConGerais
            gridGroupingControl1.BrowseOnly = False

            gridGroupingControl1.Appearance.AnyCell.WrapText = False

            ' ID and CHANGED are hidden from view but stay in the table, because saving and the
            ' conditional formats read them.
            gridGroupingControl1.TableDescriptor.VisibleColumns.Remove("ID")
            gridGroupingControl1.TableDescriptor.VisibleColumns.Remove("CHANGED")


            gridGroupingControl1.TableDescriptor.Columns("ENTVIGOR").HeaderText = "Data"
            gridGroupingControl1.TableDescriptor.Columns("ENTVIGOR").Width = 90
            gridGroupingControl1.TableDescriptor.Columns("ENTVIGOR").Appearance.AnyRecordFieldCell.Format = "yyyy/MM/dd"
            gridGroupingControl1.TableDescriptor.Columns("ENTVIGOR").Appearance.AnyRecordFieldCell.ShowButtons = Syncfusion.Windows.Forms.Grid.GridShowButtons.Hide

            gridGroupingControl1.TableDescriptor.Columns("GRUPO").HeaderText = "Grupo"
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Width = 80
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.HorizontalAlignment = Syncfusion.Windows.Forms.Grid.GridHorizontalAlignment.Left
            ' An exclusive combo box limits GRUPO to codes in mDtGrupos. The validating handler
            ' still checks the code against the database.
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.CellType = "ComboBox"
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.DataSource = mDtGrupos
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.DisplayMember = "Codigo"
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.ValueMember = "Codigo"
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.ShowButtons = Syncfusion.Windows.Forms.Grid.GridShowButtons.ShowCurrentRow
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Appearance.AnyRecordFieldCell.DropDownStyle = Syncfusion.Windows.Forms.Grid.GridDropDownStyle.Exclusive

            gridGroupingControl1.TableDescriptor.Columns("GRDESCR").HeaderText = "Grupo Nome"
            gridGroupingControl1.TableDescriptor.Columns("GRDESCR").Width = 250

            gridGroupingControl1.TableDescriptor.Columns("FAMILIA").HeaderText = "Familia"
            gridGroupingControl1.TableDescriptor.Columns("FAMILIA").Width = 80
            gridGroupingControl1.TableDescriptor.Columns("FMDESCR").HeaderText = "Familia Nome"
            gridGroupingControl1.TableDescriptor.Columns("FMDESCR").Width = 250


            gridGroupingControl1.TableDescriptor.Columns("A").HeaderText = "A"
            gridGroupingControl1.TableDescriptor.Columns("A").Width = 70

            gridGroupingControl1.TableDescriptor.Columns("B").HeaderText = "B"
            gridGroupingControl1.TableDescriptor.Columns("B").Width = 70

            gridGroupingControl1.TableDescriptor.Columns("C").HeaderText = "C"
            gridGroupingControl1.TableDescriptor.Columns("C").Width = 70

            gridGroupingControl1.TableDescriptor.Columns("D").HeaderText = "D"
            gridGroupingControl1.TableDescriptor.Columns("D").Width = 70

            gridGroupingControl1.TableOptions.ListBoxSelectionMode = SelectionMode.One
            gridGroupingControl1.Table.DefaultCaptionRowHeight = 25

            gridGroupingControl1.TopLevelGroupOptions.ShowCaption = False

            gridGroupingControl1.GridVisualStyles = Syncfusion.Windows.Forms.GridVisualStyles.Office2016DarkGray

            gridGroupingControl1.GridOfficeScrollBars = Syncfusion.Windows.Forms.OfficeScrollBars.Metro
            gridGroupingControl1.WantTabKey = False

            gridGroupingControl1.ShowNavigationBar = True
            gridGroupingControl1.RecordNavigationBar.DisplayArrowButtons = CType(2, Syncfusion.Windows.Forms.DisplayArrowButtons)
            gridGroupingControl1.RecordNavigationBar.Label = "Linha"
            ' The navigation bar's add button is offered only to users who may edit.
            gridGroupingControl1.RecordNavigationBar.AllowAddNew = mPermiteEdicao

            ' Removing the handler before adding it keeps one subscription however many times the
            ' grid is rebuilt.
            RemoveHandler gridGroupingControl1.TableModel.QueryColWidth, AddressOf TableModel_QueryColWidth
            AddHandler gridGroupingControl1.TableModel.QueryColWidth, AddressOf TableModel_QueryColWidth

            ' Sets read-only per column from the edit permission. The QueryCellStyleInfo handler
            ' also sets ReadOnly per cell every time a cell's style is queried.
            For Each oGridColDesc As GridColumnDescriptor In gridGroupingControl1.TableDescriptor.Columns
                If mPermiteEdicao Then
                    oGridColDesc.ReadOnly = False
                Else
                    oGridColDesc.ReadOnly = True
                End If

            Next

            If mPermiteEdicao Then
                gridGroupingControl1.ActivateCurrentCellBehavior = CType(10, Syncfusion.Windows.Forms.Grid.GridCellActivateAction)
            Else
                gridGroupingControl1.ActivateCurrentCellBehavior = CType(0, Syncfusion.Windows.Forms.Grid.GridCellActivateAction)
            End If

            '
            ' Filtros
            gridGroupingControl1.TopLevelGroupOptions.ShowFilterBar = True

            ' The filter bar is enabled on every column, with custom filter expressions turned
            ' off.
            For Each gcDe As GridColumnDescriptor In gridGroupingControl1.TableDescriptor.Columns
                gcDe.AllowFilter = True
                gcDe.FilterRowOptions.AllowCustomFilter = False
            Next
            gridGroupingControl1.TableModel.EnableLegacyStyle = False
            mfilter.WireGrid(gridGroupingControl1)

            ' Rows marked "D" for deletion are drawn in red with white text.
            Dim oCondFormat1 As New GridConditionalFormatDescriptor
            oCondFormat1.Appearance.AnyRecordFieldCell.Interior = New Syncfusion.Drawing.BrushInfo(Color.Red)
            oCondFormat1.Appearance.AnyRecordFieldCell.TextColor = Color.White
            ' LIKE 'D*' matches any value starting with D. The marks are single letters, so this
            ' matches exactly "D".
            oCondFormat1.Expression = "[CHANGED]  LIKE 'D*'"
            oCondFormat1.Name = "ConditionalFormat 1"

            ' Rows marked "N" for insertion get a fixed blue-grey colour. Rows marked "S" keep the
            ' normal look.
            Dim oCondFormat2 As New GridConditionalFormatDescriptor
            oCondFormat2.Appearance.AnyRecordFieldCell.Interior = New Syncfusion.Drawing.BrushInfo(Color.FromArgb(102, 110, 152))
            oCondFormat2.Appearance.AnyRecordFieldCell.TextColor = Color.White
            oCondFormat2.Expression = "[CHANGED]  LIKE 'N*'"
            oCondFormat2.Name = "ConditionalFormat 2"


            gridGroupingControl1.TableDescriptor.ConditionalFormats.Add(oCondFormat1)
            gridGroupingControl1.TableDescriptor.ConditionalFormats.Add(oCondFormat2)

            ' Editors get editing and an add-new row placed after the records. Rows added there
            ' keep CHANGED at "" until a date or discount cell is validated.
            If mPermiteEdicao Then
                gridGroupingControl1.TableDescriptor.AllowEdit = True
                gridGroupingControl1.TableDescriptor.AllowNew = True
                gridGroupingControl1.TopLevelGroupOptions.ShowAddNewRecordAfterDetails = True
                gridGroupingControl1.TopLevelGroupOptions.ShowAddNewRecordBeforeDetails = False

            End If

            ' With no rows, Records(0) would fail, so the cursor is placed only when data exists.
            ' The record's display index includes the non-record rows above it, which is why it is
            ' looked up in DisplayElements before MoveTo.
            If mDtConGerais.Rows.Count > 0 Then
                Dim tableRec As Syncfusion.Grouping.Record = gridGroupingControl1.Table.Records(0)
                Dim iPos As Integer = gridGroupingControl1.Table.DisplayElements.IndexOf(tableRec)
                gridGroupingControl1.TableControl.CurrentCell.MoveTo(iPos, 1, GridSetCurrentCellOptions.ScrollInView)
                gridGroupingControl1.Select()
            End If

        Catch ex As Exception
            ' Errors are shown but not rethrown, so Editar still opens the form.
            MessageBox.Show(ex.Message, "Operações Activação", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    '
    Private Sub TableModel_QueryColWidth(sender As Object, e As GridRowColSizeEventArgs)
        ' Stretches the column at index VisibleColumns.Count to fill the width left over after
        ' columns 0 to Count-1, less 18 pixels. For example, a client width of 1200 with 1000
        ' already used gives 182.
        If e.Index = gridGroupingControl1.TableDescriptor.VisibleColumns.Count Then
            e.Size = gridGroupingControl1.ClientSize.Width - gridGroupingControl1.TableModel.ColWidths.GetTotal(0, gridGroupingControl1.TableDescriptor.VisibleColumns.Count - 1) - 18
            e.Handled = True
        End If
    End Sub
    '
    Private Sub gridGroupingControl1_TableControlCurrentCellValidating(sender As Object, e As GridTableControlCancelEventArgs) Handles gridGroupingControl1.TableControlCurrentCellValidating
        Dim currentcell As GridCurrentCell = gridGroupingControl1.TableControl.CurrentCell
        Dim oCellStyleInfo As GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(currentcell.RowIndex, currentcell.ColIndex)

        ' Cells that belong to no column are ignored.
        If IsNothing(oCellStyleInfo.TableCellIdentity.Column) Then
            Return
        End If

        Select Case oCellStyleInfo.TableCellIdentity.Column.Name
            ' Validating the date of a stored row marks it "N", so saving inserts a new row with
            ' the new date instead of updating the existing one. Rows from the add-new row are not
            ' of kind Record and are not marked here.
            Case "ENTVIGOR"
                Dim oRecord As Syncfusion.Grouping.Record
                oRecord = gridGroupingControl1.Table.CurrentRecord
                If Not IsNothing(oRecord) Then
                    If oRecord.Kind = Syncfusion.Grouping.DisplayElementKind.Record Then
                        oRecord.SetValue("CHANGED", "N")
                    End If
                End If


            Case "GRUPO"
                Dim oRecord As Syncfusion.Grouping.Record
                oRecord = gridGroupingControl1.Table.CurrentRecord
                Dim sGrupo As String = currentcell.Renderer.ControlText
                Dim sDescr As String = String.Empty
                Dim oRes As SdkResult

                ' On failure, SetError attaches the message to the cell. On success, the group's
                ' description is copied into the row and the typed code is uppercased.
                oRes = ValidarGrupo(sGrupo, sDescr)
                If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                    currentcell.SetError(oRes.ResMensagem)
                Else
                    If Not IsNothing(oRecord) Then
                        oRecord.SetValue("GRDESCR", sDescr)
                    End If
                    currentcell.Renderer.ControlText = currentcell.Renderer.ControlText.ToUpper

                    '' Caso se tenha alterado o código do grupo, então limpa o campo da família e descrição
                    '
                    Dim sGrupoRec As String = String.Empty
                    If Not IsNothing(oRecord) Then
                        ' The record still holds the previous group at this point. For example,
                        ' with "AB" stored and "cd" typed, "CD" differs from "AB", so the family
                        ' and its description are cleared, because a family belongs to one group.
                        sGrupoRec = oRecord.GetValue("GRUPO").ToString
                        If sGrupoRec.ToUpper <> sGrupo.ToUpper Then
                            oRecord.SetValue("FAMILIA", "")
                            oRecord.SetValue("FMDESCR", "")
                            ' As with the date, a stored row with another group is saved as new.
                            If oRecord.Kind = Syncfusion.Grouping.DisplayElementKind.Record Then oRecord.SetValue("CHANGED", "N")
                        End If
                    End If
                End If


            ' Family codes are looked up within the group already stored on the row, which is why
            ' an empty group is reported.
            Case "FAMILIA"
                Dim oRecord As Syncfusion.Grouping.Record
                oRecord = gridGroupingControl1.Table.CurrentRecord
                Dim sGrupo As String = String.Empty

                If Not IsNothing(oRecord) Then
                    sGrupo = oRecord.GetValue("GRUPO").ToString
                End If

                If sGrupo = String.Empty Then
                    currentcell.SetError("O Grupo é obrigatório")
                End If

                Dim sCodigo As String = currentcell.Renderer.ControlText
                Dim sDescr As String = String.Empty
                Dim oRes As SdkResult

                oRes = ValidarFamilia(sCodigo, sGrupo, sDescr)
                If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                    currentcell.SetError(oRes.ResMensagem)
                Else
                    If Not IsNothing(oRecord) Then
                        oRecord.SetValue("FMDESCR", sDescr)
                        ' The record still holds the old family here, so a stored row is marked
                        ' "N" only when the code actually changes, compared without regard to
                        ' case.
                        If oRecord.Kind = Syncfusion.Grouping.DisplayElementKind.Record AndAlso oRecord.GetValue("FAMILIA").ToString.ToUpper <> sCodigo.ToUpper Then oRecord.SetValue("CHANGED", "N")
                    End If
                    currentcell.Renderer.ControlText = currentcell.Renderer.ControlText.ToUpper
                End If

            ' Discount cells accept the "+"-separated numbers that ValidarDesconto allows. The
            ' error message names the column being edited.
            Case "A", "B", "C", "D"
                Dim sValor As String = currentcell.Renderer.ControlText
                Dim oRes As SdkResult

                oRes = ValidarDesconto(sValor)
                If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                    currentcell.SetError("Dados inválidos na coluna <" & oCellStyleInfo.TableCellIdentity.Column.Name & ">.")
                Else
                End If
                '
        End Select
    End Sub
    '
    Private Sub gridGroupingControl1_TableControlCurrentCellValidated(sender As System.Object, e As GridTableControlEventArgs) Handles gridGroupingControl1.TableControlCurrentCellValidated
        Dim currentcell As GridCurrentCell = gridGroupingControl1.TableControl.CurrentCell
        Dim oCellStyleInfo As GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(currentcell.RowIndex, currentcell.ColIndex)

        If IsNothing(oCellStyleInfo.TableCellIdentity.Column) Then
            Return
        End If

        Select Case oCellStyleInfo.TableCellIdentity.Column.Name
            Case "A", "B", "C", "D", _
                 "ENTVIGOR"
                Dim oRecord As Syncfusion.Grouping.Record = gridGroupingControl1.Table.CurrentRecord
                If Not IsNothing(oRecord) Then
                    Dim sVal1 As String = String.Empty
                    If Not IsNothing(oRecord.GetValue("CHANGED")) Then
                        sVal1 = oRecord.GetValue("CHANGED")
                    End If
                    If sVal1 = "" Then
                        oRecord.SetValue("CHANGED", "S")
                    End If
                End If
        End Select
    End Sub

    Private Sub gridGroupingControl1_TableControlCurrentCellChanged(sender As Object, e As GridTableControlEventArgs) Handles gridGroupingControl1.TableControlCurrentCellChanged

    End Sub
    '
    Private Sub gridGroupingControl1_QueryCellStyleInfo(sender As Object, e As GridTableCellStyleInfoEventArgs) Handles gridGroupingControl1.QueryCellStyleInfo
        Select Case e.Style.TableCellIdentity.DisplayElement.Kind
            Case Syncfusion.Grouping.DisplayElementKind.Record
                If e.TableCellIdentity.TableCellType = GridTableCellType.RecordFieldCell Then
                    Select Case e.TableCellIdentity.Column.Name
                        Case "ENTVIGOR", "GRUPO", "FAMILIA",
                             "A", "B", "C", "D"
                            e.Style.ReadOnly = False
                        Case Else
                            e.Style.ReadOnly = True
                    End Select
                End If

            ' Caption cells follow different rules: discount columns are writable, and the date,
            ' group and family columns are writable only while the current record is marked "N".
            Case Syncfusion.Grouping.DisplayElementKind.Caption
                If e.TableCellIdentity.TableCellType = GridTableCellType.CaptionCell Or e.TableCellIdentity.TableCellType = GridTableCellType.GroupCaptionCell Then
                    Select Case e.TableCellIdentity.Column.Name
                        Case "A", "B", "C", "D"
                            e.Style.ReadOnly = False
                        Case "ENTVIGOR", "GRUPO", "FAMILIA"
                            Dim oRecord As Syncfusion.Grouping.Record = gridGroupingControl1.Table.CurrentRecord
                            If Not IsNothing(oRecord) Then
                                If oRecord.GetValue("CHANGED") = "N" Then
                                    e.Style.ReadOnly = False
                                Else
                                    e.Style.ReadOnly = True
                                End If
                            End If

                        Case Else
                            e.Style.ReadOnly = True
                    End Select
                End If

        End Select

    End Sub
    '
    Private Sub gridGroupingControl1_CurrentRecordContextChange(sender As Object, e As Syncfusion.Grouping.CurrentRecordContextChangeEventArgs) Handles gridGroupingControl1.CurrentRecordContextChange
        If e.Action = CType(9, Syncfusion.Grouping.CurrentRecordAction) Then

            Dim oRecord As Syncfusion.Grouping.Record = e.Record
            If Not IsNothing(oRecord) Then
                If oRecord.Kind = Syncfusion.Grouping.DisplayElementKind.Caption Then


                End If
            End If
        End If
    End Sub
    '
    Private Function ValidarDesconto(ByVal sBuffer As String) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "")

        If sBuffer.Length > 0 Then
            Dim sTermos() As String = sBuffer.Trim.Split("+"c)

            For i As Integer = 0 To sTermos.Length - 1
                Dim sVal As String = sTermos(i).Trim

                If sVal.Length > 0 Then
                    Dim dVal As Double = 0

                    If Not Double.TryParse(sVal, dVal) Then
                        oRes.ResTipo = SdkResult.EnumResultType.error
                        Exit For
                    End If
                End If
            Next
        End If

        Return oRes
    End Function
    '
    Private Function ValidarGrupo(ByVal sBuffer As String, ByRef sDescr As String) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "")

        sDescr = ""
        If sBuffer.Trim.Length > 0 Then
            Dim dtGruDados As DataTable = HelpDb.GruposGenericGet("COD='" & sBuffer.Replace("'", "''") & "' ", "")
            Dim drGruDados As DataRow

            If dtGruDados.Rows.Count > 0 Then
                drGruDados = dtGruDados.Rows(0)
                sDescr = drGruDados("DESCR").ToString
            Else
                oRes.ResTipo = SdkResult.EnumResultType.error
                oRes.ResMensagem = "Grupo inválido ou não existe."
            End If
        Else
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Grupo é obrigatório."
        End If

        Return oRes
    End Function
    '
    Private Function ValidarFamilia(ByVal sBuffer As String, ByVal sGrupo As String, ByRef sDescr As String) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "")

        sDescr = ""
        If sBuffer.Trim.Length > 0 Then
            Dim dtFamDados As DataTable = HelpDb.FamiliasGenericGet("COD='" & sBuffer.Replace("'", "''") & "' AND GRUPO ='" & sGrupo.Replace("'", "''") & "' ", "")
            Dim drFamDados As DataRow

            If dtFamDados.Rows.Count > 0 Then
                drFamDados = dtFamDados.Rows(0)
                sDescr = drFamDados("DESCR").ToString
            Else
                oRes.ResTipo = SdkResult.EnumResultType.error
                oRes.ResMensagem = "Familia inválida ou não existe."
            End If
        Else
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Familia é obrigatória."
        End If

        Return oRes
    End Function
    '
    Private Function ExistemAlteracoesPendentes() As Boolean
        Dim bExisteAlteracoes As Boolean = False

        Try
            Dim mDt As DataTable = gridGroupingControl1.DataSource
            Dim drSelPend() As DataRow = mDt.Select("CHANGED<>''")

            If drSelPend.Length > 0 Then
                bExisteAlteracoes = True
            End If

        Catch ex As Exception

        End Try

        Return bExisteAlteracoes
    End Function
    '
    Private Function OperGravar(ByVal grd As GridGroupingControl) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "Gravação terminou com êxito.")
        Dim sPatterns() As String = {"d-MM-yyyy", "yyyy-MM-dd", "dd-MM-yyyy", "dd-M-yyyy", "d-M-yyyy"}

        Try
            Dim gTable As GridTable = grd.Table
            ' Every record is visited, including rows hidden by the filter bar.
            Dim oRecords As RecordsInTableCollectionEnumerator = gTable.Records.GetEnumerator
            While oRecords.MoveNext()
                Dim oRecord As Syncfusion.Grouping.Record = oRecords.Current

                Dim iID As Integer = 0
                ' A missing ID converts to an empty string, TryParse fails and iID stays 0. This
                ' is how rows from the add-new row are recognised.
                Integer.TryParse(oRecord.GetValue("ID").ToString, iID)
                Dim sA As String = oRecord.GetValue("A").ToString
                Dim sB As String = oRecord.GetValue("B").ToString
                Dim sC As String = oRecord.GetValue("C").ToString
                Dim sD As String = oRecord.GetValue("D").ToString
                Dim sChg As String = oRecord.GetValue("CHANGED").ToString

                Select Case sChg
                    Case "N"
                        Dim dtVig As Date
                        ' The date is formatted as yyyy-MM-dd in the invariant culture, and its
                        ' first ten characters are parsed back with the yyyy-MM-dd pattern from
                        ' the list. An empty date makes Substring throw, which ends the save with
                        ' the error message.
                        Dim sVig As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd}", oRecord.GetValue("ENTVIGOR"))

                        sVig = sVig.Substring(0, 10) & " 00:00:00"
                        Date.TryParseExact(sVig.Substring(0, 10), sPatterns, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtVig)

                        HelpDb.CondComGeraisInsert(dtVig, oRecord.GetValue("GRUPO").ToString, _
                                                 oRecord.GetValue("FAMILIA").ToString, _
                                                 sA, sB, sC, sD)
                    ' An update sends only the four discounts, so the date, group and family of a
                    ' stored row are never changed by "S".
                    Case "S"
                        If iID <> 0 Then
                            HelpDb.CondComGeraisUpdate(iID, sA, sB, sC, sD)
                        Else
                            Dim dtVig As Date
                            Dim sVig As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd}", oRecord.GetValue("ENTVIGOR"))

                            sVig = sVig.Substring(0, 10) & " 00:00:00"
                            Date.TryParseExact(sVig.Substring(0, 10), sPatterns, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtVig)

                            HelpDb.CondComGeraisInsert(dtVig, oRecord.GetValue("GRUPO").ToString, _
                                                     oRecord.GetValue("FAMILIA").ToString, _
                                                     sA, sB, sC, sD)
                        End If
                    ' A new row marked "D" has no ID and is simply not written.
                    Case "D"
                        If iID <> 0 Then
                            HelpDb.CondComGeraisDelete(iID)
                        End If
                End Select

            End While

        Catch ex As Exception
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Surgiram problemas na gravação." & vbCrLf
            oRes.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                oRes.ResMensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return oRes
    End Function
    '
    Private Function OperRemover(ByVal grd As GridGroupingControl) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "")

        Try
            Dim gTable As GridTable = grd.Table
            Dim oSelectedRecsEnum As SelectedRecordsCollectionEnumerator = gTable.SelectedRecords.GetEnumerator
            ' Marcação dos registos apagados com D
            '
            While oSelectedRecsEnum.MoveNext()
                Dim sbRegDel As SelectedRecord = oSelectedRecsEnum.Current
                Dim sChanged As String = sbRegDel.Record.GetValue("CHANGED").ToString

                If sChanged = "D" Then
                    sChanged = "S"
                Else
                    sChanged = "D"
                End If

                sbRegDel.Record.SetValue("CHANGED", sChanged)
            End While

        Catch ex As Exception
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Surgiram problemas na remoção." & vbCrLf
            oRes.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                oRes.ResMensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return oRes
    End Function
    '
    Private Function OperImportar(ByVal filename As String) As SdkResult
        Dim oRes As New SdkResult(SdkResult.EnumResultType.success, "Importação terminou com êxito.")
        Dim sPatterns() As String = {"d-MM-yyyy", "yyyy-MM-dd", "dd-MM-yyyy", "dd-M-yyyy", "d-M-yyyy"}
        ' Efectua leitura dos dados do ficheiro
        Dim xlsEng As New Syncfusion.XlsIO.ExcelEngine

        Try
            Dim xlsApp As Syncfusion.XlsIO.IApplication = xlsEng.Excel
            xlsApp.DefaultVersion = Syncfusion.XlsIO.ExcelVersion.Excel2013
            Dim wb As Syncfusion.XlsIO.IWorkbook = xlsApp.Workbooks.Open(filename)
            Dim ws As Syncfusion.XlsIO.IWorksheet = wb.Worksheets(0)

            ' Cells holding formulas contribute their computed values, and column types are
            ' detected from the data.
            Dim mDtImport As DataTable = ws.ExportDataTable(ws.UsedRange, Syncfusion.XlsIO.ExcelExportDataTableOptions.ColumnNames Or Syncfusion.XlsIO.ExcelExportDataTableOptions.ComputedFormulaValues Or Syncfusion.XlsIO.ExcelExportDataTableOptions.DetectColumnTypes)
            Dim iColIx As Integer

            For i As Integer = 0 To mCamposCondGerais.Length - 1
                iColIx = mDtImport.Columns.IndexOf(mCamposCondGerais(i))

                If iColIx = -1 Then
                    oRes.ResTipo = SdkResult.EnumResultType.error
                    oRes.ResMensagem = "Não existe a coluna " & mCamposCondGerais(i) & " no ficheiro a importar."
                    Exit For
                End If
            Next

            ' Validar datas
            If oRes.ResTipo = SdkResult.EnumResultType.success Then
                ' Only distinct dates are checked. IsDate parses with the current culture.
                Dim rDatas As DataTable = mDtImport.DefaultView.ToTable(True, "DATA")

                For Each rData As DataRow In rDatas.Rows
                    Dim bIsDate = IsDate(rData("DATA").ToString)

                    If Not bIsDate Then
                        oRes.ResTipo = SdkResult.EnumResultType.error
                        oRes.ResMensagem = "Data Inválida <" & rData("DATA").ToString & ">."
                        Exit For
                    End If
                Next
            End If

            ' Validar Grupos
            If oRes.ResTipo = SdkResult.EnumResultType.success Then
                ' Each distinct group is checked once against the database.
                Dim rGrupos As DataTable = mDtImport.DefaultView.ToTable(True, "GRUPO")

                For Each rGrupo As DataRow In rGrupos.Rows
                    Dim rGruDado As DataTable = HelpDb.GruposGenericGet("COD='" & rGrupo("GRUPO").ToString.Replace("'", "''") & "'", "")
                    If rGruDado.Rows.Count = 0 Then
                        oRes.ResTipo = SdkResult.EnumResultType.error
                        oRes.ResMensagem = "Não existe o Grupo " & rGrupo("GRUPO").ToString & "."
                        Exit For
                    End If
                Next
            End If

            ' Validar Família do Grupo
            If oRes.ResTipo = SdkResult.EnumResultType.success Then
                ' Distinct group and family pairs are checked, so a family that exists only under
                ' another group fails.
                Dim rGruFam As DataTable = mDtImport.DefaultView.ToTable(True, "GRUPO", "FAMILIA")

                For Each oDrGF As DataRow In rGruFam.Rows
                    Dim rFamilias As DataTable = HelpDb.FamiliasGenericGet("COD='" & oDrGF("FAMILIA").ToString.Replace("'", "''") & "' AND GRUPO='" & oDrGF("GRUPO").ToString.Replace("'", "''") & "' ", "")
                    If rFamilias.Rows.Count = 0 Then
                        oRes.ResTipo = SdkResult.EnumResultType.error
                        oRes.ResMensagem = "Não existe a Familia " & oDrGF("FAMILIA").ToString & " do Grupo " & oDrGF("GRUPO").ToString & "."
                        Exit For
                    End If
                Next
            End If

            ' Validar descontos de A,B,C,D
            If oRes.ResTipo = SdkResult.EnumResultType.success Then
                Dim mPrecosVal() As String = {"A", "B", "C", "D"}

                ' Every row's A to D values go through ValidarDesconto. The inner Exit For leaves
                ' the column loop and the check below leaves the row loop.
                For Each oDrP As DataRow In mDtImport.Rows
                    For Each sValor As String In mPrecosVal
                        Dim oResVal As SdkResult

                        oResVal = ValidarDesconto(oDrP(sValor).ToString)
                        If oResVal.ResTipo <> SdkResult.EnumResultType.success Then
                            oRes.ResTipo = SdkResult.EnumResultType.error
                            oRes.ResMensagem = "Coluna <" & sValor & "> com valor inválido <" & oDrP(sValor).ToString & ">."
                            Exit For
                        End If
                    Next

                    If oRes.ResTipo <> SdkResult.EnumResultType.success Then
                        Exit For
                    End If
                Next
            End If


            ' Actualiza base de dados
            If oRes.ResTipo = SdkResult.EnumResultType.success Then
                For Each oDrP As DataRow In mDtImport.Rows
                    ' A date cell becomes a yyyy-MM-dd string with midnight appended. If DATA was
                    ' detected as text, the format specifier has no effect and the text's first
                    ' ten characters are used instead.
                    Dim sCurrData As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd}", oDrP("DATA")).Substring(0, 10) & " 00:00:00"
                    ' Looks for an existing condition with the same start date, family and group,
                    ' comparing through the database's CONVERT.
                    Dim dtCondComG As DataTable = HelpDb.CondComGeraisGenericGet("(ENTVIGOR = CONVERT(DATETIME, '" & sCurrData & "', 102)) AND " & _
                                                                                 "FAMILIA='" & oDrP("FAMILIA").ToString.Replace("'", "''") & "' AND " & _
                                                                                 "GRUPO='" & oDrP("GRUPO").ToString.Replace("'", "''") & "' ", "")
                    Dim drCondComG As DataRow
                    Dim dtVig As Date

                    ' With no match the row is inserted, its date parsed back from the first ten
                    ' characters of the filter string.
                    If dtCondComG.Rows.Count = 0 Then
                        ' INSERT
                        Date.TryParseExact(sCurrData.Substring(0, 10), sPatterns, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtVig)

                        HelpDb.CondComGeraisInsert(dtVig, oDrP("GRUPO").ToString, _
                                                 oDrP("FAMILIA").ToString, _
                                                 oDrP("A").ToString, oDrP("B").ToString, _
                                                 oDrP("C").ToString, oDrP("D").ToString)
                    Else
                        ' UPDATE
                        Dim iID As Integer = 0
                        ' On a match only the first row's discounts are updated.
                        drCondComG = dtCondComG.Rows(0)
                        Integer.TryParse(drCondComG("ID").ToString, iID)

                        HelpDb.CondComGeraisUpdate(iID, oDrP("A").ToString, oDrP("B").ToString, _
                                                 oDrP("C").ToString, oDrP("D").ToString)
                    End If

                Next

            End If

            ' Reached only without an exception. The Finally block disposes the engine on every
            ' path.
            wb.Close()

        Catch ex As Exception
            oRes.ResTipo = SdkResult.EnumResultType.error
            oRes.ResMensagem = "Surgiram problemas na importação de " & filename & "." & vbCrLf
            oRes.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                oRes.ResMensagem &= vbCrLf & ex.InnerException.Message
            End If
        Finally
            ' Without this, disposing an engine that holds an unsaved workbook raises an
            ' exception. Disposing also closes a workbook left open by an exception.
            xlsEng.ThrowNotSavedOnDestroy = False
            xlsEng.Dispose()
        End Try

        Return oRes
    End Function

    ''' <summary>
    ''' Enter moves to the next editable cell. GRUPO and FAMILIA jump two columns to skip their
    ''' description columns, and D wraps to the first field of the next row. This relies on the
    ''' visible order ENTVIGOR, GRUPO, GRDESCR, FAMILIA, FMDESCR, A, B, C, D.
    ''' </summary>
    Private Sub gridGroupingControl1_TableControlCurrentCellKeyDown(sender As Object, e As GridTableControlKeyEventArgs) Handles gridGroupingControl1.TableControlCurrentCellKeyDown
        If e.Inner.KeyCode = Keys.Enter Then ' Enter Key is pressed
            Dim currentcell As GridCurrentCell = gridGroupingControl1.TableControl.CurrentCell
            Dim oCellStyleInfo As GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(currentcell.RowIndex, currentcell.ColIndex)


            If Not (oCellStyleInfo.TableCellIdentity.Column Is Nothing) Then

                Select Case oCellStyleInfo.TableCellIdentity.Column.Name
                    Case "ENTVIGOR"
                        e.TableControl.CurrentCell.MoveTo(e.TableControl.CurrentCell.RowIndex, currentcell.ColIndex + 1)
                    Case "GRUPO"
                        e.TableControl.CurrentCell.MoveTo(e.TableControl.CurrentCell.RowIndex, currentcell.ColIndex + 2)
                    Case "FAMILIA"
                        e.TableControl.CurrentCell.MoveTo(e.TableControl.CurrentCell.RowIndex, currentcell.ColIndex + 2)
                    Case "A", "B", "C"
                        e.TableControl.CurrentCell.MoveTo(e.TableControl.CurrentCell.RowIndex, currentcell.ColIndex + 1)
                    Case "D"
                        ' FieldToColIndex(0) maps the first visible field to its grid column
                        ' index, which is not necessarily 0.
                        e.TableControl.CurrentCell.MoveTo(e.TableControl.CurrentCell.RowIndex + 1, e.TableControl.TableDescriptor.FieldToColIndex(0))
                        e.TableControl.CurrentCell.ScrollInView()  ' Scroll this Cell into View
                    Case Else
                End Select

            End If
        End If
    End Sub
    '
End Class
