' Stand-in for Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl and GridTableControl (the grouping grid
' of the Syncfusion component library), written from the forms' calls: a DataGridView in virtual mode shows the
' rows of the bound DataTable, with a filter bar above it and a record navigation bar below it.
'
' Numbering (rows and columns of CurrentCell, GetTableViewStyleInfo, DisplayElements, FieldToColIndex):
'   column 0 = row header, column i (1..n) = i-th visible column;
'   row 0 = column header, row 1 = filter bar (only when it is shown), then one row per shown record,
'   then the add-new row (when AllowNew and ShowAddNewRecordAfterDetails).
Imports System.ComponentModel
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid

Namespace Syncfusion.Windows.Forms.Grid.Grouping

    Public Class GridGroupingControl
        Inherits Control
        Implements ISupportInitialize

        Public Event QueryCellStyleInfo(sender As Object, e As GridTableCellStyleInfoEventArgs)
        Public Event TableControlCurrentCellValidating(sender As Object, e As GridTableControlCancelEventArgs)
        Public Event TableControlCurrentCellValidated(sender As Object, e As GridTableControlEventArgs)
        Public Event TableControlCurrentCellChanged(sender As Object, e As GridTableControlEventArgs)
        Public Event TableControlCurrentCellKeyDown(sender As Object, e As GridTableControlKeyEventArgs)
        Public Event CurrentRecordContextChange(sender As Object, e As CurrentRecordContextChangeEventArgs)

        Public ReadOnly Property TableDescriptor As New GridTableDescriptor
        Public ReadOnly Property Table As GridTable
        Public ReadOnly Property TableControl As GridTableControl
        Public ReadOnly Property TableModel As New GridTableModel
        Public ReadOnly Property TableOptions As New GridTableOptions
        Public ReadOnly Property TopLevelGroupOptions As New GridGroupOptions
        Public ReadOnly Property RecordNavigationBar As New GridRecordNavigationBar
        Public ReadOnly Property Appearance As New GridAppearance
        Public Property BrowseOnly As Boolean
        Public Property ShowNavigationBar As Boolean
        Public Property WantTabKey As Boolean = True
        Public Property ActivateCurrentCellBehavior As GridCellActivateAction = GridCellActivateAction.DblClickOnCell
        ' Designer-only settings: accepted, no effect.
        Public Property AlphaBlendSelectionColor As Color
        Public Property BorderStyle As BorderStyle
        Public Property ColorStyles As ColorStyles
        Public Property GridVisualStyles As GridVisualStyles
        Public Property GridOfficeScrollBars As OfficeScrollBars
        Public Property ShowCurrentCellBorderBehavior As GridShowCurrentCellBorder
        Public Property UseRightToLeftCompatibleTextBox As Boolean
        Public Property VersionInfo As String

        Private Const AllText As String = "(All)", EmptyText As String = "(Empty)"
        Private mSource As Object
        Private mDt As DataTable
        Friend mAll As New List(Of Record), mShown As New List(Of Record)
        Private mNew As Record
        Private ReadOnly mCache As New Dictionary(Of DataRow, Record)
        Private mRowsDirty As Boolean = True, mSig As String = "", mSyncing As Boolean
        Friend mFilterWired As Boolean
        Private ReadOnly mFilters As New Dictionary(Of String, String)
        Private mVersion, mCfVersion As Integer
        Private ReadOnly mCf As New Dictionary(Of GridConditionalFormatDescriptor, HashSet(Of DataRow))
        Private ReadOnly mFilterPanel As New Panel With {.Dock = DockStyle.Top, .Height = 24, .Visible = False}
        Private ReadOnly mNav As New Panel With {.Dock = DockStyle.Bottom, .Height = 24, .Visible = False}
        Private ReadOnly mNavLabel As New Label With {.AutoSize = False, .Dock = DockStyle.Left, .Width = 160, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly mTip As New ToolTip
        Friend mError As String
        Private mEditOrig As String, mInCommit, mFilling As Boolean
        Private mMoves As Integer
        Private mLastRec As Record

        Public Sub New()
            _Table = New GridTable(Me)
            _TableControl = New GridTableControl(Me)
            _CurrentCell = New GridCurrentCell(Me)
            Controls.Add(_TableControl)
            Controls.Add(mFilterPanel)
            Controls.Add(mNav)
            For Each t In {"|<", "<", ">", ">|"}
                Dim b As New Button With {.Text = t, .Width = 28, .Dock = DockStyle.Left, .FlatStyle = FlatStyle.Flat, .TabStop = False}
                AddHandler b.Click, AddressOf NavClick
                mNav.Controls.Add(b)
                b.BringToFront()
            Next
            mNav.Controls.Add(mNavLabel)
            mNavLabel.SendToBack()
            Dim d As DataGridView = _TableControl
            AddHandler d.CellValueNeeded, AddressOf DgvValueNeeded
            AddHandler d.CellFormatting, AddressOf DgvFormatting
            AddHandler d.CellBeginEdit, AddressOf DgvBeginEdit
            AddHandler d.CellValidating, AddressOf DgvValidating
            AddHandler d.CellEndEdit, Sub(s, e) ClearError()
            AddHandler d.CurrentCellChanged, AddressOf DgvCurrentChanged
            AddHandler d.DataError, Sub(s, e) e.ThrowException = False
            AddHandler d.CellClick, AddressOf DgvClick
            AddHandler d.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then Dgv.BeginEdit(True)
            AddHandler d.ColumnWidthChanged, Sub(s, e) PlaceFilterCombos()
            AddHandler d.Scroll, Sub(s, e) PlaceFilterCombos()
        End Sub

        Private ReadOnly Property Dgv As DataGridView
            Get
                Return _TableControl
            End Get
        End Property
        Friend ReadOnly Property CurrentCell As GridCurrentCell

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>A DataTable (or DataView); setting it rebuilds columns and records.</summary>
        Public Property DataSource As Object
            Get
                Return mSource
            End Get
            Set(value As Object)
                If mDt IsNot Nothing Then
                    RemoveHandler mDt.ColumnChanged, AddressOf TableChanged
                    RemoveHandler mDt.RowChanged, AddressOf TableRowChanged
                    RemoveHandler mDt.RowDeleted, AddressOf TableRowChanged
                End If
                mSource = value
                ' Syncfusion's grid binds to a DataView itself and shows the view's filtered and
                ' sorted rows, and it also accepts lists and other bindable sources. This stub
                ' takes the view's Table instead, so every non-deleted row shows in Rows order
                ' whatever the RowFilter or Sort. Any other kind of source leaves mDt Nothing and
                ' the grid empty.
                mDt = If(TypeOf value Is DataView, CType(value, DataView).Table, TryCast(value, DataTable))
                Dgv.CancelEdit()
                Dgv.RowCount = 0
                Dgv.Columns.Clear()
                TableDescriptor.Reset(mDt)
                mFilters.Clear() : mCache.Clear() : mNew = Nothing : mLastRec = Nothing
                mRowsDirty = True : mSig = "" : mVersion += 1
                If mDt IsNot Nothing Then
                    AddHandler mDt.ColumnChanged, AddressOf TableChanged
                    AddHandler mDt.RowChanged, AddressOf TableRowChanged
                    AddHandler mDt.RowDeleted, AddressOf TableRowChanged
                End If
                Later()
            End Set
        End Property

        ' ---------------- rows and records ----------------

        Private Function Rec(r As DataRow) As Record
            Dim x As Record = Nothing
            If Not mCache.TryGetValue(r, x) Then
                x = New Record(r) With {.Changed = AddressOf DataTouched}
                mCache(r) = x
            End If
            Return x
        End Function

        Private ReadOnly Property FilterOn As Boolean
            Get
                Return TopLevelGroupOptions.ShowFilterBar AndAlso mFilterWired
            End Get
        End Property
        Private ReadOnly Property First As Integer
            Get
                Return If(FilterOn, 2, 1)
            End Get
        End Property
        Friend ReadOnly Property RowCountAll As Integer
            Get
                Return First + mShown.Count + If(mNew Is Nothing, 0, 1)
            End Get
        End Property

        Friend Function RecordAt(r As Integer) As Record
            If r >= 0 AndAlso r < mShown.Count Then Return mShown(r)
            If r = mShown.Count Then Return mNew
            Return Nothing
        End Function

        Friend Function ElementAt(row As Integer) As Element
            If row = 0 Then Return New Element(DisplayElementKind.ColumnHeader)
            If row = 1 AndAlso FilterOn Then Return New Element(DisplayElementKind.FilterBar)
            Return If(CType(RecordAt(row - First), Element), New Element(DisplayElementKind.None))
        End Function

        Friend Function RowOf(el As Element) As Integer
            Dim r = TryCast(el, Record)
            If r Is Nothing Then Return -1
            If r Is mNew Then Return First + mShown.Count
            Dim i = mShown.IndexOf(r)
            Return If(i < 0, -1, i + First)
        End Function

        Friend ReadOnly Property CurrentRecord As Record
            Get
                Return RecordAt(Dgv.CurrentCellAddress.Y)
            End Get
        End Property
        Friend ReadOnly Property CurRow As Integer
            Get
                Return If(Dgv.CurrentCellAddress.Y < 0, -1, Dgv.CurrentCellAddress.Y + First)
            End Get
        End Property
        Friend ReadOnly Property CurCol As Integer
            Get
                Return If(Dgv.CurrentCellAddress.X < 0, -1, Dgv.CurrentCellAddress.X + 1)
            End Get
        End Property

        Friend Function Selected() As List(Of Record)
            Sync()
            Dim idx As New List(Of Integer)
            For Each r As DataGridViewRow In Dgv.SelectedRows
                idx.Add(r.Index)
            Next
            idx.Sort()
            Return idx.Where(Function(i) i < mShown.Count).Select(Function(i) mShown(i)).ToList()
        End Function

        Private Function Passes(r As Record) As Boolean
            For Each kv In mFilters
                If CellText(r, kv.Key) <> kv.Value Then Return False
            Next
            Return True
        End Function

        Private Sub TableChanged(sender As Object, e As EventArgs)
            DataTouched()
        End Sub
        Private Sub DataTouched()
            mVersion += 1
            Dgv.Invalidate()
        End Sub
        Private Sub TableRowChanged(sender As Object, e As DataRowChangeEventArgs)
            mVersion += 1
            If e.Action = DataRowAction.Add AndAlso mNew IsNot Nothing AndAlso e.Row Is mNew.Row Then
                ' the add-new row became a record: it stays where it is, a new add-new row follows it
                mCache(e.Row) = mNew
                mAll.Add(mNew) : mShown.Add(mNew)
                mNew = Nothing
            ElseIf e.Action <> DataRowAction.Change AndAlso e.Action <> DataRowAction.Commit Then
                mRowsDirty = True
            End If
            Later()
        End Sub

        Private Sub Later()
            If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf Sync))
        End Sub

        ''' <summary>Brings the DataGridView (columns, row count, bars) in line with the settings and data.</summary>
        Friend Sub Sync()
            If mSyncing OrElse mInCommit OrElse IsDisposed Then Return
            mSyncing = True
            Try
                If mRowsDirty Then
                    mRowsDirty = False
                    mAll.Clear() : mShown.Clear()
                    If mDt IsNot Nothing Then
                        For Each r As DataRow In mDt.Rows
                            If r.RowState = DataRowState.Deleted Then Continue For
                            Dim x = Rec(r)
                            mAll.Add(x)
                            If Passes(x) Then mShown.Add(x)
                        Next
                    End If
                End If
                Dim wantNew = mDt IsNot Nothing AndAlso TableDescriptor.AllowNew AndAlso TopLevelGroupOptions.ShowAddNewRecordAfterDetails
                If wantNew AndAlso mNew Is Nothing Then
                    mNew = New Record(mDt.NewRow()) With {.Changed = AddressOf DataTouched}
                ElseIf Not wantNew Then
                    mNew = Nothing
                End If
                Dim sig = Signature()
                If sig <> mSig Then
                    mSig = sig
                    RebuildColumns()
                End If
                Dim want = If(Dgv.ColumnCount = 0, 0, mShown.Count + If(mNew Is Nothing, 0, 1))
                If Dgv.RowCount <> want Then Dgv.RowCount = want
                mNav.Visible = ShowNavigationBar
                UpdateNav()
                Dgv.Invalidate()
            Finally
                mSyncing = False
            End Try
        End Sub

        Private Function Signature() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append(FilterOn).Append(TableOptions.ListBoxSelectionMode).Append(WantTabKey).Append("|")
            For Each v In TableDescriptor.VisibleColumns
                Dim c = TableDescriptor.Columns(v.Name)
                If c Is Nothing Then Continue For
                Dim st = c.Appearance.AnyRecordFieldCell
                sb.Append(c.Name).Append(c.HeaderText).Append(c.Width).Append(c.AllowFilter).Append(st.CellType).Append(st.DisplayMember)
                sb.Append(st.ValueMember).Append(If(st.DataSource Is Nothing, 0, st.DataSource.GetHashCode())).Append("|")
            Next
            Return sb.ToString()
        End Function

        Private Shared Function IsCombo(st As GridTableCellStyleInfo) As Boolean
            Return String.Equals(st.CellType, GridCellTypeName.ComboBox, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub RebuildColumns()
            Dgv.CancelEdit()
            Dgv.RowCount = 0
            Dgv.Columns.Clear()
            For Each v In TableDescriptor.VisibleColumns
                Dim cd = TableDescriptor.Columns(v.Name)
                If cd Is Nothing Then Continue For
                Dim st = cd.Appearance.AnyRecordFieldCell
                Dim c As DataGridViewColumn
                If IsCombo(st) Then
                    Dim cc As New DataGridViewComboBoxColumn With {.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing, .FlatStyle = FlatStyle.Flat}
                    cc.Items.Add("")
                    For Each kv In st.ListItems()
                        If Not cc.Items.Contains(kv.Key) Then cc.Items.Add(kv.Key)
                    Next
                    c = cc
                Else
                    c = New DataGridViewTextBoxColumn
                End If
                c.Name = cd.Name
                c.HeaderText = cd.HeaderText
                ' Header clicks never sort here. Syncfusion's grouping grid sorts a column on a
                ' header click unless sorting is turned off in its options.
                c.SortMode = DataGridViewColumnSortMode.NotSortable
                Dgv.Columns.Add(c)
            Next
            Dgv.MultiSelect = TableOptions.ListBoxSelectionMode = SelectionMode.MultiExtended OrElse TableOptions.ListBoxSelectionMode = SelectionMode.MultiSimple
            Dgv.StandardTab = Not WantTabKey
            BuildFilterBar()
            ApplyWidths()
        End Sub

        ''' <summary>Sizes the columns: raises TableModel.QueryColWidth for columns 0..n, fills ColWidths.</summary>
        Private Sub ApplyWidths()
            Dim w = TableModel.ColWidths.List
            w.Clear()
            For i = 0 To Dgv.ColumnCount
                Dim def = If(i = 0, Dgv.RowHeadersWidth, TableDescriptor.Columns(Dgv.Columns(i - 1).Name).Width)
                Dim e As New GridRowColSizeEventArgs(i, def)
                TableModel.RaiseQueryColWidth(TableModel, e)
                w.Add(If(e.Handled, e.Size, def))
            Next
            For i = 1 To Dgv.ColumnCount
                Dgv.Columns(i - 1).Width = Math.Max(20, w(i))
            Next
            PlaceFilterCombos()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If Dgv.ColumnCount > 0 Then ApplyWidths()
        End Sub
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Later()
        End Sub
        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Dgv.Focus()
        End Sub

        ' ---------------- cells: text, style, values ----------------

        ''' <summary>The displayed text of a record's field (combo lists show the display member, Format applies).</summary>
        Friend Function CellText(r As Record, name As String) As String
            Dim v = r.Row(name)
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            Dim cd = TableDescriptor.Columns(name)
            Dim st = If(cd Is Nothing, New GridTableCellStyleInfo, cd.Appearance.AnyRecordFieldCell)
            If IsCombo(st) Then
                For Each kv In st.ListItems()
                    If Object.Equals(kv.Value, v) OrElse String.Equals(CStr(kv.Value.ToString()), v.ToString()) Then Return kv.Key
                Next
            End If
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                If st.Format <> "" Then Return d.ToString(st.Format)
                Return If(d.TimeOfDay.Ticks = 0, d.ToShortDateString(), d.ToString())
            End If
            If st.Format <> "" AndAlso TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(st.Format, Nothing)
            Return v.ToString()
        End Function

        ''' <summary>Turns edited text into the column's value; False when it does not parse.</summary>
        Private Function ParseValue(name As String, text As String, ByRef value As Object) As Boolean
            Dim col = mDt.Columns(name), st = TableDescriptor.Columns(name).Appearance.AnyRecordFieldCell
            value = text
            If IsCombo(st) Then
                For Each kv In st.ListItems()
                    If kv.Key = text Then value = kv.Value : Exit For
                Next
            End If
            If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso col.DataType IsNot GetType(String)) Then
                value = DBNull.Value
                Return True
            End If
            If col.DataType Is GetType(Date) AndAlso TypeOf value Is String Then
                Dim d As Date
                If st.Format <> "" AndAlso Date.TryParseExact(text, st.Format, Nothing, Globalization.DateTimeStyles.None, d) OrElse Date.TryParse(text, d) Then
                    value = d
                    Return True
                End If
                Return False
            End If
            Try
                value = Convert.ChangeType(value, col.DataType)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function CfMatch(cf As GridConditionalFormatDescriptor, r As DataRow) As Boolean
            If mCfVersion <> mVersion Then mCf.Clear() : mCfVersion = mVersion
            Dim hs As HashSet(Of DataRow) = Nothing
            If Not mCf.TryGetValue(cf, hs) Then
                hs = New HashSet(Of DataRow)
                Try
                    hs.UnionWith(mDt.Select(cf.Expression))
                Catch ex As Exception
                End Try
                mCf(cf) = hs
            End If
            Return hs.Contains(r)
        End Function

        ''' <summary>The style of a cell: column appearance, conditional formats, then the QueryCellStyleInfo event.</summary>
        Friend Function BuildStyle(row As Integer, col As Integer) As GridTableCellStyleInfo
            Dim el = ElementAt(row)
            Dim cd As GridColumnDescriptor = Nothing
            If col >= 1 AndAlso col <= Dgv.ColumnCount Then cd = TableDescriptor.Columns(Dgv.Columns(col - 1).Name)
            Dim st As New GridTableCellStyleInfo
            If cd IsNot Nothing Then
                st.CopyFrom(cd.Appearance.AnyRecordFieldCell)
                st.ReadOnly = cd.ReadOnly
            End If
            Dim type = GridTableCellType.None
            Select Case el.Kind
                Case DisplayElementKind.ColumnHeader : type = GridTableCellType.ColumnHeaderCell
                Case DisplayElementKind.FilterBar : type = GridTableCellType.FilterBarCell
                Case DisplayElementKind.Record : type = If(cd Is Nothing, GridTableCellType.RecordRowHeaderCell, GridTableCellType.RecordFieldCell)
                Case DisplayElementKind.AddNewRecord : type = If(cd Is Nothing, GridTableCellType.AddNewRecordRowHeaderCell, GridTableCellType.AddNewRecordFieldCell)
            End Select
            st.TableCellIdentity = New GridTableCellStyleInfoIdentity(cd, el, type, row, col)
            If cd IsNot Nothing AndAlso el.Kind = DisplayElementKind.Record Then
                For Each cf In TableDescriptor.ConditionalFormats
                    If CfMatch(cf, CType(el, Record).Row) Then
                        ' Only the interior and the text colour of a matching format are copied.
                        ' Syncfusion merges the format's whole appearance, font and alignment
                        ' included, into the cell style.
                        Dim a = cf.Appearance.AnyRecordFieldCell
                        If a.Interior IsNot Nothing Then st.Interior = a.Interior
                        If Not a.TextColor.IsEmpty Then st.TextColor = a.TextColor
                    End If
                Next
            End If
            ' This stub raises QueryCellStyleInfo only for field cells of records and of the
            ' add-new row. Syncfusion raises it for every cell, headers, row headers and
            ' filter-bar cells included, and handlers tell them apart by TableCellIdentity.
            If cd IsNot Nothing AndAlso (el.Kind = DisplayElementKind.Record OrElse el.Kind = DisplayElementKind.AddNewRecord) Then
                RaiseEvent QueryCellStyleInfo(Me, New GridTableCellStyleInfoEventArgs(st))
            End If
            Return st
        End Function

        Private Function CanEdit(row As Integer, col As Integer) As Boolean
            If BrowseOnly OrElse Not TableDescriptor.AllowEdit OrElse ActivateCurrentCellBehavior = GridCellActivateAction.None Then Return False
            Return Not BuildStyle(row, col).ReadOnly AndAlso TypeOf ElementAt(row) Is Record
        End Function

        Private Sub DgvValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim r = RecordAt(e.RowIndex)
            If r IsNot Nothing AndAlso e.ColumnIndex < Dgv.ColumnCount Then e.Value = CellText(r, Dgv.Columns(e.ColumnIndex).Name)
        End Sub

        Private Sub DgvFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim st = BuildStyle(e.RowIndex + First, e.ColumnIndex + 1)
            If st.Interior IsNot Nothing Then
                e.CellStyle.BackColor = st.Interior.BackColor
                e.CellStyle.SelectionBackColor = ControlPaint.Dark(st.Interior.BackColor)
            End If
            If Not st.TextColor.IsEmpty Then
                e.CellStyle.ForeColor = st.TextColor
                e.CellStyle.SelectionForeColor = st.TextColor
            End If
            e.CellStyle.Alignment = If(st.HorizontalAlignment = GridHorizontalAlignment.Right, DataGridViewContentAlignment.MiddleRight,
                If(st.HorizontalAlignment = GridHorizontalAlignment.Center, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleLeft))
            e.CellStyle.WrapMode = If(Appearance.AnyCell.WrapText, DataGridViewTriState.True, DataGridViewTriState.False)
        End Sub

        ' ---------------- current cell and editing ----------------

        Private Sub DgvClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso (ActivateCurrentCellBehavior And GridCellActivateAction.ClickOnCell) <> 0 Then Dgv.BeginEdit(True)
        End Sub

        Private Sub DgvBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
            If Not CanEdit(e.RowIndex + First, e.ColumnIndex + 1) Then
                e.Cancel = True
                Return
            End If
            Dim r = RecordAt(e.RowIndex)
            mEditOrig = CellText(r, Dgv.Columns(e.ColumnIndex).Name)
        End Sub

        Private Sub DgvValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
            If mInCommit OrElse Not Dgv.IsCurrentCellInEditMode Then Return
            If Not Commit(True) Then e.Cancel = True
        End Sub

        Private Sub DgvCurrentChanged(sender As Object, e As EventArgs)
            Dim r = CurrentRecord
            If r IsNot mLastRec Then
                mLastRec = r
                RaiseEvent CurrentRecordContextChange(Me, New CurrentRecordContextChangeEventArgs(CurrentRecordAction.EnterRecord, r))
            End If
            UpdateNav()
        End Sub

        Private Function EditText() As String
            Dim c = Dgv.EditingControl
            Return If(c Is Nothing, mEditOrig, c.Text)
        End Function

        Friend Property ControlText As String
            Get
                If Dgv.IsCurrentCellInEditMode AndAlso Dgv.EditingControl IsNot Nothing Then Return Dgv.EditingControl.Text
                Dim r = CurrentRecord
                If r Is Nothing OrElse Dgv.CurrentCellAddress.X < 0 Then Return ""
                Return CellText(r, Dgv.Columns(Dgv.CurrentCellAddress.X).Name)
            End Get
            Set(value As String)
                If Not Dgv.IsCurrentCellInEditMode Then
                    If Dgv.CurrentCellAddress.X < 0 OrElse Not Dgv.BeginEdit(False) Then Return
                End If
                Dim c = Dgv.EditingControl
                Dim cb = TryCast(c, ComboBox)
                If cb IsNot Nothing AndAlso cb.FindStringExact(value) >= 0 Then
                    cb.SelectedIndex = cb.FindStringExact(value)
                ElseIf c IsNot Nothing Then
                    ' Text outside the list is kept as typed, for the form's validation to judge.
                    If cb IsNot Nothing Then cb.DropDownStyle = ComboBoxStyle.DropDown
                    c.Text = value
                End If
            End Set
        End Property

        ''' <summary>Ends the edit of the current cell: Validating (SetError or Cancel refuses it), the value is
        ''' written to the row (a new DataRow for the add-new row), then Validated, Changed and CurrentRecordContextChange.</summary>
        Friend Function Commit(fromDgv As Boolean) As Boolean
            If Not Dgv.IsCurrentCellInEditMode Then Return True
            Dim text = EditText()
            If text = mEditOrig Then
                If Not fromDgv Then EndDgvEdit()
                Return True
            End If
            mError = Nothing
            Dim ce As New GridTableControlCancelEventArgs(TableControl)
            RaiseEvent TableControlCurrentCellValidating(Me, ce)
            If mError Is Nothing AndAlso ce.Inner.Cancel Then mError = "Valor inválido."
            If mError IsNot Nothing Then
                ShowError(mError)
                Return False
            End If
            text = EditText()
            Dim r = RecordAt(Dgv.CurrentCellAddress.Y), name = Dgv.Columns(Dgv.CurrentCellAddress.X).Name
            Dim value As Object = Nothing
            If r Is Nothing OrElse Not ParseValue(name, text, value) Then
                ShowError("Valor inválido <" & text & ">.")
                Return False
            End If
            r.Row(name) = value
            If r.Row.RowState = DataRowState.Detached Then mDt.Rows.Add(r.Row)
            DataTouched()
            If Not fromDgv Then EndDgvEdit()
            ClearError()
            Dim te As New GridTableControlEventArgs(TableControl)
            RaiseEvent TableControlCurrentCellValidated(Me, te)
            RaiseEvent TableControlCurrentCellChanged(Me, te)
            RaiseEvent CurrentRecordContextChange(Me, New CurrentRecordContextChangeEventArgs(CurrentRecordAction.EndEditComplete, CurrentRecord))
            Return True
        End Function

        Private Sub EndDgvEdit()
            mInCommit = True
            Try
                Dgv.EndEdit()
                If Dgv.IsCurrentCellInEditMode Then Dgv.CancelEdit()
            Finally
                mInCommit = False
            End Try
        End Sub

        Private Sub ShowError(msg As String)
            Dim c = Dgv.CurrentCell
            If c Is Nothing Then Return
            c.ErrorText = msg
            Try
                Dim rc = Dgv.GetCellDisplayRectangle(c.ColumnIndex, c.RowIndex, False)
                mTip.Show(msg, Dgv, rc.Left, rc.Bottom, 4000)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ClearError()
            If Dgv.CurrentCell IsNot Nothing Then Dgv.CurrentCell.ErrorText = ""
            mTip.Hide(Dgv)
        End Sub

        ''' <summary>Commits a pending edit, then makes (row, col) the current cell and selects its record.</summary>
        Friend Function MoveTo(row As Integer, col As Integer, options As GridSetCurrentCellOptions) As Boolean
            mMoves += 1
            Sync()
            If Not Commit(False) Then Return False
            Sync()
            Dim r = row - First
            If r < 0 OrElse r >= Dgv.RowCount OrElse col < 1 OrElse col > Dgv.ColumnCount Then Return False
            Dgv.CurrentCell = Dgv(col - 1, r)
            If Dgv.CurrentCellAddress <> New Point(col - 1, r) Then Return False
            Dgv.ClearSelection()
            Dgv.Rows(r).Selected = True
            If options = GridSetCurrentCellOptions.ScrollInView Then ScrollCurrentInView()
            Return True
        End Function

        Friend Sub ScrollCurrentInView()
            Dim r = Dgv.CurrentCellAddress.Y
            If r < 0 Then Return
            Try
                If r < Dgv.FirstDisplayedScrollingRowIndex OrElse r >= Dgv.FirstDisplayedScrollingRowIndex + Math.Max(1, Dgv.DisplayedRowCount(False)) Then
                    Dgv.FirstDisplayedScrollingRowIndex = r
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Key pressed in the current cell: raises TableControlCurrentCellKeyDown; Enter not handled there
        ''' commits and moves one row down. True when the key is consumed.</summary>
        Friend Function HandleKey(keyData As Keys) As Boolean
            Dim moves = mMoves
            Dim e As New GridTableControlKeyEventArgs(TableControl, New KeyEventArgs(keyData))
            RaiseEvent TableControlCurrentCellKeyDown(Me, e)
            If e.Inner.Handled OrElse mMoves <> moves Then Return True
            If keyData <> Keys.Enter OrElse CurRow < 0 Then Return False
            Dim row = CurRow, col = CurCol
            If Commit(False) Then MoveTo(row + 1, col, GridSetCurrentCellOptions.ScrollInView)
            Return True
        End Function

        ' ---------------- filter bar and navigation bar ----------------

        Private Sub BuildFilterBar()
            mFilterPanel.Controls.Clear()
            mFilterPanel.Visible = FilterOn
            If Not FilterOn Then Return
            For Each c As DataGridViewColumn In Dgv.Columns
                If Not TableDescriptor.Columns(c.Name).AllowFilter Then Continue For
                Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Tag = c.Name, .Name = "filter_" & c.Name}
                FillFilter(cb)
                AddHandler cb.DropDown, Sub(s, e) FillFilter(CType(s, ComboBox))
                AddHandler cb.SelectedIndexChanged, AddressOf FilterChosen
                mFilterPanel.Controls.Add(cb)
            Next
        End Sub

        Private Sub FillFilter(cb As ComboBox)
            mFilling = True
            Try
                Dim name = CStr(cb.Tag), cur As String = Nothing
                mFilters.TryGetValue(name, cur)
                Dim vals = mAll.Select(Function(r) CellText(r, name)).Distinct().OrderBy(Function(s) s).ToList()
                cb.Items.Clear()
                cb.Items.Add(AllText)
                For Each v In vals
                    cb.Items.Add(If(v = "", EmptyText, v))
                Next
                cb.SelectedItem = If(cur Is Nothing, AllText, If(cur = "", EmptyText, cur))
            Finally
                mFilling = False
            End Try
        End Sub

        Private Sub FilterChosen(sender As Object, e As EventArgs)
            If mFilling Then Return
            Dim cb = CType(sender, ComboBox), name = CStr(cb.Tag), v = CStr(cb.SelectedItem)
            If Not Commit(False) Then Dgv.CancelEdit()
            If v Is Nothing OrElse v = AllText Then mFilters.Remove(name) Else mFilters(name) = If(v = EmptyText, "", v)
            mRowsDirty = True
            Dim col = Math.Max(1, CurCol)
            Sync()
            If mShown.Count > 0 Then MoveTo(First, col, GridSetCurrentCellOptions.ScrollInView)
            UpdateNav()
        End Sub

        Private Sub PlaceFilterCombos()
            Dim x = If(Dgv.RowHeadersVisible, Dgv.RowHeadersWidth, 0) - Dgv.HorizontalScrollingOffset
            For Each c As DataGridViewColumn In Dgv.Columns
                For Each cb As Control In mFilterPanel.Controls
                    If CStr(cb.Tag) = c.Name Then cb.SetBounds(x, 1, c.Width, 22)
                Next
                x += c.Width
            Next
        End Sub

        Private Sub UpdateNav()
            Dim i = Dgv.CurrentCellAddress.Y
            Dim pos = If(i < 0, "", If(i >= mShown.Count, "*", (i + 1).ToString()))
            mNavLabel.Text = String.Format("{0}  {1} / {2}", RecordNavigationBar.Label, pos, mShown.Count)
        End Sub

        Private Sub NavClick(sender As Object, e As EventArgs)
            If mShown.Count = 0 Then Return
            Dim i = Math.Max(0, Dgv.CurrentCellAddress.Y)
            Select Case CType(sender, Button).Text
                Case "|<" : i = 0
                Case "<" : i = Math.Max(0, i - 1)
                Case ">" : i = Math.Min(mShown.Count - 1, i + 1)
                Case ">|" : i = mShown.Count - 1
            End Select
            MoveTo(i + First, Math.Max(1, CurCol), GridSetCurrentCellOptions.ScrollInView)
        End Sub
    End Class

    ''' <summary>The grid's table: a DataGridView (reachable as this control) plus the grid's current cell API.</summary>
    Public Class GridTableControl
        Inherits DataGridView
        ''' <summary>
        ''' Here GridTableControl is a DataGridView, whose own row and column indexes start at the
        ''' first record and the first field, with no header or filter-bar rows. Syncfusion's
        ''' GridTableControl is its own grid control and uses the grid numbering throughout.
        ''' </summary>
        Public ReadOnly Property GroupingControl As GridGroupingControl
        Friend Sub New(g As GridGroupingControl)
            _GroupingControl = g
            VirtualMode = True
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            AllowUserToResizeRows = False
            SelectionMode = DataGridViewSelectionMode.FullRowSelect
            EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            Dock = DockStyle.Fill
            BorderStyle = BorderStyle.None
            BackgroundColor = SystemColors.Window
            RowHeadersWidth = 24
            RowTemplate.Height = 22
        End Sub
        Public Shadows ReadOnly Property CurrentCell As GridCurrentCell
            Get
                Return GroupingControl.CurrentCell
            End Get
        End Property
        Public ReadOnly Property TableDescriptor As GridTableDescriptor
            Get
                Return GroupingControl.TableDescriptor
            End Get
        End Property
        ''' <summary>The style of cell (row, col) in the grid's numbering, after QueryCellStyleInfo.</summary>
        Public Function GetTableViewStyleInfo(rowIndex As Integer, colIndex As Integer) As GridTableCellStyleInfo
            Return GroupingControl.BuildStyle(rowIndex, colIndex)
        End Function
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            If GroupingControl.HandleKey(keyData) Then Return True
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function
    End Class
End Namespace
