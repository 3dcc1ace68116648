Imports System.Globalization
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Xml.Serialization
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.UserController.Interface.BusinessEntities
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities

Namespace Data

    ''' <summary>
    ''' The program's data file: read at start, written back by Save. Each object is an element
    ''' named by its type, its stored values are attributes and its lists are child elements
    ''' named by the list. Values read back as the types they were written from, DateTimeOffset
    ''' included; a date without an offset is taken as local time.
    ''' </summary>
    Public Class ClinicData
        ''' <summary>
        ''' VB gives each auto property a backing field named with a leading underscore, and
        ''' StoredProperties looks for that field, so these read-only lists are stored; ReadInto
        ''' adds to the existing list instead of replacing it.
        ''' </summary>
        Public ReadOnly Property SystemParameters As New ClientList(Of cSystemParameter)
        Public ReadOnly Property ErrorMessages As New ClientList(Of cErrorMessage)
        Public ReadOnly Property Staff As New ClientList(Of cStaffPerson)
        Public ReadOnly Property FoodCategories As New ClientList(Of cFoodCategoryReadOnly)
        Public ReadOnly Property Products As New ClientList(Of cProductReadOnly)
        Public ReadOnly Property Containers As New ClientList(Of cProdContainerReadOnly)
        ''' <summary>
        ''' This is not a list, so it is written as one child element named BenefitFamilyDataset and
        ''' read back into this same instance.
        ''' </summary>
        Public ReadOnly Property BenefitFamilyDataset As New cBenefitFamilyDataset

        ''' <summary>
        ''' Kept out of the file; Load sets it after reading, and Save writes to it.
        ''' </summary>
        <XmlIgnore()> Public Property FileName As String

        Public Shared Function Load(ByVal fileName As String) As ClinicData
            ' The root element is read as ClinicData whatever its element name.
            Dim data As ClinicData = CType(ReadObject(XDocument.Load(fileName).Root, GetType(ClinicData)), ClinicData)
            data.FileName = fileName
            Return data
        End Function

        Public Sub Save()
            Dim doc As New XDocument(WriteObject(Me))
            doc.Save(FileName)
        End Sub

        Private Shared Function IsValue(ByVal type As Type) As Boolean
            ' Unwraps Nullable first, so Boolean? or Guid? count as values in the same way as
            ' Boolean or Guid.
            type = If(Nullable.GetUnderlyingType(type), type)
            Return type.IsPrimitive OrElse type.IsEnum OrElse type Is GetType(String) OrElse type Is GetType(Decimal) _
                OrElse type Is GetType(Date) OrElse type Is GetType(DateTimeOffset) OrElse type Is GetType(Guid)
        End Function

        ''' <summary>
        ''' Values with a setter, and lists or objects held in a field of their own (not computed).
        ''' </summary>
        Private Shared Function StoredProperties(ByVal type As Type) As IEnumerable(Of PropertyInfo)
            ' Examples: cStaffPerson.FirstLastName is a String with no setter, so it is skipped;
            ' cUnitAccessList has no setter but has a _cUnitAccessList field on its declaring
            ' type, so it is kept.
            Return From prop In type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                   Where prop.GetIndexParameters().Length = 0 AndAlso Not prop.IsDefined(GetType(XmlIgnoreAttribute), True) _
                   AndAlso If(IsValue(prop.PropertyType), prop.CanWrite, prop.DeclaringType.GetField("_" & prop.Name, BindingFlags.NonPublic Or BindingFlags.Instance) IsNot Nothing)
        End Function

        Private Shared Function WriteObject(ByVal item As Object) As XElement
            ' Uses the runtime type's short name, without its namespace.
            Dim element As New XElement(item.GetType().Name)
            For Each prop As PropertyInfo In StoredProperties(item.GetType())
                Dim value As Object = prop.GetValue(item, Nothing)
                If IsValue(prop.PropertyType) Then
                    ' Nothing values get no attribute, and on load such a property keeps its
                    ' initial value.
                    If value IsNot Nothing Then element.Add(New XAttribute(prop.Name, ToText(value)))
                ElseIf TypeOf value Is IList Then
                    Dim list As New XElement(prop.Name)
                    For Each child As Object In CType(value, IList)
                        list.Add(WriteObject(child))
                    Next
                    element.Add(list)
                Else
                    Dim child As XElement = WriteObject(value)
                    ' Renamed from the type name to the property name, which is the name ReadInto
                    ' looks up.
                    child.Name = prop.Name
                    element.Add(child)
                End If
            Next
            Return element
        End Function

        Private Shared Function ReadObject(ByVal element As XElement, ByVal type As Type) As Object
            ' Needs a public parameterless constructor on every stored type.
            Dim item As Object = Activator.CreateInstance(type)
            ReadInto(element, item)
            Return item
        End Function

        Private Shared Sub ReadInto(ByVal element As XElement, ByVal item As Object)
            For Each prop As PropertyInfo In StoredProperties(item.GetType())
                If IsValue(prop.PropertyType) Then
                    Dim attribute As XAttribute = element.Attribute(prop.Name)
                    If attribute IsNot Nothing Then prop.SetValue(item, FromText(attribute.Value, prop.PropertyType), Nothing)
                Else
                    Dim child As XElement = element.Element(prop.Name)
                    If child Is Nothing Then Continue For
                    Dim value As Object = prop.GetValue(item, Nothing)
                    If TypeOf value Is IList Then
                        ' The list's first generic argument gives the item type, so each child
                        ' element is read as that type whatever its element name.
                        Dim itemType As Type = value.GetType().GetGenericArguments()(0)
                        For Each childElement As XElement In child.Elements()
                            ' Added to the list the new object already holds, so any items its
                            ' constructor put there stay.
                            CType(value, IList).Add(ReadObject(childElement, itemType))
                        Next
                    Else
                        ' Filled in place, so the property needs no setter.
                        ReadInto(child, value)
                    End If
                End If
            Next
            ' Runs after all stored values are set, so every loaded entity starts marked saved.
            If TypeOf item Is BusinessEntityBase Then CType(item, BusinessEntityBase).MarkSaved()
        End Sub

        Private Shared Function ToText(ByVal value As Object) As String
            ' The round-trip format keeps the offset and the fractional seconds.
            If TypeOf value Is DateTimeOffset Then Return CType(value, DateTimeOffset).ToString("o", CultureInfo.InvariantCulture)
            ' The sortable format keeps no offset or kind, so a Date is read back with Unspecified
            ' kind.
            If TypeOf value Is Date Then Return CType(value, Date).ToString("s", CultureInfo.InvariantCulture)
            ' The invariant culture writes 1.5 as "1.5" on every machine, and enums come out as
            ' their names.
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromText(ByVal text As String, ByVal type As Type) As Object
            type = If(Nullable.GetUnderlyingType(type), type)
            If type Is GetType(DateTimeOffset) Then Return DateTimeOffset.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal)
            If type Is GetType(Date) Then Return Date.Parse(text, CultureInfo.InvariantCulture)
            If type Is GetType(Guid) Then Return New Guid(text)
            If type.IsEnum Then Return [Enum].Parse(type, text)
            ' Covers the remaining primitives, String and Decimal, parsed with the invariant
            ' culture to match ToText.
            Return Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
