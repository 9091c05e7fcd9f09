' Shows per-client discount conditions, keyed by client, group and family, in a Syncfusion
' grouping grid, and lets users on a configured list edit them. Editar reads the database settings
' and the editor list from an INI file, passes the connection settings to HelpDb, builds the grid
' and shows the form modally. Edits and removals only set a mark on each in-memory row. They reach
' the database when the save button runs OperGravar, and the grid is then reloaded. An Excel
' import checks a workbook against the database in stages before it inserts or updates rows, and
' export, print and import each offer to save pending marks first.
Imports isiKernel2022S
Imports Syncfusion.GridHelperClasses
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.XlsIO

''' <summary>
''' Each row carries a CHANGED mark that lives only in memory. It is empty when the row is
''' untouched, "S" after an edit or an undone removal, and "D" when the row is marked for removal.
''' Only the save button turns marks into database writes, and every GridDiagBuild discards them.
''' </summary>
Public Class FrmCondComCliente
    Private Const cTituloForm As String = "Condições de Venda de Cliente"
    Private Const cCliTodosKey As String = "## TODOS ##"
    Private Const cCliTodosNom As String = "Todos os clientes"
    ''' <summary>
    ''' Column headers an import workbook must contain. OperImportar checks them in this order and
    ''' reports the first one that is missing.
    ''' </summary>
    Private mCamposCondClientes As String() = New String() {"CLIENTE", "GRUPO", "FAMILIA", "DESC", "PERC"}
    ''' <summary>
    ''' DESC values accepted on import, compared after trimming. The empty entry lets a row have no
    ''' discount letter.
    ''' </summary>
    Private mDescontos As String() = New String() {"", "A", "B", "C", "D"}
    ''' <summary>
    ''' Path of the INI file that Editar reads. Only the constructor sets it.
    ''' </summary>
    Private mFichConfig As String
    ''' <summary>
    ''' Grid data source, replaced by every GridDiagBuild with a fresh table that gets an extra
    ''' in-memory CHANGED column.
    ''' </summary>
    Private mDtConCliente As DataTable
    ''' <summary>
    ''' Items for the LETRA combo box. The grid shows 'Nome' and stores 'Código'.
    ''' </summary>
    Private mDtLetrasDesc As DataTable
    Private mDtClientes As DataTable
    Private mLoading As Boolean
	''' <summary>
	''' Excel-like dynamic filter, wired to the grid during each build.
	''' </summary>
	Private mfilter As GridDynamicFilter = New GridDynamicFilter
	''' <summary>
	''' Set only when the current user is on the configured list. It decides which buttons are
	''' visible and whether LETRA and PERC can be edited.
	''' </summary>
	Private mPermiteEdicao As Boolean = False

	''' <summary>
	''' Only stores the configuration path. Nothing is read or shown until Editar runs.
	''' </summary>
	Public Sub New(FichConfiguracao As String)
        InitializeComponent()
        mFichConfig = FichConfiguracao
    End Sub

	''' <summary>
	''' Entry point of the form. It returns success once the modal dialog closes. If reading the
	''' settings, building the grid or showing the form throws, it returns an error result and also
	''' shows that result in a message box.
	''' </summary>
	Public Function Editar(sUtilizador As String) As SdkResult
		Dim myResult As New SdkResult(SdkResult.EnumResultType.success, "")
		Try
			'---------------------------------------------
			' Acesso ás definições de acesso à base de dados
			'---------------------------------------------
			Dim myCry As New Encriptacao
			Dim MyIniFile As New IniFile(mFichConfig)
			Dim DbServer As String = MyIniFile.Read("Servidor", "Ligação")
			Dim DbDataBase As String = MyIniFile.Read("Empresa", "Ligação")
			Dim DbUserId As String = MyIniFile.Read("Username", "Ligação")
			Dim DbPassword As String = MyIniFile.Read("PassWord", "Ligação")
			' Semicolon-separated user names that may edit, read from the Descontos section.
			Dim DbUserIds As String = MyIniFile.Read("Utilizadores", "Descontos")

			' The connection settings go to HelpDb before GridDiagBuild runs, because every load,
			' save and import in this form queries through HelpDb.
			HelpDb.DbServer = DbServer
			HelpDb.DbDataBase = DbDataBase
			HelpDb.DbUserId = DbUserId
            ' Only the password passes through Desencripta; the other settings are used exactly as
            ' read.
            HelpDb.DbPassword = myCry.Desencripta(DbPassword)

            'Verificar se utilizador pode fazer manutenção
            If DbUserIds.Length > 0 Then
                ' The list and the user are both upper-cased and wrapped in semicolons, so only a
                ' whole entry matches, ignoring case. For example, the list 'ana;rui' becomes
                ' ';ANA;RUI;', which contains ';RUI;' for user 'Rui' but not ';RU;' for user 'ru'.
                DbUserIds = ";" & DbUserIds.ToUpper & ";"
				sUtilizador = ";" & sUtilizador.ToUpper & ";"
				If InStr(DbUserIds, sUtilizador) > 0 Then
					mPermiteEdicao = True
				End If
			Else
				' An empty list means nobody may edit.
				mPermiteEdicao = False
			End If
			'Esconder Botoes
			If mPermiteEdicao = False Then
				' Without permission, every action button and the edit panel are hidden, which
				' leaves a read-only view.
				btCmdExportar.Visible = False
				btCmdGravar.Visible = False
				btCmdImportar.Visible = False
				btCmdImprimir.Visible = False
				btCmdRemover.Visible = False
				'Esconder a barra de edição
				Panel2.Visible = False
			End If

			' Built after the permission check, because GridDiagBuild reads mPermiteEdicao to
			' decide which columns are read-only.
			GridDiagBuild()

			' Blocks until the user closes the form, so Editar returns only afterwards.
			Me.ShowDialog()
		Catch ex As Exception
			myResult.ResTipo = SdkResult.EnumResultType.error
			myResult.ResMensagem = "Condições de Venda de Cliente:: Editar" & vbNewLine
			myResult.ResMensagem &= ex.Message & vbNewLine
			If Not IsNothing(ex.InnerException) Then
				myResult.ResMensagem &= ex.InnerException.Message
			End If
			MsgBox(myResult.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
		End Try
		Return myResult
	End Function

	Private Sub btCmdGravar_Click(sender As Object, e As EventArgs) Handles btCmdGravar.Click
		Try
			Cursor.Current = Cursors.WaitCursor
			' OperGravar reports failures through its result rather than by throwing. Its message
			' is shown as a warning on error and as information on success.
			Dim myResult As SdkResult = Me.OperGravar(gridGroupingControl1)
            If myResult.ResTipo <> SdkResult.EnumResultType.success Then
                MsgBox(myResult.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
            Else
                MsgBox(myResult.ResMensagem, MsgBoxStyle.Information, cTituloForm)
            End If
            ' The grid is rebuilt after either outcome. This reloads every row from the database
            ' and resets every CHANGED mark.
            Cursor.Current = Cursors.Default

            'Rebuild Grid
            GridDiagBuild()
        Catch ex As Exception
        Finally
            ' Restores the cursor even when showing the message or rebuilding throws. Such
            ' exceptions are swallowed without any message.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub btCmdRemover_Click(sender As Object, e As EventArgs) Handles btCmdRemover.Click
        ' Only toggles the removal marks of the selected rows. Nothing is written until the save
        ' button is pressed, and the grid is not rebuilt, so marked rows stay visible in the
        ' removal colour.
        Dim myResult As SdkResult = Me.OperRemover(gridGroupingControl1)
        If myResult.ResTipo <> SdkResult.EnumResultType.success Then
            MsgBox(myResult.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
        Else
        End If
    End Sub

    Private Sub btCmdExportar_Click(sender As Object, e As EventArgs) Handles btCmdExportar.Click
        Dim myHelpGrid As New HelpGrid
        Dim myResposta As Boolean = False
        Dim myResult As MsgBoxResult = MsgBoxResult.No
        If Me.ExistemAlteracoesPendentes Then
            ' With no pending changes, myResult stays No and the export proceeds.
            myResult = MsgBox("Existem alterações pendentes de gravação." & vbNewLine & "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
        End If
        ' Yes saves first through the save button's handler, which also rebuilds the grid, so the
        ' export works on the reloaded data. Cancel stops without exporting.
        Select Case myResult
            Case MsgBoxResult.Yes : Me.btCmdGravar.PerformClick() : myResposta = True
            Case MsgBoxResult.No : myResposta = True
            Case MsgBoxResult.Cancel : myResposta = False
        End Select
        If myResposta Then myHelpGrid.FuncExportExcel(gridGroupingControl1)
    End Sub

    Private Sub btCmdImprimir_Click(sender As Object, e As EventArgs) Handles btCmdImprimir.Click
        Dim myHelpGrid As New HelpGrid
        Dim myResposta As Boolean = False
        Dim myResult As MsgBoxResult = MsgBoxResult.No
        If Me.ExistemAlteracoesPendentes Then
            myResult = MsgBox("Existem alterações pendentes de gravação." & vbNewLine & "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
        End If
        Select Case myResult
            Case MsgBoxResult.Yes : Me.btCmdGravar.PerformClick() : myResposta = True
            Case MsgBoxResult.No : myResposta = True
            Case MsgBoxResult.Cancel : myResposta = False
        End Select
        If myResposta Then
            ' The title and logo are set on this HelpGrid instance before FuncImprimir is called
            ' with the grid.
            myHelpGrid.mPrinterTitulo = "Condições comerciais de cliente(s)"
            myHelpGrid.mPrinterLogoFile = ""
            myHelpGrid.FuncImprimir(gridGroupingControl1)
        End If
    End Sub

    ''' <summary>
    ''' Shows the same save prompt as export and print, then asks for a workbook. The grid is
    ''' rebuilt only after a successful import, so a failed import leaves the current grid and its
    ''' marks as they were.
    ''' </summary>
    Private Sub btCmdImportar_Click(sender As Object, e As EventArgs) Handles btCmdImportar.Click
        Try
            Dim myResult As SdkResult
            Dim myResposta As Boolean = False
            Dim myOption As MsgBoxResult = MsgBoxResult.No
            If Me.ExistemAlteracoesPendentes Then
                myOption = MsgBox("Existem alterações pendentes de gravação." & vbNewLine & "Pretende gravar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, cTituloForm)
            End If
            Select Case myOption
                Case MsgBoxResult.Yes : Me.btCmdGravar.PerformClick() : myResposta = True
                Case MsgBoxResult.No : myResposta = True
                Case MsgBoxResult.Cancel : myResposta = False
            End Select
            If myResposta Then
                Dim mOpenFileDlg As New OpenFileDialog()
                mOpenFileDlg.DefaultExt = ".XLS"
                mOpenFileDlg.Filter = "Files(*.XLSX)|*.XLSX"
                mOpenFileDlg.Title = "Selecione ficheiro a importar"
                mOpenFileDlg.AddExtension = True
                ' This second assignment replaces the '.XLS' set above, so '.XLSX' is the default
                ' in effect.
                mOpenFileDlg.DefaultExt = ".XLSX"
                If mOpenFileDlg.ShowDialog() = DialogResult.OK Then
                    Cursor.Current = Cursors.WaitCursor
                    ' OperImportar catches its own errors and returns them in the result, so the
                    ' message box below shows them.
                    myResult = Me.OperImportar(mOpenFileDlg.FileName)
                    Cursor.Current = Cursors.Default
                    If myResult.ResTipo <> SdkResult.EnumResultType.success Then
                        MsgBox(myResult.ResMensagem, MsgBoxStyle.Exclamation, cTituloForm)
                    Else
                        MsgBox(myResult.ResMensagem, MsgBoxStyle.Information, cTituloForm)
                        GridDiagBuild()
                    End If
                End If
            End If

        Catch ex As Exception
        Finally
            ' Restores the cursor even if the dialog or the import throws. Such exceptions are
            ' swallowed without a message.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Reloads all rows from the database, rebinds the grid, and reapplies the columns, editors,
    ''' read-only rules, filters and formatting. It runs at start, after every save and after a
    ''' successful import, and each run discards pending marks.
    ''' </summary>
    Private Sub GridDiagBuild()
        Try
            ' Empty filter and order arguments load every condition row.
            mDtConCliente = HelpDb.CondComClienteGenericToGridGet("", "")

            'Add Changed Column to Datasource
            Dim myCol As DataColumn = mDtConCliente.Columns.Add("CHANGED", GetType(String))
            ' The default applies to rows added later. Rows already loaded read as empty through
            ' ToString and are skipped by the CHANGED<>'' filter, so a fresh build shows nothing
            ' pending.
            myCol.DefaultValue = ""
            'Ler letras descontos
            mDtLetrasDesc = HelpDb.LetrasDescontoGet()

            'Carregar grid Grid
            gridGroupingControl1.DataSource = Nothing
            ' The source is cleared before the new table is assigned, so the grid binds again to
            ' the fresh table on every rebuild.
            gridGroupingControl1.DataSource = mDtConCliente

            'Nota: Não existe coluna ID na Query, coluna ID existe caso carregue código de desconto
            gridGroupingControl1.BrowseOnly = False

            'Permite Wrap Text (modo como guitar default)
            gridGroupingControl1.Appearance.AnyCell.WrapText = False

            'Oculta colunas
            gridGroupingControl1.TableDescriptor.VisibleColumns.Remove("ID")
            ' CHANGED stays in the data for saving and formatting but is hidden from view.
            gridGroupingControl1.TableDescriptor.VisibleColumns.Remove("CHANGED")

            'CLIENTE - CODIGO GRUPO NOME
            gridGroupingControl1.TableDescriptor.Columns("CLIENTE").HeaderText = "Cliente"
            gridGroupingControl1.TableDescriptor.Columns("CLIENTE").Width = 80
            gridGroupingControl1.TableDescriptor.Columns("CLDESCR").HeaderText = "Cli. Nome"
            gridGroupingControl1.TableDescriptor.Columns("CLDESCR").Width = 300
            gridGroupingControl1.TableDescriptor.Columns("CLDESCR").Appearance.AnyRecordFieldCell.Trimming = StringTrimming.EllipsisWord

            'GRUPO - CODIGO GRUPO NOME
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").HeaderText = "Grupo"
            gridGroupingControl1.TableDescriptor.Columns("GRUPO").Width = 80
            gridGroupingControl1.TableDescriptor.Columns("GRDESCR").HeaderText = "Grupo Nome"
            gridGroupingControl1.TableDescriptor.Columns("GRDESCR").Width = 250

            'FAMILIA - CODIGO GRUPO NOME
            gridGroupingControl1.TableDescriptor.Columns("FAMILIA").HeaderText = "Familia"
            gridGroupingControl1.TableDescriptor.Columns("FAMILIA").Width = 80
            gridGroupingControl1.TableDescriptor.Columns("FMDESCR").HeaderText = "Familia Nome"
            gridGroupingControl1.TableDescriptor.Columns("FMDESCR").Width = 250


            'LETRA
            gridGroupingControl1.TableDescriptor.Columns("LETRA").HeaderText = "Desconto"
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Width = 70

            'Instalar Combobox desconto A,B,C,D 
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Right
            ' LETRA becomes a drop-down limited to the items of mDtLetrasDesc by the Exclusive
            ' style. It stores 'Código', shows 'Nome', and displays its button only on the current
            ' row.
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.CellType = GridCellTypeName.ComboBox
            'Need to defina a source of the values
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.DataSource = mDtLetrasDesc
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.DisplayMember = "Nome"
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.ValueMember = "Código"
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.ShowButtons = GridShowButtons.ShowCurrentRow
            gridGroupingControl1.TableDescriptor.Columns("LETRA").Appearance.AnyRecordFieldCell.DropDownStyle = GridDropDownStyle.Exclusive

            'PERC
            gridGroupingControl1.TableDescriptor.Columns("PERC").HeaderText = "Percentagem"
            gridGroupingControl1.TableDescriptor.Columns("PERC").Width = 50

            'Veio de serie
            gridGroupingControl1.TableOptions.ListBoxSelectionMode = System.Windows.Forms.SelectionMode.MultiExtended

            'Mantem Tamanho
            gridGroupingControl1.Table.DefaultCaptionRowHeight = 25
            'Esconder cabeçalho do nível de agrupamento
            gridGroupingControl1.TopLevelGroupOptions.ShowCaption = False

            'Estilo Visual Office2016
            gridGroupingControl1.GridVisualStyles = GridVisualStyles.Office2016DarkGray
            gridGroupingControl1.GridOfficeScrollBars = OfficeScrollBars.Metro
            'Desactivar o uso da TAB para mudar colunas
            gridGroupingControl1.WantTabKey = False

            gridGroupingControl1.ShowNavigationBar = True
            gridGroupingControl1.RecordNavigationBar.DisplayArrowButtons = CType(2, DisplayArrowButtons)
            gridGroupingControl1.RecordNavigationBar.Label = "Linha"
            gridGroupingControl1.RecordNavigationBar.AllowAddNew = False

            ' The handler is removed before it is added, so repeated builds leave exactly one
            ' QueryColWidth handler attached.
            RemoveHandler gridGroupingControl1.TableModel.QueryColWidth, AddressOf TableModel_QueryColWidth
            AddHandler gridGroupingControl1.TableModel.QueryColWidth, AddressOf TableModel_QueryColWidth

            '----------------------------------
            'LOCK Editing Fields acording Utilizadores
            '----------------------------------
            For Each myColDesc As GridColumnDescriptor In gridGroupingControl1.TableDescriptor.Columns
                ' Only LETRA and PERC can ever be edited, and only when mPermiteEdicao is set.
                ' Every other column is read-only.
                If myColDesc.Name = "LETRA" Or myColDesc.Name = "PERC" Then
                    If mPermiteEdicao = False Then
                        myColDesc.ReadOnly = True
                    Else
                        myColDesc.ReadOnly = False
                    End If
                Else
                    myColDesc.ReadOnly = True
                End If
            Next
			'---------------------------------------------------
			'Set the style of the Grid Control to Excel. 
			'---------------------------------------------------
			gridGroupingControl1.TopLevelGroupOptions.ShowFilterBar = True
			' Every column gets the filter bar's value filter, with the custom-filter option
			' turned off.
			For Each myColFilter As GridColumnDescriptor In gridGroupingControl1.TableDescriptor.Columns
				myColFilter.AllowFilter = True
				myColFilter.FilterRowOptions.AllowCustomFilter = False
			Next
			gridGroupingControl1.TableModel.EnableLegacyStyle = False
            '---------------------------------------------------
            mfilter.WireGrid(gridGroupingControl1)

            '----------------------------------
            'Conditional Format Rows Changed & Deleted
            '----------------------------------
            Dim myConFormat As Syncfusion.Windows.Forms.Grid.Grouping.GridConditionalFormatDescriptor

            myConFormat = New Syncfusion.Windows.Forms.Grid.Grouping.GridConditionalFormatDescriptor

            myConFormat.Appearance.AnyRecordFieldCell.Interior = New Syncfusion.Drawing.BrushInfo(Color.FromArgb(102, 110, 152))
            myConFormat.Appearance.AnyRecordFieldCell.TextColor = Color.White
            ' Rows marked for removal get a dark background and white text. The pattern LIKE 'D*'
            ' matches any mark that starts with D.
            myConFormat.Expression = "[CHANGED]  LIKE 'D*'"
            myConFormat.Name = "ConditionalFormat 1"
            gridGroupingControl1.TableDescriptor.ConditionalFormats.Add(myConFormat)

            '---------------------------------------------
            'Forçar Seleção e Foco na 1ª linha
            '---------------------------------------------
            If mDtConCliente.Rows.Count > 0 Then
                'Primeiro registo Funciona
                '-------------------------
                Dim myRecord As Syncfusion.Grouping.Record
                Dim myRecordIndex As Integer
                ' Records(0) is the first record. MoveTo takes a display row index, so that
                ' record's position among the display elements is looked up first. Column 1 is
                ' then given as the target column.
                myRecord = gridGroupingControl1.Table.Records(0)
                myRecordIndex = gridGroupingControl1.Table.DisplayElements.IndexOf(myRecord)
                gridGroupingControl1.TableControl.CurrentCell.MoveTo(myRecordIndex, 1, GridSetCurrentCellOptions.ScrollInView)
                gridGroupingControl1.Select()
            End If

        Catch exSql As Exception
            ' A failure during the build is only shown in a message box and is not passed back to
            ' the caller.
            MessageBox.Show(exSql.Message, "Operações Activação", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stretches the last visible column to fill the rest of the grid's width. Column 0 is the row
    ''' header, so the last column has index VisibleColumns.Count. Its width is the client width,
    ''' minus the widths of columns 0 to Count−1, minus 18. With a 1000-pixel grid and 900 pixels in
    ''' the other columns, it gets 82.
    ''' </summary>
    Private Sub TableModel_QueryColWidth(ByVal sender As Object, ByVal e As GridRowColSizeEventArgs)
        If e.Index = gridGroupingControl1.TableDescriptor.VisibleColumns.Count Then
            e.Size = Me.gridGroupingControl1.ClientSize.Width - Me.gridGroupingControl1.TableModel.ColWidths.GetTotal(0, Me.gridGroupingControl1.TableDescriptor.VisibleColumns.Count - 1) - 18
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rejects a PERC edit whose text ValidarDesconto refuses. The cell is kept in edit mode and
    ''' shows an error. LETRA is not checked here.
    ''' </summary>
    Private Sub gridGroupingControl1_TableControlCurrentCellValidating(sender As Object, e As GridTableControlCancelEventArgs) Handles gridGroupingControl1.TableControlCurrentCellValidating
        Dim myCurCell As Syncfusion.Windows.Forms.Grid.GridCurrentCell = gridGroupingControl1.TableControl.CurrentCell
        Dim tblStyleInfo As Syncfusion.Windows.Forms.Grid.Grouping.GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(myCurCell.RowIndex, myCurCell.ColIndex)

        If IsNothing(tblStyleInfo.TableCellIdentity.Column) = False Then
            Select Case tblStyleInfo.TableCellIdentity.Column.Name
                Case "LETRA"
                    'Este campo não pode colocar em validação, não funciona
                Case "PERC"
                    ' ControlText is the text being typed, checked before it is committed to the
                    ' record.
                    Dim myValue As String = myCurCell.Renderer.ControlText
                    Dim myRes As SdkResult = Me.ValidarDesconto(myValue)
                    If myRes.ResTipo <> SdkResult.EnumResultType.success Then
                        ' The edit is refused; the row keeps its earlier mark.
                        myCurCell.SetError("Dados inválidos na coluna <Desconto>.")
                        e.Inner.Cancel = True
                    Else
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Any content change in LETRA or PERC marks the current record "S". This also overwrites a "D"
    ''' mark, so editing a row marked for removal turns it back into an update.
    ''' </summary>
    Private Sub gridGroupingControl1_TableControlCurrentCellChanged(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlEventArgs) Handles gridGroupingControl1.TableControlCurrentCellChanged
        Dim myCurCell As Syncfusion.Windows.Forms.Grid.GridCurrentCell = gridGroupingControl1.TableControl.CurrentCell
        Dim tblStyleInfo As Syncfusion.Windows.Forms.Grid.Grouping.GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(myCurCell.RowIndex, myCurCell.ColIndex)
        If IsNothing(tblStyleInfo.TableCellIdentity.Column) = False Then
            Select Case tblStyleInfo.TableCellIdentity.Column.Name
                Case "LETRA", "PERC"
                    Dim v = gridGroupingControl1.Table.CurrentRecord
                    If Not IsNothing(v) Then
                        v.SetValue("CHANGED", "S")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Accepts an empty string, or numbers joined by '+', such as '10 + 5'. Each term is trimmed
    ''' and empty terms are skipped, so '10++5' and '+' both pass. A term that Double.TryParse
    ''' rejects in the current culture, such as 'abc' in '10+abc', makes the result an error, and
    ''' that error result carries no message.
    ''' </summary>
    Private Function ValidarDesconto(sBuffer As String) As SdkResult
        Dim myResult As New SdkResult(SdkResult.EnumResultType.success, "")
        If sBuffer.Length > 0 Then
            '1 ----- Numero Termos
            Dim mySeq As String() = sBuffer.Trim().Split("+"c)
            For x = 0 To mySeq.Length - 1
                '2 ------ Normalizar (TRIM)
                Dim myvar As String = mySeq(x).Trim()
                If myvar.Length > 0 Then
                    '3 ------ Convert numero
                    Dim myNum As Double = 0
                    If Double.TryParse(myvar, myNum) Then
                    Else
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        Exit For
                    End If
                End If
            Next
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' True when any row of the bound table has a non-empty mark, either "S" or "D". Any exception,
    ''' such as a missing data source, gives False.
    ''' </summary>
    Private Function ExistemAlteracoesPendentes() As Boolean
        Dim myResult As Boolean = False
        Try
            Dim dt As DataTable = gridGroupingControl1.DataSource
            Dim myRows As DataRow() = dt.Select("CHANGED<>''")
            If myRows.Length > 0 Then myResult = True
        Catch ex As Exception
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' Writes every record, including those hidden by the filter: "S" becomes an update and "D" a
    ''' delete. Unflagged records are skipped.
    ''' </summary>
    Private Function OperGravar(grd As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl) As SdkResult
        Dim myResult As New SdkResult(SdkResult.EnumResultType.success, "Gravação terminou com êxito.")
        Try
            With grd.Table
                Dim myRec As Syncfusion.Grouping.Record
                For Each myRec In .Records
                    Dim myID As Integer = 0
                    ' A non-numeric or empty ID leaves myID at 0.
                    Integer.TryParse(myRec.GetValue("ID").ToString(), myID)
                    Dim myLetra As String = myRec.GetValue("LETRA").ToString()
                    Dim myPerc As String = myRec.GetValue("PERC").ToString()
                    Dim myChanged As String = myRec.GetValue("CHANGED").ToString()
                    ' Unmarked rows are skipped. An exception stops the loop at that record, so
                    ' later records are not sent and the message reports the error.
                    Select Case myChanged
                        Case "S"
                            HelpDb.CondComClientesUpdate(myID, myLetra, myPerc)
                        Case "D"
                            HelpDb.CondComClientesDelete(myID)
                    End Select
                Next
            End With
        Catch ex As Exception
            myResult.ResTipo = SdkResult.EnumResultType.error
            myResult.ResMensagem = "Surgiram problemas na gravação." & vbNewLine
            myResult.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                myResult.ResMensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return myResult
    End Function

    Private Function OperRemover(grd As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl) As SdkResult
        Dim myResult As New SdkResult(SdkResult.EnumResultType.success, "")
        Try
            With grd.Table
                Dim myRec As Syncfusion.Grouping.SelectedRecord
                ' Toggles each selected record: "D" becomes "S", and anything else becomes "D".
                ' Undoing a removal therefore leaves "S", so the next save writes that row's
                ' current LETRA and PERC again instead of skipping it.
                For Each myRec In .SelectedRecords

                    Dim myDeleted As String = myRec.Record.GetValue("CHANGED").ToString()
                    'Swap estado de apagado
                    If myDeleted = "D" Then
                        myDeleted = "S"
                    Else
                        myDeleted = "D"
                    End If
                    myRec.Record.SetValue("CHANGED", myDeleted)

                Next
            End With
        Catch ex As Exception
            myResult.ResTipo = SdkResult.EnumResultType.error
            myResult.ResMensagem = "Surgiram problemas na remoção." & vbNewLine
            myResult.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                myResult.ResMensagem &= vbNewLine & ex.InnerException.Message
            End If
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' Doubles single quotes so that a value can sit inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlLiteral(sValue As String) As String
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Checks the first worksheet in stages: required columns, clients, groups, group and family
    ''' pairs, DESC letters, then PERC text. Each stage runs only if all earlier stages passed. Only
    ''' when every stage passes does it write, updating each row whose CLIENTE, GRUPO and FAMILIA
    ''' already exist and inserting the others. A failed check writes nothing.
    ''' </summary>
    Private Function OperImportar(filename As String) As SdkResult
        Dim myResult As New SdkResult(SdkResult.EnumResultType.success, "Importação terminou com êxito.")
        'Start the Excel application
        Dim myExcelEngine As ExcelEngine = New ExcelEngine()
        Try
            'Reference Excel Application
            Dim myExcelApp As IApplication = myExcelEngine.Excel
            myExcelApp.DefaultVersion = ExcelVersion.Excel2013
            'Open the workbook
            Dim myExcelWork As IWorkbook = myExcelApp.Workbooks.Open(filename)
            ' Only the first worksheet is read. Its used range becomes a table whose first row
            ' supplies the column names, with formula results as values and column types detected
            ' from the data.
            Dim mysheet As IWorksheet = myExcelWork.Worksheets(0)

            'Turn the entire sheet into a DataTable
            Dim mydt As DataTable = mysheet.ExportDataTable(mysheet.UsedRange, ExcelExportDataTableOptions.ColumnNames Or ExcelExportDataTableOptions.ComputedFormulaValues Or ExcelExportDataTableOptions.DetectColumnTypes)
            'VALIDAR SE EXISTEM TODAS AS COLUNAS NECESSÁRIAS
            For i As Integer = 0 To mCamposCondClientes.Length - 1
                ' Stops at the first header that is missing and names it in the message.
                Dim colIndex As Integer = mydt.Columns.IndexOf(mCamposCondClientes(i))
                If colIndex = -1 Then
                    myResult.ResTipo = SdkResult.EnumResultType.error
                    myResult.ResMensagem = "Não existe a coluna " + mCamposCondClientes(i) + " no ficheiro a importar."
                    Exit For
                End If
            Next
            'Validar existe Cliente
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                ' Each distinct client code is queried once. The first unknown code stops the
                ' check and names that code.
                Dim dtCliDistinct As DataTable = mydt.DefaultView.ToTable(True, "CLIENTE")
                For Each oRow As DataRow In dtCliDistinct.Rows
                    Dim dtCli As DataTable = HelpDb.ClientesGenericGet("CODIGO='" + SqlLiteral(oRow("CLIENTE").ToString()) + "'", "")
                    If dtCli.Rows.Count = 0 Then
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        myResult.ResMensagem = "Não existe o Cliente " + oRow("CLIENTE").ToString() + "."
                        Exit For
                    End If
                Next
            End If
            'Validar existe Grupo
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                Dim dtCliDistinct As DataTable = mydt.DefaultView.ToTable(True, "GRUPO")
                For Each oRow As DataRow In dtCliDistinct.Rows
                    Dim dtGrupos As DataTable = HelpDb.GruposGenericGet("COD='" + SqlLiteral(oRow("GRUPO").ToString()) + "'", "")
                    If dtGrupos.Rows.Count = 0 Then
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        myResult.ResMensagem = "Não existe o Grupo " + oRow("GRUPO").ToString() + "."
                        Exit For
                    End If
                Next
            End If
            'Validar existe Familia
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                ' Families are checked once per distinct GRUPO and FAMILIA pair, because a family
                ' code is looked up together with its group.
                Dim dtCliDistinct As DataTable = mydt.DefaultView.ToTable(True, "GRUPO", "FAMILIA")
                For Each oRow As DataRow In dtCliDistinct.Rows
                    Dim dtFamilias As DataTable = HelpDb.FamiliasGenericGet("COD='" + SqlLiteral(oRow("FAMILIA").ToString()) + "' AND GRUPO='" + SqlLiteral(oRow("GRUPO").ToString()) + "' ", "")
                    If dtFamilias.Rows.Count = 0 Then
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        myResult.ResMensagem = "Não existe a Familia " + oRow("FAMILIA").ToString() + " do Grupo " + oRow("GRUPO").ToString() + "."
                        Exit For
                    End If
                Next
            End If
            'Validar coluna DESCONTO [A|B|C|D|]
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                Dim dtCliDistinct As DataTable = mydt.DefaultView.ToTable(True, "DESC")
                For Each oRow As DataRow In dtCliDistinct.Rows
                    ' Values are trimmed before matching. An empty cell reads as an empty string,
                    ' which mDescontos accepts.
                    Dim myIndex As Integer = Array.FindIndex(mDescontos, Function(s) s = oRow("DESC").ToString().Trim)
                    If myIndex = -1 Then
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        myResult.ResMensagem = "Coluna DESC com valor inválido <" + oRow("DESC").ToString + ">. Deverá estar contido em [A,B,C,D] ou vazio."
                        Exit For
                    End If
                Next
            End If
            'Validar coluna PERC
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                Dim dtCliDistinct As DataTable = mydt.DefaultView.ToTable(True, "PERC")
                For Each oRow As DataRow In dtCliDistinct.Rows
                    ' Unlike the earlier stages this loop has no Exit For, so every distinct PERC
                    ' is checked and the message names the last invalid value found.
                    Dim myResPerc As SdkResult = ValidarDesconto(oRow("PERC").ToString())
                    If myResPerc.ResTipo <> SdkResult.EnumResultType.success Then
                        myResult.ResTipo = SdkResult.EnumResultType.error
                        myResult.ResMensagem = "Coluna PERC com valor inválido <" + oRow("PERC").ToString + ">."
                    End If
                Next
            End If
            'SE CHEGAR AQUI ESTÁ TUDO OK
            'PERCORRER TODOS OS REGISTOS A IMPORTAR
            If myResult.ResTipo = SdkResult.EnumResultType.success Then
                For Each row As DataRow In mydt.Rows
                    ' The lookup for an existing row uses the untrimmed cell text for client,
                    ' family and group. DESC is trimmed before it is written.
                    Dim myDtCond As DataTable = HelpDb.CondComClienteGenericGet("CLIENTE='" + SqlLiteral(row("CLIENTE").ToString()) + "' AND FAMILIA='" + SqlLiteral(row("FAMILIA").ToString()) + "' AND GRUPO='" + SqlLiteral(row("GRUPO").ToString()) + "' ", "")
                    If myDtCond.Rows.Count = 0 Then
                        HelpDb.CondComClientesInsert(row("CLIENTE").ToString(), row("GRUPO").ToString(), row("FAMILIA").ToString(), row("DESC").ToString().Trim, row("PERC").ToString())
                    Else
                        Dim myID As Integer = 0
                        Dim myRow As DataRow = myDtCond.Rows(0)
                        ' Only the first matching row is updated. A non-numeric ID gives 0.
                        Integer.TryParse(myRow("ID").ToString(), myID)
                        HelpDb.CondComClientesUpdate(myID, row("DESC").ToString().Trim, row("PERC").ToString())
                    End If

                Next
            End If

            'No more access to Excel Work
            myExcelWork.Close()

        Catch ex As Exception
            myResult.ResTipo = SdkResult.EnumResultType.error
            myResult.ResMensagem = "Surgiram problemas na importação de " + filename + "." & vbNewLine
            myResult.ResMensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
                myResult.ResMensagem &= vbNewLine & ex.InnerException.Message
            End If
        Finally
            'No More Error Throwing to avoid Ghost Processes
            myExcelEngine.ThrowNotSavedOnDestroy = False
            ' With the flag off, disposing the engine does not raise an error for the unsaved
            ' workbook. Disposing also closes a workbook left open by an exception.
            myExcelEngine.Dispose()
        End Try
        Return myResult
    End Function

End Class
