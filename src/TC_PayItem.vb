''' <summary>
''' Describes one payment tool of a transaction, defaulting to code "10" with zero amounts;
''' instances are collected in the PaymentTools list of the upload request.
''' </summary>
Public Class TC_PayItem
    '付款方式，一般付款iCarry 為 “10”
    Public Property PaymentCode As String = "10"
    '付款金額(正整數，不可有小數點)
    Public Property PaymentAmount As Integer = 0
    '付款扣除點數
    Public Property PaymentBonus As Integer = 0
    '信用卡卡號
    Public Property CreditCardNo As String = ""
    '信用卡送前四後四
    Public Property PaymentEncryptNo As String = ""
    '分期 (0代表全額付清)
    Public Property PaymentInstallment As String = ""
    '贈送點數設定編號(策略ID)
    Public Property GiftEventRuleItemId As String = ""
End Class
