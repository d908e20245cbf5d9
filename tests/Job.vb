<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs DRALETO.exe as the POS does: in a scratch folder with the shipped DRALETO.ini (changed
''' where a test asks) and one IN.txt line, then reads Out.txt. The stand-ins are started by run.sh.
''' </summary>
Public Module Job
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim lsDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(lsDir, "src", "DRALETO.vbproj"))
            lsDir = Path.GetDirectoryName(lsDir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return lsDir
    End Function

    ''' <summary>
    ''' Makes a scratch folder with the program and the shipped ini; psIni holds "SECTION.Key=value"
    ''' changes written with the program's own putIni.
    ''' </summary>
    Public Function Folder(ParamArray psIni() As String) As String
        Dim lsDir As String = Path.Combine(Path.GetTempPath, "draleto-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lsDir)
        Dim lsBin As String = Path.Combine(Root, "src", "bin", "Debug")
        For Each lsFile As String In Directory.GetFiles(lsBin)
            File.Copy(lsFile, Path.Combine(lsDir, Path.GetFileName(lsFile)))
        Next
        DRALETO.bmBase.gINIFile = Path.Combine(lsDir, "DRALETO.ini")
        For Each lsSet As String In psIni
            Dim liDot As Integer = lsSet.IndexOf("."c), liEq As Integer = lsSet.IndexOf("="c)
            DRALETO.bmBase.putIni(lsSet.Substring(0, liDot), lsSet.Substring(liDot + 1, liEq - liDot - 1), lsSet.Substring(liEq + 1))
        Next
        Return lsDir
    End Function

    ''' <summary>
    ''' Runs one IN.txt line: code (4), type (8), "0000", text. Returns Out.txt's line, or "" when
    ''' the program wrote none. pWhileRunning, if given, runs once the program has started.
    ''' </summary>
    Public Function Run(psCode As String, psType As String, psText As String, Optional psDir As String = Nothing,
                        Optional pWhileRunning As Action(Of Process) = Nothing) As String
        If psDir Is Nothing Then psDir = Folder()
        File.WriteAllText(Path.Combine(psDir, "IN.txt"), psCode.PadRight(4) & psType.PadRight(8) & "0000" & psText & vbCrLf)
        Dim lInfo As New ProcessStartInfo("mono", "DRALETO.exe") With {.WorkingDirectory = psDir, .UseShellExecute = False}
        lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Using lProc As Process = Process.Start(lInfo)
            If pWhileRunning IsNot Nothing Then pWhileRunning(lProc)
            If Not lProc.WaitForExit(120000) Then lProc.Kill()
        End Using
        Dim lsOut As String = Path.Combine(psDir, "Out.txt")
        If Not File.Exists(lsOut) Then Return ""
        Return File.ReadAllText(lsOut, Encoding.UTF8).TrimEnd(ChrW(13), ChrW(10))
    End Function
End Module
