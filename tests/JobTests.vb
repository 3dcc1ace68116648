Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' One test for each job of the Returned Formula panel, run from the program's start.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Container IDs that Choose uses to pick the infant or the soy formula in a row's formula box;
    ''' one check also writes SoyFormula into a food item's ContainerID.
    ''' </summary>
    Private Shared ReadOnly InfantFormula As New Guid("0c000000-0000-4000-8000-000000000001")
    Private Shared ReadOnly SoyFormula As New Guid("0c000000-0000-4000-8000-000000000002")

    ''' <summary>
    ''' Builds the expected issuance period text, running from the first to the last day of the
    ''' current month in MM/dd/yyyy. AddMonths(1) reaches the next month's first day and AddDays(-1)
    ''' steps back to this month's last, so a 30-day month ends on the 30th and a leap-year February
    ''' ends on the 29th.
    ''' </summary>
    Private Shared Function Period() As String
        Dim first As New Date(Date.Today.Year, Date.Today.Month, 1)
        Return first.ToString("MM/dd/yyyy") & " - " & first.AddMonths(1).AddDays(-1).ToString("MM/dd/yyyy")
    End Function

    <Fact()> _
    Public Sub Start_OpensOnTheFirstParticipant()
        ' The first run checks the header and an empty grid for the participant shown at start.
        ' The name check is then repeated with TZ set to a zone far ahead of UTC, so the start
        ' must not depend on the machine's time zone.
        Using program As New TestProgram()
            Assert.Equal("Maria Lopez", program.Find(Of Label)("lblNameData").Text)
            Assert.Equal("Certified", program.Find(Of Label)("lblWICStatusData").Text)
            Assert.Equal(0, program.Grid.Rows.Count)
        End Using
        ' On Unix-like systems .NET takes the local zone from TZ, and ClearCachedData makes
        ' TimeZoneInfo.Local read it again. The Finally block puts the old value back, which
        ' removes the variable when it was Nothing, and clears the cache once more so later tests
        ' run in the machine's own zone.
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        TimeZoneInfo.ClearCachedData()
        Try
            Using program As New TestProgram()
                Assert.Equal("Maria Lopez", program.Find(Of Label)("lblNameData").Text)
            End Using
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact()> _
    Public Sub MovingBetweenParticipants_HeaderGridAndStatusFollow()
        ' In EBT mode, moving to Sofia must show her two rows with the EBT formula column filled
        ' and no messages. Moving to Diego must empty the grid and give exactly these two
        ' messages, in this order.
        Using program As New TestProgram("EBT")
            program.MoveTo("Sofia")
            Assert.Equal("Sofia Lopez", program.Find(Of Label)("lblNameData").Text)
            Assert.Equal(2, program.Grid.Rows.Count)
            Assert.Equal("31-001 Infant Formula Powder 12.4 oz", program.Cell(1, "colEBTFormulaReturned"))
            Assert.Empty(program.Messages)
            program.MoveTo("Diego")
            Assert.Equal("Terminated", program.Find(Of Label)("lblWICStatusData").Text)
            Assert.Equal(0, program.Grid.Rows.Count)
            Assert.Equal({"Returned Formula: the household has no active EBT card.", "Participant's WIC status is Terminated."}, program.Messages)
        End Using
    End Sub

    <Fact()> _
    Public Sub PaperAddRow_FillsTheNewRowFromTheCurrentVoucher()
        Using program As New TestProgram()
            program.MoveTo("Sofia")
            ' On the paper panel, Add appends a third row stamped with today's date, the current
            ' month's period and the signed-in staff name. It also opens the formula box, whose
            ' first item is a blank entry before the two formulas.
            program.AddButton.PerformClick()
            Assert.Equal(3, program.Grid.Rows.Count)
            Assert.Equal(Date.Today.ToString("MM/dd/yyyy"), program.Cell(2, "colReturnDate"))
            Assert.Equal(Period(), program.Cell(2, "colIssuancePeriod"))
            Assert.Equal("Ann Clerk", program.Cell(2, "colStaffPerson"))
            Dim formulaBox As ComboBox = CType(program.Grid.EditingControl, ComboBox)
            Assert.Equal({"", "31-001 Infant Formula Powder 12.4 oz", "31-002 Soy Infant Formula Powder 12.9 oz"},
                         formulaBox.Items.Cast(Of cFIFoodItem)().Select(Function(f) f.CatSubCategoryDisplayName))
            ' The quantity cell is edited through a TextBox limited to three characters, which
            ' refuses letters and lets digits through.
            program.Grid.CurrentCell = program.Grid.Rows(2).Cells("colQuantity")
            program.Grid.BeginEdit(True)
            Assert.Equal(3, CType(program.Grid.EditingControl, TextBox).MaxLength)
            Assert.True(program.KeyRefused("x"))
            Assert.False(program.KeyRefused("7"))
        End Using
    End Sub

    <Fact()> _
    Public Sub PaperChecks_ReportAndHoldTheBadRow()
        Using program As New TestProgram()
            ' For Lucas, a soy quantity of 5 is over the limit of 4, so it is reported and holds
            ' the row invalid, and Add then adds nothing, leaving one row. Typing 0 makes the row
            ' valid again with no message.
            program.MoveTo("Lucas")
            program.AddButton.PerformClick()
            program.Choose(0, "colFormulaReturned", SoyFormula)
            program.TypeInto(0, "colQuantity", "5")
            Assert.Contains("The quantity returned cannot be more than 4.", program.Messages)
            Assert.False(program.Grid.RowValid)
            program.AddButton.PerformClick()
            Assert.Equal(1, program.Grid.Rows.Count)
            program.TypeInto(0, "colQuantity", "0")
            Assert.True(program.Grid.RowValid)
            Assert.Empty(program.Messages)
            ' A second row with 0 while the first is also 0 gives both the row message and the
            ' whole-grid message, and the row stays invalid.
            program.AddButton.PerformClick()
            program.Choose(1, "colFormulaReturned", SoyFormula)
            program.TypeInto(1, "colQuantity", "0")
            Assert.Equal({"Quantity must be more than 0.", "Enter the quantity of each formula returned; at least one quantity must be more than 0."}, program.Messages)
            Assert.False(program.Grid.RowValid)
        End Using
        Using program As New TestProgram()
            ' Without a move, the participant shown at start has no current food instrument with
            ' formula, so Add reports it; removing with Yes must then leave no message.
            program.AddButton.PerformClick()
            Assert.Contains("Returned Formula cannot be recorded: there is no current food instrument with formula.", program.Messages)
            program.ClickAndAnswer(program.RemoveButton, "Yes")
            Assert.Empty(program.Messages)
        End Using
        Using program As New TestProgram()
            program.MoveTo("Diego")
            program.AddButton.PerformClick()
            Assert.Contains("Participant's WIC status is Terminated.", program.Messages)
        End Using
        Using program As New TestProgram()
            ' Giving the first food item the soy container changes Sofia's soy limit to 11, so the
            ' maximum is worked out from the food items.
            program.Data.BenefitFamilyDataset.cFIFoodItemList(0).ContainerID = SoyFormula
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            program.Choose(2, "colFormulaReturned", SoyFormula)
            program.TypeInto(2, "colQuantity", "12")
            Assert.Contains("The quantity returned cannot be more than 11.", program.Messages)
        End Using
        Using program As New TestProgram()
            ' The first saved row gets the second row's last-use date and no first-use date.
            ' Editing its quantity must not show any message twice, which is checked by comparing
            ' the distinct count with the full count.
            Dim rows As List(Of cReturnedFormula) = program.Participant("Sofia").cReturnedFormulaList.ToList()
            rows(0).LastUseDtNull = rows(1).LastUseDtNull
            rows(0).FirstUseDtNull = Nothing
            program.MoveTo("Sofia")
            program.TypeInto(0, "colQuantity", "3")
            Assert.Equal(program.Messages.Distinct().Count(), program.Messages.Count)
        End Using
    End Sub

    <Fact()> _
    Public Sub PaperRemoveRow_DeletesTheSavedRowOnSave()
        Using program As New TestProgram()
            ' Answering No keeps both rows. The current cell then moves away and back before the
            ' Yes, and the removal must survive Save and Restart, leaving only the row with
            ' quantity 1.
            program.MoveTo("Sofia")
            program.Grid.CurrentCell = program.Grid.Rows(1).Cells("colQuantity")
            program.ClickAndAnswer(program.RemoveButton, "No")
            Assert.Equal(2, program.Grid.Rows.Count)
            program.Grid.CurrentCell = program.Grid.Rows(0).Cells("colQuantity")
            program.Grid.CurrentCell = program.Grid.Rows(1).Cells("colQuantity")
            program.ClickAndAnswer(program.RemoveButton, "Yes")
            Assert.Equal(1, program.Grid.Rows.Count)
            program.Window.Save()
            program.Restart()
            program.MoveTo("Sofia")
            Assert.Equal(1, program.Grid.Rows.Count)
            Assert.Equal("1", program.Cell(0, "colQuantity"))
        End Using
    End Sub

    <Fact()> _
    Public Sub GetBalance_AddsARowForEachFormulaLeftToReturn()
        Using program As New TestProgram("EBT")
            ' In EBT mode the button reads Get Balance, with & marking the access key. Even with
            ' the second food category's MedicalFoodIn cleared, Sofia gets two new rows, one per
            ' formula, with maxima of 6 and 2.
            Assert.Equal("&Get Balance", program.AddButton.Text)
            program.Data.FoodCategories(1).MedicalFoodIn = Nothing
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Assert.Equal(4, program.Grid.Rows.Count)
            Assert.Equal("31-001 Infant Formula Powder 12.4 oz", program.Cell(2, "colEBTFormulaReturned"))
            Assert.Equal("31-002 Soy Infant Formula Powder 12.9 oz", program.Cell(3, "colEBTFormulaReturned"))
            Dim rows As List(Of cReturnedFormula) = program.Participant("Sofia").cReturnedFormulaList.Where(Function(r) r.isNew).ToList()
            Assert.Equal({6D, 2D}, rows.Select(Function(r) r.MaxReturnAmt))
        End Using
        Using program As New TestProgram("EBT")
            ' With a balance of 10 units of 31001 and 3 of 31002 on the card, nothing is left to
            ' return, so no row is added and a message says so.
            IO.File.WriteAllText(program.BalanceFile, "<Balances><Card Number=""6001000000001234""><Benefit ItemCode=""31001"" Units=""10"" /><Benefit ItemCode=""31002"" Units=""3"" /></Card></Balances>")
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Assert.Equal(2, program.Grid.Rows.Count)
            Assert.Contains("There is no formula left to return for this benefit period (Returned Formula).", program.Messages)
        End Using
        Using program As New TestProgram("EBT")
            ' An inactive second card carrying a soy adjustment of 2, with transfer dates set
            ' around today, must leave the maxima at 6 and 2.
            Dim unit As cIncomeFamily = program.Household
            unit.TransferAvailDtTm = Date.Today.AddMonths(6)
            unit.TransferFirstUseDtAsSaved = Date.Today.AddMonths(-2)
            Dim correction As New cEBTAdjustmentTransaction With {.IssueDt = Date.Today, .TransactionDt = Date.Today}
            correction.cEBTAdjustmentFoodList.Add(New cEBTAdjustmentFood With {.PCon_ID = SoyFormula, .CatSubCatCodeAsSaved = "31002", .Quantity = 2D})
            unit.cEBTCardList.Add(New cEBTCard With {.CardNr = 6001000000000042, .CardStatusCd = "I"})
            unit.cEBTCardList(1).cEBTAdjustmentTransactionList.Add(correction)
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Assert.Equal({6D, 2D}, program.Participant("Sofia").cReturnedFormulaList.Where(Function(r) r.isNew).Select(Function(r) r.MaxReturnAmt))
        End Using
        Using program As New TestProgram("EBT")
            ' With a rolling issuance cycle, day 31 as the floating day and no saved last-use date
            ' on Sofia's second issuance, the new row's first-use date must come from the unique
            ' issuance's first-use date.
            program.Data.SystemParameters.Find(Function(p) p.Name = "FI.FoodIssuanceCycle").CharacterValue = "Rolling"
            program.Data.BenefitFamilyDataset.cBenefitFamilyList(0).FamilyFloatingDayToUse = 31
            program.Participant("Sofia").cParticipantEBTIssuanceList(1).LastUseDtAsSaved = Nothing
            ' periodStart is today when tomorrow is a 1st, and otherwise the last day of the
            ' previous month: on the 10th, AddDays(-10) lands on the last day of the month before.
            Dim periodStart As Date = If(Date.Today.AddDays(1).Day = 1, Date.Today, Date.Today.AddDays(-Date.Today.Day))
            program.Household.cEBTCardList(0).cEBTIssuanceList(1).cEBTUniqueIssuanceList(0).FirstUseDtAsSaved = periodStart
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Assert.Equal(periodStart, program.Participant("Sofia").cReturnedFormulaList.Last().FirstUseDtNull.Value.Date)
        End Using
    End Sub

    <Fact()> _
    Public Sub ReadCard_AddsTheSameRowsFromTheCardsHundredths()
        Using program As New TestProgram("EBT", "Smart Card")
            ' With a smart card the button reads Read Card, and the host reports hundredths of a
            ' unit, yet the maxima must still be 6 and 2, so the panel has to scale the card's
            ' figures back to units.
            Assert.Equal("Read &Card", program.AddButton.Text)
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Dim rows As List(Of cReturnedFormula) = program.Participant("Sofia").cReturnedFormulaList.Where(Function(r) r.isNew).ToList()
            Assert.Equal({6D, 2D}, rows.Select(Function(r) r.MaxReturnAmt))
        End Using
    End Sub

    <Fact()> _
    Public Sub EBTQuantityEdit_RecalculatesTheMaximumAndTheHouseholdFood()
        Using program As New TestProgram("EBT")
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            ' After Get Balance the household food's ReturnedQty is 3. Typing 3 in the new row
            ' raises it to 5, and typing 4 raises it to 6, one per unit. Typing 7, which is over
            ' the maximum of 6, is reported, leaves ReturnedQty at 5 and keeps the current cell on
            ' that row even after Enter.
            Dim food As cEBTUndistributedFood = program.Household.cEBTUndistributedFoodList(0)
            Assert.Equal(3D, food.ReturnedQty)
            program.TypeInto(2, "colQuantity", "3")
            Assert.Equal(5D, food.ReturnedQty)
            program.TypeInto(2, "colQuantity", "7", Keys.Enter)
            Assert.Contains("The quantity returned cannot be more than 6.", program.Messages)
            Assert.Equal(5D, food.ReturnedQty)
            Assert.Equal(2, program.Grid.CurrentCellAddress.Y)
            program.TypeInto(2, "colQuantity", "4", Keys.Enter)
            Assert.True(program.Grid.RowValid)
            Assert.Equal(6D, food.ReturnedQty)
        End Using
    End Sub

    <Fact()> _
    Public Sub EBTRemoveRow_OnlyNewRowsAndTheirFoodIsTakenBack()
        Using program As New TestProgram("EBT")
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            ' Removing a new row takes its food back from the household, so ReturnedQty drops from
            ' 3 to 2. A row saved earlier cannot be removed, because the button is disabled on it.
            Dim food As cEBTUndistributedFood = program.Household.cEBTUndistributedFoodList(0)
            program.Grid.CurrentCell = program.Grid.Rows(2).Cells("colQuantity")
            Assert.True(program.RemoveButton.Enabled)
            program.ClickAndAnswer(program.RemoveButton, "Yes")
            Assert.Equal(3, program.Grid.Rows.Count)
            Assert.Equal(2D, food.ReturnedQty)
            program.Grid.CurrentCell = program.Grid.Rows(1).Cells("colQuantity")
            Assert.False(program.RemoveButton.Enabled)
        End Using
    End Sub

    <Fact()> _
    Public Sub Save_WritesRowsAndHouseholdFoodAndDropsZeroRows()
        Using program As New TestProgram()
            ' A row of 3 and a row of 0 are saved; after Restart only the row of 3 is found, so
            ' zero rows are dropped on save.
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            program.Choose(2, "colFormulaReturned", InfantFormula)
            program.TypeInto(2, "colQuantity", "3")
            program.AddButton.PerformClick()
            program.Choose(3, "colFormulaReturned", SoyFormula)
            program.TypeInto(3, "colQuantity", "0")
            program.Window.Save()
            program.Restart()
            program.MoveTo("Sofia")
            Assert.Equal(3, program.Grid.Rows.Count)
            Assert.Equal("3", program.Cell(2, "colQuantity"))
        End Using
        Using program As New TestProgram()
            ' Saving Lucas, then moving to Sofia and saving again, must leave Sofia's first row
            ' showing the 20th of the previous month as its return date.
            program.MoveTo("Lucas")
            program.AddButton.PerformClick()
            program.Choose(0, "colFormulaReturned", SoyFormula)
            program.TypeInto(0, "colQuantity", "3")
            program.Grid.Focus()
            program.Window.Save()
            program.MoveTo("Sofia")
            program.Window.Save()
            Assert.Equal(New Date(Date.Today.Year, Date.Today.Month, 20).AddMonths(-1).ToString("MM/dd/yyyy"), program.Cell(0, "colReturnDate"))
        End Using
        Using program As New TestProgram("EBT")
            ' An EBT row of 3 saved across Restart keeps the household's total ReturnedQty at 6
            ' and the grid at four rows.
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            program.TypeInto(2, "colQuantity", "3")
            program.Window.Save()
            program.Restart()
            Assert.Equal(6D, program.Household.cEBTUndistributedFoodList.Sum(Function(f) f.ReturnedQty))
            program.MoveTo("Sofia")
            Assert.Equal(4, program.Grid.Rows.Count)
        End Using
    End Sub

    <Fact()> _
    Public Sub Rights_WithoutThemTheGridAndButtonsAreLocked()
        ' A viewer gets a read-only grid with both buttons disabled. In EBT mode with the PROD run
        ' mode and a disconnected login, Add is disabled too.
        Using program As New TestProgram(staff:=TestProgram.Viewer)
            program.MoveTo("Sofia")
            Assert.True(program.Grid.ReadOnly)
            Assert.False(program.AddButton.Enabled)
            Assert.False(program.RemoveButton.Enabled)
        End Using
        Using program As New TestProgram("EBT", runMode:="PROD", disconnected:=True)
            program.MoveTo("Sofia")
            Assert.False(program.AddButton.Enabled)
        End Using
    End Sub

    <Fact()> _
    Public Sub LeavingThePanel_DropsUnsavedZeroRows_AndShowOverAgeRebindsTheHeader()
        Using program As New TestProgram()
            ' ShowOverAgeAndDeceased must rebind the header to the renamed participant. Closing
            ' with an unsaved zero row must drop that row, leaving the two saved rows.
            program.MoveTo("Sofia")
            program.Participant("Sofia").FirstName = "Sofie"
            program.Window.ShowOverAgeAndDeceased()
            Assert.Equal("Sofie Lopez", program.Find(Of Label)("lblNameData").Text)
            program.AddButton.PerformClick()
            program.Choose(2, "colFormulaReturned", InfantFormula)
            program.TypeInto(2, "colQuantity", "0")
            program.Window.Close()
            Assert.Equal(2, program.Participant("Sofie").cReturnedFormulaList.Count)
        End Using
    End Sub

End Class
