' Works out, for the presenter's current participant, which formula containers can still be
' returned and in what quantity. The nested FormulaToReturn type holds one entry per product
' container and combines amounts issued from packages, corrections, purchases and earlier returns
' into a returnable quantity. AllReturnableFormula merges the package totals from
' FormulaFromPackage with the correction totals from FormulaFromCorrection. Both can be limited by
' the date from ParticipantIssuanceEarliestDate, which depends on CardsToUse and IsTransferActive.
' GetCardBenefits raises a benefits-read event for the active card and then returns whatever
' benefits state the presenter holds.
#Region "Imports"

Imports CSV = TALMEBEX.CSViewModule

Imports EDI = EDISDataDefinitions

Imports FoodRuleInterface = TALMEBEX.FoodRuleController.Interface
Imports CSDMI = TALMEBEX.ClinicServicesDataModule.Interface
Imports FoodRuleConInt = TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports CSDM = TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

#End Region
Partial Public Class ReturnedFormulaViewPresenter
    Inherits CSV.ClinicServicePresenter(Of IReturnedFormulaView)

#Region "Class Variable"
#End Region

#Region "Properties"

#End Region

#Region "Business Logic & Method"
    Partial Public Class FormulaToReturn
        ''' <summary>
        ''' Shared fields belong to the type, not to each entry, so every FormulaToReturn instance
        ''' sees the same service references and lookup lists.
        ''' </summary>
        Private Shared _clinicService As CSDMI.Services.IClinicServicesDataModuleService
        Private Shared _foodService As IFoodRuleService
        Private Shared _allFoodCategories As ClientList(Of cFoodCategoryReadOnly)
        Private Shared _allProductContainers As ClientList(Of cProdContainerReadOnly)
        Private Shared _allProducts As ClientList(Of cProductReadOnly)

        ''' <summary>
        ''' Fills the shared category, container and product lists from the food rule service. Each
        ''' call replaces the lists for all instances.
        ''' </summary>
        Public Shared Sub Init(ByVal foodService As IFoodRuleService)

            _allFoodCategories = foodService.GetFoodCategories(False, True)
            _allProductContainers = foodService.GetContainers(False, False)
            _allProducts = foodService.GetProducts(False, True)
        End Sub


        ''' <summary>
        ''' Each construction calls SetInfo for the given container. IsValid and IsFormula are read
        ''' right after construction in the methods below.
        ''' </summary>
        Public Sub New(ByVal containerID As Guid)
            _containerID = containerID
            SetInfo()
        End Sub

        Private _directShipIn As Boolean

        Private _isValid As Boolean

        Private _containerID As Guid

        Private _category As Integer

        Private _subCat As Integer

        Private _desc As String

        Private _display As String

        Private _catSubCode As String

        Private _isFormula As Boolean

        Private _qtyFromPackage As Decimal

        Private _qtyFromCorrection As Decimal

        Private _newPurchases As Decimal

        Private _previousPurchase As Decimal

        Private _totalReturned As Decimal

        Private _returnedPart As Decimal
        Private _returnedABCOnlyParticipant As Decimal

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Public ReadOnly Property ContainerID As Guid
            Get
                Return _containerID
            End Get
        End Property

        Public ReadOnly Property Category As Integer
            Get
                Return _category
            End Get
        End Property

        Public ReadOnly Property SubCategory As Integer
            Get
                Return _subCat
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return _desc
            End Get
        End Property

        Public ReadOnly Property Display As String
            Get
                Return _display
            End Get
        End Property

        Public ReadOnly Property CatSubCatCode As String
            Get
                Return _catSubCode
            End Get
        End Property

        Public ReadOnly Property IsFormula As Boolean
            Get
                Return _isFormula
            End Get
        End Property

        Public Property QuantityFromPackage As Decimal
            Get
                Return _qtyFromPackage
            End Get
            Set(ByVal value As Decimal)
                _qtyFromPackage = value
            End Set
        End Property

        Public Property QuantityFromCorrection As Decimal
            Get
                Return _qtyFromCorrection
            End Get
            Set(ByVal value As Decimal)
                _qtyFromCorrection = value
            End Set
        End Property

        Public Property DirectShipInFormula As Boolean
            Get
                Return _directShipIn
            End Get
            Set(ByVal value As Boolean)
                _directShipIn = value
            End Set
        End Property

        Public ReadOnly Property QuantityIssued As Decimal
            Get
                Return QuantityFromPackage + QuantityFromCorrection
            End Get
        End Property

        Public Property NewPurchases As Decimal
            Get
                Return _newPurchases
            End Get
            Set(ByVal value As Decimal)
                _newPurchases = value
            End Set
        End Property

        Public Property PreviousPurchases As Decimal
            Get
                Return _previousPurchase
            End Get
            Set(ByVal value As Decimal)
                _previousPurchase = value
            End Set
        End Property

        Public ReadOnly Property TotalPurchases As Decimal
            Get
                Return NewPurchases + PreviousPurchases
            End Get
        End Property

        Public Property TotalReturned As Decimal
            Get
                Return _totalReturned
            End Get
            Set(ByVal value As Decimal)
                _totalReturned = value
            End Set
        End Property

        Public Property ReturnedThisParticipant As Decimal
            Get
                Return _returnedPart
            End Get
            Set(ByVal value As Decimal)
                _returnedPart = value
            End Set
        End Property

        Public Property ReturnedABCOnlyParticipant As Decimal
            Get
                Return _returnedABCOnlyParticipant
            End Get
            Set(value As Decimal)
                _returnedABCOnlyParticipant = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the smaller of two limits: purchases not yet returned, and the voucher quantity
        ''' not yet returned by this participant or ABC-only. Example: package 8 + correction 2 = 10
        ''' issued, minus 3 returned here and 1 ABC-only gives 6. Purchases 4 + 5 = 9, minus 5
        ''' returned gives 4, so 4 is returned. IIf evaluates both arguments and returns an Object
        ''' that is converted back to Decimal.
        ''' </summary>
        Public ReadOnly Property AvailableForReturn As Decimal
            Get
                Dim totalAvailable As Decimal = TotalPurchases - TotalReturned
                Dim voucherAvailable As Decimal = (QuantityIssued - ReturnedThisParticipant) - ReturnedABCOnlyParticipant
                Return IIf(voucherAvailable <= totalAvailable, voucherAvailable, totalAvailable)

            End Get
        End Property

        Public ReadOnly Property FoodItem As CSDM.cFIFoodItem
            Get

                ' Builds a new food item on every read, with the quantity set to
                ' AvailableForReturn at that moment.
                Return New CSDM.cFIFoodItem With {.CategoryNr = _category, .ContainerID = _containerID, .FIDc = _desc, .ItemQt = AvailableForReturn, .SubcategoryNr = _subCat}
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Get the total food that is active as of today and can be returned
    ''' </summary>
    ''' <param name="checkForTransfer">Pass true if want to consider Re-Instate..it is false for Read by Ids case</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AllReturnableFormula(Optional ByVal checkForTransfer As Boolean = False) As List(Of FormulaToReturn)
        ' Package entries come first, so their DirectShipInFormula and QuantityFromPackage are
        ' kept. Correction-only containers are appended with a package quantity of 0 and direct
        ' ship off.
        Dim returnableFormula As List(Of FormulaToReturn) = FormulaFromPackage(checkForTransfer)
        ' Add those in correction
        For Each item As FormulaToReturn In FormulaFromCorrection(checkForTransfer)
            Dim foundExisting As FormulaToReturn = returnableFormula.Find(Function(x) x.ContainerID = item.ContainerID)
            If foundExisting Is Nothing Then
                returnableFormula.Add(item)
            Else
                ' Assignment rather than addition is enough here, because FormulaFromCorrection
                ' already returns each container at most once with its summed correction.
                foundExisting.QuantityFromCorrection = item.QuantityFromCorrection
            End If
        Next
        Return returnableFormula
    End Function

    ''' <summary>
    ''' Get Formula that is from EBTIssuance.
    ''' This formula is from initial issuance from EDIS service or food return.
    ''' Attention! If transfer or re-instate is active then consider that.
    ''' </summary>
    ''' <returns>Total Formula Quantity, Container ID, Category, Sub-category, Description</returns>
    ''' <remarks></remarks>
    Public Function FormulaFromPackage(Optional ByVal checkForTransfer As Boolean = False) As List(Of FormulaToReturn)

        Dim returnableFormula As New List(Of FormulaToReturn)()
        ' When checkForTransfer is false, the filter date is the default Date (the smallest
        ' value), so every issuance with a transaction date is included.
        Dim firstUseDt As Date = IIf(checkForTransfer, ParticipantIssuanceEarliestDate, New Date)


        For Each ebtissue In (From issue In _datamodule.CurrentParticipant.cParticipantEBTIssuanceList Where issue.TransactionDt.HasValue AndAlso issue.TransactionDt.Value.Date >= firstUseDt Select issue).ToList()

            For Each foodIssued In ebtissue.cParticipantEBTIssueFoodList
                ' Each issued food row must carry a container ID, since Value is read directly.
                ' This instance is only used to test IsValid and IsFormula for that container.
                Dim returningFood As New FormulaToReturn(foodIssued.PCon_ID.Value)
                If returningFood.IsValid AndAlso returningFood.IsFormula Then

                    Dim inList As FormulaToReturn = returnableFormula.Find(Function(x) x.ContainerID = returningFood.ContainerID)
                    If inList Is Nothing Then
                        ' A separate instance is created for the list, so SetInfo runs again for
                        ' the first row of each container. Its direct-ship flag comes from that
                        ' first row only.
                        inList = New FormulaToReturn(foodIssued.PCon_ID.Value)
                        inList.DirectShipInFormula = foodIssued.DirectShipIn

                        returnableFormula.Add(inList)
                    End If
                    ' Keeps the largest single issued quantity per container rather than a sum.
                    ' Two issuances of 4 and 6 for the same container give 6.
                    If foodIssued.Quantity > inList.QuantityFromPackage Then
                        inList.QuantityFromPackage = foodIssued.Quantity
                    End If
                End If
            Next
        Next
        Return returnableFormula
    End Function

    Public Function FormulaFromCorrection(Optional ByVal checkForTransfer As Boolean = False) As List(Of FormulaToReturn)

        Dim returnableFormulaCorrection As New List(Of FormulaToReturn)()
        Dim firstUseDt As Date = IIf(checkForTransfer, ParticipantIssuanceEarliestDate, New Date)
        ' Unlike the package path, which reads the participant's issuance list, corrections are
        ' taken from the adjustment transactions of the cards chosen by CardsToUse.
        Dim cardsToConsider As List(Of CSDMI.BusinessEntities.cEBTCard) = CardsToUse()

        For Each adjustment In (From card In cardsToConsider
                                From adjust In card.cEBTAdjustmentTransactionList
                                Where adjust.TransactionDt IsNot Nothing AndAlso adjust.TransactionDt.Value.Date >= firstUseDt
                                Select adjust).ToList()

            For Each adjustmentFood In adjustment.cEBTAdjustmentFoodList
                ' Rows without a quantity are skipped. For the rest only IsFormula is checked, not
                ' IsValid.
                If Not adjustmentFood.Quantity Is Nothing Then
                    Dim correctedFood As New FormulaToReturn(adjustmentFood.PCon_ID.Value)
                    If correctedFood.IsFormula Then

                        Dim inList As FormulaToReturn = returnableFormulaCorrection.Find(Function(x) x.ContainerID = correctedFood.ContainerID)
                        If inList Is Nothing Then
                            inList = New FormulaToReturn(adjustmentFood.PCon_ID.Value)
                            returnableFormulaCorrection.Add(inList)
                        End If
                        ' Corrections add up per container, so one adjustment of +3 and another of
                        ' -1 give a correction of 2.
                        inList.QuantityFromCorrection += adjustmentFood.Quantity.Value
                    End If
                End If
            Next

        Next
        ' Containers whose corrections net to zero are dropped. For example, +2 followed by -2
        ' leaves no entry to merge or show.
        returnableFormulaCorrection.RemoveAll(Function(x) x.QuantityFromCorrection = 0D)

        Return returnableFormulaCorrection
    End Function

    ''' <summary>
    ''' Get the cards to use for comparison. Transfer can only use active card so get that. 
    ''' Non-Transfer can use different card so get all the cards according to the account number
    ''' </summary>
    ''' <returns>list of cards</returns>
    ''' <remarks></remarks>
    Public Function CardsToUse() As List(Of CSDMI.BusinessEntities.cEBTCard)
        ' While a transfer is active, only the current active card counts, and with no active card
        ' the result is empty. This leaves no corrections and no earliest date.
        If IsTransferActive() Then
            If CurrentActiveCard IsNot Nothing Then
                Return New List(Of CSDMI.BusinessEntities.cEBTCard)({CurrentActiveCard})
            Else
                Return New List(Of CSDMI.BusinessEntities.cEBTCard)()
            End If
        Else
            ' Otherwise every card of the economic unit is used, copied into a new list so callers
            ' can change it without touching the unit's card list.
            Return New List(Of CSDMI.BusinessEntities.cEBTCard)(CurrentParticipantEconomicUnit.cEBTCardList)
        End If

    End Function

    ''' <summary>
    ''' Find the active date of current economic unit. Transfer follows the active card
    ''' but non-transfer get the earliest issuance Date
    ''' </summary>
    ''' <returns>Date</returns>
    ''' <remarks></remarks>
    Public Function ParticipantIssuanceEarliestDate() As Date

        Dim cardsToConsider As List(Of CSDMI.BusinessEntities.cEBTCard) = CardsToUse()

        ' Only transactions with type code REIN, SETP or REPL, after trimming, count. They are
        ' sorted by date so the first one is the earliest.
        Dim transactions = From card In cardsToConsider
                             From trans In card.cEBTCardTransactionList
                             Where trans.TransactionDt IsNot Nothing AndAlso (trans.EBTTransactionTypeCd.Trim() = "REIN" OrElse trans.EBTTransactionTypeCd.Trim() = "SETP" OrElse trans.EBTTransactionTypeCd.Trim() = "REPL")
                             Order By trans.TransactionDt
                             Select trans.TransactionDt.Value.DateTime

        ' With no matching transaction this returns the default Date. In that case callers that
        ' filter on it include every dated record.
        Return transactions.FirstOrDefault()

    End Function

    Public Function IsTransferActive() As Boolean

        Dim transferInactive As Boolean = True
        ' A transfer is active only when an availability time is set and still in the future, and
        ' the saved transfer first-use date falls on an earlier day than FirstToUseDate. Both of
        ' those dates are read with Value, so they must be set once the availability check passes.
        If CurrentParticipantEconomicUnit.TransferAvailDtTm.HasValue Then
            If CurrentParticipantEconomicUnit.TransferAvailDtTm.Value > DateTime.Now Then

                If CurrentParticipantEconomicUnit.TransferFirstUseDtAsSaved.Value.Date < FirstToUseDate.Value.Date Then
                    transferInactive = False
                End If

            End If
        End If
        Return Not transferInactive


    End Function

#End Region


    Public Function GetCardBenefits() As EDI.BenefitsData

        Dim cardNumber As String = String.Empty
        If _datamodule.BenefitFamily IsNot Nothing Then
            Dim activeCard = CurrentActiveCard
            If activeCard IsNot Nothing Then
                ' The card number is zero-padded to 16 digits, so 1234 becomes 0000000000001234.
                ' With no benefit family or no active card it stays empty and no event is raised.
                cardNumber = activeCard.CardNr.ToString("0000000000000000")
            End If
        End If

        If Not String.IsNullOrEmpty(cardNumber) Then
            ' Online delivery mode asks for benefits by economic unit and card. Any other mode
            ' reads them from the card itself.
            If EBTDeliveryMode = "Online" Then
                RaiseEvent OnReadBenefits(Me, New Infrastructure.Interface.EventArgs(Of Int64, CSDM.cIncomeFamily, String, Boolean)(CurrentParticipantEconomicUnit.EconomicUnitNr, CurrentParticipantEconomicUnit, cardNumber, True))
            Else
                RaiseEvent OnReadBenefitsFromCard(Me, New Infrastructure.Interface.EventArgs(Of String, Boolean)(cardNumber, True))
            End If

        End If
        ' The result comes from _edisSuccess and _currentCardBenefits as they stand after the
        ' event is raised. When no event was raised, it reflects whatever state earlier calls
        ' left.
        If _edisSuccess Then
            Return _currentCardBenefits
        Else
            Return Nothing
        End If
    End Function
End Class
