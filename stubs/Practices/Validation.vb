' Stand-in for the Enterprise Library Validation block: attribute-driven property
' validation with a range validator.

Namespace Microsoft.Practices.EnterpriseLibrary.Validation

    Public Class ValidationResult
        Private ReadOnly _message As String
        Private ReadOnly _target As Object
        Private ReadOnly _key As String

        Public Sub New(ByVal message As String, ByVal target As Object, ByVal key As String)
            _message = message
            _target = target
            _key = key
        End Sub

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        Public ReadOnly Property Target As Object
            Get
                Return _target
            End Get
        End Property

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property
    End Class

    Public Class ValidationResults
        Implements IEnumerable(Of ValidationResult)

        Private ReadOnly _results As New List(Of ValidationResult)

        Public Sub AddResult(ByVal result As ValidationResult)
            _results.Add(result)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _results.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _results.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ValidationResult) Implements IEnumerable(Of ValidationResult).GetEnumerator
            Return _results.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _results.GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class Validation
        Private Sub New()
        End Sub

        Public Shared Function Validate(Of T)(ByVal target As T) As ValidationResults
            Dim results As New ValidationResults()
            If target Is Nothing Then Return results
            For Each prop As PropertyInfo In target.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                ' Only attributes on public properties are read here, whereas the Validation block
                ' also takes validators from fields, self-validation methods and configuration.
                Dim validators As Attribute() = Attribute.GetCustomAttributes(prop, GetType(Validators.ValueValidatorAttribute), True)
                If validators.Length = 0 OrElse Not prop.CanRead OrElse prop.GetIndexParameters().Length > 0 Then Continue For
                Dim value As Object = prop.GetValue(target, Nothing)
                For Each validator As Validators.ValueValidatorAttribute In validators
                    If Not validator.IsValid(value) Then
                        ' The message is MessageTemplate as it stands, so it is Nothing when
                        ' unset, whereas the Validation block falls back to a default message and
                        ' fills in placeholders such as the value and the key.
                        results.AddResult(New ValidationResult(validator.MessageTemplate, target, prop.Name))
                    End If
                Next
            Next
            Return results
        End Function
    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Validation.Validators

    Public MustInherit Class ValueValidatorAttribute
        Inherits Attribute

        Public Property MessageTemplate As String

        Protected Friend MustOverride Function IsValid(ByVal value As Object) As Boolean
    End Class

    Public Enum RangeBoundaryType
        Ignore
        Inclusive
        Exclusive
    End Enum

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
    Public Class RangeValidatorAttribute
        Inherits ValueValidatorAttribute

        Private ReadOnly _lowerBound As Decimal
        Private ReadOnly _lowerBoundType As RangeBoundaryType
        Private ReadOnly _upperBound As Decimal
        Private ReadOnly _upperBoundType As RangeBoundaryType

        Public Sub New(ByVal lowerBound As Integer, ByVal lowerBoundType As RangeBoundaryType, ByVal upperBound As Integer, ByVal upperBoundType As RangeBoundaryType)
            _lowerBound = lowerBound
            _lowerBoundType = lowerBoundType
            _upperBound = upperBound
            _upperBoundType = upperBoundType
        End Sub

        Protected Friend Overrides Function IsValid(ByVal value As Object) As Boolean
            If value Is Nothing Then Return True
            Dim number As Decimal = Convert.ToDecimal(value)
            Select Case _lowerBoundType
                Case RangeBoundaryType.Inclusive
                    If number < _lowerBound Then Return False
                Case RangeBoundaryType.Exclusive
                    If number <= _lowerBound Then Return False
            End Select
            Select Case _upperBoundType
                Case RangeBoundaryType.Inclusive
                    If number > _upperBound Then Return False
                Case RangeBoundaryType.Exclusive
                    If number >= _upperBound Then Return False
            End Select
            Return True
        End Function
    End Class

End Namespace
