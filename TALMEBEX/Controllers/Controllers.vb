Imports TALMEBEX.Data
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace SystemParameterController.Interface.BusinessEntities
    ''' <summary>
    ''' Both properties have setters, so ClinicData stores them as attributes of a cSystemParameter
    ''' element.
    ''' </summary>
    Public Class cSystemParameter
        Inherits BusinessEntityBase

        Public Property Name As String
        Public Property CharacterValue As String
    End Class
End Namespace

Namespace SystemParameterController.Interface.Services
    Public Interface ISystemParameterService
        ''' <summary>
        ''' The parameter with that name, or Nothing.
        ''' </summary>
        Function GetSystemParameter(ByVal name As String) As BusinessEntities.cSystemParameter
    End Interface

    ''' <summary>
    ''' Holds the ClinicData it is given and searches it on every call; nothing is cached.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService

        Private ReadOnly _data As ClinicData

        Public Sub New(ByVal data As ClinicData)
            _data = data
        End Sub

        Public Function GetSystemParameter(ByVal name As String) As BusinessEntities.cSystemParameter Implements ISystemParameterService.GetSystemParameter
            ' Returns the first parameter, in the data list's order, whose Name equals name under
            ' VB string comparison.
            Return _data.SystemParameters.Find(Function(p) p.Name = name)
        End Function
    End Class
End Namespace

Namespace ErrorMessageController.Interface.BusinessEntities
    ''' <summary>
    ''' ClinicData stores Code and PublicErrorDc as attributes; the service hands out new objects
    ''' rather than these stored ones.
    ''' </summary>
    Public Class cErrorMessage
        Inherits BusinessEntityBase

        Public Property Code As Integer
        ''' <summary>
        ''' The text shown to staff; {0}, {1} ... take the message's parameters.
        ''' </summary>
        Public Property PublicErrorDc As String
    End Class
End Namespace

Namespace ErrorMessageController.Interface.Services
    Public Interface IErrorMessageService
        ''' <summary>
        ''' A new copy of the message with that code each call, so the caller may format it in place.
        ''' </summary>
        Function GetErrorMessage(ByVal code As Integer) As BusinessEntities.cErrorMessage
    End Interface

    Public Class ErrorMessageService
        Implements IErrorMessageService

        Private ReadOnly _data As ClinicData

        Public Sub New(ByVal data As ClinicData)
            _data = data
        End Sub

        Public Function GetErrorMessage(ByVal code As Integer) As BusinessEntities.cErrorMessage Implements IErrorMessageService.GetErrorMessage
            Dim stored As BusinessEntities.cErrorMessage = _data.ErrorMessages.Find(Function(m) m.Code = code)
            ' Fallback text when no message has the code: code 7 with no entry gives "Message 7".
            Dim text As String = "Message " & code.ToString()
            ' A stored message whose PublicErrorDc is Nothing passes Nothing on as the text.
            If stored IsNot Nothing Then text = stored.PublicErrorDc
            ' A new object each call, so filling {0} in a text such as "Unit {0} closed" changes
            ' only this object and leaves the stored message as it was.
            Return New BusinessEntities.cErrorMessage With {.Code = code, .PublicErrorDc = text}
        End Function
    End Class
End Namespace

Namespace LoginController.Interface.BusinessEntities
    ''' <summary>
    ''' Unlike the other entities here, this class does not derive from BusinessEntityBase.
    ''' </summary>
    Public Class cUserApplicationSetting
        Public Property IsDisconnectedLogin As Boolean
        Public Property ConnecetdNDT As Boolean
    End Class
End Namespace

Namespace LoginController.Interface.Services
    Public Interface ILoginService
        ''' <summary>
        ''' The logged-in staff member.
        ''' </summary>
        Function GetStfpID() As Guid
        Function GetUserApplicationSetting() As BusinessEntities.cUserApplicationSetting
    End Interface
End Namespace

Namespace UserController.Interface.BusinessEntities
    ''' <summary>
    ''' ClinicData stores ID, the names and ActiveIn as attributes and cUnitAccessList as a child
    ''' list, because that read-only auto property has a backing field; FirstLastName is computed
    ''' and is not stored.
    ''' </summary>
    Public Class cStaffPerson
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property FirstName As String
        Public Property LastName As String
        Public Property ActiveIn As Boolean
        Public ReadOnly Property cUnitAccessList As New ClientList(Of cUnitAccess)

        Public ReadOnly Property FirstLastName As String
            Get
                ' When FirstName is Nothing, the & operator treats it as empty, which leaves a
                ' leading space before the last name.
                Return FirstName & " " & LastName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A staff member's rights on one unit; a unit with no entry allows nothing.
    ''' </summary>
    Public Class cUnitAccess
        Inherits BusinessEntityBase
        Implements IUnitAccess

        Public Property UnitName As String
        ''' <summary>
        ''' All four flags default to False, which is why the fallback object built by GetUnitAccess
        ''' allows nothing.
        ''' </summary>
        Public Property CanAdd As Boolean Implements IUnitAccess.CanAdd
        Public Property CanEdit As Boolean Implements IUnitAccess.CanEdit
        Public Property CanDelete As Boolean Implements IUnitAccess.CanDelete
        Public Property CanExecute As Boolean Implements IUnitAccess.CanExecute
    End Class
End Namespace

Namespace UserController.Interface.Services
    Public Interface IUserService
        Function GetAllUsers(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cStaffPerson)
        ''' <summary>
        ''' The staff member's rights on the unit; never Nothing.
        ''' </summary>
        Function GetUnitAccess(ByVal stfpID As Guid, ByVal unitName As String) As IUnitAccess
    End Interface

    Public Class UserService
        Implements IUserService

        Private ReadOnly _data As ClinicData

        Public Sub New(ByVal data As ClinicData)
            _data = data
        End Sub

        ''' <summary>
        ''' The data is held in memory, so refresh has nothing to reload.
        ''' </summary>
        Public Function GetAllUsers(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cStaffPerson) Implements IUserService.GetAllUsers
            Dim staff As New ClientList(Of BusinessEntities.cStaffPerson)
            ' With activeOnly False every staff member is kept, and with True only those with
            ' ActiveIn set. The list is new on each call, so adding to it or removing from it
            ' leaves the data's Staff list alone.
            staff.AddRange(From s In _data.Staff Where s.ActiveIn OrElse Not activeOnly)
            Return staff
        End Function

        Public Function GetUnitAccess(ByVal stfpID As Guid, ByVal unitName As String) As IUnitAccess Implements IUserService.GetUnitAccess
            ' Walks the staff in list order, and for each member whose ID matches, walks that
            ' member's accesses whose UnitName equals unitName, keeping the first pair found.
            Dim access As BusinessEntities.cUnitAccess = (From s In _data.Staff Where s.ID = stfpID
                                                          From a In s.cUnitAccessList Where a.UnitName = unitName
                                                          Select a).FirstOrDefault()
            ' The fallback is built for this call only and is not added to the staff member's
            ' list, so the stored rights stay unchanged.
            Return If(access, New BusinessEntities.cUnitAccess With {.UnitName = unitName})
        End Function
    End Class
End Namespace

Namespace FoodRuleController.Interface.BusinessEntities
    ''' <summary>
    ''' Every property has a setter, so ClinicData stores each one as an attribute and sets it again
    ''' on load.
    ''' </summary>
    Public Class cFoodCategoryReadOnly
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property CategoryNr As Byte
        ''' <summary>
        ''' These flags are nullable: ClinicData writes no attribute for Nothing and leaves the
        ''' property Nothing when the attribute is absent on load.
        ''' </summary>
        Public Property FormulaIn As Boolean?
        Public Property MedicalFoodIn As Boolean?
    End Class

    Public Class cProductReadOnly
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property FC_ID As Guid
        Public Property SubCategoryNr As Short
    End Class

    Public Class cProdContainerReadOnly
        Inherits BusinessEntityBase

        Public Property ID As Guid
        Public Property Prod_ID As Guid
        Public Property FIDc As String
    End Class
End Namespace

Namespace FoodRuleController.Interface.Services
    ''' <summary>
    ''' The food rules. Every food rule in the data is active and the data is held in memory,
    ''' so neither flag changes what is returned.
    ''' </summary>
    Public Interface IFoodRuleService
        Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cFoodCategoryReadOnly)
        Function GetContainers(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cProdContainerReadOnly)
        Function GetProducts(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cProductReadOnly)
    End Interface

    Public Class FoodRuleService
        Implements IFoodRuleService

        Private ReadOnly _data As ClinicData

        Public Sub New(ByVal data As ClinicData)
            _data = data
        End Sub

        Public Function GetFoodCategories(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cFoodCategoryReadOnly) Implements IFoodRuleService.GetFoodCategories
            ' Each getter returns a new list of its own; see Copy.
            Return Copy(_data.FoodCategories)
        End Function

        Public Function GetContainers(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cProdContainerReadOnly) Implements IFoodRuleService.GetContainers
            Return Copy(_data.Containers)
        End Function

        Public Function GetProducts(ByVal activeOnly As Boolean, ByVal refresh As Boolean) As ClientList(Of BusinessEntities.cProductReadOnly) Implements IFoodRuleService.GetProducts
            Return Copy(_data.Products)
        End Function

        ''' <summary>
        ''' Builds a new list with the same entries, so callers may add or remove entries without
        ''' changing ClinicData's lists.
        ''' </summary>
        Private Shared Function Copy(Of T)(ByVal items As ClientList(Of T)) As ClientList(Of T)
            Dim list As New ClientList(Of T)
            list.AddRange(items)
            Return list
        End Function
    End Class
End Namespace
