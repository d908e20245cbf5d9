Imports DRALETO

''' <summary>The whole run, and the rules of module bmBase that every channel rests on.</summary>
Public Class BaseTests
    ''' <summary>
    ''' An unknown channel code still gets a full Out.txt line: the code, the eight-character type
    ''' as sent, the status XXXX, and a message ending with that code.
    ''' </summary>
    <Fact>
    Public Sub UnknownCodeAnswersXXXXWithTheCodeInTheMessage()
        Assert.Equal("QQQQVIPQUERYXXXXTKAPID設定錯誤:QQQQ", Job.Run("QQQQ", "VIPQUERY", "abc"))
    End Sub

    <Fact>
    Public Sub IniReadsAsWindowsDoesAndSeesItsOwnWrites()
        ' getIni ignores case in section and key names. It returns the first matching key,
        ' trimmed, so Port gives 1, not 2. It keeps everything after the first = (a=b==) and any ;
        ' inside a value. It reads only the first section of a name, so Late under the later
        ' [PARAM] gives empty. The one-argument form reads [Param].
        Dim lsIni As String = Path.Combine(Job.Folder(), "t.ini")
        File.WriteAllText(lsIni, "; c" & vbCrLf & "[Param]" & vbCrLf & " Port = 1 " & vbCrLf & "port=2" & vbCrLf &
                          "[x]" & vbCrLf & "Token=a=b==" & vbCrLf & "Note=v ; not a comment" & vbCrLf & "[PARAM]" & vbCrLf & "Late=3" & vbCrLf)
        bmBase.gINIFile = lsIni
        Assert.Equal("1", bmBase.getIni("PORT"))
        Assert.Equal("a=b==", bmBase.getIni("X", "token"))
        Assert.Equal("v ; not a comment", bmBase.getIni(lsIni, "x", "note"))
        Assert.Equal("", bmBase.getIni("x", "missing") & bmBase.getIni("Late"))
        Assert.Equal("", bmBase.getIni("nosection", "Port"))
        ' putIni rewrites the key's line with the caller's spelling. It adds a missing key at the
        ' end of its section, before [PARAM], and appends a missing section at the end of the
        ' file.
        bmBase.putIni("x", "TOKEN", "new")
        bmBase.putIni("x", "Added", "")
        bmBase.putIni("New", "Key", "k")
        Assert.Equal("new", bmBase.getIni("x", "Token"))
        Assert.Equal("k", bmBase.getIni("new", "key"))
        Assert.Equal({"; c", "[Param]", " Port = 1 ", "port=2", "[x]", "TOKEN=new", "Note=v ; not a comment", "Added=",
                      "[PARAM]", "Late=3", "[New]", "Key=k"}, File.ReadAllLines(lsIni))
    End Sub

    <Fact>
    Public Sub FixedWidthsAreExact()
        ' FixLenLeft pads and cuts on the right. FixLenRightWith0 keeps the rightmost digits, so
        ' 12345 at width 4 gives 2345.
        Assert.Equal("        ", bmBase.FixLenLeft(Nothing, 4) & bmBase.FixLenLeft("", 4))
        Assert.Equal("ABCD", bmBase.FixLenLeft("ABCDEF", 4))
        Assert.Equal("  12", bmBase.FixLenRight("12", 4))
        Assert.Equal("0500", bmBase.FixLenRightWith0("500", 4))
        Assert.Equal("2345", bmBase.FixLenRightWith0("12345", 4))
        Assert.Equal("", bmBase.RightFS(Nothing, 1) & bmBase.LeftFS("abc", -1))
        Assert.Equal(0.0, bmBase.ValFS("") + bmBase.ValFS(Nothing))
    End Sub

    <Fact>
    Public Sub DatesFormatByVB6Rules()
        ' As in VB6, MM right after HH means minutes, so HHMMSS gives 130709 while MMdd gives
        ' 0305.
        Dim ldDate As New Date(2024, 3, 5, 13, 7, 9)
        Assert.Equal("130709", bmBase.FormatFS(ldDate, "HHMMSS"))
        Assert.Equal("20240305 0305", bmBase.FormatFS(ldDate, "yyyyMMdd") & " " & bmBase.FormatFS(ldDate, "MMdd"))
        Assert.Equal("2024/03/05 13:07:09", bmBase.FormatFS(ldDate, "yyyy/MM/dd HH:mm:ss"))
        Assert.Equal("2024-03-05", bmBase.FormatFS("2024/03/05", "yyyy-MM-dd"))
        Assert.Equal(New Date(2024, 3, 5), bmBase.CVDate("20240305"))
        Assert.Throws(Of InvalidCastException)(Function() bmBase.CVDate("not a date"))
    End Sub

    <Fact>
    Public Sub FitsCollectionSetByNameChangesTheItemInItsPlace()
        ' Names ignore case, so setting B replaces b's value in position 1 instead of adding a
        ' third item.
        Dim lItems As New FitsCollection(Of String)
        lItems("A") = "1"
        lItems("b") = "1"
        lItems("B") = "2"
        Assert.Equal({"1", "2"}, {lItems(0), lItems(1)})
        Assert.Equal("2", lItems("b"))
    End Sub

    ' basCrypt.MD5 hashes the UTF-8 bytes, so non-ASCII text neither turns into "?" nor collides.
    <Fact>
    Public Sub MD5HashesNonAsciiText()
        Assert.Equal("a761914f9760af3c112e24f08dea1b16", basCrypt.MD5("咖啡"))
    End Sub
End Class
