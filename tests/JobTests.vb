Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

''' <summary>
''' One test for each job of the Returned Formula panel, run from the program's start.
''' </summary>
Public Class JobTests

    Private Shared ReadOnly InfantFormula As New Guid("0c000000-0000-4000-8000-000000000001")
    Private Shared ReadOnly SoyFormula As New Guid("0c000000-0000-4000-8000-000000000002")

    Private Shared Function Period() As String
        Dim first As New Date(Date.Today.Year, Date.Today.Month, 1)
        Return first.ToString("MM/dd/yyyy") & " - " & first.AddMonths(1).AddDays(-1).ToString("MM/dd/yyyy")
    End Function

    <Fact()> _
    Public Sub Start_OpensOnTheFirstParticipant()
        Using program As New TestProgram()
            Assert.Equal("Maria Lopez", program.Find(Of Label)("lblNameData").Text)
            Assert.Equal("Certified", program.Find(Of Label)("lblWICStatusData").Text)
            Assert.Equal(0, program.Grid.Rows.Count)
        End Using
    End Sub

    <Fact()> _
    Public Sub MovingBetweenParticipants_HeaderGridAndStatusFollow()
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
            program.AddButton.PerformClick()
            Assert.Equal(3, program.Grid.Rows.Count)
            Assert.Equal(Date.Today.ToString("MM/dd/yyyy"), program.Cell(2, "colReturnDate"))
            Assert.Equal(Period(), program.Cell(2, "colIssuancePeriod"))
            Assert.Equal("Ann Clerk", program.Cell(2, "colStaffPerson"))
            Dim formulaBox As ComboBox = CType(program.Grid.EditingControl, ComboBox)
            Assert.Equal({"", "31-001 Infant Formula Powder 12.4 oz", "31-002 Soy Infant Formula Powder 12.9 oz"},
                         formulaBox.Items.Cast(Of cFIFoodItem)().Select(Function(f) f.CatSubCategoryDisplayName))
            program.Grid.CurrentCell = program.Grid.Rows(2).Cells("colQuantity")
            program.Grid.BeginEdit(True)
            Assert.True(program.KeyRefused("x"))
            Assert.False(program.KeyRefused("7"))
        End Using
    End Sub

End Class
