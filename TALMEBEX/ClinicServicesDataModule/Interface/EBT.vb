Imports System.Xml.Serialization
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' A household (economic unit) with its EBT cards and undistributed food.
    ''' </summary>
    Public Class cIncomeFamily
        Inherits BusinessEntityBase

        ''' <summary>
        ''' Identity of the household; cParticipantIncFamily.IncF_ID and
        ''' cEBTUndistributedFood.IncF_ID hold the same kind of value.
        ''' </summary>
        Public Property ID As Guid
        Public Property EconomicUnitNr As Long
        Public Property TransferAvailDtTm As DateTimeOffset?
        Public Property TransferFirstUseDtAsSaved As DateTimeOffset?
        ''' <summary>
        ''' Each list is created with the object and cannot be replaced, only filled and emptied.
        ''' </summary>
        Public ReadOnly Property cEBTCardList As New ClientList(Of cEBTCard)
        Public ReadOnly Property cEBTUndistributedFoodList As New ClientList(Of cEBTUndistributedFood)
        ''' <summary>
        ''' Not serialized, so rows removed from the undistributed list are remembered only in
        ''' memory.
        ''' </summary>
        <XmlIgnore()> Public ReadOnly Property cEBTUndistributedFoodDeletedList As New ClientList(Of cEBTUndistributedFood)

        ''' <summary>
        ''' Goes by IsAnActiveCard, so a hot card ("H") is never returned as the current one;
        ''' Nothing when no card is active.
        ''' </summary>
        Public ReadOnly Property CurrentActiveCard As cEBTCard
            Get
                Return cEBTCardList.Find(Function(card) card.IsAnActiveCard)
            End Get
        End Property
    End Class

    Public Class cEBTCard
        Inherits BusinessEntityBase

        Public Property CardNr As Long
        ''' <summary>
        ''' "A" active, "H" hot (reported lost or stolen), anything else inactive.
        ''' </summary>
        Public Property CardStatusCd As String
        Public ReadOnly Property cEBTIssuanceList As New ClientList(Of cEBTIssuance)
        Public ReadOnly Property cEBTAdjustmentTransactionList As New ClientList(Of cEBTAdjustmentTransaction)
        Public ReadOnly Property cEBTCardTransactionList As New ClientList(Of cEBTCardTransaction)

        Public ReadOnly Property IsAnActiveCard As Boolean
            Get
                ' A Nothing status is not equal to "A", so a card without a status counts as
                ' inactive.
                Return CardStatusCd = "A"
            End Get
        End Property

        Public ReadOnly Property IsAHotCard As Boolean
            Get
                Return CardStatusCd = "H"
            End Get
        End Property
    End Class

    Public Class cEBTCardTransaction
        Inherits BusinessEntityBase

        Public Property EBTTransactionTypeCd As String
        Public Property TransactionDt As DateTimeOffset?
    End Class

    ''' <summary>
    ''' A benefit issuance on a card.
    ''' </summary>
    Public Class cEBTIssuance
        Inherits BusinessEntityBase

        Public Property EBTIssueTypeCd As String
        ''' <summary>
        ''' Non-nullable, unlike the first-use date below, so an issuance always carries issue and
        ''' effective dates.
        ''' </summary>
        Public Property IssueDt As DateTimeOffset
        Public Property EffectiveStartDt As DateTimeOffset
        Public Property EffectiveEndDt As DateTimeOffset
        Public Property FirstUseDtAsSaved As DateTimeOffset?
        Public ReadOnly Property cEBTIssuedFoodList As New ClientList(Of cEBTIssuedFood)
        Public ReadOnly Property cEBTUniqueIssuanceList As New ClientList(Of cEBTUniqueIssuance)

        ''' <summary>
        ''' Returns IssueDt unchanged; both names give the same value.
        ''' </summary>
        Public ReadOnly Property IssueDtAsSaved As DateTimeOffset
            Get
                Return IssueDt
            End Get
        End Property
    End Class

    Public Class cEBTIssuedFood
        Inherits BusinessEntityBase

        ''' <summary>
        ''' The food's container; undistributed and adjustment food carry the same kind of ID.
        ''' </summary>
        Public Property PCon_ID As Guid
        Public Property CatSubCatCode As String
        Public Property Quantity As Decimal
    End Class

    Public Class cEBTUniqueIssuance
        Inherits BusinessEntityBase

        Public Property FirstUseDtAsSaved As DateTimeOffset?
    End Class

    ''' <summary>
    ''' A correction of the benefits on a card.
    ''' </summary>
    Public Class cEBTAdjustmentTransaction
        Inherits BusinessEntityBase

        Public Property IssueDt As DateTimeOffset
        Public Property TransactionDt As DateTimeOffset?
        Public ReadOnly Property cEBTAdjustmentFoodList As New ClientList(Of cEBTAdjustmentFood)
    End Class

    Public Class cEBTAdjustmentFood
        Inherits BusinessEntityBase

        ''' <summary>
        ''' All three are nullable here, unlike cEBTIssuedFood, so readers must handle a missing
        ''' food or quantity.
        ''' </summary>
        Public Property PCon_ID As Guid?
        Public Property CatSubCatCodeAsSaved As String
        Public Property Quantity As Decimal?
    End Class

    ''' <summary>
    ''' A participant's share of an issuance, with the food package it was issued from.
    ''' </summary>
    Public Class cParticipantEBTIssuance
        Inherits BusinessEntityBase

        Public Property SFI_ID As Guid
        Public Property CreateDt As Date
        Public Property InsertDt As Date
        Public Property TransactionDt As DateTimeOffset?
        Public Property FirstUseDtAsSaved As DateTimeOffset?
        Public Property LastUseDtAsSaved As DateTimeOffset?
        Public Property ABCFoodCodeIn As Boolean
        Public ReadOnly Property cParticipantEBTIssueFoodList As New ClientList(Of cParticipantEBTIssueFood)

        ''' <summary>
        ''' Reports the stored flag as it is; nothing is checked against other data.
        ''' </summary>
        Public ReadOnly Property IsCorrectABCFoodCode As Boolean
            Get
                Return ABCFoodCodeIn
            End Get
        End Property
    End Class

    Public Class cParticipantEBTIssueFood
        Inherits BusinessEntityBase

        Public Property PCon_ID As Guid?
        Public Property Quantity As Decimal
        Public Property DirectShipIn As Boolean
    End Class

    ''' <summary>
    ''' Food the household bought or returned that is not yet handed out again, per food, first
    ''' use date and household.
    ''' </summary>
    Public Class cEBTUndistributedFood
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property IncF_ID As Guid
        Public Property PCon_ID As Guid
        Public Property FirstUseDt As DateTimeOffset
        Public Property FirstUseDtAsSaved As DateTimeOffset
        ''' <summary>
        ''' A date-only value kept next to FirstUseDt; nothing shown here keeps the two in step.
        ''' </summary>
        Public Property FirstUseDtDate As Date
        Public Property Quantity As Decimal
        Public Property ReturnedQty As Decimal
        ''' <summary>
        ''' Neither is serialized, so after an XML round trip they start again at 0 and False.
        ''' </summary>
        <XmlIgnore()> Public Property BeforeUpdateAmt As Decimal
        <XmlIgnore()> Public Property BeforeUpdateAmtUpdated As Boolean
        ''' <summary>
        ''' Returned formula ID to the quantity of that row already counted in ReturnedQty.
        ''' </summary>
        <XmlIgnore()> Public Property ReturnFormulaList As Hashtable

        ''' <summary>
        ''' The food rule of undistributed food is its container.
        ''' </summary>
        Public ReadOnly Property FoodRuleID As Guid
            Get
                ' Returns PCon_ID itself, so undistributed food is matched to food rules by
                ' container.
                Return PCon_ID
            End Get
        End Property
    End Class

End Namespace
