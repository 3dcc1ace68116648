' Works out which formula food items a participant can return, using the participant's EBT
' issuances, the food-instrument items and the issuance records on the EBT cards. Formula items
' are first gathered for each new first-use day, with per-container quantities kept in
' _formulaTotals. The latest card issuance on or after the last day reached then decides whether
' each container total is rewritten or dropped, depending on that issuance's type. The shared
' fields _previousIssueDt and _formulaTotals are reset and refilled on every call, so other
' members of the class see the state from the most recent call.
#Region "Options"
Option Explicit On
#End Region

#Region "Imports"
Imports System.Linq
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.CSView
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ErrorMessageControllers.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.LoginController.Interface.BusinessEntities
Imports TALMEBEX.ReturnedFormula.Interface
Imports TALMEBEX.ReturnedFormula.Interface.Services
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Enumerations
Imports TALMEBEX.ClinicServicesDataModule.Interface.CustomExceptions
Imports TALMEBEX.CSView.Enumerations
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Layout
#End Region

Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

#Region "Fields"

#End Region


#Region "Finder methods"

    ''' <summary>
    ''' Returns the distinct formula items keyed by FIDc. The container totals and the chosen issue
    ''' date are left in fields instead of being returned.
    ''' </summary>
    Private Function EBTReturnableFormula(ByVal ebtIssuanceList As ClientList(Of cParticipantEBTIssuance)) _
        As ClientList(Of cFIFoodItem)

        Dim fifList As New ClientList(Of cFIFoodItem)
        Dim filteredIssuedFI As New ClientList(Of cFIFoodItem)
        Dim returnableFIF As New ClientList(Of cFIFoodItem)
        Dim uniqueFIList As New SortedList(Of String, cFIFoodItem)
        Dim userIssueDate As DateTime

        ' Cleared first so that, when no matching card issuance is found, no issue date or totals
        ' from an earlier call remain.
        _previousIssueDt = Nothing
        _formulaTotals.Clear()

        'sorting EBT issuance to get recent issue on top
        Dim ebtIssuance As New ClientList(Of cParticipantEBTIssuance)
        ' The sort works on a new list, so the order of the caller's list is left unchanged.
        ebtIssuance.AddRange(ebtIssuanceList)
        ebtIssuance.SortList("CreateDt", System.ComponentModel.ListSortDirection.Descending)

        userIssueDate = DateTime.MinValue

        'loop for the very recent issuance for each user issued date.
        For Each partebtIssuance In ebtIssuance
            ' An issuance is processed only when its first-use day differs from the one just
            ' before it in the sorted order. For example, with days 10, 10 and 5, only the first
            ' and third are used. userIssueDate ends as the last such day reached.
            If partebtIssuance.FirstUseDtAsSaved.Value.Date <> userIssueDate.Date Then
                userIssueDate = partebtIssuance.FirstUseDtAsSaved.Value.Date
                fifList = FIFoodItems

                If uniqueFIList IsNot Nothing Then
                    Dim p As New Hashtable
                    p.Add("SFI_ID", partebtIssuance.SFI_ID)
                    ' Cleared so that each issuance starts with only the items found for its own
                    ' SFI_ID.
                    filteredIssuedFI.Clear()

                    fifList.FindIntheList(p, filteredIssuedFI)
                    For Each fif In filteredIssuedFI
                        If IsFormula(fif.CategoryNr) Then
                            ' A new FIDc adds its quantity to its container's total. A repeated
                            ' FIDc overwrites that total instead: a container with 2 from one
                            ' issuance becomes 3, not 5, when the same FIDc later has an ItemQt of
                            ' 3.
                            If uniqueFIList.ContainsKey(fif.FIDc) = False Then
                                uniqueFIList.Add(fif.FIDc, fif)
                                ' Convert.ToInt16 throws an OverflowException for quantities above
                                ' 32767.
                                _formulaTotals(fif.ContainerID) += Convert.ToInt16(fif.ItemQt)
                            Else
                                _formulaTotals(fif.ContainerID) = Convert.ToInt16(fif.ItemQt)
                            End If
                        End If
                    Next
                End If
            End If
        Next

        Dim fifContainerID As Guid
        Dim formulaContainerIDs As New List(Of Guid)

        For Each key In _formulaTotals.Keys
            fifContainerID = CType(key, Guid)
            If formulaContainerIDs.Contains(fifContainerID) = False Then
                formulaContainerIDs.Add(fifContainerID)
            End If
        Next

        'Corresponding card.
        Dim cardEBTIssuanceAfterPartIssue = _
            From card In CardsToConsider
            From issuance In card.cEBTIssuanceList
            Where issuance.FirstUseDtAsSaved.Value >= userIssueDate
            Order By issuance.IssueDt Descending
            Select issuance

        Dim ebtIssue As cEBTIssuance
        ' This is the most recent issuance, by IssueDt, across every card considered, among those
        ' first used on or after userIssueDate.
        ebtIssue = cardEBTIssuanceAfterPartIssue.FirstOrDefault
        If (ebtIssue IsNot Nothing) Then
            Me._previousIssueDt = ebtIssue.IssueDt

            ' For a TRAN issuance, each container total is replaced by what the earliest TRAN
            ' issuance on the income family's cards gave out.
            If (ebtIssue.EBTIssueTypeCd = "TRAN") Then
                Dim partIncFam As cParticipantIncFamily = _datamodule.CurrentParticipant.CurrentParticipantIncFamily
                Dim incFam As cIncomeFamily = Nothing

                ' This is a linear search for the participant's income family. If none matches,
                ' incFam stays Nothing and the totals from the first loop are kept unchanged.
                For Each inc As cIncomeFamily In _datamodule.BenefitFamily.cIncomeFamilyList
                    If inc.ID = partIncFam.IncF_ID Then
                        incFam = inc
                        Exit For
                    End If
                Next

                If incFam IsNot Nothing Then
                    Dim cardList As ClientList(Of cEBTCard) = incFam.cEBTCardList
                    Dim issuedList As New ClientList(Of cEBTIssuance)

                    'We are not interested in the EBT issuance in general. Only if participant issued food.
                    For Each card In cardList
                        Dim ebtIssueList = card.cEBTIssuanceList
                        Dim qissueList = From i In ebtIssueList
                                         Where i.FirstUseDtAsSaved.Value >= userIssueDate _
                                         And i.EBTIssueTypeCd = "TRAN"
                                         Select i

                        If qissueList IsNot Nothing And qissueList.Count > 0 Then
                            issuedList.AddRange(qissueList)
                        End If
                    Next

                    If issuedList.Count > 0 Then
                        ' The sort is ascending, so Item(0) below is the earliest qualifying TRAN
                        ' issuance.
                        issuedList.SortList("IssueDt", System.ComponentModel.ListSortDirection.Ascending)

                        For i As Integer = 0 To _formulaTotals.Count - 1
                            fifContainerID = CType(_formulaTotals.Keys(i), System.Guid)

                            Dim qfoodIssued = From f In issuedList.Item(0).cEBTIssuedFoodList
                                              Where f.PCon_ID = fifContainerID
                                              Select f.Quantity

                            ' Sum returns 0 when no issued food matches, so such a container stays
                            ' in _formulaTotals with a total of 0 rather than being removed.
                            _formulaTotals(fifContainerID) = Convert.ToInt16(qfoodIssued.Sum)

                        Next

                    End If
                End If
            Else

                ' Removals are collected here and applied after the loop, because removing keys
                ' while indexing Keys(i) would shift the positions still to be visited.
                Dim removeContainerID As New List(Of Guid)
                For i As Integer = 0 To _formulaTotals.Count - 1
                    fifContainerID = CType(_formulaTotals.Keys(i), System.Guid)

                    Dim qfoodIssued = From issuedFood In ebtIssue.cEBTIssuedFoodList
                                      Where issuedFood.PCon_ID = fifContainerID
                                      Select issuedFood

                    Dim food As cEBTIssuedFood

                    food = qfoodIssued.FirstOrDefault
                    If (food IsNot Nothing) Then
                        ' A container that appears on the latest issuance keeps exactly the
                        ' quantity issued there.
                        _formulaTotals(fifContainerID) = Convert.ToInt16(food.Quantity)
                    Else
                        Dim returnable As Boolean = True
                        ' For a REIS issuance, a container is kept when the participant's filtered
                        ' returned-formula list has no entry for it and _allPartLastIssFormula
                        ' holds at least one participant.
                        If (ebtIssue.EBTIssueTypeCd = "REIS") Then

                            Dim partIDList As New ClientList(Of Guid)
                            For Each p In _allPartLastIssFormula
                                If partIDList.Contains(p.PartID) = False Then
                                    partIDList.Add(p.PartID)
                                End If
                            Next

                            Dim qfoodIssue = From f In _datamodule.CurrentParticipant.cFilteredReturnedFormulaList
                                            Where f.ContainerID = fifContainerID

                            If qfoodIssue Is Nothing OrElse qfoodIssue.Count = 0 Then
                                If partIDList.Count > 0 Then
                                    returnable = False
                                End If
                            End If
                        End If

                        ' Trim catches a padded code such as "TRAN ", which fails the exact
                        ' comparison above and so reaches this branch.
                        If (ebtIssue.EBTIssueTypeCd.Trim = "TRAN") Then
                            returnable = False
                        End If

                        If returnable Then
                            ' Only containers absent from the latest issuance and still marked
                            ' returnable are dropped from the totals.
                            removeContainerID.Add(fifContainerID)
                        End If

                    End If
                Next

                If removeContainerID.Count > 0 Then
                    For Each fifId In removeContainerID
                        _formulaTotals.Remove(fifId)
                    Next
                End If
            End If
        End If

        ' Built from uniqueFIList, so containers removed from _formulaTotals still appear in the
        ' result.
        For Each key As String In uniqueFIList.Keys
            ' A SortedList yields its keys in ascending order, so the result is ordered by FIDc
            ' rather than by issuance.
            returnableFIF.Add(uniqueFIList(key))
        Next
        Return returnableFIF
    End Function

#End Region

End Class
