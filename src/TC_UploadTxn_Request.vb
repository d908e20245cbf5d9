' Builds the payload for uploading one transaction as JSON. The constructor fills the unit, store,
' sign, group and tenant codes from the "TC_CRM" section of the ini file through bmBase.getIni.
' The caller then sets the remaining fields and adds order items and payment tools to the two
' lists. ToJsonString turns the whole object into JSON. Unless changed, the payload is sent with
' UseType "2", TransactionType "Sale", ConnectStatus "1" and Source "POS".
Imports Newtonsoft.Json

Friend Class TC_UploadTxn_Request
    '商家後台提供的營運單位代號
    Public Property OperationUnitCode As String = ""
    '商家後台提供的營業點代號
    Public Property StoreCode As String = ""
    '商家後台提供的租戶代號
    Public Property TenantCode As String = ""
    '會員卡號(有會員卡用條碼 無卡需POS帶入手機號)
    Public Property CardNo As String = ""
    '扣/積點交易
    Public Property UseType As String = "2"
    'POS ID (請店家會後登入後台自行設定記錄)
    Public Property PosNo As String = ""
    '收據單號不可重複上傳(上傳完再叫回來 單號不會變更再回傳一次)
    Public Property TransactionSerialNo As String = ""
    '發票日期 yyyyMMddHHmm
    Public Property InvoiceDateTime As String = ""
    '發票編號 若無 帶統一的假編號 (自行定義)
    Public Property InvoiceNo As String = ""
    '訂單總金額
    Public Property TransactionAmount As Decimal = 0
    '發票金額（必帶欄位，請填寫實開發票金額；若此筆交易無開立發票，則填寫“0”，ex:四捨五入問題造成POS金額與本欄帶入之金額有差異時，“發票金額”不可小於“交易金額”）
    Public Property InvoiceAmount As Decimal = 0
    '點數使用數量（自理點數折抵數量）
    Public Property BonusAmount As Decimal = 0
    '交易類型
    Public Property TransactionType As String = "Sale"
    '連線狀態  1=上傳每筆結帳資料正常連線取得Response 2=上傳每筆結帳資料未連線/連線失敗/系統異常 3|上傳每筆結帳資料未連線/連線失敗/系統異常(重送資料)
    '4=上傳每筆退貨資料正常連線取得Response 5=上傳每筆退貨資料未連線/連線失敗/系統異常 6=上傳每筆退貨資料未連線/連線失敗/系統異常(重送資料)
    '7=上傳每筆訂單取消資料正常連線取得Response 8=上傳每筆訂單取消資料未連線/連線失敗/系統異常 9=上傳每筆訂單取消資料未連線/連線失敗/系統異常(重送資料)
    Public Property ConnectStatus As String = "1"
    '付款方式
    Public Property PaymentCode As String = ""
    '訂單商品清單類物件
    Public Property Item As New List(Of TC_OrderItem)
    '付款工具清單類物件
    Public Property PaymentTools As New List(Of TC_PayItem)
    '訂單結帳時間，yyyyMMddHHmm
    Public Property CreateDate As String = ""
    '是否為預購單
    Public Property IsPreSale As Boolean = False
    '商家後台提供的單位代號
    Public Property Sign As String = ""
    '商家後台提供的集團代號
    Public Property HqId As String = ""
    '固定為POS
    Public Property Source As String = "POS"

    Public Sub New()
        ' The ini values are read once, when the object is created, so later edits to the ini file
        ' do not reach an instance that already exists.
        _OperationUnitCode = bmBase.getIni("TC_CRM", "OperationUnitCode")
        _StoreCode = bmBase.getIni("TC_CRM", "StoreCode")
        _Sign = bmBase.getIni("TC_CRM", "Sign")
        _HqId = bmBase.getIni("TC_CRM", "HqId")
        _TenantCode = bmBase.getIni("TC_CRM", "TenantCode")
    End Sub

    '取得Json字串
    Public Function ToJsonString() As String
        ' Serializes every public property, including the nested Item and PaymentTools lists,
        ' under its declared name; Formatting.Indented only adds line breaks and indentation.
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
End Class
