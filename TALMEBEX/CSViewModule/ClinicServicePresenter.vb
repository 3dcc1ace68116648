Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Namespace CSViewModule

    ''' <summary>
    ''' Base of the clinic services presenters: the view, the WorkItem, the save and close
    ''' cycles, rights, and the messages and status the main window shows.
    ''' </summary>
    Public MustInherit Class ClinicServicePresenter(Of TView)

        Public Property View As TView

        <ServiceDependency()> _
        Public Property WorkItem As WorkItem

        ''' <summary>
        ''' System messages (status of the family or participant) to show, replacing earlier ones.
        ''' </summary>
        <EventPublication("SystemMessages", PublicationScope.Global)> _
        Public Event OnSystemMessages As EventHandler(Of EventArgs(Of List(Of String)))

        ''' <summary>
        ''' Validation messages to show, replacing earlier ones.
        ''' </summary>
        <EventPublication("ValidationMessages", PublicationScope.Global)> _
        Public Event OnValidationMessages As EventHandler(Of EventArgs(Of List(Of String)))

        <EventPublication("StatusUpdate", PublicationScope.Global)> _
        Public Event OnStatusUpdate As EventHandler(Of EventArgs(Of String))

#Region " Life cycle "

        Public Overridable Sub OnViewReady()
        End Sub

        Protected Overridable Sub OnRefreshFamily()
        End Sub

        Protected Overridable Sub PrepareToSave()
        End Sub

        Protected Overridable Function Save() As Boolean
            Return SaveBenefitFamily()
        End Function

        Protected Function SaveBenefitFamily() As Boolean
            Return WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True).SaveBenefitFamily()
        End Function

        Public Overridable Sub RefreshAfterSave()
            OnRefreshFamily()
        End Sub

        Public Overridable Sub OnCloseView()
        End Sub

        Protected Overridable Sub PrepareToClose()
        End Sub

        ''' <summary>
        ''' Leaving the panel: it is prepared to close and closed.
        ''' </summary>
        Public Overridable Sub OnChangingCSUIArea(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean))
            PrepareToClose()
            OnCloseView()
        End Sub

        ''' <summary>
        ''' One save: PrepareToSave, Save and, when it succeeds, RefreshAfterSave.
        ''' </summary>
        <EventSubscription("SaveClinicServices", Thread:=ThreadOption.UserInterface)> _
        Public Sub OnSave(ByVal sender As Object, ByVal e As System.EventArgs)
            PrepareToSave()
            If Save() Then
                RefreshAfterSave()
                DisplayStatus("Saved")
            Else
                DisplayStatus("Save failed")
            End If
        End Sub

#End Region

#Region " Rights and messages "

        ''' <summary>
        ''' The logged-in staff member's rights on a unit.
        ''' </summary>
        Public Function GetAccess(ByVal unitName As String) As IUnitAccess
            Dim stfpID As Guid = WorkItem.Services.Get(Of ILoginService)(True).GetStfpID()
            Return WorkItem.Services.Get(Of IUserService)(True).GetUnitAccess(stfpID, unitName)
        End Function

        Public Function ConfirmDeletion(ByVal recordName As String) As Boolean
            Return MessageBox.Show("Delete this " & recordName & "?", "Confirm Deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function

        ''' <summary>
        ''' Shows every result: a WICValidationResult as the text of its message code filled with
        ''' its parameters, any other result as its message.
        ''' </summary>
        Public Sub DisplayErrorMessages(ByVal results As ClientList(Of ValidationResults))
            Dim errorService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            Dim texts As New List(Of String)
            For Each resultSet As ValidationResults In results
                For Each result As ValidationResult In resultSet
                    Dim wicResult As WICValidationResult = TryCast(result, WICValidationResult)
                    If wicResult Is Nothing Then
                        texts.Add(result.Message)
                    Else
                        Dim msg As cErrorMessage = errorService.GetErrorMessage(CInt(wicResult.Message))
                        texts.Add(String.Format(msg.PublicErrorDc, wicResult.Parameters.ToArray()))
                    End If
                Next
            Next
            RaiseEvent OnValidationMessages(Me, New EventArgs(Of List(Of String))(texts))
        End Sub

        Public Sub SendSystemMessages(ByVal messages As ClientList(Of cErrorMessage))
            RaiseEvent OnSystemMessages(Me, New EventArgs(Of List(Of String))((From m In messages Select m.PublicErrorDc).ToList()))
        End Sub

        ''' <summary>
        ''' Empties the whole message area: the system and the validation messages.
        ''' </summary>
        Public Sub ClearSystemMessages()
            RaiseEvent OnSystemMessages(Me, New EventArgs(Of List(Of String))(New List(Of String)))
            RaiseEvent OnValidationMessages(Me, New EventArgs(Of List(Of String))(New List(Of String)))
        End Sub

        Public Sub DisplayStatus(ByVal text As String)
            RaiseEvent OnStatusUpdate(Me, New EventArgs(Of String)(text))
        End Sub

#End Region

    End Class

End Namespace
