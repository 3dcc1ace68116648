Namespace Infrastructure.Control

    ''' <summary>
    ''' Date picker that edits a DataGridViewDatePickerColumn cell. When its column allows it, it
    ''' can also hold no date.
    ''' </summary>
    Public Class WICDateTimePicker
        Inherits DateTimePicker
        Implements IDataGridViewEditingControl

        ''' <summary>How a date column binds; both kinds show the date as text in its format.</summary>
        Public Enum BindTypes
            Value
            [ToString]
        End Enum

        ''' <summary>
        ''' Set while SetDate assigns Value, so that OnValueChanged neither ends the no-date state
        ''' nor marks the cell dirty. Without it, merely loading a cell would count as a user edit.
        ''' </summary>
        Private _loading As Boolean = False
        ''' <summary>
        ''' True while the box shows no date. Value still holds a date (today or the last one set),
        ''' but the formatted value is then empty.
        ''' </summary>
        Private _isNull As Boolean = False
        Private _canBeNull As Boolean = False
        ''' <summary>
        ''' Used both as CustomFormat and for the formatted text, so what the box shows and what the
        ''' cell receives agree.
        ''' </summary>
        Private _dateFormat As String = String.Empty

        Public Sub New()
            MyBase.New()
            ' Custom format is needed for CustomFormat, whether the column's format or a blank, to
            ' take effect.
            Me.Format = DateTimePickerFormat.Custom
        End Sub

        ''' <summary>Shows the date in the given format; Nothing shows no date, or today when not allowed.</summary>
        Friend Sub SetDate(ByVal value As Date?, ByVal dateFormat As String, ByVal canBeNull As Boolean)
            _loading = True
            Try
                _dateFormat = dateFormat
                _canBeNull = canBeNull
                ' A DateTimePicker always holds a date, so a missing one falls back to today. For
                ' example, Nothing with canBeNull False shows today's date in the format; with
                ' canBeNull True, SetNull then blanks the box.
                Me.Value = If(value.HasValue, value.Value, Date.Today)
                Me.SetNull(Not value.HasValue AndAlso canBeNull)
            Finally
                _loading = False
            End Try
            ' Reset after loading so that a freshly loaded cell starts out unchanged.
            Me.EditingControlValueChanged = False
        End Sub

        Private Sub SetNull(ByVal value As Boolean)
            _isNull = value
            ' A blank format shows an empty box.
            Me.CustomFormat = If(value, " ", _dateFormat)
        End Sub

        Private Sub NotifyChanged()
            ' Marking the current cell dirty lets the grid commit the date when the edit ends. The
            ' grid is Nothing while the picker is not hosted in one.
            Me.EditingControlValueChanged = True
            If Me.EditingControlDataGridView IsNot Nothing Then
                Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
            End If
        End Sub

        Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
            MyBase.OnValueChanged(eventargs)
            If Not _loading Then
                ' Any change the user makes to the date ends the no-date state, so picking a date
                ' after Delete shows it again.
                Me.SetNull(False)
                Me.NotifyChanged()
            End If
        End Sub

        ''' <summary>Delete clears the date when the column allows no date.</summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            ' When the column does not allow an empty date, Delete is left to the picker.
            If e.KeyCode = Keys.Delete AndAlso _canBeNull Then
                Me.SetNull(True)
                Me.NotifyChanged()
                e.Handled = True
            End If
            MyBase.OnKeyDown(e)
        End Sub

#Region " IDataGridViewEditingControl "

        Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView

        Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex

        Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged

        ''' <summary>The date as text in the column's format; empty for no date.</summary>
        Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
            Get
                Return Me.GetEditingControlFormattedValue(DataGridViewDataErrorContexts.Formatting)
            End Get
            Set(ByVal value As Object)
                ' Parses the text with the format and null rule from the last SetDate call, then
                ' reloads through SetDate, which also resets EditingControlValueChanged.
                Me.SetDate(DataGridViewDatePickerCell.ParseDate(value, _dateFormat), _dateFormat, _canBeNull)
            End Set
        End Property

        Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
            Get
                Return MyBase.Cursor
            End Get
        End Property

        Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
            Get
                ' The picker keeps its size and place when its value changes.
                Return False
            End Get
        End Property

        Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
            ' The cell style's colours go to the calendar drop-down only; the box's own colours
            ' are left as they are.
            Me.Font = dataGridViewCellStyle.Font
            Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
            Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
        End Sub

        Public Function EditingControlWantsInputKey(ByVal keyData As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
            ' Masking with Keys.KeyCode drops the modifiers, so Shift+Left is kept too. These keys
            ' stay with the picker to move through the date's parts or clear it. Any other key
            ' goes to the grid when the grid wants it, so Tab still moves to the next cell.
            Select Case keyData And Keys.KeyCode
                Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp, Keys.Delete
                    Return True
                Case Else
                    Return Not dataGridViewWantsInputKey
            End Select
        End Function

        Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
            ' Empty whenever the no-date state is set, whatever Value holds.
            Return If(_isNull, String.Empty, Me.Value.ToString(_dateFormat))
        End Function

        Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        End Sub

#End Region

    End Class

End Namespace
