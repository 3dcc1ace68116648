Namespace Infrastructure.Control

    ''' <summary>
    ''' Grid that enables its Add and Remove buttons by the user's rights and keeps the user on a
    ''' row that failed validation until it is corrected or removed.
    ''' </summary>
    Public Class WICDataGridView
        Inherits DataGridView

        Private _addRowButton As Button = Nothing
        Private _removeRowButton As Button = Nothing
        Private _canAdd As Boolean = False
        Private _canDelete As Boolean = False
        Private _rowValid As Boolean = True
        Private _boundSource As BindingSource = Nothing
        Private _movingCurrentCell As Boolean = False
        Private _addingNew As Boolean = False
        Private _takingFirstCell As Boolean = False
        Private ReadOnly _hiddenWidths As New Dictionary(Of DataGridViewColumn, Integer)

        ''' <summary>Enabled when the user can add. May be Nothing.</summary>
        Public Property AddRowButton() As Button
            Get
                Return _addRowButton
            End Get
            Set(ByVal value As Button)
                _addRowButton = value
                Me.RefreshButtons()
            End Set
        End Property

        ''' <summary>
        ''' Enabled when the user can delete and the grid has rows, again whenever another cell
        ''' becomes current. May be Nothing.
        ''' </summary>
        Public Property RemoveRowButton() As Button
            Get
                Return _removeRowButton
            End Get
            Set(ByVal value As Button)
                _removeRowButton = value
                Me.RefreshButtons()
            End Set
        End Property

        ''' <summary>False while the row RowEditing holds an error; True releases that row.</summary>
        Public Property RowValid() As Boolean
            Get
                Return _rowValid
            End Get
            Set(ByVal value As Boolean)
                _rowValid = value
                If value Then
                    Me.RowEditing = -1
                End If
            End Set
        End Property

        ''' <summary>The row the user is held on while RowValid is False; -1 for none.</summary>
        Public Property RowEditing() As Integer = -1

        Public Sub SetSecurity(ByVal canAdd As Boolean, ByVal canEdit As Boolean, ByVal canDelete As Boolean)
            _canAdd = canAdd
            _canDelete = canDelete
            If Me.ReadOnly = canEdit Then
                Me.ReadOnly = Not canEdit
            End If
            Me.RefreshButtons()
        End Sub

        ''' <summary>The grid's plain style: no column sorts.</summary>
        Public Sub SetGridStyle()
            For Each column As DataGridViewColumn In Me.Columns
                column.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End Sub

        ''' <summary>
        ''' Rows of the bound list, which can differ from RowCount while the grid is still taking
        ''' in a change of that list; RowCount when the grid is not bound.
        ''' </summary>
        Private ReadOnly Property ListRowCount() As Integer
            Get
                If _boundSource IsNot Nothing Then
                    Return _boundSource.Count
                End If
                Return Me.RowCount
            End Get
        End Property

        Private Sub RefreshButtons()
            If _addRowButton IsNot Nothing Then
                _addRowButton.Enabled = _canAdd
            End If
            If _removeRowButton IsNot Nothing Then
                _removeRowButton.Enabled = _canDelete AndAlso Me.ListRowCount > 0
            End If
        End Sub

        Protected Overrides Sub OnRowsAdded(ByVal e As DataGridViewRowsAddedEventArgs)
            MyBase.OnRowsAdded(e)
            Me.RefreshButtons()
        End Sub

        Protected Overrides Sub OnCurrentCellChanged(ByVal e As EventArgs)
            MyBase.OnCurrentCellChanged(e)
            Me.RefreshButtons()
        End Sub

        Protected Overrides Sub OnRowsRemoved(ByVal e As DataGridViewRowsRemovedEventArgs)
            MyBase.OnRowsRemoved(e)
            Me.RefreshButtons()
        End Sub

        Protected Overrides Sub OnDataBindingComplete(ByVal e As DataGridViewBindingCompleteEventArgs)
            MyBase.OnDataBindingComplete(e)
            Me.FollowColumnVisibility()
            Me.RefreshButtons()
        End Sub

        ''' <summary>
        ''' A text box editor takes at most its column's MaxInputLength characters (Mono does not
        ''' hand it on).
        ''' </summary>
        Protected Overrides Sub OnEditingControlShowing(ByVal e As DataGridViewEditingControlShowingEventArgs)
            Dim column As DataGridViewTextBoxColumn = TryCast(Me.CurrentCell.OwningColumn, DataGridViewTextBoxColumn)
            If column IsNot Nothing AndAlso TypeOf e.Control Is TextBox Then
                CType(e.Control, TextBox).MaxLength = column.MaxInputLength
            End If
            MyBase.OnEditingControlShowing(e)
        End Sub

        ''' <summary>
        ''' Combo box columns get cells that map between an item's value and its text.
        ''' </summary>
        Protected Overrides Sub OnColumnAdded(ByVal e As DataGridViewColumnEventArgs)
            MyBase.OnColumnAdded(e)
            If TypeOf e.Column Is DataGridViewComboBoxColumn AndAlso Not TypeOf e.Column.CellTemplate Is ValueComboBoxCell Then
                e.Column.CellTemplate = New ValueComboBoxCell()
            End If
        End Sub

        ''' <summary>
        ''' A hidden column is kept 2 pixels wide and gets its width back when shown (checked
        ''' on binding and when the current cell moves): Mono counts hidden columns when it scrolls
        ''' the current cell into view, and then stops painting the frozen column.
        ''' </summary>
        Private Sub FollowColumnVisibility()
            For Each column As DataGridViewColumn In Me.Columns
                If Not column.Visible AndAlso Not _hiddenWidths.ContainsKey(column) Then
                    _hiddenWidths(column) = column.Width
                    column.MinimumWidth = 2
                    column.Width = 2
                ElseIf column.Visible AndAlso _hiddenWidths.ContainsKey(column) Then
                    column.Width = _hiddenWidths(column)
                    _hiddenWidths.Remove(column)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Follows the bound BindingSource: when its source or member changes, the grid binds
        ''' again so its columns take the new list's properties (Mono maps them only on binding).
        ''' </summary>
        Protected Overrides Sub OnDataSourceChanged(ByVal e As EventArgs)
            MyBase.OnDataSourceChanged(e)
            If _boundSource IsNot Nothing Then
                RemoveHandler _boundSource.DataSourceChanged, AddressOf Me.BoundSource_Changed
                RemoveHandler _boundSource.DataMemberChanged, AddressOf Me.BoundSource_Changed
                RemoveHandler _boundSource.PositionChanged, AddressOf Me.BoundSource_PositionChanged
                RemoveHandler _boundSource.AddingNew, AddressOf Me.BoundSource_AddingNew
                RemoveHandler _boundSource.ListChanged, AddressOf Me.BoundSource_ListChanged
            End If
            _boundSource = TryCast(Me.DataSource, BindingSource)
            If _boundSource IsNot Nothing Then
                AddHandler _boundSource.DataSourceChanged, AddressOf Me.BoundSource_Changed
                AddHandler _boundSource.DataMemberChanged, AddressOf Me.BoundSource_Changed
                AddHandler _boundSource.PositionChanged, AddressOf Me.BoundSource_PositionChanged
                AddHandler _boundSource.AddingNew, AddressOf Me.BoundSource_AddingNew
                AddHandler _boundSource.ListChanged, AddressOf Me.BoundSource_ListChanged
            End If
        End Sub

        Private Sub BoundSource_AddingNew(ByVal sender As Object, ByVal e As AddingNewEventArgs)
            _addingNew = True
        End Sub

        ''' <summary>
        ''' The buttons follow the bound list (Mono raises no RowsAdded for rows that come from the
        ''' list), and a row added by AddNew becomes the current one (Mono's BindingSource leaves
        ''' the position).
        ''' </summary>
        Private Sub BoundSource_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            Me.RefreshButtons()
            If _addingNew AndAlso e.ListChangedType = ListChangedType.ItemAdded Then
                _addingNew = False
                _boundSource.Position = e.NewIndex
                Me.BoundSource_PositionChanged(sender, e)
            End If
        End Sub

        ''' <summary>
        ''' The current row follows the bound source's position, e.g. onto a row just added.
        ''' </summary>
        Private Sub BoundSource_PositionChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim position As Integer = _boundSource.Position
            If position < 0 OrElse position >= Me.RowCount OrElse (Me.CurrentCell IsNot Nothing AndAlso Me.CurrentCell.RowIndex = position) Then Return
            Dim column As Integer = If(Me.CurrentCell Is Nothing, 0, Me.CurrentCell.ColumnIndex)
            Me.CurrentCell = Me.Rows(position).Cells(column)
        End Sub

        Private Sub BoundSource_Changed(ByVal sender As Object, ByVal e As EventArgs)
            Dim source As BindingSource = _boundSource
            Me.DataSource = Nothing
            Me.DataSource = source
        End Sub

        ''' <summary>
        ''' An open edit is cancelled when the grid drops its current cell (its list was reset or
        ''' emptied, so the edit's row may now show another item); one that leaves its row is
        ''' committed first, so the row is validated before the current cell may leave it. While
        ''' RowValid is False the current cell cannot leave the row RowEditing for another row
        ''' (Mono raises no RowValidating to cancel); cells of that row can still be chosen.
        ''' Nothing is held while the grid is still taking in a change of its list, such as the
        ''' removal of that row.
        ''' </summary>
        Protected Overrides Function SetCurrentCellAddressCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, _
            ByVal setAnchorCellAddress As Boolean, ByVal validateCurrentCell As Boolean, ByVal throughMouseClick As Boolean) As Boolean
            If Me.IsCurrentCellInEditMode AndAlso rowIndex <> Me.CurrentCellAddress.Y Then
                If rowIndex < 0 Then
                    Me.CancelEdit()
                ElseIf Not Me.EndEdit() OrElse rowIndex >= Me.RowCount Then
                    Return False
                End If
            End If
            Dim gridRows As Integer = Me.RowCount - If(Me.NewRowIndex >= 0, 1, 0)
            If Not _rowValid AndAlso Me.RowEditing >= 0 AndAlso Me.RowEditing < gridRows AndAlso gridRows = Me.ListRowCount _
                AndAlso Me.CurrentCellAddress.Y = Me.RowEditing AndAlso rowIndex >= 0 AndAlso rowIndex <> Me.RowEditing Then
                Return False
            End If
            Me.FollowColumnVisibility()
            _movingCurrentCell = True
            _takingFirstCell = Me.CurrentCellAddress.Y < 0
            Try
                Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
            Finally
                _movingCurrentCell = False
            End Try
        End Function

        ''' <summary>
        ''' With EditOnEnter a cell that becomes current opens its editor only while the grid has
        ''' the focus, and not when it is the first current cell after the rows were bound or
        ''' reset (Mono opens it also then); an explicit call always opens it.
        ''' </summary>
        Public Overrides Function BeginEdit(ByVal selectAll As Boolean) As Boolean
            If _movingCurrentCell AndAlso (_takingFirstCell OrElse Not Me.ContainsFocus) Then Return False
            Return MyBase.BeginEdit(selectAll)
        End Function

    End Class

    ''' <summary>
    ''' A combo box cell that shows the text of the item its value selects and reads a chosen
    ''' item's text back as that item's value (Mono shows and reads the value itself).
    ''' </summary>
    Public Class ValueComboBoxCell
        Inherits DataGridViewComboBoxCell

        Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, _
            ByVal valueTypeConverter As TypeConverter, ByVal formattedValueTypeConverter As TypeConverter, ByVal context As DataGridViewDataErrorContexts) As Object
            Dim item As Object = Me.FindItem(Me.OwningColumnMember(False), value)
            If item IsNot Nothing Then Return TypeDescriptor.GetProperties(item)(Me.OwningColumnMember(True)).GetValue(item)
            Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
        End Function

        Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, _
            ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
            Dim item As Object = Me.FindItem(Me.OwningColumnMember(True), CStr(formattedValue))
            If item IsNot Nothing Then Return TypeDescriptor.GetProperties(item)(Me.OwningColumnMember(False)).GetValue(item)
            Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        End Function

        ''' <summary>
        ''' The column's DisplayMember (True) or ValueMember (False).
        ''' </summary>
        Private Function OwningColumnMember(ByVal display As Boolean) As String
            Dim column As DataGridViewComboBoxColumn = CType(Me.OwningColumn, DataGridViewComboBoxColumn)
            Return If(display, column.DisplayMember, column.ValueMember)
        End Function

        ''' <summary>
        ''' The first item of the column's list whose member equals the value; Nothing when none does.
        ''' </summary>
        Private Function FindItem(ByVal member As String, ByVal value As Object) As Object
            Dim column As DataGridViewComboBoxColumn = TryCast(Me.OwningColumn, DataGridViewComboBoxColumn)
            If column Is Nothing OrElse Not TypeOf column.DataSource Is IList OrElse String.IsNullOrEmpty(member) OrElse value Is Nothing Then Return Nothing
            For Each item As Object In CType(column.DataSource, IList)
                Dim itemValue As Object = TypeDescriptor.GetProperties(item)(member).GetValue(item)
                If TypeOf value Is String Then itemValue = CStr(itemValue)
                If Object.Equals(itemValue, value) Then Return item
            Next
            Return Nothing
        End Function
    End Class

End Namespace
