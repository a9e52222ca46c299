Namespace My
   ''  Start programu: Form1 jako okno glowne
   Partial Friend Class MyApplication
      Public Sub New()
         MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
         Me.IsSingleInstance = False
         Me.EnableVisualStyles = True
         Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
      End Sub

      Protected Overrides Sub OnCreateMainForm()
         Me.MainForm = Global.JK_ImportVAT_csv.Form1
      End Sub
   End Class
End Namespace
