Imports System.Configuration
Imports System.IO
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Data
Imports TALMEBEX.ReturnedFormula
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.UserController.Interface.Services
Imports TALMEBEX.FoodRuleController.Interface.Services

Public Module Program

    <STAThread()> _
    Public Sub Main()
        Application.EnableVisualStyles()
        Dim settings As Specialized.NameValueCollection = ConfigurationManager.AppSettings
        ' DataFile and BalanceFile are resolved against the application folder, not the working
        ' directory.
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        ' LoggedInStaffID must hold a GUID string, or New Guid throws before anything is shown.
        Dim login As New StandIns.SignInService(New Guid(settings("LoggedInStaffID")), CBool(settings("DisconnectedLogin")), CBool(settings("ConnectedNDT")))
        ' The data is loaded once and shared by every service built in Start. Application.Run
        ' blocks until the main window closes.
        Application.Run(Start(ClinicData.Load(Path.Combine(folder, settings("DataFile"))), login, Path.Combine(folder, settings("BalanceFile"))))
    End Sub

    ''' <summary>
    ''' Creates the WorkItem with the services and the EBT stand-in, and the main window with the
    ''' Returned Formula panel, both built through the WorkItem so that the presenter and the
    ''' services are injected and the events joined.
    ''' </summary>
    Public Function Start(ByVal data As ClinicData, ByVal login As ILoginService, ByVal balanceFile As String) As MainWindow
        ' All services and the EBT host are added before the window and the view are built. AddNew
        ' can then supply what those two need from this WorkItem.
        Dim workItem As New WorkItem()
        workItem.Services.Add(Of IClinicServicesDataModuleService)(New ClinicServicesDataModuleService(data))
        workItem.Services.Add(Of ISystemParameterService)(New SystemParameterService(data))
        workItem.Services.Add(Of IErrorMessageService)(New ErrorMessageService(data))
        workItem.Services.Add(Of IUserService)(New UserService(data))
        workItem.Services.Add(Of IFoodRuleService)(New FoodRuleService(data))
        workItem.Services.Add(Of ILoginService)(login)
        workItem.Items.Add(New StandIns.EBTBenefitsHost(balanceFile))
        Dim window As MainWindow = workItem.Items.AddNew(Of MainWindow)()
        ' The view is built after the window, and ShowPanel then embeds it and puts its title in
        ' the caption.
        window.ShowPanel(workItem.Items.AddNew(Of ReturnedFormulaView)())
        Return window
    End Function

End Module
