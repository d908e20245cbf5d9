''' <summary>
''' Exposes shared read-only facts about the running program, taken from the startup folder and the
''' assembly information, plus one string helper. UpdateDate joins Path and EXEName into
''' "&lt;folder&gt;\&lt;name&gt;.exe" and formats that file's last write time as "yyyy-MM-dd
''' HH:mm:ss", so it assumes the executable file carries the assembly name. PrevInstance counts
''' running processes named like the assembly; the current process is one of them, so more than one
''' means another copy is running. ReplaceString cuts each span from LeftTag through RightTag, tags
''' included, puts NewTag there and recurses until no complete pair remains: "a[x]b[y]c" with "[",
''' "]", "-" gives "a-b[y]c", then "a-b-c".
''' </summary>
Class App
    Public Shared ReadOnly Property Path() As String
        Get
            Return System.Windows.Forms.Application.StartupPath
        End Get
    End Property
    Public Shared ReadOnly Property EXEName() As String
        Get
            Return My.Application.Info.AssemblyName
        End Get
    End Property

    Public Shared ReadOnly Property Version() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared ReadOnly Property Title() As String
        Get
            Return My.Application.Info.Title
        End Get
    End Property

    Public Shared ReadOnly Property UpdateDate() As String
        Get
            Dim str As String = Path & "\" & EXEName & ".exe"
            Dim myFile As System.IO.FileInfo
            myFile = New System.IO.FileInfo(str)
            Return Format(myFile.LastWriteTime, "yyyy-MM-dd HH:mm:ss")
        End Get
    End Property

    Public Shared ReadOnly Property PrevInstance() As Boolean
        Get
            If Process.GetProcessesByName(EXEName).Length > 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared Function ReplaceString(ByVal Taget As String,
                                        ByVal LeftTag As String,
                                        ByVal RightTag As String,
                                        Optional ByVal NewTag As String = "") As String
        'For remove or replace the string between leftTAG and RightTag
        Dim LeftPart As String
        Dim RightPart As String
        Dim pos As Integer
        'locate the string before the leftTAG
        pos = Taget.IndexOf(LeftTag)
        If pos < 0 Then
            Return Taget
        Else
            LeftPart = Left(Taget, pos)
            RightPart = Right(Taget, Taget.Length - pos)
        End If

        'locate the string after the RightTAG
        pos = RightPart.IndexOf(RightTag)
        If pos < 0 Then
            Return Taget
        Else
            RightPart = Right(RightPart, RightPart.Length - pos - RightTag.Length)
        End If

        Return ReplaceString(LeftPart & NewTag & RightPart, LeftTag, RightTag, NewTag)
    End Function


End Class
