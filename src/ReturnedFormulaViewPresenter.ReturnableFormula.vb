' Works out which formula food items a participant may return, and prepares the checks and display
' text used by the returned-formula presenter. FIReturnableFormula walks the issued, unvoided food
' instruments and resolves each one to a sub-prescription ID. It keeps formula items unique by
' description and sums their quantities per container in _formulaTotals. IsFormula decides what
' counts as formula from a category list it caches on first use. GetReturnableFormulaList reads
' card benefits by raising events, then subtracts the available units from those totals. It
' returns the EBT formula items whose container still has an entry in _formulaTotals.
Imports TALMEBEX
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities

Partial Public Class ReturnedFormulaViewPresenter
    Inherits TALMEBEX.CSViewModule.ClinicServicePresenter(Of IReturnedFormulaView)

    ''' <summary>
    ''' Finds the Curretn returnable formula
    ''' </summary>
    ''' <param name="fiList">Current Participants Food Instrument List</param>
    ''' <returns>List of returned Formula FI's</returns>
    ''' <remarks>
    ''' if FI is Formula then Add Item to ClientList
    ''' </remarks>
    Private Function FIReturnableFormula(ByVal fiList As ClientList(Of cFI)) As ClientList(Of cFIFoodItem)

        ' These lists are reused for every FI, and each filtering stage clears its target before
        ' FindIntheList fills it, so results from one FI never carry into the next.
        Dim fiFilteredList As ClientList(Of cFIFoodItem) = New ClientList(Of cFIFoodItem)
        Dim filteredIssuedFI As ClientList(Of cFIFoodItem) = New ClientList(Of cFIFoodItem)
        Dim foodItemList As ClientList(Of cFIFoodItem)
        Dim fiFilteredSRX As ClientList(Of cFIFoodItem) = New ClientList(Of cFIFoodItem)
        Dim returnedFI As ClientList(Of cFIFoodItem) = New ClientList(Of cFIFoodItem)
        ' Keying by FIDc both removes duplicate descriptions and makes the returned list come out
        ' in key order.
        Dim uniqueFIList As New SortedList(Of String, cFIFoodItem)
        Dim addFI As cFIFoodItem

        'clear hashtable
        _formulaTotals.Clear()

        'look through the issued FIs
        For Each FI As cFI In fiList
            ' Only unvoided FIs with a non-empty prescription ID are considered; any other FI adds
            ' nothing to the list or to the totals.
            If FI.VoidDt Is Nothing AndAlso FI.PRX_ID IsNot Nothing AndAlso FI.PRX_ID <> Guid.Empty Then
                Dim SRX_ID As Guid = Guid.Empty
                Dim prx As cParticipantRX
                Dim paramList As New Hashtable
                paramList.Add("ID", FI.PRX_ID)
                ' If no participant prescription has this ID, the FI is skipped entirely.
                prx = _datamodule.CurrentParticipant.cParticipantRXList.FindFirstInTheList(paramList)
                If prx IsNot Nothing Then
                    ' The trimmed proration code picks the sub-prescription: "F" uses SRx_ID, "1"
                    ' uses SRx1_ID and "2" uses SRX2_ID. Any other code, or a missing sub ID,
                    ' leaves SRX_ID as Guid.Empty.
                    If (FI.ProrationCd.Trim = "F") Then
                        SRX_ID = prx.SRx_ID
                    Else
                        If FI.ProrationCd.Trim = "1" Then
                            If prx.SRx1_ID IsNot Nothing Then
                                SRX_ID = prx.SRx1_ID
                            End If
                        ElseIf FI.ProrationCd.Trim = "2" Then
                            If prx.SRX2_ID IsNot Nothing Then
                                SRX_ID = prx.SRX2_ID
                            End If
                        End If
                    End If
                    'filter on proration code
                    foodItemList = FIFoodItems
                    ' An empty SRX_ID means no sub-prescription was resolved, so the FI is skipped
                    ' here.
                    If uniqueFIList IsNot Nothing AndAlso SRX_ID <> Guid.Empty Then
                        'ensures no duplicate FI Food Item could be added to the FI List
                        Dim sfiParamList As New Hashtable
                        sfiParamList.Add("SFI_ID", FI.SFI_ID)

                        filteredIssuedFI.Clear()
                        ' There are three successive narrowings: by SFI_ID, then by FISeqNr within
                        ' that result, then by SRX_ID. Only the items of this FI that belong to
                        ' the resolved sub-prescription remain.
                        foodItemList.FindIntheList(sfiParamList, filteredIssuedFI)
                        sfiParamList.Clear()

                        sfiParamList.Add("FISeqNr", FI.FISeqNr)
                        fiFilteredList.Clear()
                        filteredIssuedFI.FindIntheList(sfiParamList, fiFilteredList)
                        sfiParamList.Clear()

                        'Filter on SRX_ID
                        sfiParamList.Add("SRX_ID", SRX_ID)
                        fiFilteredSRX.Clear()
                        fiFilteredList.FindIntheList(sfiParamList, fiFilteredSRX)

                        'Filter on Formula and add to list
                        For Each fiItem As cFIFoodItem In fiFilteredSRX
                            ' Only items whose category IsFormula accepts reach the unique list or
                            ' the totals.
                            If IsFormula(fiItem.CategoryNr) Then
                                ' Uniqueness is by FIDc, so only the first item with a given
                                ' description is kept for the list. Every item adds its quantity
                                ' to its container's total.
                                If Not uniqueFIList.ContainsKey(fiItem.FIDc) Then
                                    uniqueFIList.Add(fiItem.FIDc, fiItem)

                                    '****Update Formula Totals
                                    '_formulaTotals tracks total Returned formula units for ContainerID
                                    '****
                                    _formulaTotals(fiItem.ContainerID) += Convert.ToInt16(fiItem.ItemQt)

                                Else
                                    ' Convert.ToInt16 raises OverflowException if ItemQt is
                                    ' outside -32768..32767, which stops the whole build.
                                    _formulaTotals(fiItem.ContainerID) += Convert.ToInt16(fiItem.ItemQt)

                                End If


                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Copies the unique items in the SortedList's key order.
        For Each fiKey As String In uniqueFIList.Keys
            returnedFI.Add(uniqueFIList(fiKey))
        Next

        ' A blank item with an empty container and an empty description is always inserted at
        ' index 0, so even with no formula the result has a Count of 1.
        addFI = New cFIFoodItem
        addFI.ContainerID = Guid.Empty
        addFI.FIDc = String.Empty
        returnedFI.Insert(0, addFI)

        Return returnedFI

    End Function



    ''' <summary>
    ''' Returns True when catNr matches a cached formula or medical-food category, using a linear
    ''' scan of the cache.
    ''' </summary>
    Private Function IsFormula(ByVal catNr As Byte) As Boolean

        Dim outCome As Boolean = False


        ' The category cache is built only on the first call, so later category changes are not
        ' seen by this presenter instance.
        If _formulaCategories Is Nothing Then
            _formulaCategories = New ClientList(Of cFoodCategoryReadOnly)()
            Dim foodCat As ClientList(Of cFoodCategoryReadOnly) = _foodRuleService.GetFoodCategories(False, False)
            Dim frmCatParamList As New Hashtable
            frmCatParamList.Add("FormulaIn", True)

            ' Categories flagged FormulaIn are added first. Medical-food categories are then
            ' appended, and Contains keeps a category that has both flags from appearing twice.
            foodCat.FindIntheList(frmCatParamList, _formulaCategories)

            For Each frm As cFoodCategoryReadOnly In foodCat
                If frm.MedicalFoodIn IsNot Nothing AndAlso frm.MedicalFoodIn = True Then
                    If Not _formulaCategories.Contains(frm) Then
                        _formulaCategories.Add(frm)
                    End If
                End If
            Next
        End If

        For Each frm As cFoodCategoryReadOnly In _formulaCategories
            If frm.CategoryNr = catNr Then
                outCome = True
                Exit For
            End If
        Next

        Return outCome
    End Function

    ''' <summary>
    ''' Returns False only when in EBT mode with a benefit family but no active card.
    ''' Participant-status messages are added without changing the result, and all messages are sent
    ''' together in one call.
    ''' </summary>
    Friend Function CheckStatus() As Boolean
        Dim returnValue As Boolean = True
        Dim msgCol As New ClientList(Of cErrorMessage)()
        If Not _datamodule Is Nothing Then
            If IsEBTMode AndAlso Not _datamodule.BenefitFamily Is Nothing AndAlso CurrentActiveCard Is Nothing Then
                returnValue = False
                Dim msg As cErrorMessage = _errorService.GetErrorMessage(10501)
                msg.PublicErrorDc = String.Format(msg.PublicErrorDc, "Returned Formula")
                msgCol.Add(msg)
            End If

            If Not _datamodule.CurrentParticipant Is Nothing Then
                Dim currStatus As cParticipantStatus = _datamodule.CurrentParticipant.MostRecentParticipantStatus
                If currStatus IsNot Nothing Then
                    ' Trim makes padded status codes match the listed values.
                    Select Case currStatus.WICStatusCd.Trim
                        Case "D", "T", "W", "I", "P"
                            Dim statusMsg As cErrorMessage = _errorService.GetErrorMessage(10437)
                            statusMsg.PublicErrorDc = String.Format(statusMsg.PublicErrorDc, "Participant's", currStatus.Status)
                            msgCol.Add(statusMsg)
                    End Select
                End If
            End If

        End If

        If msgCol.Count > 0 Then
            SendSystemMessages(msgCol)
        End If
        Return returnValue

    End Function

    ''' <summary>
    ''' Uses the same card test as CheckStatus but without the EBT-mode condition or any message.
    ''' Unlike CheckStatus, it reads _datamodule without a null check.
    ''' </summary>
    Friend Function CheckForActiveCardForValidate() As Boolean
        Dim returnValue As Boolean = True
        If Not _datamodule.BenefitFamily Is Nothing AndAlso CurrentActiveCard Is Nothing Then
            returnValue = False
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Populates FormulaIssued column with formulaCD + formulaDC
    ''' </summary>
    ''' <remarks>
    ''' Ex: 23-004 Alm/Delta
    ''' </remarks>
    Friend Sub PopulateFoodDescription()
        If Not _datamodule.CurrentParticipant Is Nothing Then

            ' Returned formulas whose PCon_ID matches no FI food item keep whatever
            ' FormulaReturned value they already had.
            For Each rFormula As cReturnedFormula In _datamodule.CurrentParticipant.cFilteredReturnedFormulaList
                Dim cFoodItem As cFIFoodItem = Nothing

                Dim paramList As Hashtable = New Hashtable
                paramList.Add("ContainerID", rFormula.PCon_ID)

                'Find the formula in the FI food items
                FIFoodItems.FindFirstInTheList(paramList, cFoodItem)
                If cFoodItem IsNot Nothing Then

                    ' The text is blank when the description or the subcategory is empty.
                    ' Otherwise the category is padded to two digits and the subcategory to three.
                    If String.IsNullOrEmpty(cFoodItem.FIDc) Or String.IsNullOrEmpty(cFoodItem.SubcategoryNr) Or String.IsNullOrEmpty(cFoodItem.SubcategoryNr) Then
                        rFormula.FormulaReturned = ""
                    Else
                        rFormula.FormulaReturned = cFoodItem.CategoryNr.ToString("00") + "-" + cFoodItem.SubcategoryNr.ToString("000") + " " + cFoodItem.FIDc.Trim()
                    End If
                End If

            Next
        End If


        'Get all Participant EBT issued Formula
        _allPartLastIssFormula = GetAllParticipantIssuedFormula()
    End Sub

    ''' <summary>
    ''' Returns Returnable Formula List
    ''' </summary>
    ''' <returns>List of Formula</returns>
    ''' <remarks>
    ''' Calls FIFoodItems to generate the list of formula
    ''' EBT Mode is based on benefit IDs
    ''' if in EBT look for LastToUceDate 
    ''' </remarks>
    Public Function GetReturnableFormulaList() As ClientList(Of cFIFoodItem)
        ' A new list is created on every call, so results from a previous call are dropped.
        _returnableFormula = New ClientList(Of cFIFoodItem)
        Dim allReturnedFormula As ClientList(Of cFIFoodItem) = Nothing
        Dim ebtIssuances As ClientList(Of cParticipantEBTIssuance) = Nothing

        'If in EBT last to use date get returned formulas that return into
        'last to use date
        ebtIssuances = _datamodule.CurrentParticipant.EBTIssuanceList(FirstToUseDate.Value, LastToUseDate.Value)

        ' Both FirstToUseDate and LastToUseDate must have values or .Value throws. When the window
        ' holds no issuances, allReturnedFormula stays Nothing and the result is empty.
        If ebtIssuances IsNot Nothing AndAlso ebtIssuances.Count > 0 Then
            allReturnedFormula = EBTReturnableFormula(ebtIssuances)
        End If

        Dim momPartID As Guid? = _datamodule.CurrentParticipant.MomPart_ID
        Dim HHmembers As ClientList(Of cParticipant) = New ClientList(Of cParticipant)()
        For Each hhMember As cParticipant In _datamodule.BenefitFamilyDatasetEntity.cBenefitFamilyList(0).CurrentParticipants
            ' Nullable comparison yields Nothing when either mother ID is missing, so the value is
            ' True only for two equal, non-null IDs.
            Dim isInHhMemList? As Boolean = hhMember.MomPart_ID = momPartID

            ' In effect this adds each member once when isInHhMemList has a value and is True.
            If (Not isInHhMemList.HasValue OrElse isInHhMemList) AndAlso Not HHmembers.Contains(hhMember) AndAlso isInHhMemList.HasValue Then
                HHmembers.Add(hhMember)
            End If

        Next

        Dim cardNr As String = String.Empty
        If Not _datamodule.BenefitFamily Is Nothing Then
            Dim curCard As cEBTCard = CurrentActiveCard
            If Not curCard Is Nothing Then
                ' The card number is padded to 16 digits, e.g. 12345 becomes "0000000000012345".
                ' If there is no card, the string stays empty and no benefit read is raised.
                cardNr = curCard.CardNr.ToString("0000000000000000")
            End If
        End If


        'Always use the WIC State Card to read balances
        'call EDIS to get Individual food Benefit Info
        'If GetIndividualFoodBenefits in Case of EBT or Loads Benefits from WIC state Card

        If Not String.IsNullOrEmpty(cardNr) Then
            ' This is an exact, case-sensitive comparison with "Online"; any other mode takes the
            ' card-read path.
            If EBTDeliveryMode = "Online" Then

                ' RaiseEvent runs its handlers synchronously, so state they set is visible to the
                ' loop below.
                RaiseEvent OnReadBenefits(Me, New EventArgs(Of Long, cIncomeFamily, String, Boolean)(CurrentParticipantEconomicUnit.EconomicUnitNr, CurrentParticipantEconomicUnit, cardNr, True))
            Else

                'Get Benefits only from the EDIS Services ignore the CCZ Module
                RaiseEvent OnReadBenefitsFromCard(Me, New EventArgs(Of String, Boolean)(cardNr, True))
            End If
        End If

        ' Nothing is added unless EBT formula items were found and _edisSuccess is True.
        If Not allReturnedFormula Is Nothing AndAlso _edisSuccess Then
            For Each formula As cFIFoodItem In allReturnedFormula
                If _currentCardBenefits IsNot Nothing AndAlso _currentCardBenefits.ItemCode.Count > 0 Then
                    ' The item code joins the two-digit category and the three-digit subcategory,
                    ' e.g. category 23 and subcategory 4 give "23004". It is matched exactly
                    ' against the card's item codes.
                    Dim formulaCode As String = formula.CategoryNr.ToString("00") + formula.SubcategoryNr.ToString("000")
                    Dim formulaIndex As Integer = _currentCardBenefits.ItemCode.FindIndex(Function(s As String) s = formulaCode)
                    If formulaIndex >= 0 Then
                        If _formulaTotals.ContainsKey(formula.ContainerID) Then
                            Dim qty As Integer = 0
                            If EBTDeliveryMode = "Online" Then
                                qty = _currentCardBenefits.AvailableUnits(formulaIndex)
                            Else
                                ' Non-online units are divided by 100 before subtraction, e.g. 300
                                ' available units reduce the total by 3.
                                qty = _currentCardBenefits.AvailableUnits(formulaIndex) / 100
                            End If

                            ' The available units reduce the container's issued total from
                            ' FIReturnableFormula.
                            _formulaTotals(formula.ContainerID) -= qty
                        End If
                    End If
                End If
                ' A formula is added whenever its container has a totals entry, even when that
                ' total is zero or negative or no benefit code matched.
                If _formulaTotals.ContainsKey(formula.ContainerID) Then
                    _returnableFormula.Add(formula)
                End If
            Next
        End If


        If _returnableFormula Is Nothing Then
            _returnableFormula = New ClientList(Of cFIFoodItem)()
        End If
        Return _returnableFormula

    End Function

End Class
