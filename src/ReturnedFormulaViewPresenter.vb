' Presents a participant's formula returns, working out the current benefit period and which
' formula can be returned. The CompositeUI container injects the services through write-only
' properties after the empty constructor, so every other member depends on that injection having
' run first. Period dates come from system parameters together with the current participant's FI
' or EBT issuance records, and they are recomputed on each read. Staff, returnable formula and
' food items are loaded on first access and cached in fields. Event subscriptions keep the latest
' card benefits and card transaction result for later use.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports EDIS = EDISDataDefinitions
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

#Region " Constructor "
    ''' <summary>
    ''' Does nothing itself; all collaborators arrive afterwards through the ServiceDependency
    ''' setters below.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region " Services "
    Private _datamodule As IClinicServicesDataModuleService
    Private _sysParamsService As SystemParameterController.Interface.Services.ISystemParameterService
    Private _errorService As ErrorMessageController.Interface.Services.IErrorMessageService
    Private _loginService As LoginController.Interface.Services.ILoginService
    Private _userService As UserController.Interface.Services.IUserService
    Private _foodRuleService As FoodRuleController.Interface.Services.IFoodRuleService


    ''' <summary>
    ''' The container sets this when the presenter is built; data module reads elsewhere use the
    ''' stored reference and fail if it was never injected.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property ClinicServiceDataModule() As IClinicServicesDataModuleService
        Set(ByVal value As IClinicServicesDataModuleService)
            _datamodule = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property SysParamsService() As SystemParameterController.Interface.Services.ISystemParameterService
        Set(ByVal value As SystemParameterController.Interface.Services.ISystemParameterService)
            _sysParamsService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property LoginService() As LoginController.Interface.Services.ILoginService
        Set(ByVal value As LoginController.Interface.Services.ILoginService)
            _loginService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property UserService() As UserController.Interface.Services.IUserService
        Set(ByVal value As UserController.Interface.Services.IUserService)
            _userService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property FoodRuleService() As FoodRuleController.Interface.Services.IFoodRuleService
        Set(ByVal value As FoodRuleController.Interface.Services.IFoodRuleService)
            _foodRuleService = value
            ' Also passes the food rule service to the FormulaToReturn type through its shared
            ' Init, so this runs each time the container injects the dependency, before any
            ' FormulaToReturn work in this class.
            FormulaToReturn.Init(_foodRuleService)
        End Set
    End Property

#End Region

#Region "Get Data"

    Private _staff As ClientList(Of cStaffPerson)
    Private _formulaCategories As ClientList(Of cFoodCategoryReadOnly)
    Private _formula As ClientList(Of cFIFoodItem)
    Private _returnableFormula As ClientList(Of cFIFoodItem)
    Private _bNoIssuancePeriod As Boolean
    Private _bNoFormulaInPeriod As Boolean
    ''' <summary>
    ''' Only its entry count is read here, in OnChangingCSUIArea.
    ''' </summary>
    Private _formulaTotals As New Hashtable()

    Public ReadOnly Property CurrentUserID() As Guid
        Get
            ' Asks the login service on every read; the value is not cached.
            Return _loginService.GetStfpID()
        End Get
    End Property
#End Region

#Region " Properties "
    Public ReadOnly Property Staff() As ClientList(Of cStaffPerson)
        Get
            ' Loads the user list once on first access and returns the same list afterwards; the
            ' two flags are passed to GetAllUsers as they stand.
            If Me._staff Is Nothing Then
                Me._staff = _userService.GetAllUsers(True, False)
            End If
            Return Me._staff
        End Get
    End Property

    Public ReadOnly Property IsEBTMode() As Boolean
        Get
            Dim _isEBT As Boolean
            ' Any parameter value other than exactly "FI" counts as EBT mode, and the match is
            ' case-sensitive and untrimmed, unlike RollingMonth. The parameter is read again on
            ' every access.
            If _sysParamsService.GetSystemParameter("System.FoodBenefitDeliveryMethod").CharacterValue = "FI" Then
                _isEBT = False
            Else
                _isEBT = True
            End If
            Return _isEBT
        End Get
    End Property

    Public ReadOnly Property RollingMonth() As Boolean
        Get
            Dim _rolling As Boolean
            ' Trims and lowercases before comparing, so " Rolling " also selects the rolling
            ' cycle; any other value means a calendar-month cycle.
            If _sysParamsService.GetSystemParameter("FI.FoodIssuanceCycle").CharacterValue.Trim().ToLower() = "rolling" Then
                _rolling = True
            Else
                _rolling = False
            End If
            Return _rolling
        End Get
    End Property

    Public ReadOnly Property RowWithError() As Integer
        Get
            Return _rowWithError
        End Get
    End Property

    Private _currentCardBenefits As EDIS.BenefitsData
    Private _edisSuccess As Boolean

    <EventSubscription("ChangingCSUIArea", Thread:=ThreadOption.UserInterface)> _
    Public Overrides Sub OnChangingCSUIArea(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of String, Boolean))
        ' The view is asked to drop zero-quantity return rows only when more than one total is
        ' held, and this happens before the base class handles the area change.
        If _formulaTotals.Count > 1 Then
            View.RemoveZeroQuantityReturns()
        End If
        MyBase.OnChangingCSUIArea(sender, e)
    End Sub


    <EventPublication("ReadBenefitsFromCard", PublicationScope.Global)> _
    Public Event OnReadBenefitsFromCard As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of String, Boolean))
    <EventSubscription("ShowOverAgeAndDeceased", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnShowingOverAgeAndDeceased(ByVal sender As Object, ByVal e As System.EventArgs)
        View.BindParticipantHeaderData()
    End Sub
    <EventSubscription("CardReaderTransactionSuccess", Thread:=ThreadOption.UserInterface)> _
    Public Sub GetCardReaderTransactionSuccess(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))
        ' Keeps the latest card transaction outcome; each new event overwrites the previous one.
        _edisSuccess = e.Data
    End Sub

    ''' <summary>
    ''' This handler and the next one subscribe to the same topic, and each stores the newest
    ''' benefits read from the card, replacing any earlier read.
    ''' </summary>
    <EventSubscription("GetCardReadBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub GetCardReadBenefit(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of EDIS.BenefitsData))
        _currentCardBenefits = e.Data
    End Sub

    <EventSubscription("GetCardReadBenefits", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnGetCardReadBenefits(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of EDIS.BenefitsData))
        _currentCardBenefits = e.Data
    End Sub

    ''' <summary>
    ''' This should refresh the data that can be changed by the user so it can be re-validated
    ''' </summary>
    Public Overrides Sub RefreshAfterSave()
        ' Reloads the family so data the user changed can be validated again.
        Me.OnRefreshFamily()

    End Sub

    <EventPublication("ReadBenefits", PublicationScope.Global)> _
    Public Event OnReadBenefits As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Long, cIncomeFamily, String, Boolean))
    Public ReadOnly Property CurrentFI() As cFI
        Get
            Dim _retFI As cFI = Nothing
            ' The loop has no Exit For, so when several FIs qualify the last one in list order
            ' wins. An FI qualifies when both saved dates exist, it starts on or before today, it
            ' ends on or after today and it has no void date. The list is scanned again on every
            ' access.
            For Each fi As cFI In _datamodule.CurrentParticipant.cFIList
                If fi.FirstUseDtAsSaved IsNot Nothing AndAlso fi.LastUseDtAsSaved IsNot Nothing Then
                    If Not (fi.FirstUseDtAsSaved.Value.Date > Date.Today) AndAlso fi.LastUseDtAsSaved >= Date.Today Then
                        If fi.VoidDt Is Nothing Then
                            _retFI = fi
                        End If
                    End If
                End If
            Next
            Return _retFI
        End Get
    End Property


    Public ReadOnly Property CurrentParticipantEconomicUnit() As cIncomeFamily
        Get
            Dim _cptEU As cIncomeFamily = Nothing
            ' Returns Nothing when there is no current participant or when no income family ID
            ' matches; when more than one matches, the first one found is used.
            If Not _datamodule.CurrentParticipant Is Nothing Then
                Dim pif As cParticipantIncFamily = _datamodule.CurrentParticipant.CurrentParticipantIncFamily
                For Each ief In _datamodule.BenefitFamily.cIncomeFamilyList
                    If ief.ID = pif.IncF_ID Then
                        _cptEU = ief
                        Exit For
                    End If
                Next
            End If
            Return _cptEU
        End Get
    End Property

    ''' <summary>
    ''' Default indexer that finds the income family linked to a participant's most recently
    ''' inserted income family record, or Nothing.
    ''' </summary>
    Default Public ReadOnly Property ParticipantIncFamily(ByVal part As cParticipant) As cIncomeFamily
        Get
            Dim _currentPartIncF As cParticipantIncFamily = Nothing
            Dim _currentIncInsertDt As Date? = Nothing
            Dim _pif As New ClientList(Of cParticipantIncFamily)
            Dim _incf As cIncomeFamily = Nothing
            If Not part Is Nothing Then
                ' Copies the links into a separate list, so the sort below does not reorder the
                ' participant's own list.
                _pif.AddRange(part.cParticipantIncFamilyList)
                _pif.SortList("InsertDt", System.ComponentModel.ListSortDirection.Descending)
                For Each cpf As cParticipantIncFamily In _pif
                    If Not _currentIncInsertDt.HasValue Then
                        _currentIncInsertDt = cpf.InsertDt
                    End If
                    ' After the descending sort only rows equal to the first date pass, so when
                    ' several rows share the newest InsertDt the last of them in sorted order is
                    ' kept.
                    If cpf.InsertDt >= _currentIncInsertDt.Value Then
                        _currentPartIncF = cpf
                        _currentIncInsertDt = cpf.InsertDt
                    End If
                Next
                If _currentPartIncF IsNot Nothing Then
                    For Each ief As cIncomeFamily In _datamodule.BenefitFamily.cIncomeFamilyList
                        If ief.ID = _currentPartIncF.IncF_ID Then
                            _incf = ief
                            Exit For
                        End If
                    Next
                End If
            End If
            Return _incf
        End Get
    End Property
    Private _previousIssueDt As DateTimeOffset?
    Private _allPartLastIssFormula As ClientList(Of FormulaTotalsByPart)
    Private _ebtMode As String
    Private _noFormulaToReturn As Boolean
    Private _rowWithError As Integer
    Private _formulasToRemove As New ClientList(Of Guid)
    Private _formsToReturn As List(Of FormulaToReturn)
    Private _formulaCanBeReturned As List(Of FormulaToReturn)

    Public ReadOnly Property HasBeenReIssued(ByVal ReturnDate As Date) As Boolean
        Get
            ' Returns True exactly when no issuance on any card in CardsToConsider covers
            ' ReturnDate. A period covers the date from its start inclusive to its end exclusive,
            ' so a return dated on an issuance's EffectiveEndDt is not covered by that issuance.
            Return (From activeCard In Me.CardsToConsider _
                    From issuance In activeCard.cEBTIssuanceList _
                    Where ReturnDate >= issuance.EffectiveStartDt _
                    AndAlso ReturnDate < issuance.EffectiveEndDt _
                    Select issuance).FirstOrDefault Is Nothing
        End Get
    End Property

    Public Function CurrentEBT() As cParticipantEBTIssuance
        ' Like CurrentFI, the last qualifying issuance in list order wins, but there is no void
        ' check here and the saved dates are compared with today without taking .Date first.
        Dim _currentEBT As cParticipantEBTIssuance = Nothing
        For Each pei As cParticipantEBTIssuance In _datamodule.CurrentParticipant.cParticipantEBTIssuanceList
            If pei.FirstUseDtAsSaved IsNot Nothing AndAlso pei.LastUseDtAsSaved IsNot Nothing Then
                If pei.FirstUseDtAsSaved <= Date.Today AndAlso pei.LastUseDtAsSaved >= Date.Today Then
                    _currentEBT = pei
                End If
            End If
        Next
        Return _currentEBT
    End Function

    ''' <summary>
    ''' For a calendar-month cycle it is always 1.
    ''' </summary>
    Public ReadOnly Property FirstDayOfPeriod() As Int16
        Get
            'get value from benefitfamily.ffu
            Dim _firstDay As Int16 = 1
            ' In rolling mode the family's floating day is used. A value of zero or below falls
            ' back to today's day capped at 28, so running on the 31st gives 28 and running on the
            ' 10th gives 10.
            If RollingMonth Then
                _firstDay = _datamodule.BenefitFamily.FamilyFloatingDayToUse
                If _firstDay <= 0 Then
                    Dim _now As Date = Date.Now
                    'make sure can't set to day that doesn't exist in current month
                    _firstDay = _now.Day
                    If _firstDay > 28 Then _firstDay = 28
                End If
            End If
            Return _firstDay
        End Get
    End Property

    ''' <summary>
    ''' compute the first to use date from the current active fi
    ''' </summary>
    Public ReadOnly Property FirstToUseDate() As Date?
        Get

            Dim _first As Date?
            ' In EBT mode a saved first-use date on the current issuance is returned as is.
            ' Otherwise the value is computed, so in EBT mode this never returns Nothing.
            If IsEBTMode Then
                If CurrentEBT IsNot Nothing Then
                    If CurrentEBT.FirstUseDtAsSaved IsNot Nothing Then
                        _first = CurrentEBT.FirstUseDtAsSaved.Value.DateTime

                        Return _first
                    End If
                End If
                ' With no current saved issuance, the period starts on FirstDayOfPeriod of the
                ' current month, or of the previous month when that day is still to come; a day
                ' past the month's end is its last day. For example, day 15 gives the 15th of
                ' last month when today is the 3rd, and day 31 is the 30th in November.
                Dim periodMonth As Date = Date.Today.AddDays(1 - Date.Today.Day)
                If Date.Today.Day < Math.Min(FirstDayOfPeriod, Date.DaysInMonth(periodMonth.Year, periodMonth.Month)) Then periodMonth = periodMonth.AddMonths(-1)
                _first = periodMonth.AddDays(Math.Min(FirstDayOfPeriod, Date.DaysInMonth(periodMonth.Year, periodMonth.Month)) - 1)
            Else
                ' In FI mode the result is Nothing without a current FI or its saved start. In
                ' calendar mode the start moves back to the 1st of that month, so a saved 17th
                ' becomes the 1st.
                If CurrentFI IsNot Nothing Then
                    If CurrentFI.FirstUseDtAsSaved IsNot Nothing Then
                        _first = CurrentFI.FirstUseDtAsSaved.Value.DateTime
                        If Not RollingMonth Then
                            _first = New Date(_first.Value.Year, _first.Value.Month, 1)
                        End If
                    End If
                End If
            End If
            Return _first

        End Get
    End Property

    ''' <summary>
    ''' compute last to use date from active fi
    ''' </summary>
    Public ReadOnly Property LastToUseDate() As Date?
        Get
            'either last date of benefit month or month + 1 month - 1 day
            Dim _last As Date?
            If IsEBTMode Then
                If CurrentEBT IsNot Nothing Then
                    If CurrentEBT.LastUseDtAsSaved IsNot Nothing Then
                        _last = CurrentEBT.LastUseDtAsSaved.Value.DateTime

                        Return _last
                    End If
                End If

                ' FirstToUseDate always has a value in EBT mode, so .Value is safe here. The
                ' period runs one month less a day: a first day of the 15th ends on the 14th of
                ' the next month.
                _last = FirstToUseDate.Value.AddMonths(1).AddDays(-1)
            Else
                ' In FI mode the result stays Nothing when there is no current FI or it has no
                ' saved end date.
                If CurrentFI IsNot Nothing Then
                    If CurrentFI.LastUseDtAsSaved IsNot Nothing Then
                        _last = CurrentFI.LastUseDtAsSaved.Value.DateTime
                        ' In calendar mode the saved end is replaced by the last day of the month
                        ' containing FirstToUseDate. For example, a February start in a leap year
                        ' ends on the 29th.
                        If Not RollingMonth Then
                            _last = New Date(FirstToUseDate.Value.Year, FirstToUseDate.Value.Month, Date.DaysInMonth(FirstToUseDate.Value.Year, FirstToUseDate.Value.Month))
                        End If
                    End If
                End If
            End If
            Return _last
        End Get
    End Property

    Public ReadOnly Property FormulasToRemove() As ClientList(Of Guid)
        Get
            ' Returns the same list the field was created with, so callers add or remove entries
            ' directly in the presenter's state.
            Return Me._formulasToRemove
        End Get
    End Property

    Public ReadOnly Property ReturnableFormula() As ClientList(Of cFIFoodItem)
        Get
            Return Me._returnableFormula
        End Get
    End Property

    Public ReadOnly Property FormulasToReturn() As List(Of FormulaToReturn)
        Get
            ' Built once through AllReturnableFormula(False) and reused until the field is
            ' cleared.
            If Me._formsToReturn Is Nothing Then
                _formsToReturn = AllReturnableFormula(False)
            End If
            Return Me._formsToReturn
        End Get
    End Property
    Private _fiFoodItems As ClientList(Of cFIFoodItem)
    Public ReadOnly Property FIFoodItems() As ClientList(Of cFIFoodItem)

        Get
            ' In EBT mode the items are the food items of FormulasToReturn. Otherwise they come
            ' from the data module. In both modes an empty cached list is rebuilt on the next
            ' read, so an empty source is queried again each time.
            If Me.IsEBTMode Then
                If Me._fiFoodItems Is Nothing OrElse Me._fiFoodItems.Count = 0 Then
                    Me._fiFoodItems = New ClientList(Of cFIFoodItem)
                    For Each formToReturn As FormulaToReturn In Me.FormulasToReturn
                        Me._fiFoodItems.Add(formToReturn.FoodItem)
                    Next
                End If
            Else
                If Me._fiFoodItems Is Nothing OrElse Me._fiFoodItems.Count <= 0 Then
                    Me._fiFoodItems = Me._datamodule.FIFoodItems
                End If
            End If
            Return Me._fiFoodItems
        End Get
    End Property


#End Region

#Region "Stored results"
    ''' <summary>
    ''' DateTimeOffset is not nullable, so MinValue is the starting value until a real issue date is
    ''' stored.
    ''' </summary>
    Private _lastIssueDate As DateTimeOffset = DateTimeOffset.MinValue

#End Region


End Class
