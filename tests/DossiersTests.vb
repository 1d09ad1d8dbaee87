''' <summary>
''' Checks the operations on folders: emptying the mailbox, cleaning its reception folders, tallying
''' and deleting messages by category, and emptying the temporary folder. BAL is a new folder for
''' each test instance. The ini points balpath at it and balinpath at In, and the temporary-folder
''' test points TMP at it instead.
''' </summary>
Public Class DossiersTests

    Private BAL As String = NouveauDossier()

    Private Function OuvrirBAL() As frmMain
        OuvrirBAL = Ouvrir("[general]", "balpath=" & BAL, "[inbox]", "balinpath=In")
    End Function

    <Fact>
    Sub LaBoiteAuxLettresEstVideeEtReste()
        Fichier(BAL, "CAB1/In/m1.eml")
        Fichier(BAL, "CAB1/Out/m2.eml")
        Fichier(BAL, "lisezmoi.txt")
        Dim frm As frmMain = OuvrirBAL()
        frm.ExecuterOperation(3)
        Assert.True(IO.Directory.Exists(BAL))
        ' The mailbox folder itself stays, with every file and sub-folder in it gone.
        Assert.Empty(IO.Directory.GetFileSystemEntries(BAL))
        frm.Close()
    End Sub

    <Fact>
    Sub LeNettoyageBALGardeLesSousDossiersDeReception()
        Dim m1 As String = Fichier(BAL, "CAB1/In/m1.eml"), m2 As String = Fichier(BAL, "CAB2/In/m2.eml")
        Dim archive As String = Fichier(BAL, "CAB1/In/Archives/a.eml"), envoi As String = Fichier(BAL, "CAB1/Out/e.eml")
        Dim frm As frmMain = OuvrirBAL()
        frm.ExecuterOperation(4)
        Assert.False(IO.File.Exists(m1) Or IO.File.Exists(m2))
        ' Files directly in the In folders go, while an Archives folder under In and the Out
        ' folder keep theirs.
        Assert.True(IO.File.Exists(archive) And IO.File.Exists(envoi))
        Assert.Equal(Cursors.Default, Cursor.Current)
        frm.Close()
    End Sub

    <Fact>
    Sub LaBALEstAnalyseeEtVideeParCategorie()
        Dim arl1 As String = Fichier(BAL, "CAB1/In/1.eml", "FROM: x" & vbCrLf & "CONTENT-DESCRIPTION: ARL/NOEMIE" & vbCrLf & vbCrLf & "ARL")
        ' The tests expect the label to be read from the CONTENT-DESCRIPTION header whether lines
        ' end in CR LF or LF alone; a message without that header counts as AUTRES.
        Dim arl2 As String = Fichier(BAL, "CAB2/In/2.eml", "CONTENT-DESCRIPTION: ARL/NOEMIE" & vbLf)
        Dim rsp As String = Fichier(BAL, "CAB2/In/3.eml", "CONTENT-DESCRIPTION: RSP/NOEMIE" & vbCrLf)
        Dim autre As String = Fichier(BAL, "CAB1/In/4.eml", "FROM: x" & vbCrLf)
        Dim frm As frmMain = OuvrirBAL()
        ' The list is cleared so the count lines are its only items; they are sorted before
        ' comparing, since their order is not checked.
        frm.lstResultat.Items.Clear()
        frm.ExecuterOperation(5)
        Assert.Equal({"ARL/NOEMIE : 2", "AUTRES : 1", "RSP/NOEMIE : 1"}, frm.lstResultat.Items.Cast(Of String).OrderBy(Function(l) l))
        frm.cboCD.SelectedIndex = 1
        frm.ExecuterOperation(5)
        Assert.False(IO.File.Exists(arl1) Or IO.File.Exists(arl2))
        Assert.True(IO.File.Exists(rsp) And IO.File.Exists(autre))
        ' Three count lines come first, so the deletion message is the fourth item.
        Assert.StartsWith("2 message(s)", frm.lstResultat.Items(3))
        frm.Close()
    End Sub

    <Fact>
    Sub LeDossierTemporaireEstVideEtReste()
        Dim ancien As String = Environment.GetEnvironmentVariable("TMP")
        Fichier(BAL, "a.tmp")
        Fichier(BAL, "sous/b.tmp")
        Environment.SetEnvironmentVariable("TMP", BAL)
        Try
            Dim frm As frmMain = Ouvrir()
            frm.ExecuterOperation(6)
            Assert.True(IO.Directory.Exists(BAL))
            Assert.Empty(IO.Directory.GetFileSystemEntries(BAL))
            frm.Close()
        Finally
            ' TMP is put back so later tests see their own temporary folder.
            Environment.SetEnvironmentVariable("TMP", ancien)
        End Try
    End Sub

End Class
