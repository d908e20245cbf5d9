''' <summary>
''' One entry of a request's filter list; QueryVIP adds "Cards" and "Bonus".
''' </summary>
Friend Class TC_QueryFilter
    Property QueryType As String = ""
End Class
