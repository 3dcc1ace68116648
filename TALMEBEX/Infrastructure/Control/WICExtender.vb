Namespace Infrastructure.Control

    ''' <summary>What a control accepts from the keyboard.</summary>
    Public Enum AcceptedType
        None
        NumericNoDecimal
    End Enum

    ''' <summary>
    ''' Keeps settings per control of a form and filters the keys typed into a control whose
    ''' value type asks for it.
    ''' </summary>
    Public Class WICExtender
        Inherits Component

        Private Class ControlSettings
            Public NeverResize As Boolean
            Public Required As Boolean
            Public CanBeNegative As Boolean
            Public IntegerLength As Byte
            Public ValueType As AcceptedType = AcceptedType.None
            Public KeyPressAttached As Boolean
        End Class

        Private ReadOnly _settings As New Dictionary(Of System.Windows.Forms.Control, ControlSettings)

        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            If container IsNot Nothing Then
                container.Add(Me)
            End If
        End Sub

        Private Function GetSettings(ByVal ctl As System.Windows.Forms.Control) As ControlSettings
            Dim settings As ControlSettings = Nothing
            If Not _settings.TryGetValue(ctl, settings) Then
                settings = New ControlSettings()
                _settings.Add(ctl, settings)
            End If
            Return settings
        End Function

        Public Sub SetNeverResize(ByVal ctl As System.Windows.Forms.Control, ByVal value As Boolean)
            Me.GetSettings(ctl).NeverResize = value
        End Sub

        Public Sub SetRequired(ByVal ctl As System.Windows.Forms.Control, ByVal value As Boolean)
            Me.GetSettings(ctl).Required = value
        End Sub

        Public Sub SetCanBeNegative(ByVal ctl As System.Windows.Forms.Control, ByVal value As Boolean)
            Me.GetSettings(ctl).CanBeNegative = value
        End Sub

        ''' <summary>Most digits the control takes; 0 for no limit.</summary>
        Public Sub SetIntegerLength(ByVal ctl As System.Windows.Forms.Control, ByVal value As Byte)
            Me.GetSettings(ctl).IntegerLength = value
        End Sub

        ''' <summary>
        ''' The key filter is attached once per control, since a grid reuses its editing control
        ''' and this is called each time the editor opens.
        ''' </summary>
        Public Sub SetValueType(ByVal ctl As System.Windows.Forms.Control, ByVal value As AcceptedType)
            Dim settings As ControlSettings = Me.GetSettings(ctl)
            settings.ValueType = value
            If Not settings.KeyPressAttached Then
                AddHandler ctl.KeyPress, AddressOf Me.Control_KeyPress
                settings.KeyPressAttached = True
            End If
        End Sub

        Private Sub Control_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
            Dim ctl As System.Windows.Forms.Control = CType(sender, System.Windows.Forms.Control)
            Dim settings As ControlSettings = Me.GetSettings(ctl)
            If settings.ValueType <> AcceptedType.NumericNoDecimal OrElse Char.IsControl(e.KeyChar) Then
                Return
            End If

            ' The text as it would be once the typed character replaces the selection.
            Dim text As String = ctl.Text
            Dim selStart As Integer = text.Length
            Dim box As TextBoxBase = TryCast(ctl, TextBoxBase)
            If box IsNot Nothing Then
                selStart = box.SelectionStart
                text = text.Remove(selStart, box.SelectionLength)
            End If

            If e.KeyChar = "-"c Then
                e.Handled = Not (settings.CanBeNegative AndAlso selStart = 0 AndAlso Not text.StartsWith("-"))
            ElseIf e.KeyChar >= "0"c AndAlso e.KeyChar <= "9"c Then
                ' No digit goes before a minus sign, nor past the length limit.
                e.Handled = (selStart = 0 AndAlso text.StartsWith("-")) OrElse _
                    (settings.IntegerLength > 0 AndAlso text.Count(Function(c) c >= "0"c AndAlso c <= "9"c) >= settings.IntegerLength)
            Else
                e.Handled = True
            End If
        End Sub

    End Class

End Namespace
