Imports System.Xml.Serialization
Imports Microsoft.Practices.EnterpriseLibrary.Validation.Validators
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.BusinessEntities

    ''' <summary>
    ''' Both lists exist from construction, so an empty result still gives empty lists, not Nothing.
    ''' </summary>
    Public Class cBenefitFamilyDataset
        Public ReadOnly Property cBenefitFamilyList As New ClientList(Of cBenefitFamily)
        Public ReadOnly Property cFIFoodItemList As New ClientList(Of cFIFoodItem)
    End Class

    Public Class cBenefitFamily
        Inherits BusinessEntityBase

        ''' <summary>
        ''' The participant the data module has made current.
        ''' </summary>
        Friend CurrentParticipant As cParticipant

        ''' <summary>
        ''' Stored as given; no code here uses it.
        ''' </summary>
        Public Property FamilyFloatingDayToUse As Short
        Public ReadOnly Property cParticipantList As New ClientList(Of cParticipant)
        Public ReadOnly Property cIncomeFamilyList As New ClientList(Of cIncomeFamily)

        Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
            Get
                ' Returns the family's own list, not a copy, so changes made through it change the
                ' family.
                Return cParticipantList
            End Get
        End Property

        ''' <summary>
        ''' The participants whose newest income family link is the current participant's.
        ''' </summary>
        Public ReadOnly Property CurrentParticipantsWithinEconmicUnit As ClientList(Of cParticipant)
            Get
                ' A new list is built on each read, so adding to it does not change the family.
                Dim members As New ClientList(Of cParticipant)
                Dim unit As cParticipantIncFamily = Nothing
                ' No current participant, or one with no income family link, yields the empty
                ' list.
                If CurrentParticipant IsNot Nothing Then unit = CurrentParticipant.CurrentParticipantIncFamily
                If unit IsNot Nothing Then
                    ' Only each participant's newest link counts. If A and B are newest in unit X,
                    ' and C is newest in Y but was once in X, then with A current the result is A
                    ' and B. A is included because its own link matches.
                    members.AddRange(From p In cParticipantList
                                     Where p.CurrentParticipantIncFamily IsNot Nothing AndAlso p.CurrentParticipantIncFamily.IncF_ID = unit.IncF_ID)
                End If
                Return members
            End Get
        End Property
    End Class

    Public Class cParticipant
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property MomPart_ID As Guid?
        Public Property FirstName As String
        Public Property LastName As String
        Public Property CategoryDc As String
        Public Property BreastfeedingDc As String
        Public Property DOB As Date?
        Public Property GestationalAgeAtBirth As String
        Public Property WeeksGestation As String
        Public Property CertEndDt As Date?
        Public Property LastFoodBenefitDt As Date?
        Public Property EDD As Date?
        Public Property FarmersMarketIn As Boolean
        Public Property FosterChildIn As Boolean
        Public Property HighRiskIn As Boolean
        Public Property SpecialNeedsIn As Boolean
        Public Property InterpreterIn As Boolean
        Public Property BreastPumpIn As Boolean
        Public Property BloodWorkIn As Boolean
        Public Property MiscarriageIn As Boolean
        Public Property ModifiedDt As Date?
        Public Property ModifiedBy As String

        Public ReadOnly Property cParticipantStatusList As New ClientList(Of cParticipantStatus)
        Public ReadOnly Property cParticipantIncFamilyList As New ClientList(Of cParticipantIncFamily)
        Public ReadOnly Property cParticipantRXList As New ClientList(Of cParticipantRX)
        Public ReadOnly Property cFIList As New ClientList(Of cFI)
        Public ReadOnly Property cParticipantEBTIssuanceList As New ClientList(Of cParticipantEBTIssuance)
        Public ReadOnly Property cReturnedFormulaList As New ClientList(Of cReturnedFormula)
        ''' <summary>
        ''' The rows the grid shows; loaded with the same rows as cReturnedFormulaList.
        ''' </summary>
        <XmlIgnore()> Public ReadOnly Property cFilteredReturnedFormulaList As New ClientList(Of cReturnedFormula)
        <XmlIgnore()> Public ReadOnly Property cReturnedFormulaDeletedList As New ClientList(Of cReturnedFormula)

        Public ReadOnly Property FullName As String
            Get
                ' Trimming drops the joining space when a name part is missing, so LastName "Lee"
                ' alone gives "Lee".
                Return (FirstName & " " & LastName).Trim()
            End Get
        End Property

        Public ReadOnly Property MostRecentParticipantStatus As cParticipantStatus
            Get
                ' The newest StatusDt wins; the sort is stable, so among tied dates the earliest
                ' in list order is taken. Nothing when the list is empty.
                Return cParticipantStatusList.OrderByDescending(Function(s) s.StatusDt).FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The newest income family link by InsertDt; the last of tied links wins.
        ''' </summary>
        Public ReadOnly Property CurrentParticipantIncFamily As cParticipantIncFamily
            Get
                ' Nothing when the participant has no links.
                Return cParticipantIncFamilyList.OrderBy(Function(l) l.InsertDt).LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The vouchers whose use period overlaps the given dates.
        ''' </summary>
        Public Function FIList(ByVal firstUseDt As DateTimeOffset, ByVal lastUseDt As DateTimeOffset) As ClientList(Of cFI)
            ' Compares date parts only, inclusive at both ends, and skips vouchers missing either
            ' use date. A voucher for days 1 to 30 matches a range starting on day 30.
            Dim list As New ClientList(Of cFI)
            list.AddRange(From fi In cFIList
                          Where fi.FirstUseDtAsSaved.HasValue AndAlso fi.LastUseDtAsSaved.HasValue _
                          AndAlso fi.FirstUseDtAsSaved.Value.Date <= lastUseDt.Date AndAlso fi.LastUseDtAsSaved.Value.Date >= firstUseDt.Date)
            ' A new list on each call; the participant's own cFIList is never changed.
            Return list
        End Function

        ''' <summary>
        ''' The EBT issuances whose use period overlaps the given dates.
        ''' </summary>
        Public Function EBTIssuanceList(ByVal firstUseDt As Date, ByVal lastUseDt As Date) As ClientList(Of cParticipantEBTIssuance)
            ' Same overlap test as FIList, applied to the participant's EBT issuances and taking
            ' plain Date bounds.
            Dim list As New ClientList(Of cParticipantEBTIssuance)
            list.AddRange(From pei In cParticipantEBTIssuanceList
                          Where pei.FirstUseDtAsSaved.HasValue AndAlso pei.LastUseDtAsSaved.HasValue _
                          AndAlso pei.FirstUseDtAsSaved.Value.Date <= lastUseDt.Date AndAlso pei.LastUseDtAsSaved.Value.Date >= firstUseDt.Date)
            Return list
        End Function
    End Class

    Public Class cParticipantStatus
        Inherits BusinessEntityBase

        Public Property StatusDt As Date
        Public Property WICStatusCd As String
        Public Property Status As String
    End Class

    Public Class cParticipantIncFamily
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property IncF_ID As Guid
        Public Property InsertDt As Date
    End Class

    Public Class cParticipantRX
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property SRx_ID As Guid
        Public Property SRx1_ID As Guid?
        Public Property SRX2_ID As Guid?
    End Class

    ''' <summary>
    ''' A paper voucher (food instrument).
    ''' </summary>
    Public Class cFI
        Inherits BusinessEntityBase

        Public Property SFI_ID As Guid
        Public Property FISeqNr As Short
        Public Property PRX_ID As Guid?
        Public Property ProrationCd As String
        Public Property FirstUseDtAsSaved As DateTimeOffset?
        Public Property LastUseDtAsSaved As DateTimeOffset?
        Public Property VoidDt As DateTimeOffset?
    End Class

    ''' <summary>
    ''' One food of a standard voucher or food package.
    ''' </summary>
    Public Class cFIFoodItem
        Inherits BusinessEntityBase

        Public Property SFI_ID As Guid
        Public Property FISeqNr As Short
        Public Property SRX_ID As Guid
        Public Property CategoryNr As Byte
        Public Property SubcategoryNr As Short
        Public Property FIDc As String
        Public Property ContainerID As Guid
        Public Property ItemQt As Decimal

        Public ReadOnly Property CatSubCategoryDisplayName As String
            Get
                If String.IsNullOrEmpty(FIDc) Then Return String.Empty
                ' Category is padded to two digits and subcategory to three: 2, 15 and " Milk "
                ' give "02-015 Milk". An empty or Nothing FIDc gives "" whatever the numbers.
                Return CategoryNr.ToString("00") & "-" & SubcategoryNr.ToString("000") & " " & FIDc.Trim()
            End Get
        End Property
    End Class

    Public Class cReturnedFormula
        Inherits BusinessEntityBase

        ''' <summary>
        ''' Backing fields for the four properties that raise change notifications; the others are
        ''' plain auto-properties.
        ''' </summary>
        Private _returnDtNull As DateTimeOffset?
        Private _pCon_ID As Guid
        Private _quantityNull As Short?
        Private _stfp_ID As Guid

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to rebuild rows.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Ties a new row to its participant. Every other field keeps its default.
        ''' </summary>
        Public Sub New(ByVal partID As Guid)
            Me.Part_ID = partID
        End Sub

        Public Property ID As Guid
        Public Property Part_ID As Guid
        Public Property FirstUseDtNull As DateTimeOffset?
        Public Property LastUseDtNull As DateTimeOffset?
        Public Property FormulaReturned As String
        Public Property ABCCopaymentIn As Boolean
        Public Property ABCDeductableIn As Boolean
        <XmlIgnore()> Public Property MaxReturnAmt As Decimal
        <XmlIgnore()> Public Property TotalPurchased As Decimal
        <XmlIgnore()> Public Property QuantityIssued As Decimal
        <XmlIgnore()> Public Property TotalReturned As Decimal
        <XmlIgnore()> Public Property ReturnedThisParticipant As Decimal
        <XmlIgnore()> Public Property ReturnedABCOnlyParticipant As Decimal
        <XmlIgnore()> Public Property LastIssued As DateTimeOffset

        Public Property ReturnDtNull As DateTimeOffset?
            Get
                Return _returnDtNull
            End Get
            Set(ByVal value As DateTimeOffset?)
                ' Nullable.Equals treats two Nothings as equal, so OnPropertyChanged runs only for
                ' a real change.
                If Not Nullable.Equals(_returnDtNull, value) Then
                    _returnDtNull = value
                    OnPropertyChanged("ReturnDtNull")
                End If
            End Set
        End Property

        Public Property PCon_ID As Guid
            Get
                Return _pCon_ID
            End Get
            Set(ByVal value As Guid)
                ' Setting the same container again raises no notification.
                If _pCon_ID <> value Then
                    _pCon_ID = value
                    OnPropertyChanged("PCon_ID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Short type allows up to 32767, and the setter accepts anything; only validation
        ''' flags values outside 0 to 999, so 1000 is stored and reported later.
        ''' </summary>
        <RangeValidator(0, RangeBoundaryType.Inclusive, 999, RangeBoundaryType.Inclusive, MessageTemplate:="Quantity must be from 0 to 999.")> _
        Public Property QuantityNull As Short?
            Get
                Return _quantityNull
            End Get
            Set(ByVal value As Short?)
                If Not Nullable.Equals(_quantityNull, value) Then
                    _quantityNull = value
                    OnPropertyChanged("QuantityNull")
                End If
            End Set
        End Property

        Public Property Stfp_ID As Guid
            Get
                Return _stfp_ID
            End Get
            Set(ByVal value As Guid)
                If _stfp_ID <> value Then
                    _stfp_ID = value
                    OnPropertyChanged("Stfp_ID")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A missing quantity reads as 0. Writing goes through QuantityNull, so writing 0 over
        ''' Nothing is a change and the notification names "QuantityNull", not "Quantity".
        ''' </summary>
        <XmlIgnore()> Public Property Quantity As Short
            Get
                Return QuantityNull.GetValueOrDefault()
            End Get
            Set(ByVal value As Short)
                QuantityNull = value
            End Set
        End Property

        ''' <summary>
        ''' The returned formula's container.
        ''' </summary>
        Public ReadOnly Property ContainerID As Guid
            Get
                ' Returns PCon_ID itself.
                Return PCon_ID
            End Get
        End Property

        ''' <summary>
        ''' A missing date reads as DateTimeOffset's default, the minimum value; test ReturnDtNull
        ''' to tell "missing" from a real date.
        ''' </summary>
        Public ReadOnly Property ReturnDt As DateTimeOffset
            Get
                Return ReturnDtNull.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property FirstUseDt As DateTimeOffset
            Get
                Return FirstUseDtNull.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property LastUseDt As DateTimeOffset
            Get
                Return LastUseDtNull.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' Same value as FirstUseDt, including the default when missing.
        ''' </summary>
        Public ReadOnly Property FirstUseDtToUse As DateTimeOffset
            Get
                Return FirstUseDt
            End Get
        End Property

        ''' <summary>
        ''' Same value as LastUseDt, including the default when missing.
        ''' </summary>
        Public ReadOnly Property LastUseDtToUse As DateTimeOffset
            Get
                Return LastUseDt
            End Get
        End Property

        ''' <summary>
        ''' The issuance period as "first - last use date"; empty when either is missing.
        ''' </summary>
        Public ReadOnly Property IssuanceRange As String
            Get
                ' Checks the nullable fields, so a missing date gives "" rather than the minimum
                ' date.
                If Not FirstUseDtNull.HasValue OrElse Not LastUseDtNull.HasValue Then Return String.Empty
                ' Both ends use the same MM/dd/yyyy pattern as the header labels, joined by " - ".
                Return FirstUseDt.ToString("MM/dd/yyyy") & " - " & LastUseDt.ToString("MM/dd/yyyy")
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored flag as it is, with no other check.
        ''' </summary>
        Public Function IsABCCopaymentFormula() As Boolean
            Return ABCCopaymentIn
        End Function

        ''' <summary>
        ''' Returns the stored flag as it is, with no other check.
        ''' </summary>
        Public Function IsABCDeductableFormula() As Boolean
            Return ABCDeductableIn
        End Function
    End Class

End Namespace
