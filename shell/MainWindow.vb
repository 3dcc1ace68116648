Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface

''' <summary>
''' The main window: hosts one panel, with Save, a message area, a status bar and the
''' Show Over Age and Deceased menu item. Closing it leaves the panel.
''' </summary>
Public Class MainWindow
    Inherits Form

    ''' <summary>
    ''' The four layout controls are created with the window. The constructor wires them together.
    ''' </summary>
    Private ReadOnly mnuMain As New MenuStrip()
    Private ReadOnly pnlPanel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    Private ReadOnly lstMessages As New ListBox With {.Name = "lstMessages", .Dock = DockStyle.Bottom, .Height = 90}
    Private ReadOnly stsMain As New StatusStrip()
    Private ReadOnly lblStatus As New ToolStripStatusLabel With {.Name = "lblStatus"}
    ''' <summary>
    ''' System and validation messages are kept in separate lists. Each event then replaces only its
    ''' own set.
    ''' </summary>
    Private _systemMessages As New List(Of String)
    Private _validationMessages As New List(Of String)
    ''' <summary>
    ''' Set by ShowPanel and cleared in OnFormClosing.
    ''' </summary>
    Private _panel As Form

    ''' <summary>
    ''' These events are published globally through the CompositeUI event broker. Subscribers are
    ''' matched by the topic string, not by the VB event name.
    ''' </summary>
    <EventPublication("SaveClinicServices", PublicationScope.Global)> _
    Public Event OnSaveClinicServices As EventHandler

    <EventPublication("ShowOverAgeAndDeceased", PublicationScope.Global)> _
    Public Event OnShowOverAgeAndDeceased As EventHandler

    <EventPublication("ChangingCSUIArea", PublicationScope.Global)> _
    Public Event OnChangingCSUIArea As EventHandler(Of EventArgs(Of String, Boolean))

    ''' <summary>
    ''' The menu items only call Save and ShowOverAgeAndDeceased, which raise broker events. Ctrl+S
    ''' reaches Save the same way.
    ''' </summary>
    Public Sub New()
        Me.Text = "TALMEBEX"
        Me.ClientSize = New Size(820, 640)
        Dim mnuFile As New ToolStripMenuItem("&File")
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("&Save", Nothing, Sub() Save()) With {.ShortcutKeys = Keys.Control Or Keys.S})
        mnuFile.DropDownItems.Add(New ToolStripMenuItem("E&xit", Nothing, Sub() Me.Close()))
        Dim mnuView As New ToolStripMenuItem("&View")
        mnuView.DropDownItems.Add(New ToolStripMenuItem("Show &Over Age and Deceased", Nothing, Sub() ShowOverAgeAndDeceased()))
        mnuMain.Items.AddRange(New ToolStripItem() {mnuFile, mnuView})
        stsMain.Items.Add(lblStatus)
        ' The Fill panel is added first and the menu last. WinForms docks from the back of the
        ' z-order, so the menu and status bar take their edges, the message list sits above the
        ' status bar, and the panel fills the rest.
        Me.Controls.Add(pnlPanel)
        Me.Controls.Add(lstMessages)
        Me.Controls.Add(stsMain)
        Me.Controls.Add(mnuMain)
        Me.MainMenuStrip = mnuMain
    End Sub

    ''' <summary>
    ''' Each call replaces _panel, so only the last panel shown is told about leaving and closed
    ''' when the window closes.
    ''' </summary>
    Public Sub ShowPanel(ByVal panel As Form)
        _panel = panel
        panel.FormBorderStyle = FormBorderStyle.None
        pnlPanel.Controls.Add(panel)
        Me.Text = "TALMEBEX - " & panel.Text
        panel.Show()
    End Sub

    ''' <summary>
    ''' Runs the panel's save cycle.
    ''' </summary>
    Public Sub Save()
        RaiseEvent OnSaveClinicServices(Me, System.EventArgs.Empty)
    End Sub

    Public Sub ShowOverAgeAndDeceased()
        RaiseEvent OnShowOverAgeAndDeceased(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Leaving the panel tells it so before it closes.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If _panel IsNot Nothing Then
            ' Raised before _panel.Close, while the panel is still open to respond.
            RaiseEvent OnChangingCSUIArea(Me, New EventArgs(Of String, Boolean)(String.Empty, True))
            _panel.Close()
            ' Clearing it makes any later closing pass skip both steps.
            _panel = Nothing
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' The broker delivers these calls on the UI thread, which is where the controls are updated.
    ''' </summary>
    <EventSubscription("SystemMessages", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnSystemMessages(ByVal sender As Object, ByVal e As EventArgs(Of List(Of String)))
        ' The published list replaces the previous set by reference. A Nothing Data makes
        ' ShowMessages throw.
        _systemMessages = e.Data
        ShowMessages()
    End Sub

    <EventSubscription("ValidationMessages", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnValidationMessages(ByVal sender As Object, ByVal e As EventArgs(Of List(Of String)))
        _validationMessages = e.Data
        ShowMessages()
    End Sub

    <EventSubscription("StatusUpdate", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnStatusUpdate(ByVal sender As Object, ByVal e As EventArgs(Of String))
        lblStatus.Text = e.Data
    End Sub

    ''' <summary>
    ''' The list is rebuilt from scratch with system messages first. For example, 1 system and 2
    ''' validation messages give 3 rows.
    ''' </summary>
    Private Sub ShowMessages()
        lstMessages.Items.Clear()
        lstMessages.Items.AddRange(_systemMessages.Concat(_validationMessages).ToArray())
    End Sub

End Class
