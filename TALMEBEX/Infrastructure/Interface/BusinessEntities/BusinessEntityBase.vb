Namespace Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' Base of the entities: new until loaded or saved, with the values it had then.
    ''' </summary>
    Public MustInherit Class BusinessEntityBase
        Implements INotifyPropertyChanged

        Private _isNew As Boolean = True
        Private ReadOnly _originalValues As New Dictionary(Of String, Object)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property isNew As Boolean
            Get
                Return _isNew
            End Get
        End Property

        Public ReadOnly Property OriginalValues As Dictionary(Of String, Object)
            Get
                Return _originalValues
            End Get
        End Property

        ''' <summary>
        ''' Called when the entity is loaded or saved: it is no longer new, and its current
        ''' values become the original ones.
        ''' </summary>
        Public Sub MarkSaved()
            _isNew = False
            _originalValues.Clear()
            For Each prop As System.Reflection.PropertyInfo In Me.GetType().GetProperties()
                If prop.CanRead AndAlso prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then
                    _originalValues(prop.Name) = prop.GetValue(Me, Nothing)
                End If
            Next
        End Sub

        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
