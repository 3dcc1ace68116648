Imports Microsoft.Practices.EnterpriseLibrary.Validation

Namespace Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' A validation result whose Message is a message code; the parameters fill the message text.
    ''' </summary>
    Public Class WICValidationResult
        Inherits ValidationResult

        Private ReadOnly _parameters As List(Of String)

        Public Sub New(ByVal parameters As List(Of String), ByVal messageCode As String, ByVal target As Object, ByVal key As String)
            MyBase.New(messageCode, target, key)
            _parameters = parameters
        End Sub

        Public ReadOnly Property Parameters As List(Of String)
            Get
                Return _parameters
            End Get
        End Property
    End Class


    ''' <summary>
    ''' The list the screens bind to. Items that report property changes raise ListChanged
    ''' ItemChanged, so a grid edit reaches the binding source. The finders match items whose
    ''' named properties equal every value of a Hashtable.
    ''' </summary>
    Public Class ClientList(Of T)
        Inherits BindingList(Of T)

        Public Sub AddRange(ByVal items As IEnumerable(Of T))
            For Each item As T In items.ToList()
                Me.Add(item)
            Next
        End Sub

        Public Function Find(ByVal match As Predicate(Of T)) As T
            For Each item As T In Me
                If match(item) Then Return item
            Next
            Return Nothing
        End Function

        Public Function FindFirstInTheList(ByVal criteria As Hashtable) As T
            Return Me.Find(Function(item) Matches(item, criteria))
        End Function

        Public Function FindFirstInTheList(ByVal criteria As Hashtable, ByRef found As T) As Boolean
            found = Me.FindFirstInTheList(criteria)
            Return found IsNot Nothing
        End Function

        ''' <summary>
        ''' Adds every matching item to results; results is not cleared first.
        ''' </summary>
        Public Sub FindIntheList(ByVal criteria As Hashtable, ByVal results As ClientList(Of T))
            For Each item As T In Me
                If Matches(item, criteria) Then results.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Sorts the list in place by a property; items with equal values keep their order.
        ''' </summary>
        Public Sub SortList(ByVal propertyName As String, ByVal direction As ListSortDirection)
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(T))(propertyName)
            Dim sorted As List(Of T)
            If direction = ListSortDirection.Ascending Then
                sorted = Me.OrderBy(Function(item) prop.GetValue(item)).ToList()
            Else
                sorted = Me.OrderByDescending(Function(item) prop.GetValue(item)).ToList()
            End If
            For i As Integer = 0 To sorted.Count - 1
                Me.Items(i) = sorted(i)
            Next
            Me.ResetBindings()
        End Sub

        Private Shared Function Matches(ByVal item As T, ByVal criteria As Hashtable) As Boolean
            Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(item)
            For Each entry As DictionaryEntry In criteria
                If Not Object.Equals(props(CStr(entry.Key)).GetValue(item), entry.Value) Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace
