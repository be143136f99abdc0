Option Strict Off
Option Explicit On
''' <summary>
''' Keyed list of ClassUC records. Each record ties a key to a control, a window handle and a stored
''' window procedure.
''' </summary>
Class CollectionManyUC
    Private mCol As Collection

    ''' <summary>
    ''' Errors are swallowed. A duplicate sKey leaves the member out of the collection, but it is
    ''' still returned.
    ''' </summary>
    Public Function Add(ByVal Key As String, ByVal UC As UCModbusNet, _
    ByVal hWnd As Integer, ByVal lpPrevWndProc As UCModbusNet.aWndProc _
    , Optional ByVal sKey As String = "") As ClassUC
        On Error Resume Next
        'creer un nouvel objet
        Dim objNewMember As ClassUC
        objNewMember = New ClassUC
        'fixe les caracteristiques de l'objet a creer
        objNewMember.Key = Key
        objNewMember.UC = UC
        objNewMember.hWnd = hWnd
        objNewMember.lpPrevWndProc = lpPrevWndProc
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        'renvoit le membre de la collection cree
        Add = objNewMember
        objNewMember = Nothing
    End Function

    ''' <summary>
    ''' Accepts a 1-based index or a key. A missing entry returns Nothing because the error is
    ''' swallowed.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ClassUC
        Get
            On Error Resume Next
            '      vntIndexKey contient le suffixe de la collection ou sa cle
            '      donc il est declare de la mainere suivante
            '       Syntaxe: Set foo = x.Item(5)
            Item = mCol.Item(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Long
        Get
            On Error Resume Next
            '      utilise pour avoir le nombre de membre du groupe
            '       (Syntaxe: x.Count
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Removing a missing index or key does nothing.
    ''' </summary>
    Public Sub Remove(ByVal vntIndexKey As Object)
        On Error Resume Next
        '      utilise pour supprimer un element du groupe
        '      vntIndexKey contient le suffixe de la collection ou sa cle
        '      donc il est declare de la mainere suivante
        '      (Syntaxe: x.Remove(xyz)
        mCol.Remove(vntIndexKey)
    End Sub

    Public Sub New()
        MyBase.New()
        On Error Resume Next
        mCol = New Collection
    End Sub

    Private Sub terminate()
        On Error Resume Next
        mCol = Nothing
    End Sub

End Class
