' Holds the data shapes that fmMain uses when exchanging data with outside services. Classes with
' auto-properties mirror JSON response bodies for Newtonsoft.Json to fill, and structures group
' request and result fields, mostly as strings. The MILK_ coupon classes nest the way their JSON
' nests, so a response is read through Data, then each entry's Tickets, then each ticket's
' Product. Json.NET by default matches keys to property names without regard to case, so
' camel-case keys in the sample comments still bind to Pascal-case properties.
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Net
Imports System.Web

Partial Public Class fmMain
    Inherits Form

    Partial Public Class MILK_PointPeriod
        'StartTs": "2017-02-01+08:00",
        'EndTs": "2018-12-31+08:00",
        'PeriodId": "2017-02-01+08:00",
        'PointBalance": 3,
        'PointName": "MILK",
        'PointIssuanceId": 932 

        Public Property StartTs As String = ""
        ''' <summary>
        ''' Start, end and period values stay strings, so an offset date such as 2017-02-01+08:00 is
        ''' kept exactly as received, and any date parsing is left to the caller.
        ''' </summary>
        Public Property EndTs As String = ""
        Public Property PeriodId As String = ""
        ''' <summary>
        ''' The "" and 0 initializers remain whenever the JSON omits a key, so a missing balance
        ''' reads as 0 instead of leaving the property unset.
        ''' </summary>
        Public Property PointBalance As Int32 = 0
        Public Property PointName As String = ""
        Public Property PointIssuanceId As Int32 = 0

    End Class

    Partial Public Class MILK_PointTxn_ResponseData
        'Points": -1,
        'ReceiverEntityName": "",
        'TransactionId": "131_1_932_2017020119102550145",
        'TransactionStatus": "Pending",
        'TransactionType": "PointRedeem",
        'TransactionTs": 1517470225,
        'MerchantOrderId": "PP2017020119102549825KDWOWLI"

        Public Property Points As Int32 = 0
        Public Property ReceiverEntityName As String = ""
        Public Property TransactionId As String = ""
        ''' <summary>
        ''' Status arrives as free text such as Pending, so callers compare strings; no enumeration
        ''' constrains it.
        ''' </summary>
        Public Property TransactionStatus As String = ""
        Public Property TransactionType As String = ""
        Public Property MerchantOrderId As String = ""
        ''' <summary>
        ''' Declared Int64, unlike the Int32 timestamp in MILK_PointReward_ResponseData; the sample
        ''' value 1517470225 fits either, because Int32 reaches 2,147,483,647.
        ''' </summary>
        Public Property transactionTs As Int64 = 0

    End Class

    Partial Public Class MILK_OrderTxn_ResponseData
        'OrderId": "131_0_932_2018040112003715956",
        'MerchantOrderId": "OEC2018040111590811899Y032326",
        'Result": "buy fail: customer's balance isn't enough."

        Public Property OrderId As String = ""
        Public Property MerchantOrderId As String = ""
        ''' <summary>
        ''' This class has no separate status or code field, so the outcome of an order, as in the
        ''' sample's balance failure, is only in this text.
        ''' </summary>
        Public Property Result As String = ""
    End Class

    Partial Public Class MILK_PointReward_ResponseData
        'points": 3,
        'transactionId": "131_1_932_2017021414135414084",
        'transactionStatus": "Pending",
        'transactionType": "PointReward",
        'transactionTs": 1518585234

        Public Property points As Int32 = 0
        Public Property transactionId As String = ""
        Public Property transactionStatus As String = ""
        Public Property transactionType As String = ""
        ''' <summary>
        ''' Int32 here, against Int64 for the same kind of value in MILK_PointTxn_ResponseData; the
        ''' sample's 1518585234 stays below the Int32 limit of 2,147,483,647.
        ''' </summary>
        Public Property transactionTs As Int32 = 0
    End Class

    Partial Public Class MILK_CouponOnly_ResponseData
        ''' <summary>
        ''' Has no initializer, so Data is Nothing when the body has no Data key, and code looping
        ''' over it must check for Nothing first.
        ''' </summary>
        Public Property Data As List(Of MILK_CouponOnly_Data)
    End Class

    Partial Public Class MILK_CouponOnly_Data

        '"Data": [
        '    {
        '      "Tickets": [
        '        {
        '          "BarcodeMessage": "1703310004312",
        '          "Product": {
        '            "ID": "703",
        '            "Name": "商品ID703",
        '            "Title": "商品ID703(201603250001)"
        '          },
        '          "Status": "Issued",
        '          "TicketCodeId": "4388336"
        '        }
        '      ],
        '      "MerchantOrderId": "1703310004312",
        '      "TransactionStatus": "Pending",
        '      "TransactionTs": 1490937775
        '    }
        '  ],

        Public Property PartnerMemberId As String = ""
        Public Property TransactionStatus As String = ""
        Public Property MerchantOrderId As String = ""
        ''' <summary>
        ''' Has no initializer, but as an Int32 it still starts at 0 when the key is absent.
        ''' </summary>
        Public Property TransactionTs As Int32
        ''' <summary>
        ''' Like Data in the wrapper, Tickets stays Nothing if the entry has no Tickets array.
        ''' </summary>
        Public Property Tickets As List(Of MILK_CouponTicket_Data)

    End Class

    Partial Public Class MILK_CouponTicket_Data
        Public Property BarcodeMessage As String = ""
        ''' <summary>
        ''' Kept as a string because this sample sends the ticket id quoted.
        ''' </summary>
        Public Property TicketCodeId As String = ""
        Public Property Status As String = ""
        ''' <summary>
        ''' The nested Product object binds into MILK_CouponProduct_Data and stays Nothing when a
        ''' ticket has no Product key.
        ''' </summary>
        Public Property Product As MILK_CouponProduct_Data

    End Class

    Partial Public Class MILK_CouponProduct_Data
        ''' <summary>
        ''' A string, matching the quoted ID in the sample, so numeric comparisons need a
        ''' conversion.
        ''' </summary>
        Public Property ID As String = ""
        Public Property Title As String = ""
        Public Property Name As String = ""


    End Class

    Partial Class MILK_CouponRF_ResponseData
        ''' <summary>
        ''' Same wrapper shape as MILK_CouponOnly_ResponseData; Data remains Nothing without a Data
        ''' key.
        ''' </summary>
        Public Property Data As List(Of MILK_CouponRF_Data)
    End Class


    Partial Class MILK_CouponRF_Data
        'Data": [
        '{
        '  "TicketCodeId": 4388336,
        '  "MerchantOrderId": "1703310004312",
        '  "BarcodeMessage": "1703310004312",
        '  "TransactionStatus": "Pending",
        '  "TransactionType": "TicketRedeem",
        '  "TransactionTs": 1490938160
        '}
        ']

        Public Property TicketCodeId As Int32 = 0
        ''' <summary>
        ''' TicketCodeId above is Int32, matching this sample's unquoted 4388336, while
        ''' MILK_CouponTicket_Data keeps the same kind of id as a string.
        ''' </summary>
        Public Property MerchantOrderId As String = ""
        Public Property BarcodeMessage As String = ""
        Public Property TransactionStatus As String = ""
        Public Property TransactionType As String = ""
        Public Property TransactionTs As Int32 = 0


    End Class

    ''' <summary>
    ''' Both defaults survive a missing key, so an empty body reads as result False with an empty
    ''' URL.
    ''' </summary>
    Public Class Dofu_Respons

        Public Property result As Boolean = False
        Public Property URL As String = ""
    End Class

    ''' <summary>
    ''' As a Structure, assigning or passing it ByVal copies every field, so a callee's changes to
    ''' its copy leave the caller's value unchanged. Totals, balances and tiers are all strings
    ''' here, so arithmetic on them needs parsing first.
    ''' </summary>
    Public Structure UDT_91App
        Public ReturnCode As String
        Public ReturnMsg As String
        Public SendMsg As String
        Public EndPoint As String
        Public UserID As String
        Public TxnType As String
        Public OuterMemberCode As String
        Public FullName As String
        Public OmniPadBarcode As String
        Public MemberTier As String
        Public MemberTierLevel As String
        Public CurrentLevelTradeSum As String
        Public TotalTradeSum As String
        Public TotalBalancePoint As String
        Public ActionID As String
        Public TKList As String
        Public CellPhone As String
    End Structure


    ''' <summary>
    ''' Dim inside a Structure declares public fields, so these are as reachable as the explicitly
    ''' Public fields of UDT_91App.
    ''' </summary>
    Public Structure UDT_CKLP
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim Amt As String
        Dim QRCode As String
        Dim TranNo As String
        Dim TxnID As String
        Dim RefundTxnID As String
        Dim MsgType As String
        Dim Channel As String
        Dim Status As String
    End Structure

    Public Structure UDT_FitsService
        Dim StoreID As String
        Dim TKNo As String
        Dim TKType As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
    End Structure

    ''' <summary>
    ''' ListCount is the only numeric field and starts at 0; every other field starts as Nothing, so
    ''' calling a String method on an unset field throws, although VB's = "" comparison treats
    ''' Nothing as empty.
    ''' </summary>
    Public Structure UDT_Font
        Dim TxnType As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim RedeemMode As String
        Dim ProductId As String
        Dim ProductSpecId As String
        Dim BookingOrderId As String
        Dim ProductOrderId As String
        Dim AvailableQuantity As String
        Dim ExpiredDate As String
        Dim ProductName As String
        Dim ProductSpecName As String
        Dim ListCount As Int32
        Dim SpecLegacyId As String
        Dim ProductNumber As String
        Dim RedeemCode As String
        Dim RedeemSucessCount As String
        Dim UseDate As String
        Dim DeviceID As String
    End Structure

    Public Structure UDT_HIQ2
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim TxnType As String
        Dim RC As String
        Dim RM As String
        Dim Mobile As String
        Dim CardNo As String
        Dim Member_No As String
        Dim Birthday As String
        Dim Name As String
        Dim Current_Level As String
        ''' <summary>
        ''' Declared Object, so it can hold any value, including Nothing; reading it needs a type
        ''' check or conversion, unlike the string fields around it.
        ''' </summary>
        Dim Next_Level As Object
        Dim Requirement As String
        Dim Point_Title As String
        Dim Amount As String
        Dim TxnTotal As String
        Dim CouponList As String
        Dim CouponNext As String
        Dim Tag As String
        Dim Transaction_ID As String
        Dim MMRM_Tid As String
        Dim Coupon_ID As String
        Dim Coupon_No As String
        Dim NextFlag As String
        Dim Account As String
        Dim SuccessList As String
        Dim FailureList As String
    End Structure

    ''' <summary>
    ''' Point, amounts, cost and all four date fields are strings, so any sum or date comparison
    ''' depends on parsing them first.
    ''' </summary>
    Public Structure UDT_Mohist
        Dim ERPNo As String
        Dim FuncType As String
        Dim VIPNo As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim Point As String
        Dim TKNo As String
        Dim QRNo As String
        Dim ProdName As String
        Dim Amt As String
        Dim Cost As String
        Dim TKStatus As String
        Dim UsedDate As String
        Dim CancelDate As String
        Dim SpecialYN As String
        Dim RunName As String
        Dim Store_SerNum As String
        Dim SpecialDateB As String
        Dim SpecialDateE As String
        Dim ProdNo As String
    End Structure

    ''' <summary>
    ''' Price and the ProdSpecial pair are strings, so a blank or unset value must be handled before
    ''' any numeric or date use.
    ''' </summary>
    Public Structure UDT_MohistMVP
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim Status As String
        Dim ProdName As String
        Dim Price As String
        Dim ProdSpecialS As String
        Dim ProdSpecialE As String
    End Structure

    ''' <summary>
    ''' A value type whose fields all start as Nothing; assigning a fresh instance clears every
    ''' field in one step.
    ''' </summary>
    Public Structure UDT_S123
        Dim TxnType As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim MemberId As String
        Dim MemberIdType As String
        Dim CardId As String
        Dim CardNumber As String
        Dim Name As String
        Dim Birth As String
        Dim Mobile As String
        Dim Sex As String
        Dim EMail As String
        Dim Address As String
        Dim Zip As String
        Dim Level As String
        Dim DmStatus As String
        Dim EdmStatus As String
        Dim Profit As String
        Dim MemberType As String
    End Structure

    ''' <summary>
    ''' Reports its outcome through ErrorCode and ErrorMsg rather than the ReturnCode and ReturnMsg
    ''' pair that most other structures here use.
    ''' </summary>
    Structure UDT_TKINFO
        Dim ErrorCode As String
        Dim ErrorMsg As String
        Dim Status As String
        Dim Price As String
        Dim AuthCode As String
    End Structure

    ''' <summary>
    ''' Amounts, trace numbers and date-times are held as strings, so any leading zeros stay exactly
    ''' as they were set. The Org fields sit beside the current ones in the same value.
    ''' </summary>
    Public Structure UDT_TPay
        Dim TxnType As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim MTI As String
        Dim CardNumber As String
        Dim ProcessingCode As String
        Dim Amt As String
        Dim SystemDateTime As String
        Dim TraceNumber As String
        Dim LocalTime As String
        Dim LocalDate As String
        Dim CountryCode As String
        Dim PosEntryMode As String
        Dim PosConditionCode As String
        Dim AcqBank As String
        Dim SRRN As String
        Dim TerminalID As String
        Dim MerchantID As String
        Dim OrderNumber As String
        Dim OtherInfo As String
        Dim TxnCurrencyCode As String
        Dim VerifyCode As String
        Dim BuyerID As String
        Dim OrgTxnData As String
        Dim CheckCode As String
        Dim OrgSystemDateTime As String
        Dim OrgLocalDateTime As String
        Dim OrgTxnNumber As String
        Dim OrgSRRN As String
        Dim OrgOrderNo As String
        Dim ReturnFlag As String
    End Structure

    ''' <summary>
    ''' StampList, CouponList and the other list-like fields are single strings, so any splitting
    ''' into items is left to the code that reads them.
    ''' </summary>
    Public Structure UDT_UGUO
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim TxnType As String
        Dim Member As String
        Dim MemberID As String
        Dim Phone As String
        Dim StampList As String
        Dim CouponList As String
        Dim TraSerialNo As String
        Dim RemainingQuantity As String
        Dim CoponID As String
        Dim DiscountAmt As String
    End Structure

    ''' <summary>
    ''' Mixes Decimal fields for amounts, points, discount and quantity with string fields; the
    ''' Decimals start at 0 while the strings start as Nothing.
    ''' </summary>
    Public Structure UDT_OCARD
        Dim UID As String
        Dim Token As String
        Dim Store As String
        Dim ReturnCode As String
        Dim ReturnMsg As String
        Dim FromPAD As String
        Dim Mobile As String
        Dim User As String
        Dim TxnAmt As Decimal
        Dim TxnPoint As Decimal
        Dim TotalPoint As Decimal
        Dim BonusPoint As Decimal
        Dim POS_Code As String
        Dim BarCode As String
        Dim BarCodeType As String
        Dim Qty As Decimal
        Dim StoreName As String
        Dim TxnNo As String
        Dim MsgType As String
        Dim id As String
        Dim QueryType As String            '前端傳入查詢種類
        Dim CashDiscount As Decimal
        Dim Carrier As String
        Dim VIPName As String
        Dim Deposit As String
        Dim VIPLevelString As String
        Dim VIP_Discount As String

    End Structure

    ''' <summary>
    ''' Has no return code or message pair, unlike most structures here, so it carries ticket
    ''' details only.
    ''' </summary>
    Structure UDT_LineTKInfo
        Dim CodeID As String
        Dim CodeDscp As String
        Dim Status As String
        Dim MidName As String
        Dim ProductID As String
        Dim ProductName As String
        Dim Price As String
        Dim Orderno As String
        Dim SettlementList As String

    End Structure

    ''' <summary>
    ''' Keeps the channel identification together with the result pair in one value, so every copy
    ''' of it carries all four fields.
    ''' </summary>
    Public Structure UDT_LPAY
        Dim ChannelID As String
        Dim ChannelSecret As String
        Dim ReturnCode As String
        Dim ReturnMsg As String

    End Structure

End Class
