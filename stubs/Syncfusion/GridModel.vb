' Stand-in for the descriptors, styles, records, collections, event arguments and enums of the grouping grid
' of the Syncfusion component library (namespaces Syncfusion.Grouping, Syncfusion.Windows.Forms.Grid(.Grouping),
' Syncfusion.Windows.Forms, Syncfusion.Drawing), written from the forms' calls. Designer-only members do nothing.
Imports System.ComponentModel
Imports Syncfusion.Windows.Forms.Grid.Grouping

Namespace Syncfusion.Drawing
    ''' <summary>
    ''' Holds plain enums, style and descriptor property bags and event-argument classes, plus thin
    ''' views that forward to a GridGroupingControl. GridTable, GridDisplayElements, GridCurrentCell
    ''' and GridCellRendererBase each keep a reference to that control and read or write through its
    ''' members; the record and display-element reads call its Sync before using its record lists. A
    ''' Record wraps one DataRow and reads or writes it by column name; SetValue stores Nothing as
    ''' DBNull and then runs the Changed callback. GridTableDescriptor.Reset rebuilds both column
    ''' lists from a DataTable's columns, one descriptor per column.
    ''' </summary>
    Public Class BrushInfo
        Public ReadOnly Property BackColor As Color
        Public Sub New(color As Color)
            _BackColor = color
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms
    Public Enum ColorStyles
        None = 0
        Metro = 5
    End Enum
    Public Enum GridVisualStyles
        SystemTheme = 0
        Metro = 5
        Office2016DarkGray = 12
    End Enum
    Public Enum OfficeScrollBars
        None = 0
        Metro = 2
    End Enum
    Public Enum DisplayArrowButtons
        None = 0
        Both = 2
    End Enum
End Namespace

Namespace Syncfusion.Grouping
    Public Enum DisplayElementKind
        None
        Caption
        ColumnHeader
        FilterBar
        Record
        AddNewRecord
    End Enum

    ''' <summary>A displayed row of the grid (column header, filter bar, record, add-new row).</summary>
    Public Class Element
        Private ReadOnly mKind As DisplayElementKind
        Friend Sub New(kind As DisplayElementKind)
            mKind = kind
        End Sub
        Public Overridable ReadOnly Property Kind As DisplayElementKind
            Get
                Return mKind
            End Get
        End Property
    End Class

    ''' <summary>One DataRow of the bound table; the add-new row is a detached DataRow (Kind AddNewRecord).</summary>
    Public Class Record
        Inherits Element
        Friend ReadOnly Row As DataRow
        Friend Changed As Action
        Friend Sub New(row As DataRow)
            MyBase.New(DisplayElementKind.Record)
            Me.Row = row
        End Sub
        Public Overrides ReadOnly Property Kind As DisplayElementKind
            Get
                Return If(Row.RowState = DataRowState.Detached, DisplayElementKind.AddNewRecord, DisplayElementKind.Record)
            End Get
        End Property
        Public Function GetValue(name As String) As Object
            Return Row(name)
        End Function
        Public Sub SetValue(name As String, value As Object)
            Row(name) = If(value Is Nothing, DBNull.Value, value)
            If Changed IsNot Nothing Then Changed()
        End Sub
    End Class

    Public Class RecordsInTableCollection
        Implements IEnumerable
        Private ReadOnly mList As List(Of Record)
        Friend Sub New(list As IEnumerable(Of Record))
            ' The list is copied here, and Records and FilteredRecords build a new collection on
            ' every read, so a collection a caller holds keeps the records of that moment. In the
            ' library, by contrast, the table's record collections are live and follow later
            ' changes to the grid.
            mList = New List(Of Record)(list)
        End Sub
        Default Public ReadOnly Property Item(i As Integer) As Record
            Get
                Return mList(i)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function GetEnumerator() As RecordsInTableCollectionEnumerator
            Return New RecordsInTableCollectionEnumerator(mList)
        End Function
        Private Function GetEnum() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Enumerator over a list of T, with a typed Current.</summary>
    Public Class ListEnumerator(Of T)
        Implements IEnumerator
        Private ReadOnly mList As List(Of T)
        Private mPos As Integer = -1
        Friend Sub New(list As List(Of T))
            mList = list
        End Sub
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            mPos += 1
            Return mPos < mList.Count
        End Function
        Public ReadOnly Property Current As T
            Get
                Return mList(mPos)
            End Get
        End Property
        Private ReadOnly Property CurrentObj As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        Public Sub Reset() Implements IEnumerator.Reset
            mPos = -1
        End Sub
    End Class

    Public Class RecordsInTableCollectionEnumerator
        Inherits ListEnumerator(Of Record)
        Friend Sub New(list As List(Of Record))
            MyBase.New(list)
        End Sub
    End Class

    Public Class SelectedRecord
        Public ReadOnly Property Record As Record
        Friend Sub New(r As Record)
            _Record = r
        End Sub
    End Class

    Public Class SelectedRecordsCollection
        Implements IEnumerable
        Private ReadOnly mList As List(Of SelectedRecord)
        Friend Sub New(list As List(Of SelectedRecord))
            mList = list
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function GetEnumerator() As SelectedRecordsCollectionEnumerator
            Return New SelectedRecordsCollectionEnumerator(mList)
        End Function
        Private Function GetEnum() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SelectedRecordsCollectionEnumerator
        Inherits ListEnumerator(Of SelectedRecord)
        Friend Sub New(list As List(Of SelectedRecord))
            MyBase.New(list)
        End Sub
    End Class

    Public Enum CurrentRecordAction
        None
        EnterRecord
        EndEditComplete
    End Enum

    Public Class CurrentRecordContextChangeEventArgs
        Inherits EventArgs
        Public ReadOnly Property Action As CurrentRecordAction
        Public ReadOnly Property Record As Record
        Friend Sub New(action As CurrentRecordAction, rec As Record)
            _Action = action
            _Record = rec
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid
    Public Enum GridShowButtons
        Hide = 0
        Show = 1
        ShowCurrentCell = 2
        ShowCurrentRow = 3
    End Enum
    Public Enum GridHorizontalAlignment
        Left
        Center
        Right
    End Enum
    Public Enum GridDropDownStyle
        Editable
        Exclusive
        AutoComplete
    End Enum
    Public Enum GridShowCurrentCellBorder
        HideAlways = 0
        AlwaysVisible = 1
        GrayWhenLostFocus = 4
    End Enum
    ''' <summary>How a cell starts editing. None: cells never enter edit mode (the grid is read-only).
    ''' ClickOnCell: a click starts editing; otherwise a double click, F2 or typing does.</summary>
    <Flags> Public Enum GridCellActivateAction
        None = 0
        ClickOnCell = 2
        DblClickOnCell = 4
        SelectAll = 8
    End Enum
    Public Enum GridSetCurrentCellOptions
        None = 0
        ScrollInView = 1
    End Enum
    Public Class GridCellTypeName
        Public Const ComboBox As String = "ComboBox"
        Public Const TextBox As String = "TextBox"
    End Class

    Public Class GridRowColSizeEventArgs
        Inherits EventArgs
        Public ReadOnly Property Index As Integer
        Public Property Size As Integer
        Public Property Handled As Boolean
        Friend Sub New(index As Integer, size As Integer)
            _Index = index
            Me.Size = size
        End Sub
    End Class

    ''' <summary>The current cell of the grid; rows and columns as described in GridGroupingControl.</summary>
    Public Class GridCurrentCell
        Private ReadOnly G As GridGroupingControl
        Public ReadOnly Property Renderer As GridCellRendererBase
        Friend Sub New(g As GridGroupingControl)
            Me.G = g
            _Renderer = New GridCellRendererBase(g)
        End Sub
        Public ReadOnly Property RowIndex As Integer
            Get
                Return G.CurRow
            End Get
        End Property
        Public ReadOnly Property ColIndex As Integer
            Get
                Return G.CurCol
            End Get
        End Property
        Public Function MoveTo(rowIndex As Integer, colIndex As Integer, Optional options As GridSetCurrentCellOptions = GridSetCurrentCellOptions.None) As Boolean
            Return G.MoveTo(rowIndex, colIndex, options)
        End Function
        Public Sub ScrollInView()
            G.ScrollCurrentInView()
        End Sub
        ''' <summary>Called from TableControlCurrentCellValidating: refuses the edit and shows the message.</summary>
        Public Sub SetError(message As String)
            G.mError = message
        End Sub
        ''' <summary>Commits the edit of the current cell (Validating, Validated, Changed); False when refused.</summary>
        Public Function EndEdit() As Boolean
            Return G.Commit(False)
        End Function
    End Class

    Public Class GridCellRendererBase
        Private ReadOnly G As GridGroupingControl
        Friend Sub New(g As GridGroupingControl)
            Me.G = g
        End Sub
        ''' <summary>The text of the current cell being edited; setting it starts an edit of an editable cell.</summary>
        Public Property ControlText As String
            Get
                Return G.ControlText
            End Get
            Set(value As String)
                G.ControlText = value
            End Set
        End Property
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid.Grouping
    Public Enum GridTableCellType
        None
        ColumnHeaderCell
        FilterBarCell
        RecordFieldCell
        RecordRowHeaderCell
        AddNewRecordFieldCell
        AddNewRecordRowHeaderCell
        CaptionCell
        GroupCaptionCell
    End Enum

    Public Class GridTableCellStyleInfoIdentity
        Public ReadOnly Property Column As GridColumnDescriptor
        Public ReadOnly Property DisplayElement As Syncfusion.Grouping.Element
        Public ReadOnly Property TableCellType As GridTableCellType
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColIndex As Integer
        Friend Sub New(col As GridColumnDescriptor, el As Syncfusion.Grouping.Element, type As GridTableCellType, row As Integer, c As Integer)
            _Column = col
            _DisplayElement = el
            _TableCellType = type
            _RowIndex = row
            _ColIndex = c
        End Sub
    End Class

    Public Class GridTableCellStyleInfo
        Public Property Format As String = ""
        Public Property CellType As String = "TextBox"
        Public Property DataSource As Object
        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""
        Public Property ShowButtons As GridShowButtons
        Public Property DropDownStyle As GridDropDownStyle
        Public Property HorizontalAlignment As GridHorizontalAlignment
        Public Property Trimming As StringTrimming
        Public Property WrapText As Boolean
        Public Property Interior As Syncfusion.Drawing.BrushInfo
        Public Property TextColor As Color = Color.Empty
        Public Property [ReadOnly] As Boolean
        Public Property TableCellIdentity As GridTableCellStyleInfoIdentity
        Friend Sub CopyFrom(s As GridTableCellStyleInfo)
            Format = s.Format : CellType = s.CellType : DataSource = s.DataSource
            DisplayMember = s.DisplayMember : ValueMember = s.ValueMember : ShowButtons = s.ShowButtons
            DropDownStyle = s.DropDownStyle : HorizontalAlignment = s.HorizontalAlignment
            Trimming = s.Trimming : WrapText = s.WrapText : Interior = s.Interior : TextColor = s.TextColor
        End Sub
        ''' <summary>The (display text, value) pairs of a ComboBox cell's list.</summary>
        Friend Function ListItems() As List(Of KeyValuePair(Of String, Object))
            Dim res As New List(Of KeyValuePair(Of String, Object))
            Dim src As IEnumerable = If(TypeOf DataSource Is DataTable, CType(DataSource, DataTable).DefaultView, TryCast(DataSource, IEnumerable))
            If src Is Nothing Then Return res
            Dim dm = If(DisplayMember = "", ValueMember, DisplayMember), vm = If(ValueMember = "", DisplayMember, ValueMember)
            For Each it In src
                Dim d = If(dm = "" OrElse Not TypeOf it Is DataRowView, it, CType(it, DataRowView)(dm))
                Dim v = If(vm = "" OrElse Not TypeOf it Is DataRowView, it, CType(it, DataRowView)(vm))
                res.Add(New KeyValuePair(Of String, Object)(If(d Is Nothing, "", d.ToString()), v))
            Next
            Return res
        End Function
    End Class

    Public Class GridAppearance
        Public ReadOnly Property AnyCell As New GridTableCellStyleInfo
        Public ReadOnly Property AnyRecordFieldCell As New GridTableCellStyleInfo
    End Class

    Public Class GridColumnFilterRowOptions
        Public Property AllowCustomFilter As Boolean = True
    End Class

    Public Class GridColumnDescriptor
        Public ReadOnly Property Name As String
        Public Property HeaderText As String
        Public Property Width As Integer = 100
        Public Property [ReadOnly] As Boolean
        Public Property AllowFilter As Boolean = True
        Public ReadOnly Property FilterRowOptions As New GridColumnFilterRowOptions
        Public ReadOnly Property Appearance As New GridAppearance
        Friend Sub New(name As String)
            _Name = name
            HeaderText = name
        End Sub
    End Class

    Public Class GridColumnDescriptorCollection
        Inherits List(Of GridColumnDescriptor)
        Default Public Overloads ReadOnly Property Item(name As String) As GridColumnDescriptor
            Get
                Return Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class GridVisibleColumnDescriptor
        Public ReadOnly Property Name As String
        Friend Sub New(name As String)
            _Name = name
        End Sub
    End Class

    ''' <summary>The shown columns in display order; Remove hides a column (it stays in the table).</summary>
    Public Class GridVisibleColumnDescriptorCollection
        Inherits List(Of GridVisibleColumnDescriptor)
        Public Overloads Sub Remove(name As String)
            RemoveAll(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Sub
    End Class

    Public Class GridConditionalFormatDescriptor
        Public Property Name As String
        ''' <summary>A DataColumn expression evaluated on each row, e.g. "[CHANGED] LIKE 'D*'".</summary>
        Public Property Expression As String
        Public ReadOnly Property Appearance As New GridAppearance
    End Class

    Public Class GridTableDescriptor
        Public ReadOnly Property VisibleColumns As New GridVisibleColumnDescriptorCollection
        Public ReadOnly Property Columns As New GridColumnDescriptorCollection
        Public ReadOnly Property ConditionalFormats As New List(Of GridConditionalFormatDescriptor)
        Public Property AllowEdit As Boolean = True
        Public Property AllowNew As Boolean
        ''' <summary>Column index (see GridGroupingControl) of the n-th visible column.</summary>
        Public Function FieldToColIndex(fieldIndex As Integer) As Integer
            ' In this stub this always adds exactly one, for the row header. The library's mapping
            ' also accounts for group indent columns and for a hidden row header.
            Return fieldIndex + 1
        End Function
        Friend Sub Reset(dt As DataTable)
            VisibleColumns.Clear() : Columns.Clear() : ConditionalFormats.Clear()
            If dt Is Nothing Then Return
            For Each c As DataColumn In dt.Columns
                Columns.Add(New GridColumnDescriptor(c.ColumnName))
                VisibleColumns.Add(New GridVisibleColumnDescriptor(c.ColumnName))
            Next
        End Sub
    End Class

    Public Class GridTableOptions
        Public Property ListBoxSelectionMode As SelectionMode = SelectionMode.One
    End Class

    Public Class GridGroupOptions
        Public Property ShowCaption As Boolean = True
        Public Property ShowFilterBar As Boolean
        Public Property ShowAddNewRecordAfterDetails As Boolean
        Public Property ShowAddNewRecordBeforeDetails As Boolean
    End Class

    Public Class GridRecordNavigationBar
        Public Property Label As String = "Record"
        Public Property AllowAddNew As Boolean
        Public Property DisplayArrowButtons As Syncfusion.Windows.Forms.DisplayArrowButtons
    End Class

    Public Class GridModelColWidths
        Friend ReadOnly List As New List(Of Integer)
        ''' <summary>Sum of the widths of columns from..to (column 0 is the row header).</summary>
        Public Function GetTotal(from As Integer, [to] As Integer) As Integer
            Dim t = 0
            For i = Math.Max(0, from) To Math.Min([to], List.Count - 1)
                t += List(i)
            Next
            Return t
        End Function
    End Class

    Public Class GridModelProperties
        Public Property PrintFrame As Boolean = True
    End Class

    Public Class GridTableModel
        Public Event QueryColWidth(sender As Object, e As GridRowColSizeEventArgs)
        Public ReadOnly Property Properties As New GridModelProperties
        Public ReadOnly Property ColWidths As New GridModelColWidths
        Public Property EnableLegacyStyle As Boolean
        Friend Sub RaiseQueryColWidth(sender As Object, e As GridRowColSizeEventArgs)
            RaiseEvent QueryColWidth(sender, e)
        End Sub
    End Class

    Public Class GridTable
        Private ReadOnly G As GridGroupingControl
        Public Property DefaultCaptionRowHeight As Integer
        Friend Sub New(g As GridGroupingControl)
            Me.G = g
            _DisplayElements = New GridDisplayElements(g)
        End Sub
        ''' <summary>All records of the bound table, in table order.</summary>
        Public ReadOnly Property Records As Syncfusion.Grouping.RecordsInTableCollection
            Get
                G.Sync()
                Return New Syncfusion.Grouping.RecordsInTableCollection(G.mAll)
            End Get
        End Property
        ''' <summary>The records the filter bar lets through, in display order.</summary>
        Public ReadOnly Property FilteredRecords As Syncfusion.Grouping.RecordsInTableCollection
            Get
                G.Sync()
                Return New Syncfusion.Grouping.RecordsInTableCollection(G.mShown)
            End Get
        End Property
        Public ReadOnly Property SelectedRecords As Syncfusion.Grouping.SelectedRecordsCollection
            Get
                Return New Syncfusion.Grouping.SelectedRecordsCollection(G.Selected().ConvertAll(Function(r) New Syncfusion.Grouping.SelectedRecord(r)))
            End Get
        End Property
        Public ReadOnly Property CurrentRecord As Syncfusion.Grouping.Record
            Get
                Return G.CurrentRecord
            End Get
        End Property
        Public ReadOnly Property DisplayElements As GridDisplayElements
    End Class

    ''' <summary>The displayed rows; an element's index is its row index (see GridGroupingControl).</summary>
    Public Class GridDisplayElements
        Private ReadOnly G As GridGroupingControl
        Friend Sub New(g As GridGroupingControl)
            Me.G = g
        End Sub
        Public Function IndexOf(el As Syncfusion.Grouping.Element) As Integer
            G.Sync()
            Return G.RowOf(el)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                G.Sync()
                Return G.RowCountAll
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As Syncfusion.Grouping.Element
            Get
                G.Sync()
                Return G.ElementAt(i)
            End Get
        End Property
    End Class

    Public Class GridTableControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property TableControl As GridTableControl
        Friend Sub New(tc As GridTableControl)
            _TableControl = tc
        End Sub
    End Class
    Public Class GridTableControlCancelEventArgs
        Inherits GridTableControlEventArgs
        Public ReadOnly Property Inner As New CancelEventArgs
        Friend Sub New(tc As GridTableControl)
            MyBase.New(tc)
        End Sub
    End Class
    Public Class GridTableControlKeyEventArgs
        Inherits GridTableControlEventArgs
        Public ReadOnly Property Inner As KeyEventArgs
        Friend Sub New(tc As GridTableControl, k As KeyEventArgs)
            MyBase.New(tc)
            _Inner = k
        End Sub
    End Class
    Public Class GridTableCellStyleInfoEventArgs
        Inherits EventArgs
        Public ReadOnly Property Style As GridTableCellStyleInfo
        Public ReadOnly Property TableCellIdentity As GridTableCellStyleInfoIdentity
        Friend Sub New(st As GridTableCellStyleInfo)
            _Style = st
            _TableCellIdentity = st.TableCellIdentity
        End Sub
    End Class
End Namespace

Namespace Syncfusion.GridHelperClasses
    ''' <summary>Stand-in for the dynamic filter helper: WireGrid turns on the grid's filter bar lists.</summary>
    Public Class GridDynamicFilter
        Public Sub WireGrid(grid As GridGroupingControl)
            ' In this stub this only sets a flag on the grid. The library's helper also attaches
            ' its own filter-bar cell types and the custom filter dialog to the grid.
            grid.mFilterWired = True
        End Sub
    End Class
End Namespace
