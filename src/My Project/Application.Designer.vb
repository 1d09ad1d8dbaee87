Namespace My

    Partial Friend Class MyApplication

        ' tcini is the first command-line argument, else TCmaint.ini beside the program.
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
