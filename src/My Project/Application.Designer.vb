Namespace My

    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        ' tcini : le premier argument de la ligne de commande, sinon TCmaint.ini à côté du programme.
        Protected Overrides Sub OnCreateMainForm()
            If CommandLineArgs.Count > 0 Then
                tcini = CommandLineArgs(0)
            Else
                tcini = IO.Path.Combine(Info.DirectoryPath, "TCmaint.ini")
            End If
            Me.MainForm = Global.TCmaint.frmMain
        End Sub

    End Class

End Namespace
