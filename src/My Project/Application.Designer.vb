'------------------------------------------------------------------------------
' The start of the program: My.Application opens Form1's default instance as its main form,
' the instance that M_テンプレート検索 and M_ライブラリ_ウィンドウ関連 draw into.
'------------------------------------------------------------------------------
Namespace My
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Nico2AreX.Form1
        End Sub
    End Class
End Namespace
