Imports Newtonsoft.Json

''' <summary>
''' Body of the Return call. Json.NET writes each property under its own name, so renaming a
''' property changes what the service receives.
''' </summary>
Friend Class TC_ReturnTxn_Request
    ''' <summary>
    ''' Every one of the thirteen properties gets a value before the settings are read, so none of
    ''' them starts as Nothing. A caller can therefore serialize right after construction and get
    ''' empty strings rather than nulls for anything it never set.
    ''' </summary>
    Public Sub New()
        OperationUnitCode = ""
        StoreCode = ""
        TenantCode = ""
        ' CardNo is not among the TC_CRM settings. If nothing assigns it after construction, the
        ' request carries an empty CardNo.
        CardNo = ""
        ' UseType 2 and Source POS are fixed on every return.
        UseType = "2"
        PosNo = ""
        TransactionSerialNo = ""
        InvoiceNo = ""
        ' InvoiceDateTime and CreateDate are plain strings, so no date formatting or parsing
        ' happens in this class. Whatever text the caller assigns is sent as is, and an unassigned
        ' one is sent as an empty string.
        InvoiceDateTime = ""
        CreateDate = ""
        Sign = ""
        HqId = ""
        Source = "POS"
        ' These backing-field writes come after the blank defaults above, so the TC_CRM settings
        ' are what get sent. ReturnTxn fills in only the transaction fields.
        _OperationUnitCode = getIni("TC_CRM", "OperationUnitCode")
        _StoreCode = getIni("TC_CRM", "StoreCode")
        _Sign = getIni("TC_CRM", "Sign")
        _HqId = getIni("TC_CRM", "HqId")
        _TenantCode = getIni("TC_CRM", "TenantCode")
    End Sub

    Private _OperationUnitCode As String
    Property OperationUnitCode As String
        Get
            Return _OperationUnitCode
        End Get
        Set(value As String)
            _OperationUnitCode = value
        End Set
    End Property

    Private _StoreCode As String
    Property StoreCode As String
        Get
            Return _StoreCode
        End Get
        Set(value As String)
            _StoreCode = value
        End Set
    End Property

    Private _TenantCode As String
    Property TenantCode As String
        Get
            Return _TenantCode
        End Get
        Set(value As String)
            _TenantCode = value
        End Set
    End Property

    Private _CardNo As String
    Property CardNo As String
        Get
            Return _CardNo
        End Get
        Set(value As String)
            _CardNo = value
        End Set
    End Property

    ''' <summary>
    ''' The setter lets a caller overwrite the fixed "2" from the constructor. The last assignment
    ''' made before ToJsonString is the value that gets serialized.
    ''' </summary>
    Private _UseType As String
    Property UseType As String
        Get
            Return _UseType
        End Get
        Set(value As String)
            _UseType = value
        End Set
    End Property

    Private _PosNo As String
    Property PosNo As String
        Get
            Return _PosNo
        End Get
        Set(value As String)
            _PosNo = value
        End Set
    End Property

    ''' <summary>
    ''' TransactionSerialNo, like PosNo and InvoiceNo, keeps its constructor default of an empty
    ''' string until assigned. No check here stops a request from being serialized with these fields
    ''' still blank.
    ''' </summary>
    Private _TransactionSerialNo As String
    Property TransactionSerialNo As String
        Get
            Return _TransactionSerialNo
        End Get
        Set(value As String)
            _TransactionSerialNo = value
        End Set
    End Property
    Private _InvoiceNo As String
    Property InvoiceNo As String
        Get
            Return _InvoiceNo
        End Get
        Set(value As String)
            _InvoiceNo = value
        End Set
    End Property

    Private _InvoiceDateTime As String
    Property InvoiceDateTime As String
        Get
            Return _InvoiceDateTime
        End Get
        Set(value As String)
            _InvoiceDateTime = value
        End Set
    End Property

    Private _CreateDate As String
    Property CreateDate As String
        Get
            Return _CreateDate
        End Get
        Set(value As String)
            _CreateDate = value
        End Set
    End Property

    Private _Sign As String
    Property Sign As String
        Get
            Return _Sign
        End Get
        Set(value As String)
            _Sign = value
        End Set
    End Property

    Private _HqId As String
    Property HqId As String
        Get
            Return _HqId
        End Get
        Set(value As String)
            _HqId = value
        End Set
    End Property

    Private _Source As String
    Property Source As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = value
        End Set
    End Property

    ''' <summary>
    ''' This indented text is also what SendData writes to the log.
    ''' </summary>
    Public Function ToJsonString() As String
        ' Serializing Me writes every public property, including Sign and HqId taken from the
        ' settings. Anything that prints this text therefore exposes those values as well.
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
End Class
