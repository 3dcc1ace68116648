' Builds the formula figures behind the returned-formula screen from the benefit family's EBT
' issuances, food-item lookups and recorded returns. GetAllParticipantIssuedFormula and
' SortIssuances both walk issuances newest-first by creation date and look up each issuance's food
' items through FIFoodItems, keeping only those that IsFormula accepts. GetReturnedFormula needs
' FormulaToReturn initialised with the food rule service before AllReturnableFormula runs. It then
' applies the new-purchase, previous-purchase and already-returned updates in that order and
' caches the result in two shared fields. Save trims zero-quantity returns before saving the
' family.
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.FoodRuleController.Interface.Services


Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

    ''' <summary>
    ''' Produces one total per participant, container and first-use date for formula items, netting
    ''' each total against that participant's filtered returns on the same date and container.
    ''' </summary>
    Private Function GetAllParticipantIssuedFormula() As ClientList(Of FormulaTotalsByPart)
        Dim issuedFormulaList As ClientList(Of cParticipantEBTIssuance) = Nothing
        Dim allIssuedFormula As New ClientList(Of FormulaTotalsByPart)
        Dim dateFormulaList As New ClientList(Of cFIFoodItem)

        For Each participant As cParticipant In _datamodule.BenefitFamily.CurrentParticipants
            issuedFormulaList = participant.EBTIssuanceList(FirstToUseDate.Value, LastToUseDate.Value)

            Dim consolidateIssuances As New ClientList(Of cParticipantEBTIssuance)


            If (Not issuedFormulaList Is Nothing) AndAlso issuedFormulaList.Count > 0 Then
                'just add the formula from the previous benefit period

                consolidateIssuances.AddRange(issuedFormulaList)
                ' Sorting by CreateDt descending makes the newest issuance for a first-use date
                ' the one that is processed.
                consolidateIssuances.SortList("CreateDt", ComponentModel.ListSortDirection.Descending)

                Dim checkFirstUsedDate As Date = Date.MinValue

                For Each issuance As cParticipantEBTIssuance In consolidateIssuances
                    ' Each record is compared only with the last processed date, so a date is
                    ' skipped only when it repeats in consecutive records. For first-use dates A,
                    ' A, B, A in CreateDt order, records 1, 3 and 4 are processed.
                    If issuance.FirstUseDtAsSaved.Value.Date <> checkFirstUsedDate.Date Then
                        checkFirstUsedDate = issuance.FirstUseDtAsSaved.Value.Date

                        Dim lcEBTsFoodItemCriteria As New Hashtable
                        lcEBTsFoodItemCriteria.Add("SFI_ID", issuance.SFI_ID)

                        ' The list is shared across all participants and dates, so it is emptied
                        ' before each lookup and only this issuance's food items are examined.
                        dateFormulaList.Clear()
                        Call FIFoodItems.FindIntheList(lcEBTsFoodItemCriteria, dateFormulaList)

                        For Each fooditm As cFIFoodItem In dateFormulaList
                            If Me.IsFormula(fooditm.CategoryNr) Then
                                Dim uniqueFormula As New FormulaTotalsByPart()

                                uniqueFormula.PartID = participant.ID
                                uniqueFormula.PConID = fooditm.ContainerID
                                ' The returnable maximum starts at the issued quantity and is
                                ' reduced below by every matching return.
                                uniqueFormula.MaxQtyReturnable = fooditm.ItemQt
                                uniqueFormula.IssuedQty = fooditm.ItemQt
                                uniqueFormula.IsFoster = participant.FosterChildIn

                                For Each returnedFormula As cReturnedFormula In participant.cFilteredReturnedFormulaList
                                    If returnedFormula.FirstUseDtToUse.Date = checkFirstUsedDate AndAlso returnedFormula.PCon_ID = fooditm.ContainerID Then
                                        ' Returns with no quantity recorded are ignored. For 6
                                        ' issued, one saved return of 2 and one new return of 1,
                                        ' ReturnedQty is 3, MaxQtyReturnable is 3 and
                                        ' PreviousReturn is 2.
                                        If returnedFormula.QuantityNull.HasValue Then
                                            uniqueFormula.ReturnedQty += returnedFormula.Quantity
                                            uniqueFormula.MaxQtyReturnable -= returnedFormula.Quantity
                                            If Not returnedFormula.isNew Then
                                                uniqueFormula.PreviousReturn += returnedFormula.Quantity
                                            End If
                                        End If

                                    End If
                                Next

                                ' Contains relies on the equality that FormulaTotalsByPart
                                ' defines, so any total judged equal to one already in the list is
                                ' dropped.
                                If Not allIssuedFormula.Contains(uniqueFormula) Then
                                    allIssuedFormula.Add(uniqueFormula)
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next
        Return allIssuedFormula
    End Function

    ''' <summary>
    ''' Applies the same newest-first, one-per-first-use-date walk to the given issuances. It keeps
    ''' the issuance record once for each formula food item it has, so an issuance with two formula
    ''' items appears twice.
    ''' </summary>
    Private Function SortIssuances(ByVal ebtIssuanceList As ClientList(Of cParticipantEBTIssuance)) As ClientList(Of cParticipantEBTIssuance)
        Dim lcConsolidateList As New ClientList(Of cParticipantEBTIssuance)
        Dim lcEBTIssuedItem As ClientList(Of cParticipantEBTIssuance)
        Dim lcEBTsFoodItem As ClientList(Of cFIFoodItem)

        lcEBTIssuedItem = New ClientList(Of cParticipantEBTIssuance)
        lcEBTsFoodItem = New ClientList(Of cFIFoodItem)

        lcConsolidateList.AddRange(ebtIssuanceList)

        lcConsolidateList.SortList("CreateDt", ComponentModel.ListSortDirection.Descending)

        Dim lcCheckFirstUsedDate As Date = Date.MinValue

        For Each cEBTIssuanceRecord As cParticipantEBTIssuance In lcConsolidateList
            If cEBTIssuanceRecord.FirstUseDtAsSaved.Value.Date <> lcCheckFirstUsedDate.Date Then
                lcCheckFirstUsedDate = cEBTIssuanceRecord.FirstUseDtAsSaved.Value.Date

                Dim lcEBTsFoodItemCriteria As New Hashtable
                lcEBTsFoodItemCriteria.Add("SFI_ID", cEBTIssuanceRecord.SFI_ID)

                lcEBTsFoodItem.Clear()
                Call Me.FIFoodItems.FindIntheList(lcEBTsFoodItemCriteria, lcEBTsFoodItem)

                For Each fooditm As cFIFoodItem In lcEBTsFoodItem
                    If Me.IsFormula(fooditm.CategoryNr) Then
                        lcEBTIssuedItem.Add(cEBTIssuanceRecord)
                    End If
                Next
            End If
        Next

        ' The kept records are sorted again by CreateDt descending before they are returned.
        lcEBTIssuedItem.SortList("CreateDt", ComponentModel.ListSortDirection.Descending)

        Return lcEBTIssuedItem

    End Function

    Private Function HowManyOnFormula() As Integer
        Dim lcCount As Integer = 0

        For Each participant As cParticipant In Me._datamodule.BenefitFamily.CurrentParticipants
            ' Sorting in place by InsertDt descending puts the newest entry at index 0. It also
            ' leaves the participant's own list in that order for any later reader.
            participant.cParticipantIncFamilyList.SortList("InsertDt", ComponentModel.ListSortDirection.Descending)

            If participant.cParticipantIncFamilyList.Item(0).ID = Me.CurrentParticipantEconomicUnit.ID Then
            End If
        Next
        Return lcCount
    End Function
    Private Function GetAllIssuedFormulaByDate(ByVal currentPeriod As Date) As Boolean
        ' The query is deferred and runs when the loop below enumerates it. It only matches when
        ' currentPeriod has no time part, because it is compared with the date part of IssueDt.
        Dim issuances = From card In Me.CardsToConsider
                        From issuance In card.cEBTIssuanceList
                        Where issuance.IssueDt.DateTime.Date = currentPeriod
                        Order By issuance.IssueDt Descending
                        Select issuance

        Dim formulaByDate = Me.FIFoodItems

        Dim allIssuedFoods As New Dictionary(Of DateTimeOffset, ClientList(Of cEBTIssuedFood))

        Dim lcEBTsFoodItem As New ClientList(Of cFIFoodItem)

        For Each issuance As cEBTIssuance In issuances
            Dim fooditemDetail As New ClientList(Of cEBTIssuedFood)

            For Each issuedFood As cEBTIssuedFood In issuance.cEBTIssuedFoodList
                Dim lcEBTsFoodItemCriteria As New Hashtable

                lcEBTsFoodItemCriteria.Add("ContainerID", issuedFood.PCon_ID)

                lcEBTsFoodItem.Clear()
                Call formulaByDate.FindIntheList(lcEBTsFoodItemCriteria, lcEBTsFoodItem)
                ' Only the first food item found for the container decides whether the issued food
                ' counts as formula.
                If lcEBTsFoodItem.Count > 0 AndAlso Me.IsFormula(lcEBTsFoodItem(0).CategoryNr) Then
                    fooditemDetail.Add(issuedFood)
                End If
            Next
            ' Dictionary.Add throws if two issuances have the same IssueDt value.
            allIssuedFoods.Add(issuance.IssueDt, fooditemDetail)
        Next

        Return True
    End Function

    Protected Overrides Function Save() As Boolean
        ' Zero-quantity returns are removed in the view only when there is more than one formula
        ' total, and this happens before the benefit family is saved.
        If _formulaTotals.Count > 1 Then MyBase.View.RemoveZeroQuantityReturns()

        Return MyBase.SaveBenefitFamily()

    End Function

    Public Function GetReturnedFormula() As ClientList(Of cFIFoodItem)
        ' The cached list is cleared first, so callers see Nothing rather than stale data while
        ' the list is rebuilt.
        _formulaCanBeReturned = Nothing
        Dim result = New ClientList(Of cFIFoodItem)
        FormulaToReturn.Init(_foodRuleService)
        Dim formulaList = AllReturnableFormula(True)

        ' The three updates run only when some formula is returnable. Their order is fixed: new
        ' purchases, then previous purchases, then already returned.
        If formulaList.Count > 0 Then
            UpdateNewPurchases(formulaList)
            UpdatePreviousPurchases(formulaList, Nothing)
            UpdateAlreadyReturned(formulaList, Nothing)
        End If
        ' only for display.
        formulaList.RemoveAll(Function(x) x.AvailableForReturn <= 0)

        For Each formula In formulaList
            result.Add(formula.FoodItem)
        Next
        ' The filtered totals and their food items are stored together, so later code can read the
        ' returnable food items alongside the totals they came from.
        Me._formulaCanBeReturned = formulaList
        Me._returnableFormula = result
        Return result
    End Function

End Class
