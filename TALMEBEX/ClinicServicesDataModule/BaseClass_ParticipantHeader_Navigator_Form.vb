Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Namespace ClinicServicesDataModule

    ''' <summary>
    ''' Base of the clinic services panels: the participant header, the participant navigator
    ''' over the family's participants and the rights of the panel.
    ''' </summary>
    Public Class BaseClass_ParticipantHeader_Navigator_Form
        Inherits Form

        ''' <summary>
        ''' Given only by the DataModule setter when the service is injected, so it is Nothing until
        ''' then; OnLoad and the CurrentChanged handler check for Nothing before using it.
        ''' </summary>
        Private _dataModule As IClinicServicesDataModuleService

        ''' <summary>
        ''' Read only by SetSecurity; derived panels set these before calling it, and they start as
        ''' False, so the Add, Edit and Delete buttons stay disabled until a panel grants them.
        ''' </summary>
        Protected _canAdd As Boolean
        Protected _canEdit As Boolean
        Protected _canDelete As Boolean

        ''' <summary>
        ''' Holds every header label, because HeaderLabel adds each one to it; it must exist before
        ''' the first HeaderLabel call, which is why InitializeComponent creates it first.
        ''' </summary>
        Protected WithEvents pnlHeader As Panel
        Protected WithEvents ttpLabels As ToolTip
        ''' <summary>
        ''' Sits at (-100, -100) with a 1 by 1 size and TabStop off, so it lies outside the visible
        ''' form and Tab never lands on it, while it can still take focus from code.
        ''' </summary>
        Protected WithEvents txtFocus As TextBox
        Protected WithEvents lblmodifiedDate As Label
        Protected WithEvents lblModifiedUser As Label
        Protected WithEvents lblName As Label
        Protected WithEvents lblNameData As Label
        Protected WithEvents lblCategory As Label
        Protected WithEvents lblCategoryData As Label
        Protected WithEvents lblBFDescriptionData As Label
        Protected WithEvents lblFMInd As Label
        Protected WithEvents lblFosterInd As Label
        Protected WithEvents lblHighRiskInd As Label
        Protected WithEvents lblSpecialNeedsInd As Label
        Protected WithEvents lblInterpreterInd As Label
        Protected WithEvents lblBreastPumpInd As Label
        Protected WithEvents lblBloodWorkInd As Label
        Protected WithEvents lblMiscarriageInd As Label
        Protected WithEvents lblDOB As Label
        Protected WithEvents lblDOBData As Label
        Protected WithEvents lblAgeData As Label
        Protected WithEvents lblGAA As Label
        Protected WithEvents lblGAAData As Label
        Protected WithEvents lblWeeksGest As Label
        Protected WithEvents lblWeeksGestData As Label
        Protected WithEvents lblWICStatus As Label
        Protected WithEvents lblWICStatusData As Label
        Protected WithEvents lblCertEnd As Label
        Protected WithEvents lblCertEndData As Label
        Protected WithEvents lblLastFB As Label
        Protected WithEvents lblLastFBData As Label
        Protected WithEvents lblEDD As Label
        Protected WithEvents lblEDDData As Label
        ''' <summary>
        ''' The one source of the current participant: CurrentParticipant, the header and the
        ''' navigator all read its position.
        ''' </summary>
        Protected WithEvents bsParticipant As ParticipantBindingSource
        Protected WithEvents bngPrimary As ParticipantNavigator
        Protected WithEvents baseNavigatorUserControl As NavigatorUserControl

        ''' <summary>
        ''' Everything the derived panels use, including the header labels and the navigator, exists
        ''' once this returns.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub InitializeComponent()
            Me.bsParticipant = New ParticipantBindingSource()
            Me.ttpLabels = New ToolTip()
            Me.bngPrimary = New ParticipantNavigator() With {.Name = "bngPrimary"}
            Me.bngPrimary.BindingSource = Me.bsParticipant
            Me.pnlHeader = New Panel With {.Location = New Point(0, 27), .Size = New Size(800, 96), .BorderStyle = BorderStyle.FixedSingle}
            Me.txtFocus = New TextBox With {.Name = "txtFocus", .Location = New Point(-100, -100), .Size = New Size(1, 1), .TabStop = False}
            Me.lblmodifiedDate = New Label With {.Location = New Point(12, 410), .AutoSize = True}
            Me.lblModifiedUser = New Label With {.Location = New Point(200, 410), .AutoSize = True}
            Me.baseNavigatorUserControl = New NavigatorUserControl()

            Me.lblName = HeaderLabel("lblName", "Name:", 6, 6)
            Me.lblNameData = HeaderLabel("lblNameData", "", 80, 6)
            Me.lblCategory = HeaderLabel("lblCategory", "Category:", 6, 26)
            Me.lblCategoryData = HeaderLabel("lblCategoryData", "", 80, 26)
            Me.lblBFDescriptionData = HeaderLabel("lblBFDescriptionData", "", 80, 46)
            Me.lblDOB = HeaderLabel("lblDOB", "DOB:", 260, 6)
            Me.lblDOBData = HeaderLabel("lblDOBData", "", 330, 6)
            Me.lblAgeData = HeaderLabel("lblAgeData", "", 330, 26)
            Me.lblGAA = HeaderLabel("lblGAA", "GAA:", 260, 46)
            Me.lblGAAData = HeaderLabel("lblGAAData", "", 330, 46)
            Me.lblWeeksGest = HeaderLabel("lblWeeksGest", "Wks Gest:", 260, 66)
            Me.lblWeeksGestData = HeaderLabel("lblWeeksGestData", "", 330, 66)
            Me.lblWICStatus = HeaderLabel("lblWICStatus", "WIC Status:", 450, 6)
            Me.lblWICStatusData = HeaderLabel("lblWICStatusData", "", 540, 6)
            Me.lblCertEnd = HeaderLabel("lblCertEnd", "Cert End:", 450, 26)
            Me.lblCertEndData = HeaderLabel("lblCertEndData", "", 540, 26)
            Me.lblLastFB = HeaderLabel("lblLastFB", "Last FB:", 450, 46)
            Me.lblLastFBData = HeaderLabel("lblLastFBData", "", 540, 46)
            Me.lblEDD = HeaderLabel("lblEDD", "EDD:", 450, 66)
            Me.lblEDDData = HeaderLabel("lblEDDData", "", 540, 66)
            Me.lblFMInd = HeaderLabel("lblFMInd", "FM", 660, 6)
            Me.lblFosterInd = HeaderLabel("lblFosterInd", "FC", 690, 6)
            Me.lblHighRiskInd = HeaderLabel("lblHighRiskInd", "HR", 720, 6)
            Me.lblSpecialNeedsInd = HeaderLabel("lblSpecialNeedsInd", "SN", 750, 6)
            Me.lblInterpreterInd = HeaderLabel("lblInterpreterInd", "I", 660, 26)
            Me.lblBreastPumpInd = HeaderLabel("lblBreastPumpInd", "BP", 690, 26)
            Me.lblBloodWorkInd = HeaderLabel("lblBloodWorkInd", "BW", 720, 26)
            Me.lblMiscarriageInd = HeaderLabel("lblMiscarriageInd", "M", 750, 26)

            Me.Controls.Add(Me.pnlHeader)
            Me.Controls.Add(Me.bngPrimary)
            Me.Controls.Add(Me.txtFocus)
            Me.Controls.Add(Me.lblmodifiedDate)
            Me.Controls.Add(Me.lblModifiedUser)
            Me.Controls.Add(Me.baseNavigatorUserControl)
        End Sub

        ''' <summary>
        ''' The x and y are relative to pnlHeader, not to the form; for example, ("lblName",
        ''' "Name:", 6, 6) puts the label 6 pixels in from the panel's top left corner, and the
        ''' panel itself sits 27 pixels down the form.
        ''' </summary>
        Private Function HeaderLabel(ByVal name As String, ByVal text As String, ByVal x As Integer, ByVal y As Integer) As Label
            Dim lbl As New Label With {.Name = name, .Text = text, .Location = New Point(x, y), .AutoSize = True}
            Me.pnlHeader.Controls.Add(lbl)
            Return lbl
        End Function

        ''' <summary>
        ''' Write-only and private behind it, so derived panels cannot read the data module through
        ''' this class; it is filled when the form is built through the WorkItem.
        ''' </summary>
        <ServiceDependency()> _
        Public WriteOnly Property DataModule As IClinicServicesDataModuleService
            Set(ByVal value As IClinicServicesDataModuleService)
                _dataModule = value
            End Set
        End Property

        ''' <summary>
        ''' Maps directly to the form's Text, which is the window caption.
        ''' </summary>
        Public Property HeaderText As String
            Get
                Return Me.Text
            End Get
            Set(ByVal value As String)
                Me.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Lets code outside the form choose which of the child navigator's buttons are used and
        ''' enabled.
        ''' </summary>
        Public ReadOnly Property NavigatorControl As NavigatorUserControl
            Get
                Return Me.baseNavigatorUserControl
            End Get
        End Property

        ''' <summary>
        ''' TryCast yields Nothing when there is no data source, the list is empty, or the current
        ''' item is not a cParticipant.
        ''' </summary>
        Public ReadOnly Property CurrentParticipant As cParticipant
            Get
                Return TryCast(Me.bsParticipant.Current, cParticipant)
            End Get
        End Property

        ''' <summary>
        ''' Binds the navigator to the family's participants, on the data module's current one.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            ' Without a data module or family, the binding source stays empty, and the header is
            ' still cleared below.
            If _dataModule IsNot Nothing AndAlso _dataModule.BenefitFamily IsNot Nothing Then
                ' Read before the DataSource is assigned. The CurrentChanged raised by binding is
                ' ignored while IsLoaded is False, so the data module's choice survives it.
                Dim current As cParticipant = _dataModule.CurrentParticipant
                Me.bsParticipant.DataSource = _dataModule.BenefitFamily.CurrentParticipants
                ' Must come before Position is set, so that the position change and CurrentChanged
                ' are no longer suppressed.
                Me.bsParticipant.IsLoaded = True
                If current IsNot Nothing Then Me.bsParticipant.Position = Me.bsParticipant.IndexOf(current)
                ' Covers the cases where no CurrentChanged fires: if the wanted participant is
                ' already row 0, the position does not move. If there was none, the first row
                ' becomes the data module's current participant. An empty list writes Nothing.
                _dataModule.CurrentParticipant = Me.CurrentParticipant
            End If
            ' Runs outside the If, so a panel with no family still gets blank header labels.
            BindParticipantData()
            ' Called last, so Load handlers in derived panels see the binding and header already
            ' set.
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' Runs before the panel's own handlers and before its lists follow the participant, so
        ''' they see the new current participant.
        ''' </summary>
        Private Sub bsParticipant_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bsParticipant.CurrentChanged
            ' Skips the events raised while OnLoad assigns the DataSource, before the saved
            ' position has been restored.
            If Not Me.bsParticipant.IsLoaded Then Return
            ' An empty list leaves the data module's participant as it was instead of clearing it.
            If _dataModule IsNot Nothing AndAlso Me.CurrentParticipant IsNot Nothing Then
                _dataModule.CurrentParticipant = Me.CurrentParticipant
            End If
            BindParticipantData()
        End Sub

        ''' <summary>
        ''' Fills the header from the current participant.
        ''' </summary>
        Protected Sub BindParticipantData()
            ' The CurrentParticipant property is evaluated once here, so every label in one pass
            ' describes the same participant.
            Dim part As cParticipant = Me.CurrentParticipant
            ' A blank participant clears every label and hides every indicator instead of failing
            ' on Nothing. FullName then gives "" because " " is trimmed.
            If part Is Nothing Then part = New cParticipant()
            ' Nothing when the participant has no status rows, so the status label is emptied.
            Dim status As cParticipantStatus = part.MostRecentParticipantStatus
            lblNameData.Text = part.FullName
            lblCategoryData.Text = part.CategoryDc
            lblBFDescriptionData.Text = part.BreastfeedingDc
            lblDOBData.Text = DateText(part.DOB)
            ' Age is shown only when a DOB exists; DateText already gives "" for a missing date.
            lblAgeData.Text = If(part.DOB.HasValue, AgeText(part.DOB.Value), String.Empty)
            lblGAAData.Text = part.GestationalAgeAtBirth
            lblWeeksGestData.Text = part.WeeksGestation
            lblWICStatusData.Text = If(status Is Nothing, String.Empty, status.Status)
            lblCertEndData.Text = DateText(part.CertEndDt)
            lblLastFBData.Text = DateText(part.LastFoodBenefitDt)
            lblEDDData.Text = DateText(part.EDD)
            ' Each indicator label has fixed text and only its visibility follows the
            ' participant's flag.
            lblFMInd.Visible = part.FarmersMarketIn
            lblFosterInd.Visible = part.FosterChildIn
            lblHighRiskInd.Visible = part.HighRiskIn
            lblSpecialNeedsInd.Visible = part.SpecialNeedsIn
            lblInterpreterInd.Visible = part.InterpreterIn
            lblBreastPumpInd.Visible = part.BreastPumpIn
            lblBloodWorkInd.Visible = part.BloodWorkIn
            lblMiscarriageInd.Visible = part.MiscarriageIn
            ' Both parts of the footer hide independently: a date with no user shows "Modified
            ' ..." alone.
            lblmodifiedDate.Text = If(part.ModifiedDt.HasValue, "Modified " & DateText(part.ModifiedDt), String.Empty)
            lblModifiedUser.Text = If(String.IsNullOrEmpty(part.ModifiedBy), String.Empty, "by " & part.ModifiedBy)
        End Sub

        ''' <summary>
        ''' Two-digit month and day and four-digit year; a missing value gives an empty string,
        ''' never a placeholder.
        ''' </summary>
        Private Shared Function DateText(ByVal value As Date?) As String
            Return If(value.HasValue, value.Value.ToString("MM/dd/yyyy"), String.Empty)
        End Function

        ''' <summary>
        ''' Counts whole calendar months from DOB to today, minus one if today's day of the month
        ''' has not reached the birth day. Under 24 months it shows months, otherwise whole years by
        ''' integer division. For example, 30 months with an earlier day gives 29, shown as "2 yr";
        ''' exactly 18 months gives "18 mo".
        ''' </summary>
        Private Shared Function AgeText(ByVal dob As Date) As String
            Dim months As Integer = (Date.Today.Year - dob.Year) * 12 + Date.Today.Month - dob.Month
            If Date.Today.Day < dob.Day Then months -= 1
            Return If(months < 24, months.ToString() & " mo", (months \ 12).ToString() & " yr")
        End Function

        ''' <summary>
        ''' Locks (True) or unlocks the panel's buttons and grids.
        ''' </summary>
        Public Sub MakeReadOnly(ByVal isReadOnly As Boolean)
            ' Walks only the form's direct children. Buttons or grids inside panels, the header or
            ' the child navigator are not reached, so the navigator needs SetSecurity or
            ' EnableNavigation instead.
            For Each ctl As Control In Me.Controls
                If TypeOf ctl Is Button Then
                    ctl.Enabled = Not isReadOnly
                ElseIf TypeOf ctl Is DataGridView Then
                    CType(ctl, DataGridView).ReadOnly = isReadOnly
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies the panel's rights (_canAdd, _canEdit, _canDelete) to the child navigator.
        ''' </summary>
        Protected Overridable Sub SetSecurity()
            ' Changes only Enabled; whether each button is shown at all is set separately through
            ' the NavigatorXIsUsed properties.
            Me.baseNavigatorUserControl.NavigatorAddIsEnabled = _canAdd
            Me.baseNavigatorUserControl.NavigatorEditIsEnabled = _canEdit
            Me.baseNavigatorUserControl.NavigatorDeleteIsEnabled = _canDelete
        End Sub

    End Class

    ''' <summary>
    ''' The family's participants. Position changes are held back until the panel loads, since
    ''' the panel's handlers need its presenter, which is set after construction.
    ''' </summary>
    Public Class ParticipantBindingSource
        Inherits BindingSource

        ''' <summary>
        ''' Set True by the form's OnLoad; no shown code sets it back to False.
        ''' </summary>
        Public Property IsLoaded As Boolean

        ''' <summary>
        ''' Only PositionChanged is held back here; BindingSource raises CurrentChanged separately,
        ''' which is why the form's handler checks IsLoaded itself.
        ''' </summary>
        Protected Overrides Sub OnPositionChanged(ByVal e As EventArgs)
            If IsLoaded Then MyBase.OnPositionChanged(e)
        End Sub
    End Class

    ''' <summary>
    ''' The participant navigator; turning navigation off also turns off its child navigator.
    ''' </summary>
    Public Class ParticipantNavigator
        Inherits BindingNavigator

        ''' <summary>
        ''' The True argument builds the standard items. Add and Delete are then removed from the
        ''' strip, and the properties are set to Nothing so the navigator no longer wires them to
        ''' the binding source, leaving only movement.
        ''' </summary>
        Public Sub New()
            MyBase.New(True)
            Me.Items.Remove(Me.AddNewItem)
            Me.Items.Remove(Me.DeleteItem)
            Me.AddNewItem = Nothing
            Me.DeleteItem = Nothing
        End Sub

        ''' <summary>
        ''' Must be assigned by the panel; while it is Nothing, EnableNavigation affects only this
        ''' strip.
        ''' </summary>
        Public Property MychildNavigator As NavigatorUserControl

        Public Property EnableNavigation As Boolean
            Get
                ' Reports only this strip's state, even if the child navigator was changed
                ' directly.
                Return Me.Enabled
            End Get
            Set(ByVal value As Boolean)
                Me.Enabled = value
                If MychildNavigator IsNot Nothing Then MychildNavigator.EnableNavigation = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The navigator of a panel's own records, with Add, Edit and Delete buttons that the panel
    ''' uses or not.
    ''' </summary>
    Public Class NavigatorUserControl
        Inherits UserControl

        ''' <summary>
        ''' Three 50-pixel buttons at x 0, 52 and 104 with 2-pixel gaps end at 154, inside the
        ''' 156-pixel-wide control.
        ''' </summary>
        Private ReadOnly _add As New Button With {.Text = "Add", .Location = New Point(0, 0), .Size = New Size(50, 23)}
        Private ReadOnly _edit As New Button With {.Text = "Edit", .Location = New Point(52, 0), .Size = New Size(50, 23)}
        Private ReadOnly _delete As New Button With {.Text = "Delete", .Location = New Point(104, 0), .Size = New Size(50, 23)}

        Public Sub New()
            Me.Size = New Size(156, 23)
            Me.Controls.AddRange(New Control() {_add, _edit, _delete})
        End Sub

        ''' <summary>
        ''' "Used" is visibility, while "Enabled" is separate, so a button can be shown but
        ''' disabled. WinForms' Visible getter reports False until the control is actually
        ''' displayed.
        ''' </summary>
        Public Property NavigatorAddIsUsed As Boolean
            Get
                Return _add.Visible
            End Get
            Set(ByVal value As Boolean)
                _add.Visible = value
            End Set
        End Property

        Public Property NavigatorAddIsEnabled As Boolean
            Get
                Return _add.Enabled
            End Get
            Set(ByVal value As Boolean)
                _add.Enabled = value
            End Set
        End Property

        Public Property NavigatorEditIsUsed As Boolean
            Get
                Return _edit.Visible
            End Get
            Set(ByVal value As Boolean)
                _edit.Visible = value
            End Set
        End Property

        Public Property NavigatorEditIsEnabled As Boolean
            Get
                Return _edit.Enabled
            End Get
            Set(ByVal value As Boolean)
                _edit.Enabled = value
            End Set
        End Property

        Public Property NavigatorDeleteIsUsed As Boolean
            Get
                Return _delete.Visible
            End Get
            Set(ByVal value As Boolean)
                _delete.Visible = value
            End Set
        End Property

        Public Property NavigatorDeleteIsEnabled As Boolean
            Get
                Return _delete.Enabled
            End Get
            Set(ByVal value As Boolean)
                _delete.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Disabling the whole control disables all three buttons whatever their own Enabled
        ''' settings are; re-enabling restores those settings.
        ''' </summary>
        Public Property EnableNavigation As Boolean
            Get
                Return Me.Enabled
            End Get
            Set(ByVal value As Boolean)
                Me.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Drops the navigator's hold on the current record.
        ''' </summary>
        Public Sub ResetCurrent()
            ' Works by clearing the control's ActiveControl, so none of its buttons keeps the
            ' focus.
            Me.ActiveControl = Nothing
        End Sub
    End Class

End Namespace
