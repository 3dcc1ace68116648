Imports System.ComponentModel
Imports TALMEBEX.Data
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' The rules the jobs rest on, where a fault would slip past the job tests.
''' </summary>
Public Class RuleTests

    <Fact()> _
    Public Sub DataFile_KeepsOffsetsMissingValuesAndLists()
        Using program As New TestProgram()
            Dim row As cReturnedFormula = program.Participant("Sofia").cReturnedFormulaList(0)
            ' An offset of +5:30 makes sure the save keeps the offset and does not convert the
            ' time to local.
            row.ReturnDtNull = New DateTimeOffset(2026, 12, 3, 14, 30, 0, TimeSpan.FromHours(5.5))
            row.QuantityNull = Nothing
            program.Data.Save()
            Dim reloaded As ClinicData = ClinicData.Load(program.DataFile)
            ' Sofia is read by position, so this also checks that the participant order survives
            ' the save.
            Dim sofia As cParticipant = reloaded.BenefitFamilyDataset.cBenefitFamilyList(0).cParticipantList(1)
            Assert.Equal(TimeSpan.FromHours(5.5), sofia.cReturnedFormulaList(0).ReturnDtNull.Value.Offset)
            Assert.Equal(row.ReturnDtNull, sofia.cReturnedFormulaList(0).ReturnDtNull)
            ' A missing quantity must come back as Nothing, not as 0.
            Assert.Null(sofia.cReturnedFormulaList(0).QuantityNull)
            Assert.Equal(2, sofia.cReturnedFormulaList.Count)
            Assert.Empty(sofia.cFilteredReturnedFormulaList)
            ' Rows loaded from the file must not count as new.
            Assert.False(sofia.cReturnedFormulaList(0).isNew)
            ' The second row's original quantity is kept as a Short with the value 2.
            Assert.Equal(CShort(2), sofia.cReturnedFormulaList(1).OriginalValues("QuantityNull"))
        End Using
    End Sub

    <Fact()> _
    Public Sub ClientList_FindersMatchEveryCriterion_AndSortKeepsTies()
        Dim links As New ClientList(Of cParticipantIncFamily)
        Dim first As Guid = Guid.NewGuid(), second As Guid = Guid.NewGuid()
        links.Add(New cParticipantIncFamily With {.IncF_ID = first, .InsertDt = #1/1/2026#})
        links.Add(New cParticipantIncFamily With {.IncF_ID = second, .InsertDt = #3/1/2026#})
        links.Add(New cParticipantIncFamily With {.IncF_ID = first, .InsertDt = #3/1/2026#})
        ' Both keys must match: links(0) matches only the ID, links(1) only the date, links(2)
        ' both.
        Dim criteria As New Hashtable From {{"IncF_ID", first}, {"InsertDt", #3/1/2026#}}
        Assert.Same(links(2), links.FindFirstInTheList(criteria))
        Dim found As New ClientList(Of cParticipantIncFamily)
        ' found is filled with every match, in list order.
        links.FindIntheList(New Hashtable From {{"IncF_ID", first}}, found)
        Assert.Equal({links(0), links(2)}, found)
        criteria("IncF_ID") = Guid.NewGuid()
        ' Changing one criterion to an unused Guid leaves no row that matches all of them.
        Assert.Null(links.FindFirstInTheList(criteria))
        Dim changes As Integer = 0
        AddHandler links.ListChanged, Sub(sender, e) changes += 1
        links.SortList("InsertDt", ListSortDirection.Descending)
        ' second and the last link tie on March 1; a stable descending sort keeps second first,
        ' and the January link goes last.
        Assert.Equal({second, first, first}, links.Select(Function(l) l.IncF_ID))
        Assert.Equal(#1/1/2026#, links(2).InsertDt)
        ' The whole sort raises ListChanged once, not once per moved item.
        Assert.Equal(1, changes)
    End Sub

    <Fact()> _
    Public Sub HouseholdFood_ANewRecordComesWithItsRowAndGoesWithIt()
        Using program As New TestProgram("EBT")
            program.MoveTo("Sofia")
            program.AddButton.PerformClick()
            Dim foods As ClientList(Of cEBTUndistributedFood) = program.Household.cEBTUndistributedFoodList
            ' After the add, the household list holds two records in this order, with returned
            ' quantities 3 and 1.
            Assert.Equal({3D, 1D}, foods.Select(Function(f) f.ReturnedQty))
            program.Grid.CurrentCell = program.Grid.Rows(3).Cells("colQuantity")
            program.ClickAndAnswer(program.RemoveButton, "Yes")
            Assert.Equal(1, foods.Count)
            ' The removed record leaves the list without being queued as deleted.
            Assert.Empty(program.Household.cEBTUndistributedFoodDeletedList)
        End Using
    End Sub

    <Fact()> _
    Public Sub EBTRemove_AllowedForASavedRowOnlyWhenItsDateWasReissued()
        Using program As New TestProgram("EBT")
            ' Set before MoveTo so the grid shows the changed date when it binds Sofia's rows.
            program.Participant("Sofia").cReturnedFormulaList(0).ReturnDtNull = Date.Today.AddMonths(-3)
            program.MoveTo("Sofia")
            program.Grid.CurrentCell = program.Grid.Rows(1).Cells("colQuantity")
            ' The remove button follows the current cell: disabled on row 1, enabled on row 0.
            Assert.False(program.RemoveButton.Enabled)
            program.Grid.CurrentCell = program.Grid.Rows(0).Cells("colQuantity")
            Assert.True(program.RemoveButton.Enabled)
        End Using
    End Sub

    <Fact()> _
    Public Sub ZeroRows_AreKeptWhenTheVoucherHasOneFormula()
        Using program As New TestProgram()
            program.MoveTo("Lucas")
            program.AddButton.PerformClick()
            ' The formula is chosen by its Guid value through the combo box editor.
            program.Choose(0, "colFormulaReturned", New Guid("0c000000-0000-4000-8000-000000000002"))
            program.TypeInto(0, "colQuantity", "0")
            program.Window.Save()
            ' Restart reloads from the saved file, so the check below sees what was persisted.
            program.Restart()
            ' Single requires that exactly one row was saved, with the quantity 0 as a Short.
            Assert.Equal(CShort(0), program.Participant("Lucas").cReturnedFormulaList.Single().QuantityNull)
        End Using
    End Sub

End Class
