Namespace Infrastructure.Interface

    ''' <summary>
    ''' Holds one payload that is fixed at construction. The field is ReadOnly, so a handler can
    ''' read Data but cannot point it at another value.
    ''' </summary>
    Public Class EventArgs(Of T)
        Inherits System.EventArgs

        Private ReadOnly _data As T

        Public Sub New(ByVal data As T)
            _data = data
        End Sub

        Public ReadOnly Property Data As T
            Get
                Return _data
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each wider variant inherits the narrower one. An EventArgs(Of String, Boolean) is therefore
    ''' also an EventArgs(Of String), with the first value as Data and the second as Data2.
    ''' </summary>
    Public Class EventArgs(Of T1, T2)
        Inherits EventArgs(Of T1)

        Private ReadOnly _data2 As T2

        Public Sub New(ByVal data As T1, ByVal data2 As T2)
            MyBase.New(data)
            _data2 = data2
        End Sub

        Public ReadOnly Property Data2 As T2
            Get
                Return _data2
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds Data3 and Data4 on top of the two-value form. Data and Data2 are filled through the
    ''' base constructor chain.
    ''' </summary>
    Public Class EventArgs(Of T1, T2, T3, T4)
        Inherits EventArgs(Of T1, T2)

        Private ReadOnly _data3 As T3
        Private ReadOnly _data4 As T4

        Public Sub New(ByVal data As T1, ByVal data2 As T2, ByVal data3 As T3, ByVal data4 As T4)
            MyBase.New(data, data2)
            _data3 = data3
            _data4 = data4
        End Sub

        Public ReadOnly Property Data3 As T3
            Get
                Return _data3
            End Get
        End Property

        Public ReadOnly Property Data4 As T4
            Get
                Return _data4
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What the logged-in staff member may do on one unit (a panel or an action).
    ''' </summary>
    Public Interface IUnitAccess
        ReadOnly Property CanAdd As Boolean
        ReadOnly Property CanEdit As Boolean
        ReadOnly Property CanDelete As Boolean
        ReadOnly Property CanExecute As Boolean
    End Interface

End Namespace
