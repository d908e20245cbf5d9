' Integer enums for form modes and for order, payment and delivery codes. Each member's value is
' set explicitly, and the status codes skip numbers.
Imports Newtonsoft.Json
Public Enum FormMode As Integer
    AddNew = 0
    Update = 1
    Delete = 2
    Browse = 3
    Print = 4
    Init = 5
End Enum

''' <summary>
''' ALL is 0, outside the 9 to 14 span used by the real statuses.
''' </summary>
Public Enum NidinOrderStatusEnum
    ALL = 0
    '---客戶取消訂單時，【已下訂】及【確認】的單
    UserCancel = 9

    '---已下訂：客人在手機確認下訂，會員確認下訂這張訂單
    Build = 10
    '---確認：門店確認此訂單，此時此張訂單尚未交到廚房
    Accept = 11
    '---取消：門店取消此訂單
    Cancel = 12

    '---完成：完成此訂單，表示廚房已完成此訂單，將把此訂單包裝好交與會員已提供外送
    Finish = 13
    '---作廢：
    'NAP_RecevieStatus記錄值，表示訂單已經送到廚房
    'NAP_RefundStatus=reject,accepted,processing 記錄退現金，但流程還在處理中
    'NAP_RecevieStatus=cancel+NAP_RefundStatus=accepted/Void 已退現金，交易結案，即作廢訂單
    Void = 14
End Enum

''' <summary>
''' The numeric order differs from the declaration order: InPaid (12) falls between NotPaid (11) and
''' Paid (13).
''' </summary>
Public Enum NidinPaymentStatusEnum
    '---未付款：
    NotPaid = 11
    '-已付款
    Paid = 13
    '---作廢：NAP_PayStatus=paid or NAP_RefundStatus=finished，表示已退費成功，即作廢此筆訂單
    Void = 22
    '半付款
    InPaid = 12
    InVoid = 21
End Enum

Public Enum NidinDeliveryTypeEnum
    Unknow = 0
    Pickup = 1
    InternalUse = 2
    Delivery = 3
    Takeaway = 4
    Bar = 5
End Enum
