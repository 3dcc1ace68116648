' Works out, for each formula being returned, how much was newly purchased and writes it to
' NewPurchases. It starts from the latest issuance on an active or hot card whose unique issuance
' first-use date equals FirstToUseDate, and also stores that issuance's date in _lastIssueDate. It
' adds the adjustment quantities dated on or after that issuance, then subtracts the units still
' available on the cards' benefits.
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports EDISDataDefinitions

Partial Public Class ReturnedFormulaViewPresenter
 Inherits ClinicServicePresenter(Of IReturnedFormulaView)

 Public Sub UpdateNewPurchases(ByVal formsToUse As List(Of FormulaToReturn))
  Dim firstIssueDate As Date = Date.MinValue
  ' When several issuances match, the descending order makes FirstOrDefault pick the newest.
  Dim firstIssue = (From card In CardsToUse()
   Where card.IsAnActiveCard OrElse card.IsAHotCard
   From issue In card.cEBTIssuanceList
   From unique In issue.cEBTUniqueIssuanceList
   Where unique.FirstUseDtAsSaved = FirstToUseDate
   Order By issue.IssueDt Descending
   Select issue).FirstOrDefault()
  If (firstIssue IsNot Nothing) Then
   firstIssueDate = firstIssue.IssueDt.DateTime
   _lastIssueDate = firstIssue.IssueDtAsSaved
  End If
  Dim activeCardsBenefit As BenefitsData = GetCardBenefits()
  For Each formToUse In formsToUse
   Dim firstIssuedFood As Decimal = 0
   If (firstIssue IsNot Nothing) Then
    Dim matchingFood As cEBTIssuedFood = firstIssue.cEBTIssuedFoodList.Find(Function(IssuedFood) formToUse.IDMatches(IssuedFood.CatSubCatCode))
    If (matchingFood IsNot Nothing) Then
     firstIssuedFood = matchingFood.Quantity
    End If

   End If
   ' If no issuance matched, firstIssueDate stays Date.MinValue, so adjustments from every date
   ' are counted.
   Dim todaysPurchaseReturns As Decimal = (From card In CardsToUse() From adjust In card.cEBTAdjustmentTransactionList Where firstIssueDate <= adjust.IssueDt From food In adjust.cEBTAdjustmentFoodList _
    Where formToUse.IDMatches(food.CatSubCatCodeAsSaved) Select food).Sum(Function(x) x.Quantity.Value)
   Dim todaysPurchases As Decimal = firstIssuedFood + todaysPurchaseReturns
   Dim ebtValue As Decimal = 0
   If (activeCardsBenefit IsNot Nothing) Then
    Dim itemIndex As Integer = activeCardsBenefit.ItemCode.IndexOf(formToUse.CatSubCatCode)
    If itemIndex >= 0 Then
     Dim quantity As String = activeCardsBenefit.AvailableUnits(itemIndex)
     ' Units read "250" give 250 when online and 2.5 otherwise.
     If (EBTDeliveryMode = "Online") Then
      ebtValue = Convert.ToDecimal(quantity)
     Else
      ebtValue = Convert.ToDecimal(quantity) / 100
     End If
    End If
   End If
   formToUse.NewPurchases = todaysPurchases - ebtValue
   ' A balance larger than the purchases would go negative, so it is floored at zero.
   If formToUse.NewPurchases < 0 Then
    formToUse.NewPurchases = 0
   End If

  Next

 End Sub


End Class
