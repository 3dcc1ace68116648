Option Infer On
Option Strict On

Imports System.ComponentModel
Imports TALMEBEX.Infrastructure.Control

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule
Imports System.Windows.Forms
Imports Microsoft.Practices.ObjectBuilder


<Microsoft.Practices.CompositeUI.SmartParts.SmartPart()> _
Public Class ReturnedFormulaView
    Inherits BaseClass_ParticipantHeader_Navigator_Form
    Implements IReturnedFormulaView

#Region " Private Members"

    Private _presenter As ReturnedFormulaViewPresenter = Nothing

    ''' <summary>
    ''' Stays False while BindData runs, so the ListChanged, PositionChanged and
    ''' EditingControlShowing handlers skip validation and total updates during rebinding.
    ''' </summary>
    Private _bBindData As Boolean = False
    ''' <summary>
    ''' Carries each balance item into bsRetForm_AddingNew. It is Nothing outside the Get
    ''' Balance/Read Card loop, so paper-mode rows are created without one.
    ''' </summary>
    Private _returnFormula As TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cFIFoodItem = Nothing

    Private _isEBT As Boolean = False
    Private _isOnline As Boolean = False
    'Following line true except: Unissued formula, Out of Service Area status and FS(1)
    Private _addRowButtonEnabledOnLoad As Boolean = True

    Private _oldRetQty As Decimal

#End Region
    <CreateNew()> _
    Public WriteOnly Property Presenter() As ReturnedFormulaViewPresenter
        Set(ByVal value As ReturnedFormulaViewPresenter)
            Me._presenter = value
            ' The presenter reports back through this view, so the view must be set before any
            ' presenter call.
            Me._presenter.View = Me
        End Set
    End Property
   
    Private ReadOnly Property IsEBTMode() As Boolean
        Get
            Return _presenter.IsEBTMode
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Me.TopLevel = False
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.HeaderText = "Returned Formula"

        ' Add any initialization after the InitializeComponent() call.
        Me.bngPrimary.MychildNavigator = Me.baseNavigatorUserControl

	End Sub

   
#Region " Load"

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Cached for the EBT branches of the security and position handlers.
        _isEBT = IsEBTMode
        If _isEBT Then
            hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Food_Benefits_(EBT)_Panels/Returned_Formula_(EBT)_Panel.htm")
            colEBTFormulaReturned.Visible = True
            colFormulaReturned.Visible = False
            If _presenter.EBTDeliveryMode = "Online" Then
                _isOnline = True
                btnAddRow.Text = "&Get Balance"
                ' In production without a connection, this flag keeps Get Balance disabled for the
                ' life of the view. Every later enable is ANDed with it.
                If _presenter.IsPROD And Not _presenter.IsConnected Then
                    _addRowButtonEnabledOnLoad = False
                    btnAddRow.Enabled = False
                End If
            Else
                btnAddRow.Text = "Read &Card"
            End If
            ' EBT lines come only from the card. Remove starts disabled and is enabled by code,
            ' while paper mode lets the grid drive both buttons.
            btnRemoveRow.Enabled = False
        Else
            hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Clinic_Services_Food_Benefits_(Paper_FI)_Panels/Returned_Formula_(FI)_Panel.htm")
            grdReturnedFormula.AddRowButton = btnAddRow
            grdReturnedFormula.RemoveRowButton = btnRemoveRow
        End If

        'Clear any child lists
        _presenter.ClearLists()
        ' Base loading runs after lists are cleared and before OnViewReady.
        MyBase.OnLoad(e)

        'Call OnViewReady method.
        _presenter.OnViewReady()

        'Set grid column width sizes
        grdReturnedFormula.SetGridStyle()

    End Sub


    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        If bsParticipant Is Nothing OrElse bsParticipant.Current Is Nothing Then
            ' Nothing is editable without a current participant.
            Me.MakeReadOnly(True)
        End If
        SetSecurity()
        MyBase.OnShown(e)
    End Sub

#End Region
    Protected Overrides Sub SetSecurity()

        'Set Add, edit, Delete, etc. access to fields
        Dim security As IUnitAccess = _presenter.GetAccess("FD Returned Formula")

        ' Set the instance variables.
        If Not security Is Nothing Then
            _canAdd = security.CanAdd
            _canEdit = security.CanEdit
            _canDelete = security.CanDelete
        Else
            _canAdd = False
            _canEdit = False
            _canDelete = False
        End If

        'Set Add, edit, Delete, etc. access to grid
        grdReturnedFormula.SetSecurity(_canAdd, _canEdit, _canDelete)

        ' EBT-specific security
        If _isEBT Then
            If _isOnline Then
                ' Online mode also needs execute rights on Get Balance.
                If Not _presenter.GetAccess("FD Get Balance").CanExecute Then
                    btnAddRow.Enabled = False
                Else
                    ' Add also needs an active card, not just add rights.
                    btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                End If
                ' This can only turn Remove off; it is never turned on here.
                btnRemoveRow.Enabled = btnRemoveRow.Enabled AndAlso _canAdd
            Else
                btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                btnRemoveRow.Enabled = btnRemoveRow.Enabled AndAlso _canAdd
            End If
        End If

        MyBase.SetSecurity()

    End Sub

#Region "  BindData and PrepareToSave Method  "

    Public Sub BindData() Implements IReturnedFormulaView.BindData

        _bBindData = False

        'Prevent binding to the composite primary key during saves
        NavigatorControl.ResetCurrent()

        With colFormulaReturned
            .ValueMember = "ContainerID"
            .DisplayMember = "CatSubCategoryDisplayName"
            .DataSource = _presenter.FormulaList
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        End With
        With colStaffPerson
            .ValueMember = "ID"
            .DisplayMember = "FirstLastName"
            .DataSource = _presenter.Staff
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        End With

        bsRetForm.SuspendBinding()
        ' Rebinding to the type first detaches the previous participant's list while keeping the
        ' column schema.
        bsRetForm.DataSource = GetType(cParticipant)

        grdReturnedFormula.DataSource = bsRetForm
        NavigatorControl.Visible = False

        'This sets the primary nav disable and also sets the setting in the grid subscreen
        'When Participants are turned back on and subscreeens navigteors sheck this value, they will be disabled
        If bsParticipant.Count > 0 Then
            ' The grid shows the filtered list, so removals must also be made on
            ' cReturnedFormulaList.
            ' The source is set first: the member is looked up on the participants, not on a type.
            bsRetForm.DataSource = bsParticipant
            bsRetForm.DataMember = "cFilteredReturnedFormulaList"
            bngPrimary.EnableNavigation = True
            grdReturnedFormula.RowValid = True
        Else
            bngPrimary.EnableNavigation = False
            NavigatorControl.EnableNavigation = False
            NavigatorControl.NavigatorDeleteIsEnabled = False
        End If

        'Set Add, edit, Delete, etc. access to fields
        SetSecurity()

        ' Formats cells
        FormatGridReturnedFormula()

        bsRetForm.ResumeBinding()

        _bBindData = True

    End Sub

    Private Sub PrepareToSave() Implements IReturnedFormulaView.PrepareToSave
        grdReturnedFormula.DataSource = Nothing
       _presenter.ClearLists()
        btnRemoveRow.Enabled = False
    End Sub

    ''' <summary>
    ''' Only unsaved zero-quantity rows are dropped; saved rows with 0 are kept. Removal happens
    ''' after the scan so the list is not changed while it is enumerated.
    ''' </summary>
    Public Sub RemoveZeroQuantityReturns() Implements IReturnedFormulaView.RemoveZeroQuantityReturns
        Dim formulasToBeRemoved As New List(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cReturnedFormula)

        For Each returnedFormula As TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cReturnedFormula In bsRetForm.List
            If returnedFormula.Quantity = 0 AndAlso returnedFormula.isNew Then
                formulasToBeRemoved.Add(returnedFormula)
            End If
        Next

        For Each formula As TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cReturnedFormula In formulasToBeRemoved
            bsRetForm.Remove(formula)
            CType(bsParticipant.Current, cParticipant).cReturnedFormulaList.Remove(formula)
        Next
    End Sub

    Public Sub SetFocus() Implements IReturnedFormulaView.SetFocus
        txtFocus.Focus()     'Reset focus when coming back from ebt food description panel on spreadsheet
    End Sub

    Public Sub BindParticipantHeaderData() Implements IReturnedFormulaView.BindParticipantHeaderData
        MyBase.BindParticipantData()
    End Sub

    Private Sub PrepareToClose() Implements IReturnedFormulaView.PrepareToClose
        'Reset property grid for Prepare to Close
        If bsRetForm IsNot Nothing Then
            ' Events are turned off before the source is dropped so late handlers do not fire.
            ' Code reading bsRetForm must allow Nothing after this.
            bsRetForm.RaiseListChangedEvents = False
            bsRetForm = Nothing
        End If
    End Sub


#End Region


#Region "  Format Grid Returned Formula  "

    Private Sub FormatGridReturnedFormula()
        If grdReturnedFormula.RowCount >= 0 Then
            Select Case _presenter.IsEBTMode  'Formats the grid for EBT or FI Mode
                Case True
                    'Grid is for EBT mode
                    For Each row As DataGridViewRow In grdReturnedFormula.Rows   'Looks at each column in each row in grid
                        'get Return Formula

                        If Not _presenter.ReturnableFormula Is Nothing Then
                            ' Assumes grid row indexes line up with bsRetForm items.
                            Dim rt As cReturnedFormula = CType(bsRetForm.Item(row.Index), cReturnedFormula)
                            ' In EBT mode only unsaved rows are editable.
                            row.ReadOnly = Not rt.isNew
                        Else
                            'Disable editing for the entire row if there is no formula issued 
                            'to HH on the same Return Formula (EBT) Panel Return Date as 
                            'the Food Benefits (EBT) Panel Issuance that was created  
                            'for the Unissued Formula check box
                            row.ReadOnly = True
                        End If

                    Next
                    ' EBT removal is allowed only when the current row's return date has been
                    ' reissued.
                    btnRemoveRow.Enabled = Not CurrentReturnedFormula Is Nothing AndAlso _
                        _presenter.HasBeenReIssued(CurrentReturnedFormula.ReturnDt.DateTime)


                Case False
                    'Grid is for FI Paper mode
                    For Each row As DataGridViewRow In grdReturnedFormula.Rows   'Looks at each column in each row in grid
                        'get Return Formula
                        Dim retForm As cReturnedFormula = CType(bsRetForm.Item(row.Index), cReturnedFormula)
                        'If the Participant changed had any other Issuance other than most recent then disable the row
                        row.ReadOnly = retForm.LastUseDt.Date < Date.Today
                    Next
            End Select
        End If


    End Sub

    Private Function AllRowsValidation() As Boolean
        'validates all rows
        'Returns True if Grid has no errors
        Dim result As Boolean = _presenter.Validate(bsRetForm, False)

        If result = False Then
            'Prevent deletion of the last row in the grid
            Dim intCount As Integer = 0
            For Each returnedFormula As cReturnedFormula In bsRetForm.List
                If returnedFormula.isNew Then
                    intCount += 1
                End If
            Next

            ' With no new rows, the failing row is removed. Otherwise it is kept and the grid is
            ' locked on it until corrected.
            Select Case bsRetForm.Count = 0 OrElse intCount = 0
                Case True
                    grdReturnedFormula.Rows.Remove(grdReturnedFormula.Rows(_presenter.RowWithError))

                Case False   '2nd or more record is bad. Keep row and make grid read only
                    grdReturnedFormula.RowEditing = _presenter.RowWithError
                    grdReturnedFormula.Refresh()
                    grdReturnedFormula.Rows(_presenter.RowWithError).Selected = True
                    grdReturnedFormula.RowValid = False
                    NavigatorControl.EnableNavigation = False
                    bngPrimary.EnableNavigation = False
            End Select
        End If

        'Check to see if all returns are zero. This check is only done if we have more than one row returned.
        If result AndAlso bsRetForm.Count > 1 Then
            Dim clist As ClientList(Of cReturnedFormula) = New ClientList(Of cReturnedFormula)()

            For i As Integer = 0 To bsRetForm.Count - 1
                clist.Add(CType(bsRetForm(i), cReturnedFormula))
            Next

            result = _presenter.CheckForAllZeros(clist)

            If result = False Then
                ' Requires a current cell.
                grdReturnedFormula.RowEditing = grdReturnedFormula.CurrentCell.RowIndex
                grdReturnedFormula.Refresh()
                grdReturnedFormula.Rows(0).Selected = True
                grdReturnedFormula.RowValid = False
                NavigatorControl.EnableNavigation = False
                bngPrimary.EnableNavigation = False
            End If
        End If

        Return result
    End Function

#End Region

#Region "  Control Events  "

    Private Sub grdReturnedFormula_EditingControlShowing(ByVal sender As Object, _
     ByVal e As DataGridViewEditingControlShowingEventArgs) Handles grdReturnedFormula.EditingControlShowing

        'If user clicks on Quantity cell, and then clicks add row new record validated before bsRetFolmula current was changed
        ' Doesn't hit again if clicked on add row a second time

        If _bBindData AndAlso Not _presenter.IsEBTMode Then
            ' Paper mode revalidates each time an editor opens, so a bad row is caught before the
            ' current row changes.
            _presenter.SetFormulaList(CurrentReturnedFormula)
            Dim result As Boolean = _presenter.Validate(bsRetForm, True)
            grdReturnedFormula.RowValid = result
            NavigatorControl.EnableNavigation = result
            bngPrimary.EnableNavigation = result
        End If

        If TypeOf grdReturnedFormula.EditingControl Is ComboBox Then
            Dim cbo As ComboBox = CType(grdReturnedFormula.EditingControl, ComboBox)
            If grdReturnedFormula.CurrentCell.ColumnIndex = colFormulaReturned.Index Then
                ' Read before the list is swapped, since a new DataSource resets the selection.
                Dim selectedFormula As cFIFoodItem = CType(cbo.SelectedItem, cFIFoodItem)
                ' The drop-down offers only returnable formula, while the column keeps the full
                ' list so saved rows still display.
                cbo.DataSource = _presenter.ReturnableFormula
                cbo.SelectedValue = selectedFormula.ContainerID
            End If
        End If

        If grdReturnedFormula.CurrentCell.ColumnIndex = colQuantity.Index Then
            ' Quantity accepts whole numbers only. With MaxInputLength 3 the largest entry is 999.
            extBase.SetValueType(DirectCast(grdReturnedFormula.EditingControl, TextBox), AcceptedType.NumericNoDecimal)
        End If

    End Sub

    Private Sub btnAddRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddRow.Click
        ' Lets Select Case read as EBT and non-EBT branches.
        Const EBTMode As Boolean = True

        Select Case IsEBTMode
            Case EBTMode
                ' Unsaved changes from an earlier balance read are cleared before a new read, so
                ' totals are not added twice.
                _presenter.ClearReturnedFormulaChangesForParticipant()
                bsRetForm.CurrencyManager.Refresh()
                _presenter.ClearSystemMessages()
                _presenter.CheckStatus()

                'Get curent row index before new row is added
                Dim currentRow As Integer = grdReturnedFormula.RowCount
                Dim foodList As ClientList(Of cFIFoodItem) = _presenter.GetReturnedFormula
                If Not foodList Is Nothing AndAlso foodList.Count > 0 Then
                    Dim hasNonZeroBalance As Boolean = False
                    For Each food As cFIFoodItem In foodList
                        _returnFormula = food
                        ' Only items with a positive balance become rows. _returnFormula must be
                        ' set before AddNew because AddingNew reads it.
                        If _returnFormula.ItemQt > 0 Then
                            bsRetForm.AddNew()
                            hasNonZeroBalance = True
                        End If
                    Next
                    ' Cleared so later paper-mode adds do not reuse the last balance item.
                    _returnFormula = Nothing
                    FormatGridReturnedFormula()

                    If hasNonZeroBalance Then
                        btnRemoveRow.Enabled = True
                        AllRowsValidation()

                        ' With no returnable formula, the new rows are taken back out. An empty
                        ' FormulasToRemove removes every new row; otherwise only new rows whose
                        ' PCon_ID is listed. They are collected first because removing inside the
                        ' For Each would break the enumeration.
                        If _presenter.NoReturnableFormula Then
                            ' If the balance returned for all food items is zero, we remove the added rows
                            Dim elementsToRemove As New List(Of cReturnedFormula)
                            For Each returnedFormula As cReturnedFormula In bsRetForm
                                If returnedFormula.isNew AndAlso _
                                  (_presenter.FormulasToRemove.Count = 0 OrElse _presenter.FormulasToRemove.Contains(returnedFormula.PCon_ID)) Then
                                    elementsToRemove.Add(returnedFormula)
                                End If
                            Next

                            If elementsToRemove.Count > 0 Then
                                For Each returnedFormula As cReturnedFormula In elementsToRemove
                                    bsRetForm.Remove(returnedFormula)
                                Next
                            End If
                        Else
                            ' Reset cell to Quantity cell and enter edit mode
                            grdReturnedFormula.CurrentCell = grdReturnedFormula(colQuantity.Index, currentRow)
                            grdReturnedFormula.BeginEdit(True)
                            Exit Sub
                        End If
                    End If
                Else
                    FormatGridReturnedFormula()
                    _presenter.Validate(bsRetForm, True)
                End If


            Case Not EBTMode
                ' Check for current row not being null, possibly because the returnedformulalist is empty
                If Not CurrentReturnedFormula Is Nothing AndAlso grdReturnedFormula.RowEditing > -1 Then
                    SetFocus()
                    AllRowsValidation()
                End If
                _presenter.CheckStatus()
                ' A new paper row is added only when the current row is valid. Otherwise focus
                ' stays on it.
                If grdReturnedFormula.RowValid Then
                    bsRetForm.AddNew()
                    'The default cell value is stored in an object variable and different than displayed
                    'Reset cell to reset default value
                    grdReturnedFormula.CurrentCell = grdReturnedFormula(colFormulaReturned.Index, grdReturnedFormula.CurrentRow.Index)
                Else
                    NavigatorControl.EnableNavigation = grdReturnedFormula.RowValid
                    bngPrimary.EnableNavigation = grdReturnedFormula.RowValid
                    'Force Focus to stay on the current line
                    grdReturnedFormula.CurrentCell = grdReturnedFormula(colFormulaReturned.Index, grdReturnedFormula.CurrentRow.Index)
                End If
                'Begin editing on selected cell (only allows one click to view combo box data)
                grdReturnedFormula.BeginEdit(True)
                FormatGridReturnedFormula()
        End Select

    End Sub

    Private Sub btnRemoveRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemoveRow.Click
        Const EBTMode As Boolean = True

        'Remove current rowin grid
        'If record is NOT new, Added to the deleted list

        If bsRetForm.Count > 0 AndAlso Not CurrentReturnedFormula Is Nothing Then

            Dim returnedFormula As cReturnedFormula = CurrentReturnedFormula
            If _presenter.ConfirmDeletion("Returned Formula record") Then

                ' Only saved rows need a delete on save; new rows are simply discarded.
                If Not returnedFormula.isNew Then
                    CType(bsParticipant.Current, cParticipant).cReturnedFormulaDeletedList.Add(returnedFormula)
                End If

                ' Totals are reduced before the row leaves the list, while its ID and quantity are
                ' still available.
                If CurrentParticipant IsNot Nothing AndAlso _presenter.IsEBTMode Then
                    ' update the child UF list
                    FindEBTundistributedFood(returnedFormula, False, CurrentParticipant)
                End If

                bsRetForm.Remove(returnedFormula)
                ' The grid is bound to the filtered list, so the row is also removed from the full
                ' list that is saved.
                CType(bsParticipant.Current, cParticipant).cReturnedFormulaList.Remove(returnedFormula)
                grdReturnedFormula.RowValid = True
                NavigatorControl.EnableNavigation = grdReturnedFormula.RowValid
                bngPrimary.EnableNavigation = grdReturnedFormula.RowValid
                _presenter.ClearSystemMessages()
                _presenter.CheckStatus()
            End If

        End If

        Select Case _presenter.IsEBTMode
            Case EBTMode
                btnRemoveRow.Enabled = Not Me.CurrentReturnedFormula Is Nothing AndAlso _
                    _presenter.HasBeenReIssued(CurrentReturnedFormula.ReturnDt.DateTime)

            Case Not EBTMode
                If Not bsRetForm Is Nothing AndAlso bsRetForm.Count > 0 Then
                    ' In paper mode Remove is disabled after a removal while rows remain.
                    btnRemoveRow.Enabled = False
                End If
        End Select
    End Sub

    Private Sub bsRetForm_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles bsRetForm.AddingNew
        ' Requires a current participant.
        e.NewObject = _presenter.CreateReturnedFormula(CurrentParticipant.ID, _returnFormula)
    End Sub

    Private Sub bsRetForm_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles bsRetForm.ListChanged
        ' Only cell edits are handled; adds and removes are dealt with where they happen.
        If _bBindData AndAlso e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged Then
            If _presenter.IsEBTMode AndAlso Not CurrentReturnedFormula Is Nothing Then

                ' Check for out of balance indicator and balance value is zero
                _presenter.CalculateMaxReturn(CurrentReturnedFormula)
            End If

            Dim result As Boolean = AllRowsValidation()

            ' This section is to keep the undistributed food screen up-to-date when a dirty Returned Formula in the grid without losing
            ' its quantity value.
            If result AndAlso _presenter.IsEBTMode AndAlso Not CurrentReturnedFormula Is Nothing _
                AndAlso CurrentParticipant IsNot Nothing Then
                ' Totals are updated only for a row that passed validation.
                FindEBTundistributedFood(CurrentReturnedFormula, True, CurrentParticipant)
            End If

            grdReturnedFormula.RowValid = result
            NavigatorControl.EnableNavigation = result
            bngPrimary.EnableNavigation = result
        End If
    End Sub

    Private Sub bsParticipant_PositionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsParticipant.PositionChanged

        'Clear any child list not in grid 
        _presenter.ClearLists()
        _presenter.ClearSystemMessages()

        If Not bsParticipant.Current Is Nothing And _bBindData Then

            If _isEBT Then
                If _isOnline Then
                    If Not _presenter.GetAccess("FD Get Balance").CanExecute Then
                        btnAddRow.Enabled = False
                    Else
                        btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                    End If
                Else
                    btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                End If
                _presenter.PopulateFoodDescription()
            End If
            _presenter.CheckStatus()
            FormatGridReturnedFormula()

            _presenter.DisplayStatus("Ready")
        End If
    End Sub

    Private Sub bsRetForm_PositionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsRetForm.PositionChanged
        If _bBindData AndAlso bsRetForm IsNot Nothing Then
            If _isEBT Then
                If _isOnline Then
                    If Not _presenter.GetAccess("FD Get Balance").CanExecute Then
                        btnAddRow.Enabled = False
                    Else
                        btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                    End If
                Else
                    btnAddRow.Enabled = _addRowButtonEnabledOnLoad AndAlso _canAdd AndAlso Not _presenter.CurrentActiveCard Is Nothing
                End If
                'Set the Remove Row button. It should be enabled if the current yet unsaved(i.e. new) record is current
                If bsRetForm.Position >= 0 AndAlso Not bsRetForm.Current Is Nothing Then
                    ' Remove is enabled for a new row when no row is locked or the locked row is
                    ' current, or when the return date was reissued.
                    btnRemoveRow.Enabled = (CurrentReturnedFormula.isNew AndAlso _
                        (grdReturnedFormula.RowEditing = -1 OrElse grdReturnedFormula.RowEditing = bsRetForm.Position)) OrElse _
                        _presenter.HasBeenReIssued(CurrentReturnedFormula.ReturnDt.DateTime)
                End If
            End If
        End If
    End Sub

#End Region

#Region "  Properties  "

    Public ReadOnly Property CurrentReturnedFormula() As cReturnedFormula Implements IReturnedFormulaView.CurrentReturnedFormula
        Get
            Dim returnFormula As cReturnedFormula = Nothing
            If Not bsRetForm Is Nothing AndAlso bsRetForm.Current IsNot Nothing Then
                returnFormula = CType(bsRetForm.Current, cReturnedFormula)
            End If
            Return returnFormula
        End Get
    End Property

   
#End Region

#Region "EBTFood"

    ''' <summary>
    ''' addVal True records or replaces this row's quantity in the household totals; False takes it
    ''' back out. Nothing changes when the participant has no income family or the row is Nothing.
    ''' </summary>
    Private Sub FindEBTundistributedFood(ByVal returnForm As cReturnedFormula,
                                            ByVal addVal As Boolean, ByVal part As cParticipant) Implements IReturnedFormulaView.FindEBTundistributedFood

        Dim ebtUndisFood As cEBTUndistributedFood = Nothing
        Dim criteria As New Hashtable
        Dim incFam As cIncomeFamily = Nothing
        Dim oldDefaultQty As Integer = 0

        'Get the Income Frmily that the participant is part of
        incFam = _presenter(part)
        'If the returnForm is not nothing then there are records and this is a good trip
        If Not incFam Is Nothing AndAlso Not returnForm Is Nothing Then
            'Set the old default quantity to whatever is in the default formulas quantity
            oldDefaultQty = returnForm.Quantity
            ' Undistributed food is matched per food, first use date and income family. A return
            ' with a different FirstUseDt gets its own record.
            criteria.Add("PCon_ID", returnForm.PCon_ID)
            criteria.Add("FirstUseDt", returnForm.FirstUseDt)
            criteria.Add("IncF_ID", incFam.ID)
            ebtUndisFood = incFam.cEBTUndistributedFoodList.FindFirstInTheList(criteria)
            'Is there a child in this list with same food ID
            If Not ebtUndisFood Is Nothing Then

                'If no changes have been made and this is the original value fromt eh db it is set to be updated and it is the
                'original vale and then we do not alter it after the 1st change
                If (ebtUndisFood.BeforeUpdateAmtUpdated = False) Then
                    ebtUndisFood.BeforeUpdateAmt = ebtUndisFood.ReturnedQty
                    ebtUndisFood.BeforeUpdateAmtUpdated = True
                End If

                ' Check if the list of undistributed food from a specific return formula has been created
                If ebtUndisFood.ReturnFormulaList Is Nothing Then
                    ebtUndisFood.ReturnFormulaList = New Hashtable
                End If
                ' ReturnFormulaList maps a returned-formula ID to the quantity already counted
                ' into ReturnedQty. That lets an edit subtract the old amount before adding the
                ' new one, so repeated ListChanged calls do not double count.
                If ebtUndisFood.ReturnFormulaList.Contains(returnForm.ID) Then
                    Dim prevQty As Decimal = CType(ebtUndisFood.ReturnFormulaList.Item(returnForm.ID), Decimal)

                    If addVal Then
                        ebtUndisFood.ReturnFormulaList.Item(returnForm.ID) = returnForm.Quantity

                        'Perform the Recalculate addition if there is a change in returnform value
                        If prevQty <> oldDefaultQty Then
                            ' Replaces this row's earlier contribution with its current quantity,
                            ' floored at 0. Example: ReturnedQty 10, earlier 4, now 6 gives 10 - 4
                            ' + 6 = 12. The stored entry was already updated on the line above, so
                            ' repeated calls with the same quantity leave ReturnedQty alone.
                            ebtUndisFood.ReturnedQty = CType(IIf(ebtUndisFood.ReturnedQty - prevQty + oldDefaultQty < 0, 0,
                                                          ebtUndisFood.ReturnedQty - prevQty + oldDefaultQty), Decimal)
                        End If

                    ElseIf Not addVal Then
                        ' Takes back only what this row last added, floored at 0. Example:
                        ' ReturnedQty 3 with an earlier 5 gives 0, not -2.
                        ebtUndisFood.ReturnedQty = CType(IIf(ebtUndisFood.ReturnedQty - prevQty < 0, 0, ebtUndisFood.ReturnedQty - prevQty), Decimal)
                        If ebtUndisFood.ReturnFormulaList.Contains(returnForm.ID) Then
                            ebtUndisFood.ReturnFormulaList.Remove(returnForm.ID)
                        End If
                    End If
                Else  ' There is no entry into the UndisList
                    ' A row with zero quantity is never entered in ReturnFormulaList, so a later
                    ' removal of it subtracts nothing here.
                    If addVal AndAlso oldDefaultQty > 0 Then
                        ' Add the quantity to the returnedQty
                        'Note: There are two conditions where the code would come to this part: 
                        '           1. New record has been added and not saved
                        '           2. There is already an saved record and it has just been retrieved from the database
                        ebtUndisFood.ReturnedQty += oldDefaultQty
                        ' Add the quantity to the list "against" the returndefaultformula
                        If Not ebtUndisFood.ReturnFormulaList.Contains(returnForm.ID) AndAlso oldDefaultQty > 0 Then
                            ebtUndisFood.ReturnFormulaList.Add(returnForm.ID, oldDefaultQty)
                        End If
                    ElseIf Not addVal AndAlso Not returnForm.isNew Then
                        'If quantity is subtracted if the record is not new. It also covers some edge case when new line is added and
                        'data in the quantity field is changed to a value. There can not be a record in the correct view and the view is changed to 
                        'undistributed food and the quantity field is set to 0 in the returnformula at runtime and then the grid is changed
                        'the quantity is subtracted without sbracting the value at the time the record wa inserted. Call the presenter to change the child ebt list
                        ebtUndisFood.ReturnedQty = CType(IIf(ebtUndisFood.ReturnedQty - oldDefaultQty < 0, 0, ebtUndisFood.ReturnedQty - oldDefaultQty), Decimal)
                    End If
                End If

                ' Check to see if a child record should be removed from the child list
                If Not addVal AndAlso ebtUndisFood.Quantity = 0 AndAlso ebtUndisFood.ReturnedQty = 0 Then
                    ' Saved undistributed records go to the deleted list so the save removes them.
                    ' New ones are only dropped from the list.
                    If Not ebtUndisFood.isNew Then
                        incFam.cEBTUndistributedFoodDeletedList.Add(ebtUndisFood)
                    End If
                    incFam.cEBTUndistributedFoodList.Remove(ebtUndisFood)
                End If
            Else  'The Child record has not been previously added
                If addVal AndAlso Not returnForm Is Nothing Then
                    Dim ufRecord As New cEBTUndistributedFood
                    ufRecord.ID = System.Guid.NewGuid
                    ufRecord.IncF_ID = incFam.ID
                    ufRecord.PCon_ID = returnForm.PCon_ID
                    ' Negative quantities are stored as 0.
                    ufRecord.ReturnedQty = CType(IIf(oldDefaultQty < 0, 0, oldDefaultQty), Decimal)  ' Reversing the change that was done by the above code for add
                    ufRecord.FirstUseDt = returnForm.FirstUseDt
                    ufRecord.FirstUseDtAsSaved = returnForm.FirstUseDt
                    ufRecord.FirstUseDtDate = returnForm.FirstUseDt.Date
                    ufRecord.BeforeUpdateAmt = 0
                    ' Marked as already captured, so the first later edit keeps BeforeUpdateAmt at
                    ' 0 instead of copying ReturnedQty into it.
                    ufRecord.BeforeUpdateAmtUpdated = True

                    ' Add the quantity to the list "against" the returnformularecord
                    If Not ufRecord.ReturnFormulaList Is Nothing Then
                        ufRecord.ReturnFormulaList.Add(returnForm.ID, oldDefaultQty)
                    Else
                        ufRecord.ReturnFormulaList = New Hashtable()
                        ufRecord.ReturnFormulaList.Add(returnForm.ID, oldDefaultQty)
                    End If

                    ' Add the record to the child list
                    incFam.cEBTUndistributedFoodList.Add(ufRecord)
                End If
            End If
        End If
    End Sub

#End Region

End Class
