Imports Newtonsoft.Json

''' <summary>
''' Body of the GetMemberInfo call. Property names become the JSON keys.
''' </summary>
Friend Class TC_QueryVIP_Request
    ''' <summary>
    ''' Every one of the nine properties is first given a blank or fixed value through its setter.
    ''' The last five statements then write straight to the backing fields. Since each setter only
    ''' assigns, writing the field directly gives the same result as using the property.
    ''' </summary>
    Public Sub New()
        OperationUnitCode = ""
        StoreCode = ""
        TenantCode = ""
        ' The list starts empty so QueryVIP can add filters without a null check.
        QueryFilter = New List(Of TC_QueryFilter)
        ' CardNo and MemberCellPhone are always sent, and QueryVIP leaves one of them empty.
        CardNo = ""
        MemberCellPhone = ""
        Sign = ""
        HqId = ""
        ' Source is the only value here that is neither blank nor read from settings. A caller can
        ' still replace it through the setter before serializing.
        Source = "POS"
        ' Overrides the blank defaults with the TC_CRM settings, as TC_ReturnTxn_Request does.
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

    Private _QueryFilter As List(Of TC_QueryFilter)
    ''' <summary>
    ''' The setter accepts any list, including Nothing. If a caller assigns Nothing, Json.NET's
    ''' default settings write the QueryFilter key as null instead of an empty array.
    ''' </summary>
    Property QueryFilter As List(Of TC_QueryFilter)
        Get
            Return _QueryFilter
        End Get
        Set(value As List(Of TC_QueryFilter))
            _QueryFilter = value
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

    Private _MemberCellPhone As String
    Property MemberCellPhone As String
        Get
            Return _MemberCellPhone
        End Get
        Set(value As String)
            _MemberCellPhone = value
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
    ''' Json.NET serializes the public properties, so the private backing fields never appear twice
    ''' in the output. Indented formatting only adds whitespace and line breaks; it does not change
    ''' the keys or values the service reads.
    ''' </summary>
    Public Function ToJsonString() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
End Class
