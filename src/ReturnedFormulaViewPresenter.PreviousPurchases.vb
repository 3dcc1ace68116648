' Fills return quantities from the current economic unit's EBT undistributed food list. A list of
' formulas to return is matched by food rule. A single returned formula is matched by container,
' first use date and unit ID. The results are written into the objects passed in.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.CSViewModule

Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

    ''' <summary>
    ''' When formsToUse is not Nothing, only the list is updated and retFormula is ignored.
    ''' </summary>
    Public Function UpdatePreviousPurchases(ByVal formsToUse As List(Of FormulaToReturn), Optional retFormula As cReturnedFormula = Nothing) As Decimal
        If formsToUse IsNot Nothing Then

            For Each form As FormulaToReturn In formsToUse

                'check availability for current period
                Dim undistributedFoods = From item In CurrentParticipantEconomicUnit.cEBTUndistributedFoodList Where (item.FoodRuleID = form.FoodRuleID)

                ' Only the first matching entry is used, so any further entries with the same food
                ' rule are skipped.
                Dim ebtUndistFood = (From item In undistributedFoods).FirstOrDefault

                If ebtUndistFood IsNot Nothing Then
                    form.PreviousPurchases = ebtUndistFood.Quantity
                    form.TotalReturned = ebtUndistFood.ReturnedQty

                Else
                    ' With no match, TotalReturned is reset but PreviousPurchases keeps whatever
                    ' value it already had.
                    form.TotalReturned = 0

                End If

            Next
        Else
            ' This branch runs only when formsToUse is Nothing.
            If retFormula IsNot Nothing Then
                'chack new returns  or previous returned formulas 
                Dim undistributedFoods = From item In CurrentParticipantEconomicUnit.cEBTUndistributedFoodList Where FilterByReturnedFormula(retFormula, item)

                Dim ebtUndistFood = (From item In undistributedFoods).FirstOrDefault

                If ebtUndistFood IsNot Nothing Then
                    retFormula.TotalReturned = ebtUndistFood.ReturnedQty
                    'total returned might be based on previous returned formulas
                    If ebtUndistFood.ReturnFormulaList IsNot Nothing Then
                        If ebtUndistFood.ReturnFormulaList.Contains(retFormula.ID) Then
                            ' Subtracts the quantity recorded under this formula's own ID, floored
                            ' at zero. For example, ReturnedQty 5 with an entry of 2 gives 3, and
                            ' an entry of 7 gives 0.
                            retFormula.TotalReturned = CDec(IIf(retFormula.TotalReturned - ebtUndistFood.ReturnFormulaList.Item(retFormula.ID) < 0, 0, retFormula.TotalReturned - ebtUndistFood.ReturnFormulaList.Item(retFormula.ID)))
                        End If


                    End If
                End If

            End If

        End If


    End Function

    ''' <summary>
    ''' True when the undistributed food is the returned formula's: same container, first use
    ''' date and income family, as the view's FindEBTundistributedFood matches it.
    ''' </summary>
    Private Function FilterByReturnedFormula(ByVal retFormula As cReturnedFormula, ByVal undistributedFood As cEBTUndistributedFood) As Boolean
        Return undistributedFood.PCon_ID = retFormula.PCon_ID AndAlso undistributedFood.FirstUseDt = retFormula.FirstUseDt _
            AndAlso undistributedFood.IncF_ID = CurrentParticipantEconomicUnit.ID
    End Function

 

End Class
