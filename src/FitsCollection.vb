''' <summary>
''' Keeps items both in a dictionary keyed by lower-cased string and in a list in insertion order,
''' so each item can be read by case-insensitive key or by position. Adding and clearing always
''' change both stores together, which keeps each list position matched to its key. A missing key or
''' an out-of-range index yields Nothing rather than an exception.
''' </summary>
Public Class FitsCollection(Of T)

    Private _dict As New Dictionary(Of String, T)
    Private _list As New List(Of T)


    Public Sub Clear()
        _dict.Clear()
        _list.Clear()
    End Sub


    Default Public Property Item(ByVal psKey As String) As T
        Get
            psKey = psKey.ToLower
            If _dict.ContainsKey(psKey) Then
                Return _dict(psKey)
            Else
                Return Nothing
            End If
        End Get
        Set(value As T)
            psKey = psKey.ToLower
            If _dict.ContainsKey(psKey) Then
                ' The keys run in insertion order (nothing is ever removed), as the list does.
                _list(_dict.Keys.ToList.IndexOf(psKey)) = value
                _dict(psKey) = value

            Else
                ' An unknown key goes through AddItem, so the new value is appended to the end of
                ' the list.
                AddItem(psKey, value)
            End If
        End Set
    End Property

    
    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As T
        Get
            If piIndex < 0 OrElse piIndex >= _list.Count Then Return Nothing
            Return _list.Item(piIndex)
        End Get
    End Property

    Public Sub AddItem(ByVal psKey As String, ByRef pItem As T)
        psKey = psKey.ToLower
        ' A duplicate key is ignored silently, so the first value stays; to replace a value, use
        ' the key setter instead.
        If Not _dict.ContainsKey(psKey) Then
            _dict.Add(psKey, pItem)
            _list.Add(pItem)
        End If
    End Sub

    Public ReadOnly Property Keys As Dictionary(Of String, T).KeyCollection
        Get
            Return _dict.Keys
        End Get
    End Property

    ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    Public Function ContainsKey(ByVal psKey As String) As Boolean
        Return _dict.ContainsKey(psKey.ToLower)
    End Function
End Class
