Option Strict Off
Option Explicit On
Class ClassQueuesHandler
    Private qt As UCModbusNet.QueryTypes
    Private mvarRetry As Boolean
    ''' <summary>
    ''' The first call always picks QueryLoop. While Retry is True the previous type is returned
    ''' again. Otherwise pending reads come before writes. With both empty, the type steps to the
    ''' next QueryTypes value and wraps to QueryRead above QueryLoop, which depends on the enum's
    ''' numeric order.
    ''' </summary>
    Public Function getNext(ByVal WriteBufferCount, ByVal ReadBufferCount) As UCModbusNet.QueryTypes
        On Error Resume Next
        If qt = UCModbusNet.QueryTypes.QueryNone Then
            qt = UCModbusNet.QueryTypes.QueryLoop
        Else
            If Not Retry Then
                If ReadBufferCount > 0 Then
                    qt = UCModbusNet.QueryTypes.QueryRead
                Else
                    If WriteBufferCount > 0 Then
                        qt = UCModbusNet.QueryTypes.Querywrite
                    Else
                        qt = qt + 1
                        If qt > UCModbusNet.QueryTypes.QueryLoop Then qt = UCModbusNet.QueryTypes.QueryRead
                    End If
                End If
            End If
        End If
        getNext = qt
    End Function

    Property Retry() As Boolean
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Retry
            Retry = mvarRetry
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Retry = 5
            mvarRetry = Value
        End Set
    End Property
End Class
