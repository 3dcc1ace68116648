' Stand-in for the Composite UI Application Block and its ObjectBuilder: a WorkItem
' holding services and objects, property injection and topic-based event joining.

Namespace Microsoft.Practices.CompositeUI

    Public Class WorkItem
        Private ReadOnly _services As ServiceCollection
        Private ReadOnly _items As ManagedObjectCollection

        Public Sub New()
            _services = New ServiceCollection()
            _items = New ManagedObjectCollection(Me)
            _services.Add(Of WorkItem)(Me)
        End Sub

        Public ReadOnly Property Services As ServiceCollection
            Get
                Return _services
            End Get
        End Property

        Public ReadOnly Property Items As ManagedObjectCollection
            Get
                Return _items
            End Get
        End Property
    End Class

    Public Class ServiceMissingException
        Inherits Exception

        Public Sub New(ByVal serviceType As Type)
            MyBase.New("Service " & serviceType.FullName & " is not available in the current context.")
        End Sub
    End Class

    Public Class ServiceCollection
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Public Sub Add(Of TService)(ByVal service As TService)
            ' Registering a second service under the same type silently replaces the first one
            ' here, whereas the CAB ServiceCollection.Add throws when a service of that type is
            ' already registered.
            _services(GetType(TService)) = service
        End Sub

        Public Function [Get](Of TService)(Optional ByVal ensureExists As Boolean = False) As TService
            Return CType([Get](GetType(TService), ensureExists), TService)
        End Function

        Public Function [Get](ByVal serviceType As Type, Optional ByVal ensureExists As Boolean = False) As Object
            Dim service As Object = Nothing
            If _services.TryGetValue(serviceType, service) Then Return service
            If ensureExists Then Throw New ServiceMissingException(serviceType)
            Return Nothing
        End Function
    End Class

    Public Class ManagedObjectCollection
        Private ReadOnly _builder As ObjectBuilderEngine
        Private ReadOnly _objects As New List(Of Object)

        Friend Sub New(ByVal owner As WorkItem)
            _builder = New ObjectBuilderEngine(owner, _objects)
        End Sub

        Public Function AddNew(Of T)() As T
            Return Add(Activator.CreateInstance(Of T)())
        End Function

        Public Function Add(Of T)(ByVal item As T) As T
            _builder.Build(item)
            Return item
        End Function
    End Class

    ' Injects services and new objects into properties, then joins events by topic.
    Friend Class ObjectBuilderEngine
        Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _objects As List(Of Object)
        Private ReadOnly _publications As New List(Of Tuple(Of Object, EventInfo, String))
        Private ReadOnly _subscriptions As New List(Of Tuple(Of Object, MethodInfo, String))

        Public Sub New(ByVal owner As WorkItem, ByVal objects As List(Of Object))
            _owner = owner
            _objects = objects
        End Sub

        Public Sub Build(ByVal item As Object)
            Dim itemType As Type = item.GetType()
            For Each prop As PropertyInfo In itemType.GetProperties(Flags)
                If Attribute.IsDefined(prop, GetType(ServiceDependencyAttribute), True) Then
                    prop.SetValue(item, _owner.Services.Get(prop.PropertyType, True), Nothing)
                End If
            Next
            For Each prop As PropertyInfo In itemType.GetProperties(Flags)
                If Attribute.IsDefined(prop, GetType(ObjectBuilder.CreateNewAttribute), True) Then
                    Dim child As Object = Activator.CreateInstance(prop.PropertyType)
                    Build(child)
                    prop.SetValue(item, child, Nothing)
                End If
            Next
            _objects.Add(item)
            JoinEvents(item)
        End Sub

        Private Sub JoinEvents(ByVal item As Object)
            Dim newPublications As New List(Of Tuple(Of Object, EventInfo, String))
            For Each ev As EventInfo In item.GetType().GetEvents(Flags)
                Dim attrs = Attribute.GetCustomAttributes(ev, GetType(EventBroker.EventPublicationAttribute), True)
                For Each topic As String In attrs.Cast(Of EventBroker.EventPublicationAttribute)().Select(Function(a) a.Topic).Distinct()
                    newPublications.Add(Tuple.Create(item, ev, topic))
                Next
            Next
            Dim newSubscriptions As New List(Of Tuple(Of Object, MethodInfo, String))
            For Each method As MethodInfo In item.GetType().GetMethods(Flags)
                ' An override and its base may both carry the attribute: join each topic once.
                Dim attrs = method.GetCustomAttributes(GetType(EventBroker.EventSubscriptionAttribute), True)
                For Each topic As String In attrs.Cast(Of EventBroker.EventSubscriptionAttribute)().Select(Function(a) a.Topic).Distinct()
                    newSubscriptions.Add(Tuple.Create(item, method, topic))
                Next
            Next
            For Each subscription In newSubscriptions
                For Each publication In _publications
                    Join(publication, subscription)
                Next
            Next
            _publications.AddRange(newPublications)
            _subscriptions.AddRange(newSubscriptions)
            For Each publication In newPublications
                For Each subscription In _subscriptions
                    Join(publication, subscription)
                Next
            Next
        End Sub

        Private Shared Sub Join(ByVal publication As Tuple(Of Object, EventInfo, String), ByVal subscription As Tuple(Of Object, MethodInfo, String))
            ' Topics are matched by name alone and the publication's Scope is never read, unlike
            ' the CAB event broker, where a WorkItem or Descendants scope keeps subscribers in
            ' other WorkItems from receiving the event.
            If publication.Item3 <> subscription.Item3 Then Return
            Dim ev As EventInfo = publication.Item2
            Dim handler As [Delegate] = [Delegate].CreateDelegate(ev.EventHandlerType, subscription.Item1, subscription.Item2)
            ev.AddEventHandler(publication.Item1, handler)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace Microsoft.Practices.ObjectBuilder

    <AttributeUsage(AttributeTargets.Property)>
    Public Class CreateNewAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace Microsoft.Practices.CompositeUI.SmartParts

    <AttributeUsage(AttributeTargets.Class)>
    Public Class SmartPartAttribute
        Inherits Attribute
    End Class

End Namespace
