''' <summary>
''' One test for each job of the Returned Formula panel, run from the program's start.
''' </summary>
Public Class JobTests

    <Fact()> _
    Public Sub Start_OpensOnTheFirstParticipant()
        Using program As New TestProgram()
            Assert.Equal("Maria Lopez", program.Find(Of Label)("lblNameData").Text)
            Assert.Equal(0, program.Grid.Rows.Count)
            program.MoveTo("Sofia")
            Assert.Equal("Sofia Lopez", program.Find(Of Label)("lblNameData").Text)
            Assert.Equal(2, program.Grid.Rows.Count)
            Assert.Equal("2", program.Cell(1, "colQuantity"))
        End Using
    End Sub

End Class
