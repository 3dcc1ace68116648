Namespace Infrastructure.Control

    ''' <summary>
    ''' Grid column that shows a date as text in CustomFormat and edits it with a WICDateTimePicker.
    ''' The bound property may be a DateTimeOffset, a Date, either of them Nullable, or a String.
    ''' </summary>
    Public Class DataGridViewDatePickerColumn
        Inherits DataGridViewColumn

        Public Sub New()
            MyBase.New(New DataGridViewDatePickerCell())
        End Sub

        ''' <summary>When True, Delete in the editor clears the cell to Nothing.</summary>
        Public Property CanBeNull() As Boolean

        ''' <summary>Format of the shown text; the culture's short date when empty.</summary>
        Public Property CustomFormat() As String = String.Empty

        ''' <summary>DateTimeOffset values are shown and written in UTC instead of local time.</summary>
        Public Property UseUTC() As Boolean

        Public Property BindType() As WICDateTimePicker.BindTypes = WICDateTimePicker.BindTypes.Value

        Public Overrides Function Clone() As Object
            Dim column As DataGridViewDatePickerColumn = CType(MyBase.Clone(), DataGridViewDatePickerColumn)
            column.CanBeNull = Me.CanBeNull
            column.CustomFormat = Me.CustomFormat
            column.UseUTC = Me.UseUTC
            column.BindType = Me.BindType
            Return column
        End Function

    End Class

    ''' <summary>
    ''' Cell of a DataGridViewDatePickerColumn. An edit is handed back to the grid in the type of
    ''' the bound property, so the grid writes it into the bound object.
    ''' </summary>
    Public Class DataGridViewDatePickerCell
        Inherits DataGridViewCell

        Public Overrides ReadOnly Property EditType() As Type
            Get
                Return GetType(WICDateTimePicker)
            End Get
        End Property

        Public Overrides ReadOnly Property FormattedValueType() As Type
            Get
                Return GetType(String)
            End Get
        End Property

        Private ReadOnly Property Column() As DataGridViewDatePickerColumn
            Get
                Return TryCast(Me.OwningColumn, DataGridViewDatePickerColumn)
            End Get
        End Property

        Private ReadOnly Property DateFormat() As String
            Get
                If Me.Column Is Nothing OrElse String.IsNullOrEmpty(Me.Column.CustomFormat) Then
                    Return Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
                End If
                Return Me.Column.CustomFormat
            End Get
        End Property

        Private ReadOnly Property UseUTC() As Boolean
            Get
                Return Me.Column IsNot Nothing AndAlso Me.Column.UseUTC
            End Get
        End Property

        ''' <summary>Text in the given format (or any date text) as a date; Nothing when empty or not a date.</summary>
        Friend Shared Function ParseDate(ByVal value As Object, ByVal dateFormat As String) As Date?
            Dim text As String = TryCast(value, String)
            Dim parsed As Date
            If Not String.IsNullOrEmpty(text) AndAlso (Date.TryParseExact(text, dateFormat, Nothing, _
                Globalization.DateTimeStyles.None, parsed) OrElse Date.TryParse(text, parsed)) Then
                Return parsed
            End If
            Return Nothing
        End Function

        ''' <summary>The cell's value as the date to show; Nothing for no date.</summary>
        Private Function ToDate(ByVal value As Object) As Date?
            If TypeOf value Is DateTimeOffset Then
                Dim offset As DateTimeOffset = CType(value, DateTimeOffset)
                Return If(Me.UseUTC, offset.UtcDateTime, offset.LocalDateTime)
            ElseIf TypeOf value Is Date Then
                Return CType(value, Date)
            End If
            Return ParseDate(value, Me.DateFormat)
        End Function

        ''' <summary>The type of the bound property, or of the cell when the row is not bound.</summary>
        Private Function BoundType(ByVal rowIndex As Integer) As Type
            Dim item As Object = Nothing
            If Me.DataGridView IsNot Nothing AndAlso rowIndex >= 0 Then
                item = Me.DataGridView.Rows(rowIndex).DataBoundItem
            End If
            If item IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.OwningColumn.DataPropertyName) Then
                Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(item)(Me.OwningColumn.DataPropertyName)
                If prop IsNot Nothing Then
                    Return prop.PropertyType
                End If
            End If
            Return If(Me.ValueType, GetType(Date))
        End Function

        Protected Overrides Function GetFormattedValue(ByVal value As Object, ByVal rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, _
            ByVal valueTypeConverter As TypeConverter, ByVal formattedValueTypeConverter As TypeConverter, _
            ByVal context As DataGridViewDataErrorContexts) As Object
            Dim shown As Date? = Me.ToDate(value)
            Dim text As String = If(shown.HasValue, shown.Value.ToString(Me.DateFormat), Nothing)
            Return MyBase.GetFormattedValue(text, rowIndex, cellStyle, Nothing, Nothing, context)
        End Function

        ''' <summary>Turns the editor's text into a value of the bound property's type.</summary>
        Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, _
            ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
            Dim picked As Date? = ParseDate(formattedValue, Me.DateFormat)
            If Not picked.HasValue Then
                If Not String.IsNullOrEmpty(TryCast(formattedValue, String)) Then
                    Throw New FormatException(String.Format("'{0}' is not a date.", formattedValue))
                End If
                Return Nothing
            End If

            Dim day As Date = Date.SpecifyKind(picked.Value, DateTimeKind.Unspecified)
            Dim target As Type = Me.BoundType(Me.RowIndex)
            target = If(Nullable.GetUnderlyingType(target), target)
            If target Is GetType(DateTimeOffset) Then
                Return New DateTimeOffset(day, If(Me.UseUTC, TimeSpan.Zero, TimeZoneInfo.Local.GetUtcOffset(day)))
            ElseIf target Is GetType(String) Then
                Return day.ToString(Me.DateFormat)
            End If
            Return day
        End Function

        Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, _
            ByVal dataGridViewCellStyle As DataGridViewCellStyle)
            MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
            Dim picker As WICDateTimePicker = TryCast(Me.DataGridView.EditingControl, WICDateTimePicker)
            If picker IsNot Nothing Then
                picker.SetDate(Me.ToDate(Me.GetValue(rowIndex)), Me.DateFormat, Me.Column IsNot Nothing AndAlso Me.Column.CanBeNull)
            End If
        End Sub

        ''' <summary>Hides the picker when the edit ends (Mono leaves a cell's own editor shown).</summary>
        Public Overrides Sub DetachEditingControl()
            MyBase.DetachEditingControl()
            If Me.DataGridView IsNot Nothing AndAlso TypeOf Me.DataGridView.EditingControl Is WICDateTimePicker Then
                Me.DataGridView.EditingControl.Visible = False
            End If
        End Sub

        ''' <summary>Paints the formatted text, as a text cell does.</summary>
        Protected Overrides Sub Paint(ByVal graphics As Graphics, ByVal clipBounds As Rectangle, ByVal cellBounds As Rectangle, _
            ByVal rowIndex As Integer, ByVal cellState As DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, _
            ByVal errorText As String, ByVal cellStyle As DataGridViewCellStyle, _
            ByVal advancedBorderStyle As DataGridViewAdvancedBorderStyle, ByVal paintParts As DataGridViewPaintParts)
            Dim selected As Boolean = (cellState And DataGridViewElementStates.Selected) <> 0
            If (paintParts And DataGridViewPaintParts.Background) <> 0 Then
                Using brush As New SolidBrush(If(selected, cellStyle.SelectionBackColor, cellStyle.BackColor))
                    graphics.FillRectangle(brush, cellBounds)
                End Using
            End If
            If (paintParts And DataGridViewPaintParts.Border) <> 0 Then
                Me.PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)
            End If
            If (paintParts And DataGridViewPaintParts.ContentForeground) <> 0 Then
                Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
                Select Case cellStyle.Alignment
                    Case DataGridViewContentAlignment.TopCenter, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.BottomCenter
                        flags = flags Or TextFormatFlags.HorizontalCenter
                    Case DataGridViewContentAlignment.TopRight, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.BottomRight
                        flags = flags Or TextFormatFlags.Right
                End Select
                TextRenderer.DrawText(graphics, CStr(formattedValue), cellStyle.Font, cellBounds, _
                    If(selected, cellStyle.SelectionForeColor, cellStyle.ForeColor), flags)
            End If
        End Sub

    End Class

End Namespace
