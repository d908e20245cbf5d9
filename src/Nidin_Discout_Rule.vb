''' <summary>
''' Wraps a list of point rules; the list starts as Nothing.
''' </summary>
Public Class Nidin_Discout_Rule
    Public Property Point As List(Of Nidin_PointRule)

End Class
