' Parses a JSON-like reply by stripping braces and quotes, then splitting on commas and colons to
' fill fields of the ByRef puTKINFO record, and returns its CodeID. When SettlementList is "Y" on
' entry, the text after the SettlementList key is first flattened into a compact list, and then
' the whole message still goes through the key-value pass.
Imports DRALETO.bmBase
Partial Public Class fmMain
    Inherits System.Windows.Forms.Form

    Private Function Line_Parse(psMsg As String, ByRef puTKINFO As UDT_LineTKInfo) As String
        On Error GoTo ErrorHandler

        Dim sFlatMsg As String
        Dim sSplit() As String
        Dim sWR As String
        Dim sSplit2() As String
        Dim sPair As String

        Dim iC As Integer

        ' "Y" works as a request flag and is cleared at once, so afterwards SettlementList holds
        ' either the flattened list or an empty string when the key is missing.
        If puTKINFO.SettlementList = "Y" Then
            sWR = psMsg
            puTKINFO.SettlementList = ""
            sWR = Replace(sWR, Chr(34), "")
            sWR = Mid(sWR, 2)
            sWR = Mid(sWR, 1, Len(sWR) - 1)
            iC = InStr(sWR, "SettlementList")
            If iC > 0 Then
                ' Skips the key name and the colon after it, so the text starts at the list's
                ' opening bracket.
                sWR = Mid(sWR, InStr(sWR, "SettlementList") + Len("SettlementList") + 1)
                sWR = Mid(sWR, 2)
                sWR = Mid(sWR, 1, Len(sWR) - 1)
                sWR = Replace(sWR, "'", "")
                sWR = Replace(sWR, " ", "")
                ' Trace: "{Productid:1,Count:2},{Productid:3,Count:4}" becomes "{1|2;3|4}", and
                ' the trims that follow give "1|2;3|4".
                sWR = Replace(sWR, "},{", ";")
                sWR = Replace(sWR, ",", "|")
                sWR = Replace(sWR, "Productid:", "")
                sWR = Replace(sWR, "Productname:", "")
                sWR = Replace(sWR, "Count:", "")
                sWR = Replace(sWR, "Amt:", "")
                sWR = Mid(sWR, 2)
                sWR = Mid(sWR, 1, Len(sWR) - 1)
                puTKINFO.SettlementList = sWR
            End If

        End If

        sFlatMsg = Replace(psMsg, "{", "")
        sFlatMsg = Replace(sFlatMsg, "}", "")
        ' Values are split on commas and colons too, and only the first two pieces of each pair
        ' are read.
        sSplit = Split(sFlatMsg, ",")
        For Each sWR In sSplit
            sPair = Replace(sWR, Chr(34), "")
            sSplit2 = Split(sPair, ":")

            '傳回狀態 0 為正常，其他為錯誤代碼
            If sSplit2(0) = "CodeId" Then
                puTKINFO.CodeID = sSplit2(1)
                If puTKINFO.CodeID = "success" Then
                    puTKINFO.CodeID = "0"
                End If
            ElseIf sSplit2(0) = "CodeDescription" Then
                puTKINFO.CodeDscp = sSplit2(1)

            ElseIf sSplit2(0) = "Status" Then
                puTKINFO.Status = sSplit2(1)
            ElseIf sSplit2(0) = "Midname" Then
                puTKINFO.MidName = sSplit2(1)
            ElseIf sSplit2(0) = "Productname" Then
                puTKINFO.ProductName = sSplit2(1)
            ElseIf sSplit2(0) = "Productid" Then
                puTKINFO.ProductID = sSplit2(1)
            ElseIf sSplit2(0) = "Price" Then
                puTKINFO.Price = sSplit2(1)
            End If
        Next

        ' Example: when ValFS gives 50 for ProductID "50", Price is overwritten with "50".
        If ValFS(puTKINFO.ProductID) > 0 Then
            puTKINFO.Price = puTKINFO.ProductID
        End If

        ' Code 11 gets a fixed description, replacing any parsed CodeDescription.
        If puTKINFO.CodeID = "11" Then
            puTKINFO.CodeDscp = "已被兌換"
        End If

        Line_Parse = puTKINFO.CodeID

        Exit Function

ErrorHandler: ' Error-handling routine.
        ErrorSave("Line_Parse", "")
        ' Resume Next continues with the statement after the failing one, so parsing goes on.
        Resume Next ' Resume execution at same line that caused the error.
    End Function
End Class
