Imports TALMEBEX.Data
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Namespace ClinicServicesDataModule.Interface.Services

    ''' <summary>
    ''' The benefit family being worked on, its current participant, and its save.
    ''' </summary>
    Public Interface IClinicServicesDataModuleService
        ''' <summary>
        ''' Setting this also sets the family's own CurrentParticipant, so both point at the same
        ''' participant while a family is loaded.
        ''' </summary>
        Property CurrentParticipant As cParticipant
        ''' <summary>
        ''' Looked up again on each read as the first family in the dataset; Nothing when the
        ''' dataset holds none.
        ''' </summary>
        ReadOnly Property BenefitFamily As cBenefitFamily
        ReadOnly Property BenefitFamilyDatasetEntity As cBenefitFamilyDataset
        ''' <summary>
        ''' The foods of every standard voucher and food package.
        ''' </summary>
        ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem)
        ''' <summary>
        ''' Writes the family's returned formula, undistributed food and their deletions.
        ''' </summary>
        Function SaveBenefitFamily() As Boolean
    End Interface

    ''' <summary>
    ''' Every member reads through the ClinicData given to the constructor, and the family is not
    ''' cached, so each use of BenefitFamily goes back to the dataset list.
    ''' </summary>
    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

        Private ReadOnly _data As ClinicData
        ''' <summary>
        ''' Kept here as well as on the family, because with no family loaded there is nowhere else
        ''' to hold it.
        ''' </summary>
        Private _currentParticipant As cParticipant

        Public Sub New(ByVal data As ClinicData)
            _data = data
            If BenefitFamily IsNot Nothing Then
                For Each participant As cParticipant In BenefitFamily.cParticipantList
                    ' Fills each participant's filtered list with all of its returned formulas
                    ' when the service is built.
                    participant.cFilteredReturnedFormulaList.AddRange(participant.cReturnedFormulaList)
                Next
                ' Goes through the property so the family's CurrentParticipant is set too; Nothing
                ' when the family has no participants.
                CurrentParticipant = BenefitFamily.cParticipantList.FirstOrDefault()
            End If
        End Sub

        Public Property CurrentParticipant As cParticipant Implements IClinicServicesDataModuleService.CurrentParticipant
            Get
                Return _currentParticipant
            End Get
            Set(ByVal value As cParticipant)
                _currentParticipant = value
                If BenefitFamily IsNot Nothing Then BenefitFamily.CurrentParticipant = value
            End Set
        End Property

        Public ReadOnly Property BenefitFamily As cBenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
            Get
                Return BenefitFamilyDatasetEntity.cBenefitFamilyList.FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property BenefitFamilyDatasetEntity As cBenefitFamilyDataset Implements IClinicServicesDataModuleService.BenefitFamilyDatasetEntity
            Get
                Return _data.BenefitFamilyDataset
            End Get
        End Property

        Public ReadOnly Property FIFoodItems As ClientList(Of cFIFoodItem) Implements IClinicServicesDataModuleService.FIFoodItems
            Get
                Return _data.BenefitFamilyDataset.cFIFoodItemList
            End Get
        End Property

        ''' <summary>
        ''' Order matters: pending deletions are taken out of the live lists first so the written
        ''' file leaves them out, and items are marked saved only after the write succeeds. Needs a
        ''' loaded family, since BenefitFamily is read here without a Nothing check. Example: a
        ''' participant with three returned formulas, one of them also in its deleted list, is
        ''' written with two, and those two are marked saved.
        ''' </summary>
        Public Function SaveBenefitFamily() As Boolean Implements IClinicServicesDataModuleService.SaveBenefitFamily
            For Each participant As cParticipant In BenefitFamily.cParticipantList
                For Each deleted As cReturnedFormula In participant.cReturnedFormulaDeletedList
                    participant.cReturnedFormulaList.Remove(deleted)
                Next
                ' Emptied so that a later save starts with no pending deletions.
                participant.cReturnedFormulaDeletedList.Clear()
            Next
            For Each family As cIncomeFamily In BenefitFamily.cIncomeFamilyList
                For Each deleted As cEBTUndistributedFood In family.cEBTUndistributedFoodDeletedList
                    family.cEBTUndistributedFoodList.Remove(deleted)
                Next
                family.cEBTUndistributedFoodDeletedList.Clear()
            Next
            ' Only file and access errors turn into False, and any other exception reaches the
            ' caller. After False the deletions stay applied in memory and nothing is marked
            ' saved, so a retry writes the same state.
            Try
                _data.Save()
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try
            For Each participant As cParticipant In BenefitFamily.cParticipantList
                For Each returned As cReturnedFormula In participant.cReturnedFormulaList
                    returned.MarkSaved()
                Next
            Next
            For Each family As cIncomeFamily In BenefitFamily.cIncomeFamilyList
                For Each food As cEBTUndistributedFood In family.cEBTUndistributedFoodList
                    food.MarkSaved()
                Next
            Next
            Return True
        End Function

    End Class

End Namespace
