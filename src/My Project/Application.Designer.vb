Namespace My

    ''' <summary>
    ''' The application framework: fmMain is the main form.
    ''' </summary>
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DRALETO.fmMain
        End Sub

        ''' <summary>
        ''' The assembly's version as text.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                Return Me.Info.Version.ToString
            End Get
        End Property
    End Class
End Namespace
