' Stand-in for the EBT card reader and the online EBT host, which are a device and a server:
' it answers balance requests from its own balance file.
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Namespace EDISDataDefinitions

    ''' <summary>
    ''' A card's balances: item codes ("CCSSS", category and subcategory) and the units left.
    ''' </summary>
    Public Class BenefitsData
        Public ReadOnly Property ItemCode As New List(Of String)
        Public ReadOnly Property AvailableUnits As New List(Of Integer)
    End Class

End Namespace

Namespace StandIns

    ''' <summary>
    ''' The balance file holds &lt;Card Number="..."&gt; elements with &lt;Benefit ItemCode="..."
    ''' Units="..."/&gt;. The online host answers in units, the smart card in hundredths of a unit.
    ''' </summary>
    Public Class EBTBenefitsHost

        Private ReadOnly _balanceFile As String

        Public Sub New(ByVal balanceFile As String)
            _balanceFile = balanceFile
        End Sub

        <EventPublication("CardReaderTransactionSuccess", PublicationScope.Global)> _
        Public Event OnCardReaderTransactionSuccess As EventHandler(Of EventArgs(Of Boolean))

        <EventPublication("GetCardReadBenefits", PublicationScope.Global)> _
        Public Event OnGetCardReadBenefits As EventHandler(Of EventArgs(Of EDISDataDefinitions.BenefitsData))

        <EventSubscription("ReadBenefits", Thread:=ThreadOption.UserInterface)> _
        Public Sub OnReadBenefits(ByVal sender As Object, ByVal e As EventArgs(Of Long, cIncomeFamily, String, Boolean))
            Answer(e.Data3, 1)
        End Sub

        <EventSubscription("ReadBenefitsFromCard", Thread:=ThreadOption.UserInterface)> _
        Public Sub OnReadBenefitsFromCard(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean))
            Answer(e.Data, 100)
        End Sub

        Private Sub Answer(ByVal cardNr As String, ByVal unitsPerItem As Integer)
            Dim card As XElement = XDocument.Load(_balanceFile).Root.Elements("Card").FirstOrDefault(Function(c) c.@Number = cardNr)
            If card Is Nothing Then
                RaiseEvent OnCardReaderTransactionSuccess(Me, New EventArgs(Of Boolean)(False))
                Return
            End If
            Dim benefits As New EDISDataDefinitions.BenefitsData
            For Each benefit As XElement In card.Elements("Benefit")
                benefits.ItemCode.Add(benefit.@ItemCode)
                benefits.AvailableUnits.Add(CInt(Decimal.Parse(benefit.@Units, Globalization.CultureInfo.InvariantCulture) * unitsPerItem))
            Next
            RaiseEvent OnCardReaderTransactionSuccess(Me, New EventArgs(Of Boolean)(True))
            RaiseEvent OnGetCardReadBenefits(Me, New EventArgs(Of EDISDataDefinitions.BenefitsData)(benefits))
        End Sub

    End Class

End Namespace
