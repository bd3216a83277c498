' Stand-in for DevExpress, written for this project: the XtraGrid grid its field-mapping page uses,
' shown through a Windows Forms DataGridView.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base

Namespace DevExpress.XtraGrid

    ''' <summary>Shows its DataSource list through its MainView.</summary>
    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        ''' <summary>
        ''' The inner DataGridView is read-only, so cells are never edited in place here. XtraGrid's
        ''' GridView edits cells by default unless OptionsBehavior.Editable or a column's
        ''' OptionsColumn.AllowEdit is turned off, and this stub never reads either flag.
        ''' </summary>
        Friend ReadOnly Grid As New GridBox With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AutoGenerateColumns = False,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
            .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = SystemColors.Window}
        Private _view As BaseView
        Private _source As Object

        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
            Controls.Add(Grid)
        End Sub

        Public ReadOnly Property ViewCollection As New RangeCollection(Of BaseView)
        Public ReadOnly Property RepositoryItems As New RangeCollection(Of RepositoryItem)

        Public Property MainView As BaseView
            Get
                Return _view
            End Get
            Set(view As BaseView)
                _view = view
                view.GridControl = Me
                view.Reload()
            End Set
        End Property

        ''' <summary>An IList; setting it, even to the same list, shows its current contents.</summary>
        Public Property DataSource As Object
            Get
                Return _source
            End Get
            Set(source As Object)
                _source = source
                _view?.Reload()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _view?.Reload()
        End Sub
    End Class

    ' Mono's DataGridView rebinds, and moves its current cell, when its handle is made and when the
    ' binding context changes (as when the form is first shown), even with no data bound: the cell
    ' is put back.
    Friend Class GridBox
        Inherits DataGridView

        Friend Rebinding As Boolean

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            KeepCell(Sub() MyBase.OnHandleCreated(e))
        End Sub

        Protected Overrides Sub OnBindingContextChanged(e As EventArgs)
            KeepCell(Sub() MyBase.OnBindingContextChanged(e))
        End Sub

        Private Sub KeepCell(rebind As Action)
            Dim cell = CurrentCellAddress
            Rebinding = True
            rebind()
            If cell.Y >= 0 AndAlso cell.Y < RowCount AndAlso cell.X >= 0 AndAlso cell.X < ColumnCount Then CurrentCell = Rows(cell.Y).Cells(cell.X)
            Rebinding = False
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class GridColumn
        Public Property Name As String
        Public Property Caption As String
        Public Property FieldName As String
        ''' <summary>A new column stays hidden until Visible is set.</summary>
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
        Public Property Width As Integer
        Public Property MinWidth As Integer
        Public Property MaxWidth As Integer
        ''' <summary>The editor drawn in the column's cells; a RepositoryItemButtonEdit draws its button.</summary>
        Public Property ColumnEdit As RepositoryItem
        Public ReadOnly Property OptionsColumn As New OptionsColumn()
    End Class

    ' The grid only displays its rows, so nothing is edited in place.
    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Class BaseView
        Implements ISupportInitialize

        Private _grid As GridControl

        Public Property Name As String

        Public Property GridControl As GridControl
            Get
                Return _grid
            End Get
            Set(grid As GridControl)
                If grid Is _grid Then Return
                _grid = grid
                Attach(grid)
            End Set
        End Property

        Friend Overridable Sub Attach(grid As GridControl)
        End Sub

        Friend Overridable Sub Reload()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs

        Friend Sub New(focusedRowHandle As Integer)
            Me.FocusedRowHandle = focusedRowHandle
        End Sub

        Public ReadOnly Property FocusedRowHandle As Integer
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class CustomRowCellEditEventArgs
        Inherits EventArgs

        Friend Sub New(rowHandle As Integer, column As GridColumn, item As RepositoryItem)
            Me.RowHandle = rowHandle
            Me.Column = column
            RepositoryItem = item
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public Property RepositoryItem As RepositoryItem
    End Class

    Public Class GridViewAppearances
        Public ReadOnly Property FocusedCell As New AppearanceObject()
        ''' <summary>The focused row while the grid has focus.</summary>
        Public ReadOnly Property FocusedRow As New AppearanceObject()
        Public ReadOnly Property SelectedRow As New AppearanceObject()
        ''' <summary>The focused row while the grid does not have focus.</summary>
        Public ReadOnly Property HideSelectionRow As New AppearanceObject()
    End Class

    ''' <summary>
    ''' Of the option classes, this stub reads only OptionsView.ShowIndicator and
    ''' OptionsCustomization.AllowColumnMoving, in Reload; the rest are only stored, so setting them
    ''' changes nothing on screen, unlike XtraGrid, where they turn its group panel, filtering, find
    ''' panel and menus on or off.
    ''' </summary>
    Public Class GridOptionsBehavior
        Public Property AlignGroupSummaryInGroupRow As DefaultBoolean
        Public Property AllowAddRows As DefaultBoolean
        Public Property AllowDeleteRows As DefaultBoolean
        Public Property AllowFixedGroups As DefaultBoolean
        Public Property AllowGroupExpandAnimation As DefaultBoolean
        Public Property AllowPartialGroups As DefaultBoolean
        Public Property Editable As Boolean = True
        Public Property [ReadOnly] As Boolean
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
    End Class

    Public Class GridOptionsFilter
        Public Property AllowColumnMRUFilterList As Boolean = True
        Public Property AllowFilterEditor As Boolean = True
        Public Property AllowMRUFilterList As Boolean = True
    End Class

    Public Class GridOptionsFind
        Public Property AllowFindPanel As Boolean = True
    End Class

    Public Class GridOptionsMenu
        Public Property EnableGroupPanelMenu As Boolean = True
        Public Property ShowAddNewSummaryItem As DefaultBoolean
        Public Property ShowAutoFilterRowItem As Boolean = True
        Public Property ShowGroupSortSummaryItems As Boolean = True
        Public Property ShowSplitItem As Boolean = True
    End Class

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
    End Class

    ''' <summary>
    ''' Rows are the items of the grid's DataSource list, in list order: the row handle is the index.
    ''' Visible columns show the item property named by their FieldName.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        Private Const InvalidRowHandle As Integer = Integer.MinValue
        Private _grid As GridBox
        Private _list As IList
        Private _focused As Integer = InvalidRowHandle
        Private _syncing As Boolean

        Public Event FocusedRowChanged(sender As Object, e As FocusedRowChangedEventArgs)
        Public Event LostFocus As EventHandler
        Public Event CustomRowCellEdit(sender As Object, e As CustomRowCellEditEventArgs)

        Public ReadOnly Property Columns As New RangeCollection(Of GridColumn)
        Public ReadOnly Property Appearance As New GridViewAppearances()
        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior()
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization()
        Public ReadOnly Property OptionsFilter As New GridOptionsFilter()
        Public ReadOnly Property OptionsFind As New GridOptionsFind()
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu()
        Public ReadOnly Property OptionsView As New GridOptionsView()
        Public Property RowHeight As Integer = -1

        Public ReadOnly Property RowCount As Integer
            Get
                Return If(_list Is Nothing, 0, _list.Count)
            End Get
        End Property

        Public ReadOnly Property DataRowCount As Integer
            Get
                Return RowCount
            End Get
        End Property

        ''' <summary>Integer.MinValue while there are no rows; an out-of-range handle is ignored.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return _focused
            End Get
            Set(handle As Integer)
                FocusRow(handle)
            End Set
        End Property

        Public Function GetRow(rowHandle As Integer) As Object
            Return If(rowHandle >= 0 AndAlso rowHandle < RowCount, _list(rowHandle), Nothing)
        End Function

        Public Function GetRowCellValue(rowHandle As Integer, fieldName As String) As Object
            Dim row = GetRow(rowHandle)
            If row Is Nothing OrElse String.IsNullOrEmpty(fieldName) Then Return Nothing
            Return TypeDescriptor.GetProperties(row).Find(fieldName, False)?.GetValue(row)
        End Function

        ''' <summary>Sets the focused item's property, if it has a writable one of that name, and redraws the row.</summary>
        Public Sub SetFocusedRowCellValue(fieldName As String, value As Object)
            Dim row = GetRow(_focused)
            If row Is Nothing Then Return
            Dim prop = TypeDescriptor.GetProperties(row).Find(fieldName, False)
            If prop IsNot Nothing AndAlso Not prop.IsReadOnly Then prop.SetValue(row, value)
            FillRow(_focused)
        End Sub

        Public Sub MoveFirst()
            If RowCount > 0 Then FocusRow(0)
        End Sub

        Public Sub MoveLast()
            If RowCount > 0 Then FocusRow(RowCount - 1)
        End Sub

        Public Sub BestFitColumns()
            For Each col As DataGridViewColumn In _grid.Columns
                _grid.AutoResizeColumn(col.Index, DataGridViewAutoSizeColumnMode.AllCells)
                Dim column = CType(col.Tag, GridColumn)
                If column.MaxWidth > 0 AndAlso col.Width > column.MaxWidth Then col.Width = column.MaxWidth
            Next
        End Sub

        Public Sub Focus()
            _grid.Focus()
        End Sub

        Friend Overrides Sub Attach(grid As GridControl)
            _grid = grid.Grid
            AddHandler _grid.CurrentCellChanged, AddressOf CurrentCellMoved
            AddHandler _grid.CellFormatting, AddressOf FormatCell
            AddHandler _grid.CellPainting, AddressOf PaintCell
            AddHandler _grid.CellMouseClick, AddressOf ClickCell
            AddHandler _grid.GotFocus, Sub() _grid.Invalidate()
            AddHandler _grid.LostFocus, AddressOf GridLostFocus
        End Sub

        ' Builds the grid's columns from the visible GridColumns and its rows from the list; focus
        ' goes to the first row.
        Friend Overrides Sub Reload()
            If _grid Is Nothing Then Return
            _list = TryCast(GridControl.DataSource, IList)
            _syncing = True
            _grid.Rows.Clear()
            _grid.Columns.Clear()
            _grid.RowHeadersVisible = OptionsView.ShowIndicator
            _grid.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
            If RowHeight > 0 Then _grid.RowTemplate.Height = RowHeight
            For Each column In Columns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex)
                ' Every column is made NotSortable, so clicking a header never sorts the rows,
                ' unlike XtraGrid, where a header click sorts by that column by default.
                Dim col As New DataGridViewTextBoxColumn With {
                    .Name = column.Name, .Tag = column, .SortMode = DataGridViewColumnSortMode.NotSortable,
                    .HeaderText = If(String.IsNullOrEmpty(column.Caption), column.FieldName, column.Caption)}
                If column.MinWidth > 2 Then col.MinimumWidth = column.MinWidth
                If column.Width > 0 Then col.Width = column.Width
                _grid.Columns.Add(col)
            Next
            If RowCount > 0 AndAlso _grid.Columns.Count > 0 Then _grid.Rows.Add(RowCount)
            For handle = 0 To RowCount - 1
                FillRow(handle)
            Next
            _syncing = False
            FocusRow(If(RowCount > 0, 0, InvalidRowHandle))
        End Sub

        Private Sub FillRow(handle As Integer)
            If handle < 0 OrElse handle >= _grid.Rows.Count Then Return
            For Each col As DataGridViewColumn In _grid.Columns
                Dim column = CType(col.Tag, GridColumn)
                Dim cell = _grid.Rows(handle).Cells(col.Index)
                cell.Value = GetRowCellValue(handle, column.FieldName)
                Dim buttons = TryCast(CellEditor(handle, column), RepositoryItemButtonEdit)
                cell.ToolTipText = If(buttons?.Buttons.FirstOrDefault()?.ToolTip, "")
            Next
        End Sub

        Private Function CellEditor(handle As Integer, column As GridColumn) As RepositoryItem
            Dim e As New CustomRowCellEditEventArgs(handle, column, column.ColumnEdit)
            RaiseEvent CustomRowCellEdit(Me, e)
            Return e.RepositoryItem
        End Function

        Private Sub FocusRow(handle As Integer)
            If handle <> InvalidRowHandle AndAlso (handle < 0 OrElse handle >= RowCount) Then Return
            If handle <> InvalidRowHandle AndAlso handle < _grid.Rows.Count AndAlso
               (_grid.CurrentCell Is Nothing OrElse _grid.CurrentCell.RowIndex <> handle) Then
                _syncing = True
                _grid.CurrentCell = _grid.Rows(handle).Cells(If(_grid.CurrentCell?.ColumnIndex, 0))
                _syncing = False
            End If
            If handle = _focused Then Return
            _focused = handle
            _grid.Invalidate()
            If handle <> InvalidRowHandle Then RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(handle))
        End Sub

        Private Sub CurrentCellMoved(sender As Object, e As EventArgs)
            If Not _syncing AndAlso Not _grid.Rebinding AndAlso _grid.CurrentCell IsNot Nothing Then FocusRow(_grid.CurrentCell.RowIndex)
        End Sub

        Private Sub GridLostFocus(sender As Object, e As EventArgs)
            RaiseEvent LostFocus(Me, EventArgs.Empty)
            _grid.Invalidate()
        End Sub

        ' The focused row takes FocusedRow's look while the grid has focus, HideSelectionRow's otherwise.
        Private Sub FormatCell(sender As Object, e As DataGridViewCellFormattingEventArgs)
            ' Only FocusedRow and HideSelectionRow are applied, and only their back colour and
            ' font; FocusedCell and SelectedRow are never used and the fore colour stays the
            ' cell's own, whereas XtraGrid applies each of these appearances, fore colour
            ' included.
            If e.RowIndex <> _focused Then Return
            Dim focused = _grid.ContainsFocus
            Dim look = If(focused, Appearance.FocusedRow, Appearance.HideSelectionRow)
            If look.Options.UseBackColor Then
                e.CellStyle.SelectionBackColor = look.BackColor
                e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
            ElseIf Not focused Then
                e.CellStyle.SelectionBackColor = SystemColors.ControlLight
                e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
            End If
            If look.Options.UseFont AndAlso look.Font IsNot Nothing Then e.CellStyle.Font = look.Font
        End Sub

        Private Sub PaintCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim editor = TryCast(CellEditor(e.RowIndex, CType(_grid.Columns(e.ColumnIndex).Tag, GridColumn)), RepositoryItemButtonEdit)
            If editor Is Nothing Then Return
            e.PaintBackground(e.ClipBounds, True)
            ' Only the first visible button is drawn, stretched over the whole cell, and the
            ' cell's text is not painted; XtraGrid's ButtonEdit shows the cell's text with its
            ' visible buttons beside it.
            Dim button = editor.Buttons.FirstOrDefault(Function(b) b.Visible)
            Dim bounds = e.CellBounds
            bounds.Inflate(-2, -2)
            ButtonRenderer.DrawButton(e.Graphics, bounds, If(button?.Caption, ""), e.CellStyle.Font, False,
                                      If(button IsNot Nothing AndAlso button.Enabled, PushButtonState.Normal, PushButtonState.Disabled))
            e.Handled = True
        End Sub

        ' Clicking a cell drawn as a button raises that editor's Click, once the row has taken focus.
        Private Sub ClickCell(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.Button <> MouseButtons.Left Then Return
            Dim editor = TryCast(CellEditor(e.RowIndex, CType(_grid.Columns(e.ColumnIndex).Tag, GridColumn)), RepositoryItemButtonEdit)
            If editor IsNot Nothing AndAlso editor.Buttons.Any(Function(b) b.Visible AndAlso b.Enabled) Then
                FocusRow(e.RowIndex)
                editor.RaiseClick()
            End If
        End Sub
    End Class

End Namespace
