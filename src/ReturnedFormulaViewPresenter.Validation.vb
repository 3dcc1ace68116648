' Validates returned formula rows in two modes, EBT and paper, collecting WICValidationResult
' entries keyed by message codes and showing them through DisplayErrorMessages. Validate walks the
' rows of a binding source and picks which rows are checked according to the mode. It runs
' Enterprise Library validation, quantity limits and a participant status check, then turns the
' collected results into a pass or fail. SetFormulaList fills the shared _returnableFormula field
' that the paper checks read, and TotalQuantity and ReturnedQuantity compare summed returned
' quantities against totals held in _formulaTotals. CheckForAllZeros rejects lists whose counted
' rows all hold zero, and ClearReturnedFormulaChangesForParticipant undoes new or changed rows for
' the current first-to-use date.
Option Strict Off
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class ReturnedFormulaViewPresenter
    Inherits ClinicServicePresenter(Of IReturnedFormulaView)

#Region "Private Variables"

#End Region

#Region "Public Methods"

    ' second version of overloaded Validate method
    'This will be for Returned Formula/ Food Quantity validation when a formula is
    ' added, changed or deleted
    Public Overloads Function Validate(ByVal bsRet As BindingSource, Optional ByVal onlyCurrentFormula As Boolean = False) As Boolean
        Dim returnValue As Boolean = True
        Dim attachedVR As ValidationResults = Nothing
        Dim attachedVRList As ClientList(Of ValidationResults) = New ClientList(Of ValidationResults)
        ' Set once the 4845 entry has been added, so at most one is raised per call; the EBT
        ' return logic also reads it to let that lone entry pass.
        Dim allInvalidQuantityError As Boolean = False

        'Need to reset the flag since only one Formula is shown at a time
        _formulasToRemove.Clear()
        ' Ends as the index of the last row whose results were invalid, or stays 0 when no row
        ' failed.
        _rowWithError = 0
        _noFormulaToReturn = False

        'Get the number of new returned formulas.  If there are no new returned formulas, then we just need
        'to check the issuance range provided by the user in the upper left corner and exit the function.
        Dim newReturnedFormulas As Integer = 0
        ' Only rows flagged isNew are counted; this count also drives the 4845 check and is
        ' lowered further down when _noFormulaToReturn is set.
        For Each returnedFormula As cReturnedFormula In bsRet.List
            If returnedFormula.isNew Then newReturnedFormulas += 1
        Next

        ' Up-front failure for an empty source, no new rows, or paper mode without a CurrentFI.
        ' EBT raises 4812 and sets _noFormulaToReturn, paper raises 4832, and the row loop below
        ' still runs over any rows.
        If bsRet.Count <= 0 OrElse newReturnedFormulas = 0 OrElse (Not IsEBTMode AndAlso CurrentFI Is Nothing) Then
            If IsEBTMode Then
                attachedVR = New ValidationResults

                Dim msgParams As New List(Of String)
                msgParams.Add("Returned Formula")
                _noFormulaToReturn = True

                attachedVR.AddResult(New WICValidationResult(msgParams, "4812", Me, "Returned Formula"))
            Else
                attachedVR = New ValidationResults
                Dim msgParams As New List(Of String)
                msgParams.Add("Returned Formula")
                attachedVR.AddResult(New WICValidationResult(msgParams, "4832", Me, "Returned Formula"))
            End If
            If (Not attachedVR Is Nothing) Then attachedVRList.Add(attachedVR)
        End If

        'Check the returned formulas
        For i As Integer = 0 To bsRet.Count - 1
            ' Option Strict Off lets the Object from the BindingSource indexer narrow implicitly;
            ' with onlyCurrentFormula the view's current row replaces it.
            Dim curReturnedFormula As cReturnedFormula = bsRet(i)
            Dim isValidReturnedFormula As Boolean = False

            If onlyCurrentFormula Then
                curReturnedFormula = View.CurrentReturnedFormula
            End If

            'Need to determine if the returned formula passed can be
            'updated or not.
            If IsEBTMode Then
                ' EBT lets a Nothing row through so the required-field checks below can report it;
                ' existing rows are skipped.
                isValidReturnedFormula = curReturnedFormula Is Nothing OrElse curReturnedFormula.isNew
            Else

                'Find the current returned formula
                If curReturnedFormula.LastUseDtToUse.Date >= Date.Today Then
                    ' Paper rows are checked only while their last use date is today or later, and
                    ' the returnable formula list is rebuilt from the view's current row before
                    ' the paper checks read it.
                    SetFormulaList(View.CurrentReturnedFormula)
                    isValidReturnedFormula = True

                End If
            End If

            If isValidReturnedFormula Then


                If IsEBTMode Then
                    'Validate the required fields.
                    If curReturnedFormula Is Nothing Then
                        ' With _edisSuccess set, a missing row means nothing to return (4812);
                        ' otherwise 10501 is raised only when CheckForActiveCardForValidate fails.
                        If _edisSuccess = True Then
                            attachedVR = New ValidationResults

                            Dim msgParams As New List(Of String)
                            msgParams.Add("Returned Formula")

                            attachedVR.AddResult(New WICValidationResult(msgParams, "4812", Me, "Returned Formula"))
                            _noFormulaToReturn = True
                        Else
                            If Not CheckForActiveCardForValidate() Then
                                attachedVR = New ValidationResults

                                Dim msgParams As New List(Of String)
                                msgParams.Add("Returned Formula")

                                attachedVR.AddResult(New WICValidationResult(msgParams, "10501", Me, "Returned Formula"))
                            End If
                        End If
                    End If

                    'Validate the data for each returned formula.
                    If curReturnedFormula IsNot Nothing Then
                        ' Attribute-based Enterprise Library validation of the row; the returned
                        ' results object collects the extra entries added below.
                        attachedVR = Validation.Validate(curReturnedFormula)

                        'Check the max return amount.
                        If curReturnedFormula.QuantityNull.HasValue Then
                            ' Example: a MaxReturnAmt of 6 and a quantity of 8 adds 4814 with "6"
                            ' as its parameter; an empty quantity skips this check.
                            If curReturnedFormula.QuantityNull.Value > curReturnedFormula.MaxReturnAmt Then
                                Dim msgParams As New List(Of String)
                                msgParams.Add(curReturnedFormula.MaxReturnAmt.ToString)

                                attachedVR.AddResult(New WICValidationResult(msgParams, "4814", Me, "Returned Formula"))
                            End If
                        End If
                    End If

                    ' After the no-formula error, one fewer new row is counted. If exactly one
                    ' then remains, the list is rebuilt, dropping results objects that hold
                    ' nothing but 4845 entries.
                    If _noFormulaToReturn Then
                        newReturnedFormulas -= 1

                        If newReturnedFormulas = 1 Then
                            Dim oldVRList As New ClientList(Of ValidationResults)
                            For Each vr As ValidationResults In attachedVRList
                                oldVRList.Add(vr)
                            Next
                            attachedVRList.Clear()
                            For Each vr As ValidationResults In oldVRList
                                ' FirstOrDefault returns Nothing when every entry's Message is
                                ' 4845 or the results object is empty, which leaves that object
                                ' out.
                                If (From z As WICValidationResult In (From err As ValidationResult In vr Select CType(err, WICValidationResult)) Where z.Message <> "4845" Select z).FirstOrDefault IsNot Nothing Then
                                    attachedVRList.Add(vr)
                                End If
                            Next
                        End If
                    End If
                    ' With more than one new row, 4845 is attached once, to the first checked
                    ' row's results. Example: two new rows with no other errors give one results
                    ' object holding only 4845, which the EBT return logic still treats as valid.
                    If newReturnedFormulas > 1 And Not allInvalidQuantityError Then
                        Dim msgParams As New List(Of String)

                        attachedVR.AddResult(New WICValidationResult(msgParams, "4845", Me, "Returned Formula"))
                        allInvalidQuantityError = True
                    End If
                Else 'This is for Paper Mode
                    ' A blank issuance range reports 4832 naming Issuance Range, and no other
                    ' paper check runs for that row.
                    If String.IsNullOrEmpty(curReturnedFormula.IssuanceRange) Then
                        attachedVR = New ValidationResults

                        Dim msgParams As New List(Of String)
                        msgParams.Add("Issuance Range")

                        attachedVR.AddResult(New WICValidationResult(msgParams, "4832", Me, "Returned Formula"))
                    ElseIf Not _returnableFormula Is Nothing Then
                        ' A returnable list of exactly one entry reports 4832 for Returned Formula
                        ' instead of validating the row.
                        If _returnableFormula.Count = 1 Then
                            attachedVR = New ValidationResults

                            Dim msgParams As New List(Of String)
                            msgParams.Add("Returned Formula")

                            attachedVR.AddResult(New WICValidationResult(msgParams, "4832", Me, "Returned Formula"))
                        Else
                            attachedVR = Validation.Validate(curReturnedFormula)

                            If curReturnedFormula.QuantityNull.HasValue Then
                                'Need to confirm the container id of the formula.
                                If Not Guid.Empty.Equals(curReturnedFormula.PCon_ID) Then
                                    Dim formulaTotal As Short = TotalQuantity(curReturnedFormula.PCon_ID)
                                    ' A total of zero, which is also what TotalQuantity yields for
                                    ' an unknown container, reports 4832. Otherwise the summed
                                    ' quantity of matching rows must not exceed the total: a total
                                    ' of 10 with rows of 6 and 5 gives 11 and adds 4814 with "10".
                                    If formulaTotal > 0 Then
                                        If ReturnedQuantity(curReturnedFormula) > formulaTotal Then
                                            Dim msgParams As New List(Of String)
                                            msgParams.Add(formulaTotal.ToString)

                                            attachedVR.AddResult(New WICValidationResult(msgParams, "4814", Me, "Returned Formula"))
                                        End If
                                    Else
                                        Dim msgParams As New List(Of String)
                                        msgParams.Add("Returned Formula")

                                        attachedVR.AddResult(New WICValidationResult(msgParams, "4832", Me, "Returned Formula"))
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Without a returnable list the row gets an empty, valid results object,
                        ' so it adds no error unless the status check below does.
                        attachedVR = New ValidationResults
                    End If
                End If

                If _datamodule.CurrentParticipant IsNot Nothing Then
                    Dim mostRecentParticipantStatus As cParticipantStatus
                    mostRecentParticipantStatus = _datamodule.CurrentParticipant.MostRecentParticipantStatus
                    If Not mostRecentParticipantStatus Is Nothing Then

                        Select Case mostRecentParticipantStatus.WICStatusCd.Trim
                            Case "D", "T", "W", "I", "P"
                                Dim msgParms As New List(Of String)
                                msgParms.Add("Participant's")
                                msgParms.Add(mostRecentParticipantStatus.Status)
                                attachedVR.AddResult(New WICValidationResult(msgParms, "10437", Me, "Returned Formula"))
                        End Select
                    End If
                End If

                ' Only invalid results are kept, and the row index is recorded in _rowWithError.
                If attachedVR IsNot Nothing Then
                    If attachedVR.IsValid = False Then
                        attachedVRList.Add(attachedVR)
                        _rowWithError = i
                    End If
                End If

                ' With onlyCurrentFormula every pass would check the same current row, so the
                ' first row that reaches the checks ends the loop.
                If onlyCurrentFormula Then Exit For

            End If

        Next

        ' Errors are displayed before the pass/fail decision, so a call that still returns True
        ' may show messages.
        DisplayErrorMessages(attachedVRList)

        Dim noErrors As Boolean = False

        If IsEBTMode Then
            'validation result is returned as valid with All invalid quantites
            'when they add a returned formula without entering a quantity, and it is valid
            If allInvalidQuantityError = True AndAlso Not (attachedVRList Is Nothing) AndAlso attachedVRList.Count > 0 AndAlso attachedVRList(0).Count = 1 AndAlso attachedVRList.Count = 1 Then
                noErrors = True
            End If
            returnValue = If(attachedVRList.Count = 0, True, noErrors)
        Else
            'If we are clearing the returned formula we will no longer have a formula in the 
            'drop down but we will still be in the first issuance so we need to only give
            'one error not two.
            returnValue = (attachedVRList.Count = 0 OrElse (_formulaTotals.Count > 1 And attachedVRList(0).Count = 1))
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Counts rows that qualify (isNew in EBT, last use date today or later in paper) and have a
    ''' zero quantity. On failure it displays 9007 with Quantity and 0 together with 4845.
    ''' </summary>
    Public Function CheckForAllZeros(ByVal items As ClientList(Of cReturnedFormula)) As Boolean
        Dim returnValue As Boolean = True
        Dim retOrderCount As Short = 0

        For Each rf As cReturnedFormula In items
            Dim isRFNew As Boolean = False

            If IsEBTMode Then
                isRFNew = rf.isNew
            Else
                'Find the current returned formula
                If rf.LastUseDtToUse.Date >= Date.Today Then
                    ' As in Validate, paper mode rebuilds _returnableFormula from the view's
                    ' current row for each qualifying item.
                    SetFormulaList(View.CurrentReturnedFormula)
                    isRFNew = True
                End If
            End If

            If isRFNew Then
                If rf.Quantity = 0 Then
                    retOrderCount += 1
                End If
            End If

        Next

        ' Example: three items, two of them new with quantity 0, give 2 < 3 and return True; all
        ' three new and zero give 3 < 3 and return False. An empty list also returns False, since
        ' 0 is not less than 0.
        returnValue = retOrderCount < items.Count
        If returnValue = False Then
            'Display the error here.
            Dim vr As New ValidationResults
            Dim attachedVR As New ClientList(Of ValidationResults)
            Dim msgParams As New List(Of String)
            msgParams.Add("Quantity")
            msgParams.Add("0")
            vr.AddResult(New WICValidationResult(msgParams, "9007", Me, "Returned Formula"))
            Dim msgParams2 As New List(Of String)
            vr.AddResult(New WICValidationResult(msgParams2, "4845", Me, "Returned Formula"))
            attachedVR.Add(vr)
            DisplayErrorMessages(attachedVR)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Reads the container's total from _formulaTotals through its string form. A missing key or an
    ''' unparsable value gives 0, which Validate reports as 4832. Convert.ToInt16 rounds halves to
    ''' the even neighbour, so 12.5 becomes 12 and 13.5 becomes 14, and it throws for totals outside
    ''' the Short range.
    ''' </summary>
    Private Function TotalQuantity(ByVal containerID As Guid) As Short
        Dim returnValue As Short

        'Find total in hash table.
        If _formulaTotals.Contains(containerID) Then
            Dim total As Decimal = 0D
            Decimal.TryParse(CStr(_formulaTotals(containerID)), total)
            returnValue = Convert.ToInt16(total)
        Else
            returnValue = 0S
        End If

        Return returnValue
    End Function


    ''' <summary>
    ''' Sums the quantity of every row in the participant's filtered list that has both use dates,
    ''' the same first and last use dates as curRetForm, and the same container id. Rows without a
    ''' quantity are skipped. curRetForm is itself counted when it is in that list, and the result
    ''' is 0 if it lacks either date.
    ''' </summary>
    Private Function ReturnedQuantity(ByVal curRetForm As cReturnedFormula) As Short
        Dim returnValue As Short = 0

        For Each retForm As cReturnedFormula In _datamodule.CurrentParticipant.cFilteredReturnedFormulaList
            If retForm.FirstUseDtNull.HasValue Then
                If retForm.LastUseDtNull.HasValue Then
                    If curRetForm.FirstUseDtNull.HasValue Then
                        If curRetForm.LastUseDtNull.HasValue Then
                            If retForm.FirstUseDt = curRetForm.FirstUseDt AndAlso retForm.LastUseDt = curRetForm.LastUseDt Then
                                If retForm.PCon_ID.Equals(curRetForm.PCon_ID) Then
                                    If retForm.QuantityNull.HasValue Then
                                        returnValue += retForm.Quantity
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next


        Return returnValue
    End Function

    ''' <summary>
    ''' Paper mode clears _returnableFormula, then fills it from the returnable formula of the
    ''' participant's FIs between the row's first and last use dates. If either date is missing it
    ''' stays Nothing, which leaves Validate's paper branch with an empty result. EBT mode reuses
    ''' _fiFoodItems.
    ''' </summary>
    Public Sub SetFormulaList(ByVal retForm As cReturnedFormula)


        If Not IsEBTMode Then
            If Not _returnableFormula Is Nothing Then
                _returnableFormula = Nothing
            End If

            If retForm.FirstUseDtNull.HasValue Then
                If retForm.LastUseDtNull.HasValue Then
                    Dim fiList As ClientList(Of cFI)

                    fiList = _datamodule.CurrentParticipant.FIList(retForm.FirstUseDtNull.Value, retForm.LastUseDtNull.Value)

                    _returnableFormula = FIReturnableFormula(fiList)

                End If
            End If
        Else
            _returnableFormula = _fiFoodItems
        End If


    End Sub
#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Remove any changed returned formula from the current participant. We need to check both the 
    ''' current returned formula list and the reteurned formula list.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearReturnedFormulaChangesForParticipant()
        ' A While loop re-reads Count on each pass because rows are removed; after a removal i is
        ' lowered, so the increment lands on the row that moved into slot i.
        Dim i As Integer = 0
        While i <= _datamodule.CurrentParticipant.cFilteredReturnedFormulaList.Count - 1
            Dim retForm As cReturnedFormula = _datamodule.CurrentParticipant.cFilteredReturnedFormulaList(i)

            ' Nothing changes when FirstToUseDate is unset, and only rows whose first use date
            ' matches it by day are touched.
            If FirstToUseDate IsNot Nothing Then
                If retForm.FirstUseDtToUse.Date = FirstToUseDate.Value.Date Then
                    ' New rows are removed from both the filtered and the full list, and
                    ' FindEBTundistributedFood is called with False. Existing rows get their
                    ' original quantity back when one was recorded.
                    If retForm.isNew Then
                        _datamodule.CurrentParticipant.cFilteredReturnedFormulaList.RemoveAt(i)
                        If _datamodule.CurrentParticipant.cReturnedFormulaList.Contains(retForm) Then
                            _datamodule.CurrentParticipant.cReturnedFormulaList.Remove(retForm)
                        End If
                        View.FindEBTundistributedFood(retForm, False, _datamodule.CurrentParticipant)
                        i -= 1
                    ElseIf retForm.OriginalValues.ContainsKey("Quantity") Then
                        retForm.Quantity = CType(retForm.OriginalValues("Quantity"), Short)
                    End If
                End If
            End If
            i += 1
        End While
    End Sub


#End Region

End Class
