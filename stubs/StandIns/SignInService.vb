' Stand-in for the sign-in service: the logged-in staff member and the connection flags come
' from the program's settings.
Imports TALMEBEX.LoginController.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services

Namespace StandIns

    Public Class SignInService
        Implements ILoginService

        Private ReadOnly _stfpID As Guid
        Private ReadOnly _setting As cUserApplicationSetting

        Public Sub New(ByVal stfpID As Guid, ByVal isDisconnectedLogin As Boolean, ByVal connectedNDT As Boolean)
            _stfpID = stfpID
            _setting = New cUserApplicationSetting With {.IsDisconnectedLogin = isDisconnectedLogin, .ConnecetdNDT = connectedNDT}
        End Sub

        Public Function GetStfpID() As Guid Implements ILoginService.GetStfpID
            Return _stfpID
        End Function

        Public Function GetUserApplicationSetting() As cUserApplicationSetting Implements ILoginService.GetUserApplicationSetting
            Return _setting
        End Function

    End Class

End Namespace
