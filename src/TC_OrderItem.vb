''' <summary>
''' Holds one order line built from an "@"-separated string of product ID, name and quantity.
''' </summary>
Public Class TC_OrderItem
    '商品ID
    Public Property ProductId As String = ""
    '商品品名
    Public Property ProductName As String = ""
    '商品數量 (數值為正整數 不可為0)
    Public Property ProductNumber As Integer = 0

    Public Sub New(Data As String)
        ' For "A1@Tea@2" the fields become A1, Tea and 2; fewer than three fields throws on
        ' indexing.
        Dim tar() As String = Split(Data, "@")
        _ProductId = tar(0)
        _ProductName = tar(1)
        _ProductNumber = Convert.ToInt32(bmBase.ValFS(tar(2)))
    End Sub
End Class
