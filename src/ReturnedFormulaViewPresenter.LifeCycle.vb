' Runs the returned-formula screen. The read-only properties expose the current economic unit's
' cards, the family's participants, and EBT settings drawn from system parameters and login
' settings. The lifecycle overrides bind the view and, in EBT mode with a data module, load food
' descriptions before CheckStatus runs. CreateReturnedFormula builds a return record, filling it
' from the cached returnable list in EBT mode or from a date window otherwise, and appends it to
' the current participant's list. CalculateMaxReturn then narrows that record's MaxReturnAmt using
' family and participant history. FormulaList caches formula items until ClearLists resets them,
' which OnRefreshFamily does before repopulating.
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.Infrastructure.Control
Imports System.Linq
Imports TALMEBEX.LoginController.Interface.Services
Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)


#Region "Private Variables"

#End Region

#Region "Public Parameters"

    Public ReadOnly Property CurrentActiveCard As cEBTCard
        Get
            ' Returns Nothing when no economic unit is loaded, so callers must check for a missing
            ' card.
            Dim card As cEBTCard = Nothing
            If CurrentParticipantEconomicUnit IsNot Nothing Then
                card = CurrentParticipantEconomicUnit.CurrentActiveCard
            End If
            Return card
        End Get
    End Property

    Public ReadOnly Property CardsToConsider As ClientList(Of cEBTCard)
        Get
            ' Keeps only cards that are active or hot. With no economic unit, the result is an
            ' empty list rather than Nothing.
            Dim cards As New ClientList(Of cEBTCard)
            If CurrentParticipantEconomicUnit IsNot Nothing Then
                For Each card As cEBTCard In CurrentParticipantEconomicUnit.cEBTCardList
                    If card.IsAnActiveCard OrElse card.IsAHotCard Then
                        cards.Add(card)
                    End If
                Next
            End If
            Return cards
        End Get
    End Property

    Public ReadOnly Property GetAllParticipants As ClientList(Of cParticipant)
        Get
            ' Stays Nothing unless both the data module and its benefit family exist.
            Dim participants As ClientList(Of cParticipant) = Nothing
            If _datamodule IsNot Nothing AndAlso _datamodule.BenefitFamily IsNot Nothing Then
                participants = _datamodule.BenefitFamily.CurrentParticipants
            End If
            Return participants
        End Get
    End Property

    Public ReadOnly Property EBTDeliveryMode As String
        Get
            ' Falls back to "Smart Card" when the parameter is missing or its value is blank or
            ' whitespace.
            Dim deliveryMode As String = "Smart Card"
            Dim sysParam As cSystemParameter = _sysParamsService.GetSystemParameter("EBT.EBTDeliveryMethod")
            If sysParam IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(sysParam.CharacterValue) Then
                deliveryMode = sysParam.CharacterValue
            End If
            Return deliveryMode
        End Get
    End Property

    Public ReadOnly Property IsOnlineEBT As String
        Get
            ' CStr of the Boolean comparison yields the text "True" or "False", so callers receive
            ' a string rather than a flag.
            Return CStr(EBTDeliveryMode = "Online")
        End Get
    End Property

    Public ReadOnly Property IsPROD As Boolean
        Get
            ' The parameter value is trimmed before comparing, so trailing padding still matches
            ' "PROD".
            Return _sysParamsService.GetSystemParameter("System.RunOnlineEBTMode").CharacterValue.Trim() = "PROD"
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reports a connection only when the login is neither disconnected nor flagged
            ' ConnecetdNDT. Or evaluates both settings calls.
            Return Not (_loginService.GetUserApplicationSetting().IsDisconnectedLogin Or _loginService.GetUserApplicationSetting().ConnecetdNDT)
        End Get
    End Property

    Public ReadOnly Property NoReturnableFormula As Boolean
        Get
            Return _noFormulaToReturn
        End Get
    End Property

#End Region

    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()
        _errorService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        ' Food descriptions are loaded before CheckStatus and BindData, so both see the populated
        ' data.
        If IsEBTMode And _datamodule IsNot Nothing Then
            PopulateFoodDescription()
        End If
        CheckStatus()
        View.BindData()
    End Sub

    Protected Overrides Sub OnRefreshFamily()
        ' Here the view is bound first, then messages and cached lists are cleared, so the next
        ' FormulaList call rebuilds from fresh food items.
        View.BindData()
        ClearSystemMessages()
        ClearLists()
        If IsEBTMode And _datamodule IsNot Nothing Then
            PopulateFoodDescription()
        End If
        CheckStatus()
    End Sub

    Protected Overrides Sub PrepareToSave()
        ' The view prepares its data before the base class saves.
        View.PrepareToSave()
        MyBase.PrepareToSave()
    End Sub

    Public Overrides Sub OnCloseView()
        MyBase.OnCloseView()
    End Sub

    Protected Overrides Sub PrepareToClose()
        ' Closing runs in the opposite order to saving: the base class first, then the view.
        MyBase.PrepareToClose()
        View.PrepareToClose()
    End Sub

    Public Function CreateReturnedFormula(ByVal PartID As Guid, ByVal returnableFood As cFIFoodItem) As cReturnedFormula
        ' Each call creates a new record with a fresh ID and the current time as its return date,
        ' and the current staff member's ID is set near the end.
        Dim retForm As New cReturnedFormula(PartID)
        retForm.ID = Guid.NewGuid()
        retForm.ReturnDtNull = DateTime.Now
        retForm.Part_ID = PartID
        Select Case IsEBTMode
            Case True
                retForm.FirstUseDtNull = FirstToUseDate
                retForm.LastUseDtNull = LastToUseDate
                If returnableFood IsNot Nothing Then
                    retForm.PCon_ID = returnableFood.ContainerID
                    ' With CategoryNr 5, SubcategoryNr 12 and FIDc " ABC ", the label becomes
                    ' "05-012 ABC". An empty FIDc leaves the label empty.
                    If String.IsNullOrEmpty(returnableFood.FIDc) Or String.IsNullOrEmpty(CStr(returnableFood.SubcategoryNr)) Or String.IsNullOrEmpty(CStr(returnableFood.SubcategoryNr)) Then
                        retForm.FormulaReturned = String.Empty
                    Else
                        retForm.FormulaReturned = returnableFood.CategoryNr.ToString("00") & "-" & returnableFood.SubcategoryNr.ToString("000") & " " & returnableFood.FIDc.Trim()
                    End If
                End If
                If IsEBTMode Then
                    ' When more than one returnable entry exists, the quantity starts at 1 and the
                    ' view is asked to match the record against the participant's undistributed
                    ' food.
                    If _formulaCanBeReturned IsNot Nothing AndAlso _formulaCanBeReturned.Count > 1 Then
                        retForm.QuantityNull = 1S
                        View.FindEBTundistributedFood(retForm, True, _datamodule.CurrentParticipant)
                    End If
                ElseIf _formulaTotals IsNot Nothing AndAlso _formulaTotals.Contains(returnableFood.ContainerID) Then
                    If _returnableFormula.Count > 1 Then
                        retForm.QuantityNull = 1S
                    End If
                End If
                ' These totals add up every returnable entry with the same container, so
                ' entries of 3 and 2 give a MaxReturnAmt of 5. They are left unset while the
                ' returnable list is not loaded.
                If _formulaCanBeReturned IsNot Nothing Then
                    retForm.MaxReturnAmt = _formulaCanBeReturned.Where(Function(fiItem) fiItem.ContainerID = retForm.PCon_ID).Select(Function(fiItem) fiItem.AvailableForReturn).Sum()
                    retForm.TotalPurchased = _formulaCanBeReturned.Where(Function(fiItem) fiItem.ContainerID = retForm.PCon_ID).Select(Function(fiItem) fiItem.TotalPurchases).Sum()
                    retForm.QuantityIssued = _formulaCanBeReturned.Where(Function(fiItem) fiItem.ContainerID = retForm.PCon_ID).Select(Function(fiItem) fiItem.QuantityIssued).Sum()
                End If
                retForm.LastIssued = _lastIssueDate
            Case Else
                ' Outside EBT mode, the use dates are copied only when today falls between them
                ' and are cleared otherwise. If either date lacks a value, neither field is
                ' assigned.
                If FirstToUseDate.HasValue AndAlso LastToUseDate.HasValue Then
                    If FirstToUseDate.Value.Date <= DateTime.Today AndAlso LastToUseDate.Value >= DateTime.Today Then
                        retForm.FirstUseDtNull = FirstToUseDate
                        retForm.LastUseDtNull = LastToUseDate
                    Else
                        retForm.FirstUseDtNull = Nothing
                        retForm.LastUseDtNull = Nothing
                    End If
                End If
                ' Non-EBT records carry no container.
                retForm.PCon_ID = Guid.Empty
        End Select
        retForm.Stfp_ID = CurrentUserID
        ' The record is still returned when there is no current participant, but it is not
        ' attached to any list.
        If _datamodule.CurrentParticipant IsNot Nothing Then
            _datamodule.CurrentParticipant.cReturnedFormulaList.Add(retForm)
        End If
        Return retForm
    End Function

    Public Function CalculateMaxReturn(ByVal retForm As cReturnedFormula) As Object
        If retForm IsNot Nothing Then
            ' Refreshes the returned and purchased totals on the record before the comparison
            ' below relies on them.
            UpdateAlreadyReturned(Nothing, retForm)
            UpdatePreviousPurchases(Nothing, retForm)
            ' For example, 10 purchased and 4 returned leaves 6 for the family; 8 issued, 1
            ' returned as ABC-only and 2 by this participant leaves 5, so MaxReturnAmt becomes 5.
            ' If returns exceed purchases, MaxReturnAmt keeps its earlier value.
            If retForm.TotalReturned <= retForm.TotalPurchased Then
                Dim remainingForFamily As Decimal = retForm.TotalPurchased - retForm.TotalReturned
                Dim remainingForParticipant As Decimal = retForm.QuantityIssued - retForm.ReturnedABCOnlyParticipant - retForm.ReturnedThisParticipant
                retForm.MaxReturnAmt = CDec(IIf(remainingForParticipant <= remainingForFamily, remainingForParticipant, remainingForFamily))
            End If
        End If
        ' The result is always Nothing; the function works only through its changes to retForm.
        Return Nothing
    End Function

    Public Sub ClearLists()
        ' Setting these caches to Nothing makes their builders, such as FormulaList, recreate them
        ' on the next call.
        _fiFoodItems = Nothing
        _formsToReturn = Nothing
        _formula = Nothing
    End Sub

    Public Function FormulaList() As ClientList(Of cFIFoodItem)
        Dim foodItems As ClientList(Of cFIFoodItem)
        Dim blankItem As cFIFoodItem
        If _formula Is Nothing Then
            _formula = New ClientList(Of cFIFoodItem)
            foodItems = FIFoodItems
            For Each item As cFIFoodItem In foodItems
                ' Only food items whose category IsFormula accepts are kept, in the same order as
                ' FIFoodItems.
                If IsFormula(item.CategoryNr) Then
                    _formula.Add(item)
                End If
            Next
            blankItem = New cFIFoodItem
            blankItem.ContainerID = Guid.Empty
            blankItem.FIDc = String.Empty
            ' A blank item at index 0 gives the list an empty choice. The list is built once
            ' and kept until ClearLists resets it.
            _formula.Insert(0, blankItem)
        End If
        Return _formula
    End Function

End Class
