''' <summary>
''' Carries one point rule as plain fields, each defaulting to zero or an empty string, with no
''' behaviour of its own.
''' </summary>
Public Class Nidin_PointRule
    Public Property Point_ID As Integer = 0
    Public Property Point_Name As String = ""
    Public Property Point_Code As String = ""
    Public Property User_Point_Amount As Integer = 0
    ''' <summary>
    ''' Held as an Integer rather than a Boolean; defaults to zero.
    ''' </summary>
    Public Property Is_Applicable As Integer = 0
    Public Property Point_Discount_ID As Integer = 0
    Public Property Unit_Point_Amount As Integer = 0
    Public Property Unit_Discount_Money As Integer = 0
    Public Property Max_Apply_Unit As Integer = 0
End Class
