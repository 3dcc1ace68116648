' Stand-in for the event broker attributes of the Composite UI Application Block;
' the joining itself is done when a WorkItem builds an object.

Namespace Microsoft.Practices.CompositeUI.EventBroker

    Public Enum ThreadOption
        Publisher
        UserInterface
        Background
    End Enum

    Public Enum PublicationScope
        [Global]
        WorkItem
        Descendants
    End Enum

    <AttributeUsage(AttributeTargets.Event, AllowMultiple:=True)>
    Public Class EventPublicationAttribute
        Inherits Attribute

        Private ReadOnly _topic As String
        Private ReadOnly _scope As PublicationScope

        Public Sub New(ByVal topic As String)
            Me.New(topic, PublicationScope.Global)
        End Sub

        Public Sub New(ByVal topic As String, ByVal scope As PublicationScope)
            _topic = topic
            _scope = scope
        End Sub

        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property

        Public ReadOnly Property Scope As PublicationScope
            Get
                Return _scope
            End Get
        End Property
    End Class

    ' Handlers always run at once in the raising thread, whatever Thread says.
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class EventSubscriptionAttribute
        Inherits Attribute

        Private ReadOnly _topic As String

        Public Sub New(ByVal topic As String)
            _topic = topic
        End Sub

        Public ReadOnly Property Topic As String
            Get
                Return _topic
            End Get
        End Property

        Public Property Thread As ThreadOption
    End Class

End Namespace
