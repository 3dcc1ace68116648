' Computes how much ABC formula the economic unit has already returned beyond what its latest ABC
' issuance gave out, and stores the totals on either a list of formulas to return or a single
' returned-formula record. For each participant, the newest matching issued quantity is compared
' with the summed quantity of that participant's returned formulas, and only the excess counts as
' returned ABC-only stock. The current participant is judged by deductable formulas and also gets
' an amount capped at the issued quantity.
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Partial Public Class ReturnedFormulaViewPresenter
    Inherits TALMEBEX.CSViewModule.ClinicServicePresenter(Of IReturnedFormulaView)

#Region "Methods"
    ''' <summary>
    ''' Updates the formulas to return with the number of abc formulas already returned
    ''' by the family including this participant.
    ''' </summary>
    ''' <param name="formsToUse">A list of the formulas to return.</param>
    ''' <param name="retFormula">The returnedFormula</param>
    Public Sub UpdateAlreadyReturned(ByVal formsToUse As List(Of FormulaToReturn), Optional ByVal retFormula As cReturnedFormula = Nothing)
        ' The list takes precedence: retFormula is used only when formsToUse is Nothing, and if
        ' both are Nothing nothing changes. Nothing inside the loop reads the form, so every form
        ' ends with the same totals.
        If Not formsToUse Is Nothing Then
            For Each form As ReturnedFormulaViewPresenter.FormulaToReturn In formsToUse
                ' The total is reset here before summing over participants, but
                ' ReturnedThisParticipant is not reset, so it keeps its earlier value if the
                ' current participant is not in the unit.
                form.ReturnedABCOnlyParticipant = 0
                Dim toReturn As Decimal
                For Each part As cParticipant In _datamodule.BenefitFamily.CurrentParticipantsWithinEconmicUnit
                    ' Pairs each issuance with its food rows, keeps only correct ABC food codes,
                    ' and takes the quantity of the first food row of the newest issuance; with no
                    ' match, FirstOrDefault yields 0.
                    Dim giveTo As Decimal = _
                        (From issue In part.cParticipantEBTIssuanceList _
                         From issueFood In issue.cParticipantEBTIssueFoodList _
                         Where issue.IsCorrectABCFoodCode _
                         Order By issue.CreateDt Descending _
                         Select issueFood).ToList().Select(Function(issueFood) issueFood.Quantity).FirstOrDefault()
                    'This participant has received from the conversion, so do not
                    'deduct from the returned formula table
                    If part.ID <> _datamodule.CurrentParticipant.ID Then
                        ' Other members count only their copayment formulas, while the current
                        ' participant (below) counts deductable ones.
                        toReturn = (From x In part.cFilteredReturnedFormulaList _
                                    Where x.IsABCCopaymentFormula() _
                                    Select x _
                                    ).Sum(Function(x) x.Quantity)
                    Else
                        toReturn = (From x In part.cFilteredReturnedFormulaList _
                                    Where x.IsABCDeductableFormula() _
                                    Select x _
                                    ).Sum(Function(x) x.Quantity)
                        ' Caps at the issued amount: issued 3 and returned 5 gives 3, while
                        ' returned 2 gives 2.
                        If toReturn > giveTo Then
                            form.ReturnedThisParticipant = giveTo
                        Else
                            form.ReturnedThisParticipant = toReturn
                        End If
                    End If
                    ' Only what was returned beyond the issued amount is added: issued 3, returned
                    ' 5 adds 2; issued 6, returned 5 adds nothing; issued 0, returned 5 adds 5. A
                    ' negative issued quantity matches no branch and adds nothing.
                    If giveTo > 0 AndAlso giveTo > toReturn Then 'Give the abcconversiononly formulas
                        form.ReturnedABCOnlyParticipant += 0
                    ElseIf giveTo > 0 AndAlso giveTo <= toReturn Then 'Give the returnABconlyToStock formulas
                        form.ReturnedABCOnlyParticipant += toReturn - giveTo
                    ElseIf giveTo = 0 Then 'Give the returnABConlyToStock formulas
                        form.ReturnedABCOnlyParticipant += toReturn
                    End If
                Next
            Next
        Else
            ' Runs the same per-participant calculation as the list branch, but writes to the
            ' single record.
            If Not retFormula Is Nothing Then
                retFormula.ReturnedABCOnlyParticipant = 0
                Dim toReturn As Decimal
                For Each part As cParticipant In _datamodule.BenefitFamily.CurrentParticipantsWithinEconmicUnit
                    Dim giveTo As Decimal = _
                        (From issue In part.cParticipantEBTIssuanceList _
                         From issueFood In issue.cParticipantEBTIssueFoodList _
                         Where issue.IsCorrectABCFoodCode _
                         Order By issue.CreateDt Descending _
                         Select issueFood).ToList().Select(Function(issueFood) issueFood.Quantity).FirstOrDefault()
                    'This participant has received from the conversion, so do not
                    'deduct from the returned formula table
                    If part.ID <> _datamodule.CurrentParticipant.ID Then
                        toReturn = (From x In part.cFilteredReturnedFormulaList _
                                    Where x.IsABCCopaymentFormula() _
                                    Select x _
                                    ).Sum(Function(x) x.Quantity)
                    Else
                        toReturn = (From x In part.cFilteredReturnedFormulaList _
                                    Where x.IsABCDeductableFormula() _
                                    Select x _
                                    ).Sum(Function(x) x.Quantity)
                        If toReturn > giveTo Then
                            retFormula.ReturnedThisParticipant = giveTo
                        Else
                            retFormula.ReturnedThisParticipant = toReturn
                        End If
                    End If
                    ' Follows the same accumulation rules as each list item, summed over all
                    ' participants in the unit.
                    If giveTo > 0 AndAlso giveTo > toReturn Then 'Give the abcconversiononly formulas
                        retFormula.ReturnedABCOnlyParticipant += 0
                    ElseIf giveTo > 0 AndAlso giveTo <= toReturn Then 'Give the returnABconlyToStock formulas
                        retFormula.ReturnedABCOnlyParticipant += toReturn - giveTo
                    ElseIf giveTo = 0 Then 'Give the returnABConlyToStock formulas
                        retFormula.ReturnedABCOnlyParticipant += toReturn
                    End If
                Next
            End If
        End If
    End Sub
#End Region
End Class
