Imports System.IO
Imports System.Text
Imports System.Net.Sockets

''' <summary>
''' Shared base functions: ini file, log and error files, fixed-width strings, formatting and
''' plain TCP send/receive. Members never throw, except CVDate on a value that is no date.
''' </summary>
Friend Module bmBase

    ''' <summary>
    ''' Empty until InitGlobal runs; until then the two-argument getIni returns "" because
    ''' File.Exists("") is False.
    ''' </summary>
    Public gINIFile As String = ""
    ''' <summary>
    ''' Default log and error files beside the executable, used until InitGlobal moves them into the
    ''' Log folder.
    ''' </summary>
    Public gLOGFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DRALETO.log")
    Public gERRFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DRALETO.err")

    ''' <summary>
    ''' The ini file is looked up in psAppPath first; if it is not there, psIniFile is resolved
    ''' against the current directory. The log file names take the date at the moment of this call
    ''' and do not roll over later. Any failure is swallowed, so values already assigned stay in
    ''' place.
    ''' </summary>
    Public Sub InitGlobal(ByVal psIniFile As String, ByVal psAppPath As String)
        Try
            gINIFile = Path.Combine(psAppPath, psIniFile)
            If Not File.Exists(gINIFile) Then gINIFile = Path.GetFullPath(psIniFile)
            Dim lsDir As String = Path.Combine(psAppPath, "Log")
            Directory.CreateDirectory(lsDir)
            gLOGFile = Path.Combine(lsDir, Format(Now, "yyyyMMdd") & ".log")
            gERRFile = Path.Combine(lsDir, Format(Now, "yyyyMMdd") & ".err")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The one-argument form reads section PARAM.
    ''' </summary>
    Public Function getIni(ByVal psKey As String) As String
        Return getIni("PARAM", psKey)
    End Function

    Public Function getIni(ByVal psSection As String, ByVal psKey As String) As String
        Return getIni(gINIFile, psSection, psKey)
    End Function

    ''' <summary>
    ''' The value of the key in the first section of that name, as Windows reads an ini; "" if none.
    ''' </summary>
    Public Function getIni(ByVal psIniFile As String, ByVal psSection As String, ByVal psKey As String) As String
        Try
            If Not File.Exists(psIniFile) Then Return ""
            Dim lbIn As Boolean = False
            ' Encoding.Default is the system ANSI code page, so a UTF-8 ini with non-ASCII values
            ' reads wrongly.
            For Each lsLine As String In File.ReadAllLines(psIniFile, Encoding.Default)
                lsLine = lsLine.Trim
                If lsLine.StartsWith("[") AndAlso lsLine.EndsWith("]") Then
                    ' The next header after the wanted section ends the search, so only the first
                    ' section with that name is read.
                    If lbIn Then Exit For
                    ' Section names are compared without case and without surrounding spaces.
                    lbIn = String.Equals(lsLine.Substring(1, lsLine.Length - 2).Trim, psSection.Trim, StringComparison.OrdinalIgnoreCase)
                ElseIf lbIn AndAlso Not lsLine.StartsWith(";") AndAlso lsLine.IndexOf("="c) > 0 AndAlso
                    String.Equals(lsLine.Substring(0, lsLine.IndexOf("="c)).Trim, psKey.Trim, StringComparison.OrdinalIgnoreCase) Then
                    Return lsLine.Substring(lsLine.IndexOf("="c) + 1).Trim
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes key=value into the section of gINIFile, keeping every other line.
    ''' </summary>
    Public Sub putIni(ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        ' The whole file is read, changed in memory and rewritten, which keeps comments and the
        ' order of every other line.
        Try
            Dim lLines As New List(Of String)
            If File.Exists(gINIFile) Then lLines.AddRange(File.ReadAllLines(gINIFile, Encoding.Default))
            Dim lsNew As String = psKey & "=" & psValue
            Dim liSection As Integer = -1
            ' Tracks the position after the last non-blank line of the section, so a new key goes
            ' after the existing entries rather than after trailing blank lines.
            Dim liInsert As Integer = -1
            For i As Integer = 0 To lLines.Count - 1
                Dim lsLine As String = lLines(i).Trim
                If lsLine.StartsWith("[") AndAlso lsLine.EndsWith("]") Then
                    ' Stops at the first header after the section has been found.
                    If liSection >= 0 Then Exit For
                    If String.Equals(lsLine.Substring(1, lsLine.Length - 2).Trim, psSection, StringComparison.OrdinalIgnoreCase) Then
                        liSection = i
                        liInsert = i + 1
                    End If
                ElseIf liSection >= 0 AndAlso lsLine <> "" Then
                    If Not lsLine.StartsWith(";") AndAlso lsLine.IndexOf("="c) > 0 AndAlso
                        String.Equals(lsLine.Substring(0, lsLine.IndexOf("="c)).Trim, psKey, StringComparison.OrdinalIgnoreCase) Then
                        ' An existing key is replaced in place, and liInsert is cleared so nothing
                        ' is added.
                        lLines(i) = lsNew
                        liInsert = -1
                        Exit For
                    End If
                    liInsert = i + 1
                End If
            Next
            ' If the section does not exist, it is appended at the end of the file together with
            ' the key.
            If liSection < 0 Then
                lLines.Add("[" & psSection & "]")
                lLines.Add(lsNew)
            ElseIf liInsert >= 0 Then
                lLines.Insert(liInsert, lsNew)
            End If
            ' The file is rewritten with CRLF line ends and a final CRLF, in the ANSI code page; a
            ' failure is only logged.
            File.WriteAllText(gINIFile, String.Join(vbCrLf, lLines) & vbCrLf, Encoding.Default)
        Catch ex As Exception
            WriteLog("putIni " & psSection & "." & psKey & ":" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the folder if needed and appends one line. Every error is swallowed, so logging
    ''' never throws to the caller.
    ''' </summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, Optional ByVal pEncoding As Encoding = Nothing)
        Try
            Dim lsDir As String = Path.GetDirectoryName(Path.GetFullPath(psFile))
            If lsDir <> "" Then Directory.CreateDirectory(lsDir)
            File.AppendAllText(psFile, psText & vbCrLf, If(pEncoding, Encoding.Default))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty file name means gLOGFile; each line starts with a timestamp.
    ''' </summary>
    Public Sub WriteLog(ByVal psMsg As String, Optional ByVal psLogFile As String = "")
        If String.IsNullOrEmpty(psLogFile) Then psLogFile = gLOGFile
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & psMsg, psLogFile)
    End Sub

    Public Sub WriteErr(ByVal ex As Exception, ByVal psWhere As String, Optional ByVal psErrFile As String = "")
        If String.IsNullOrEmpty(psErrFile) Then psErrFile = gERRFile
        ' Only the exception type and message are recorded, not the stack trace.
        Dim lsMsg As String = psWhere & ":" & ex.GetType.Name & ":" & ex.Message
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & lsMsg, psErrFile)
    End Sub

    ''' <summary>
    ''' Records the current Err of an On Error handler in the error file and the log.
    ''' </summary>
    Public Sub ErrorSave(ByVal psProc As String, ByVal psMsg As String)
        ' Reads the VB Err object, so this must be called inside the handler before any Resume,
        ' because Resume clears Err.
        Dim lsMsg As String = psProc & " Err " & Err.Number & ":" & Err.Description
        Dim lEx As Exception = Err.GetException
        If psMsg <> "" Then lsMsg &= " " & psMsg
        ' The full exception text, including the stack, is appended when Err carries an exception.
        If lEx IsNot Nothing Then lsMsg &= vbCrLf & lEx.ToString
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & lsMsg, gERRFile)
        WriteLog(lsMsg)
    End Sub

    Public Sub ErrorProc(ByVal psProc As String, Optional ByVal psMsg As String = "")
        ErrorSave(psProc, psMsg)
    End Sub

    ''' <summary>
    ''' Returns psText as it is, with Nothing turned into "".
    ''' </summary>
    Public Function _T(ByVal psText As String, ByVal psKey As String) As String
        Return If(psText, "")
    End Function

    Public Function QuotDStr(ByVal pvStr As String) As String
        Return """" & pvStr & """"
    End Function

    Public Function QuotStr(ByVal pvStr As String, Optional ByVal pbSingle As Boolean = False) As String
        ' Single quotes inside the text are doubled, so O'Neil becomes 'O''Neil'. The double-quote
        ' form escapes nothing.
        If pbSingle Then Return "'" & Replace(pvStr, "'", "''") & "'"
        Return QuotDStr(pvStr)
    End Function

    ''' <summary>
    ''' Pads with spaces or cuts to exactly piLen: ("AB",4) gives "AB  " and ("ABCDE",3) gives
    ''' "ABC".
    ''' </summary>
    Public Function FixLenLeft(ByVal psStr As String, ByVal piLen As Integer) As String
        Return LeftFS(psStr & Space(piLen), piLen)
    End Function

    Public Function FixLenRight(ByVal psStr As String, ByVal piLen As Integer) As String
        ' Right-aligns and keeps the rightmost characters: ("AB",4) gives "  AB" and ("ABCDE",3)
        ' gives "CDE".
        Return RightFS(Space(piLen) & psStr, piLen)
    End Function

    Public Function FixLenRightWith0(ByVal psStr As String, ByVal piLen As Integer) As String
        ' Zero-pads on the left: ("12",4) gives "0012"; a longer value keeps its rightmost digits.
        Return RightFS(StrDup(piLen, "0"c) & psStr, piLen)
    End Function

    Public Function LeftFS(ByVal psStr As String, ByVal piLen As Integer) As String
        ' Nothing or a length of zero or less gives "" instead of an exception from Left.
        If psStr Is Nothing OrElse piLen <= 0 Then Return ""
        Return Left(psStr, piLen)
    End Function

    Public Function RightFS(ByVal psStr As String, ByVal piLen As Integer) As String
        If psStr Is Nothing OrElse piLen <= 0 Then Return ""
        Return Right(psStr, piLen)
    End Function

    Public Function ValFS(ByVal pvValue As Object) As Double
        Try
            If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return 0
            ' Val reads only the leading numeric part, so "12abc" gives 12 and "abc" gives 0.
            Return Val(pvValue.ToString)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Formats as VB6 Format does for dates: letters in any case, M right after an hour means
    ''' minutes, S seconds; "/" and ":" stay literal. A date string is parsed first.
    ''' </summary>
    Public Function FormatFS(ByVal pvValue As Object, ByVal psFormat As String) As String
        Try
            If TypeOf pvValue Is String Then
                ' A string that is numeric but not a date is formatted as a number. Any other
                ' string goes through CVDate, and if that throws, the result is "".
                If Not IsDate(pvValue) AndAlso IsNumeric(pvValue) Then Return Format(Val(pvValue), psFormat)
                pvValue = CVDate(pvValue)
            End If
            If Not TypeOf pvValue Is Date Then Return Format(pvValue, psFormat)
            Dim ldDate As Date = CDate(pvValue)
            Dim lsOut As New StringBuilder
            Dim lbAfterHour As Boolean = False
            Dim i As Integer = 0
            While i < psFormat.Length
                Dim lc As Char = psFormat(i)
                Dim liRun As Integer = 1
                ' Groups each run of the same letter, ignoring case, so "yyyyMMdd" is handled as
                ' yyyy, MM and dd.
                While i + liRun < psFormat.Length AndAlso Char.ToLower(psFormat(i + liRun)) = Char.ToLower(lc)
                    liRun += 1
                End While
                Select Case Char.ToLower(lc)
                    Case "y"c
                        ' A run of one or two gives a two-digit year; any longer run, including
                        ' "yyy", gives four digits.
                        lsOut.Append(If(liRun <= 2, (ldDate.Year Mod 100).ToString("00"), ldDate.Year.ToString("0000")))
                    Case "m"c
                        ' Set by the last letter run, not by separators, so in "yyyy/MM/dd HH:mm"
                        ' the MM after yyyy is the month and the mm after HH is the minute. A lone
                        ' "mm:ss" with no hour gives the month.
                        If lbAfterHour Then
                            lsOut.Append(ldDate.Minute.ToString(If(liRun = 1, "0", "00")))
                        Else
                            lsOut.Append(ldDate.Month.ToString(If(liRun = 1, "0", "00")))
                        End If
                    Case "d"c
                        lsOut.Append(ldDate.Day.ToString(If(liRun = 1, "0", "00")))
                    Case "h"c
                        lsOut.Append(ldDate.Hour.ToString(If(liRun = 1, "0", "00")))
                    Case "s"c
                        lsOut.Append(ldDate.Second.ToString(If(liRun = 1, "0", "00")))
                    Case "f"c
                        ' Fractions of a second use .NET's "f" format, capped at seven digits.
                        lsOut.Append(ldDate.ToString(New String("f"c, Math.Min(liRun, 7)), Globalization.CultureInfo.InvariantCulture))
                    Case Else
                        ' Every other character is copied as often as it repeats.
                        lsOut.Append(lc, liRun)
                End Select
                If Char.IsLetter(lc) Then lbAfterHour = (Char.ToLower(lc) = "h"c)
                i += liRun
            End While
            Return lsOut.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' CDate that also reads yyyyMMdd and yyyyMMddHHmmss; throws InvalidCastException as CDate does.
    ''' </summary>
    Public Function CVDate(ByVal pvDate As Object) As Date
        ' Nothing gives Date.MinValue instead of an error.
        If pvDate Is Nothing Then Return Date.MinValue
        Dim lsDate As String = pvDate.ToString.Trim
        Dim ldDate As Date
        ' Only all-digit strings of 8 or 14 characters are tried as yyyyMMdd or yyyyMMddHHmmss.
        ' One that is no valid date falls through to CDate, which usually throws.
        If (lsDate.Length = 8 OrElse lsDate.Length = 14) AndAlso IsNumeric(lsDate) AndAlso
            Date.TryParseExact(lsDate, If(lsDate.Length = 8, "yyyyMMdd", "yyyyMMddHHmmss"),
                               Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ldDate) Then
            Return ldDate
        End If
        ' CDate reads the text by the current culture.
        Return CDate(pvDate)
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Try
            Return File.Exists(psFile)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects the caller's TcpClient to host and port within the time limit. On failure it
    ''' returns False with the error text in psErr.
    ''' </summary>
    Public Function SockConnect(ByRef pSock As TcpClient, ByVal psHost As String, ByVal psPort As String,
                                ByRef psErr As String, ByVal piTimeOutSec As Integer) As Boolean
        ' The caller's TcpClient is created here if it is Nothing, and is handed back through
        ' ByRef. A non-numeric port fails before any connection is tried.
        Try
            Dim liPort As Integer
            If Not Integer.TryParse(psPort, liPort) Then Throw New CommException("Port error:" & psPort)
            If pSock Is Nothing Then pSock = New TcpClient
            ' The wait is in milliseconds, so a limit of 5 seconds waits 5000 ms. The Connected
            ' check catches a task that finished without connecting.
            If Not pSock.ConnectAsync(psHost, liPort).Wait(piTimeOutSec * 1000) OrElse Not pSock.Connected Then
                Throw New CommException("Connect timeout:" & psHost & ":" & psPort)
            End If
            psErr = ""
            Return True
        Catch ex As Exception
            ' Errors raised from the connect task arrive wrapped, so the inner message is the one
            ' reported.
            psErr = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            WriteLog("SockConnect " & psHost & ":" & psPort & " " & psErr)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends psSend as it is and reads the reply until the peer closes or no more data comes.
    ''' psFlag is accepted for the callers' "N" (no length header).
    ''' </summary>
    Public Function SockSendRecv(ByVal pStream As Stream, ByVal psSend As String, ByRef psRecv As String,
                                 ByVal psFlag As String, ByVal piTimeOutSec As Integer) As Boolean
        Try
            ' The text is sent in the ANSI code page, with no length header or terminator added.
            Dim lbSend() As Byte = Encoding.Default.GetBytes(psSend)
            pStream.Write(lbSend, 0, lbSend.Length)
            pStream.Flush()
            Dim lData As New MemoryStream
            Dim lbBuf(8191) As Byte
            Dim ldEnd As Date = Now.AddSeconds(piTimeOutSec)
            Do
                Dim lRead = pStream.ReadAsync(lbBuf, 0, lbBuf.Length)
                ' The first read may wait for the rest of the overall timeout; once some data has
                ' arrived, each later read waits only 500 ms, so a 500 ms pause ends the reply.
                ' For example, with a 30-second limit and a reply in two parts, the second part
                ' must come within 500 ms of the first.
                Dim liWait As Integer = If(lData.Length = 0, CInt(Math.Max(0, (ldEnd - Now).TotalMilliseconds)), 500)
                If Not lRead.Wait(liWait) Then Exit Do
                ' A read of zero bytes means the peer closed the connection.
                If lRead.Result <= 0 Then Exit Do
                lData.Write(lbBuf, 0, lRead.Result)
            Loop While Now < ldEnd
            ' The stream is closed here whatever the result, so the caller cannot reuse it.
            pStream.Close()
            If lData.Length = 0 Then Throw New CommException("No reply")
            ' Trailing NUL, CR and LF characters are removed from the reply.
            psRecv = Encoding.Default.GetString(lData.ToArray).TrimEnd(ChrW(0), vbCr, vbLf)
            Return True
        Catch ex As Exception
            psRecv = ""
            WriteLog("SockSendRecv " & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
            Return False
        End Try
    End Function

    Public Sub Pause(ByVal pdSeconds As Double)
        ' Seconds are converted to milliseconds, so 1.5 blocks the calling thread for 1500 ms.
        Threading.Thread.Sleep(CInt(pdSeconds * 1000))
    End Sub

    Public Function CheckIDE() As Boolean
        ' True only while a debugger is attached; TPAY_Post uses this to choose the test host.
        Return Debugger.IsAttached
    End Function

    Public Function StringToBool(ByVal psValue As String, ByVal pbDefault As Boolean) As Boolean
        ' Trimmed and compared without case; any other value, including "", returns pbDefault.
        Select Case UCase(Trim(psValue))
            Case "Y", "YES", "TRUE", "T", "1"
                Return True
            Case "N", "NO", "FALSE", "F", "0"
                Return False
            Case Else
                Return pbDefault
        End Select
    End Function

    ''' <summary>
    ''' Unix time of pDate, or of now when pDate is DateTime.MinValue; milliseconds when asked.
    ''' </summary>
    Public Function DateTimeToUnixTimestamp(ByVal pDate As DateTime, ByVal pbMilliseconds As Boolean) As Long
        ' DateTime.MinValue stands for the current time.
        If pDate = DateTime.MinValue Then pDate = DateTime.UtcNow
        ' ToUniversalTime treats a Local or Unspecified value as local time and leaves a Utc value
        ' unchanged.
        Dim lSpan As TimeSpan = pDate.ToUniversalTime - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' Floor rounds toward earlier times, so a time before 1970 gives the next lower whole
        ' number.
        Return CLng(Math.Floor(If(pbMilliseconds, lSpan.TotalMilliseconds, lSpan.TotalSeconds)))
    End Function

    ''' <summary>
    ''' Seconds from 1970-01-01 to pDate as given; the caller has already shifted it to UTC.
    ''' </summary>
    Public Function GetUnixTime(ByVal pDate As DateTime) As Long
        ' The kind is removed so that no time zone shift happens; for example, 1970-01-01 00:01:30
        ' gives 90.
        Return CLng(Math.Floor((DateTime.SpecifyKind(pDate, DateTimeKind.Unspecified) - New DateTime(1970, 1, 1)).TotalSeconds))
    End Function

    Public Function AddBackslash(ByVal psPath As String, Optional ByVal psSep As String = "\") As String
        If psPath Is Nothing Then psPath = ""
        ' Either psSep or "/" at the end counts, so no second separator is added; Nothing becomes
        ' psSep alone.
        If psPath.EndsWith(psSep) OrElse psPath.EndsWith("/") Then Return psPath
        Return psPath & psSep
    End Function

    Public Function CalcMD5(ByVal psText As String) As String
        Using lMD5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create
            Dim lsOut As New StringBuilder
            ' ASCII encoding turns each non-ASCII character into "?" before hashing. The result is
            ' 32 lowercase hex digits.
            For Each lb As Byte In lMD5.ComputeHash(Encoding.ASCII.GetBytes(psText))
                lsOut.Append(lb.ToString("x2"))
            Next
            Return lsOut.ToString
        End Using
    End Function

End Module
