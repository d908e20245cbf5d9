''' <summary>
''' Hold the member record from a member-info reply: name, level, phone and type, plus lists of
''' cards and bonus balances, where each bonus can carry payment rules. JSON.NET fills these classes
''' by matching property names to the reply's keys. QueryVIP reads only the name, the phone, the
''' first card, and the first bonus with its first payment rule.
''' </summary>
Friend Class TC_QueryVIP_Body
    Public Sub New()
        ' Strings start as "" so that keys missing from the reply read as empty text, not Nothing,
        ' when QueryVIP joins them.
        MemberName = ""
        MemberLevelName = ""
        MemberCellPhone = ""
        MemberTypeName = ""
        MemberTypeId = ""
    End Sub

    Private _MemberName As String
    Property MemberName As String
        Get
            Return _MemberName
        End Get
        Set(value As String)
            _MemberName = value
        End Set
    End Property

    Private _MemberLevelName As String
    Property MemberLevelName As String
        Get
            Return _MemberLevelName
        End Get
        Set(value As String)
            _MemberLevelName = value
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

    Private _MemberTypeName As String
    Property MemberTypeName As String
        Get
            Return _MemberTypeName
        End Get
        Set(value As String)
            _MemberTypeName = value
        End Set
    End Property

    Private _MemberTypeId As String
    Property MemberTypeId As String
        Get
            Return _MemberTypeId
        End Get
        Set(value As String)
            _MemberTypeId = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the string fields, Cards is not set in the constructor, so it stays Nothing when the
    ''' reply has no card list. QueryVIP checks for that before it reads Cards(0).
    ''' </summary>
    Private _Cards As List(Of TC_QueryVIP_Body_Card)
    Property Cards As List(Of TC_QueryVIP_Body_Card)
        Get
            Return _Cards
        End Get
        Set(value As List(Of TC_QueryVIP_Body_Card))
            _Cards = value
        End Set
    End Property

    ''' <summary>
    ''' Likewise Nothing when absent; QueryVIP then reports a bonus of 0 and an empty rule field.
    ''' </summary>
    Private _Bonus As List(Of TC_QueryVIP_Body_Bonus)
    Property Bonus As List(Of TC_QueryVIP_Body_Bonus)
        Get
            Return _Bonus
        End Get
        Set(value As List(Of TC_QueryVIP_Body_Bonus))
            _Bonus = value
        End Set
    End Property
End Class
''' <summary>
''' One card of the member; QueryVIP uses the first entry's CardNo when the lookup was by mobile
''' number.
''' </summary>
Friend Class TC_QueryVIP_Body_Card
    Public Sub New()
        CardNo = ""
    End Sub

    Private _CardNo As String
    Property CardNo As String
        Get
            Return _CardNo
        End Get
        Set(value As String)
            _CardNo = value
        End Set
    End Property
End Class
''' <summary>
''' One bonus balance; QueryVIP reports only the first entry's amount and the rule id of its first
''' InfoPaymentRule item.
''' </summary>
Friend Class TC_QueryVIP_Body_Bonus
    Public Sub New()
        BonusTypeName = ""
        BonusAmount = 0
        PaymentCode = ""
    End Sub

    Private _BonusTypeName As String
    Property BonusTypeName As String
        Get
            Return _BonusTypeName
        End Get
        Set(value As String)
            _BonusTypeName = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal keeps amounts exact; 0 is also what QueryVIP reports when there is no bonus.
    ''' </summary>
    Private _BonusAmount As Decimal
    Property BonusAmount As Decimal
        Get
            Return _BonusAmount
        End Get
        Set(value As Decimal)
            _BonusAmount = value
        End Set
    End Property

    Private _PaymentCode As String
    Property PaymentCode As String
        Get
            Return _PaymentCode
        End Get
        Set(value As String)
            _PaymentCode = value
        End Set
    End Property

    ''' <summary>
    ''' Not initialised, so it is Nothing when the reply omits it; QueryVIP then leaves the rule
    ''' field empty.
    ''' </summary>
    Private _InfoPaymentRule As List(Of TC_InfoPaymentRule_Data)
    Property InfoPaymentRule As List(Of TC_InfoPaymentRule_Data)
        Get
            Return _InfoPaymentRule
        End Get
        Set(value As List(Of TC_InfoPaymentRule_Data))
            _InfoPaymentRule = value
        End Set
    End Property

End Class

''' <summary>
''' One rule attached to a bonus entry; QueryVIP passes on only GiftEventRuleItemId, and SendTxn
''' sends a value of that name with a P1 payment.
''' </summary>
Friend Class TC_InfoPaymentRule_Data
    Public Sub New()
        GiftTypeId = ""
        GiftTypeName = ""
        GiftEventRuleItemId = ""
        GiftActivityName = ""
    End Sub

    Private _GiftTypeId As String
    Property GiftTypeId As String
        Get
            Return _GiftTypeId
        End Get
        Set(value As String)
            _GiftTypeId = value
        End Set
    End Property

    Private _GiftTypeName As String
    Property GiftTypeName As String
        Get
            Return _GiftTypeName
        End Get
        Set(value As String)
            _GiftTypeName = value
        End Set
    End Property

    Private _GiftEventRuleItemId As String
    Property GiftEventRuleItemId As String
        Get
            Return _GiftEventRuleItemId
        End Get
        Set(value As String)
            _GiftEventRuleItemId = value
        End Set
    End Property

    Private _GiftActivityName As String
    Property GiftActivityName As String
        Get
            Return _GiftActivityName
        End Get
        Set(value As String)
            _GiftActivityName = value
        End Set
    End Property
End Class
