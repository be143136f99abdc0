Option Strict Off
Option Explicit On
''' <summary>
''' Record kept by CollectionManyUC. Its properties swallow their own errors.
''' </summary>
Class ClassUC
    Public Key As String
    Private mvarUC As UCModbusNet   'local copy
    Private mvarhWnd As Integer
    Private mvarlpPrevWndProc As UCModbusNet.aWndProc   'local copy
    Public Property lpPrevWndProc() As UCModbusNet.aWndProc
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.lpPrevWndProc
            lpPrevWndProc = mvarlpPrevWndProc
        End Get
        Set(ByVal Value As UCModbusNet.aWndProc)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.lpPrevWndProc = 5
            mvarlpPrevWndProc = Value
        End Set
    End Property
    ''' <summary>
    ''' The property is Long but the field is Integer. A value outside the Integer range overflows,
    ''' the error is swallowed, and the previous handle stays.
    ''' </summary>
    Public Property hWnd() As Long
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.hWnd
            hWnd = mvarhWnd
        End Get
        Set(ByVal Value As Long)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.hWnd = 5
            mvarhWnd = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored reference itself, so callers share the same control instance.
    ''' </summary>
    Public Property UC() As UCModbusNet
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.UC
            UC = mvarUC
        End Get
        Set(ByVal Value As UCModbusNet)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: Set X.UC = Form1
            mvarUC = Value
        End Set
    End Property
End Class
