''' <summary>
''' Progress-change event arguments that also carry an arbitrary data object, stored once by the
''' constructor and exposed read-only through Data beside the base percentage and user state.
''' </summary>
Friend Class UCProgressChangedEvents
    Inherits System.ComponentModel.ProgressChangedEventArgs
    Private aObject As Object
    Public Sub New(ByVal data As Object, ByVal progressPercentage As Integer, ByVal UserState As Object)
        MyBase.New(progressPercentage, UserState)
        aObject = data
    End Sub
    Public ReadOnly Property Data() As Object
        Get
            Return aObject
        End Get
    End Property
End Class
