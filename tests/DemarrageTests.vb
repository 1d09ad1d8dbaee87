''' <summary>
''' Checks the window's opening and the technician code: the lists filled on load, the refusal of
''' wrong codes, and code values at fixed instants. Code values come from given dates and times, or
''' from frm.d and frm.t, so no result hangs on when the test runs.
''' </summary>
Public Class DemarrageTests

    <Fact>
    Sub LaFenetreOuvreAvecLesNeufOperationsEtSaBase()
        Dim frm As frmMain = Ouvrir("[general]", "baseenvoi=" & NouvelleBase("insert into praticien (idps, nomps) values (4, 'MARTIN');"))
        Assert.Equal(9, frm.cboOperation.Items.Count)
        Assert.Equal("Changement d'état d'un ou plusieurs lots", frm.cboOperation.Items(0))
        ' Practitioner items begin with the number and " - ", which Val reads back as idps in
        ' operation 0.
        Assert.StartsWith("4 - ", frm.cboPraticien.Items(0))
        Assert.Empty(frm.lstResultat.Items)
        frm.Close()
    End Sub

    <Fact>
    Sub SeulLeBonCodeLanceLOperation()
        Dim BAL As String = NouveauDossier()
        Dim f As String = Fichier(BAL, "CAB1/In/m1.eml")
        Dim frm As frmMain = Ouvrir("[general]", "balpath=" & BAL)
        frm.cboOperation.SelectedIndex = 3
        ' Operation 3 empties the mailbox, so the file still being there after each click shows
        ' that a wrong code ran nothing.
        For Each code As String In {"", "abcd"}
            frm.txtCode.Text = code
            frm.cmdExecuter.PerformClick()
            Assert.True(IO.File.Exists(f))
        Next
        Assert.Equal(2, frm.lstResultat.Items.Cast(Of String).Count(Function(l) l.StartsWith("Code technicien refusé")))
        frm.txtCode.Text = CalculCodeTechnicien(frm.cboOperation, frm.d, frm.t)
        frm.cmdExecuter.PerformClick()
        Assert.False(IO.File.Exists(f))
        frm.Close()
    End Sub

    <Fact>
    Sub LeCodeTechnicienSuitLExempleEtNeDepassePas()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim c As New ComboBox
        ' The expected codes hold under French culture, set here and restored in Finally so the
        ' next tests keep the thread's own.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Try
            ChargerOperation(c)
            c.SelectedIndex = 0
            Assert.Equal("3234", CalculCodeTechnicien(c, #3/5/2024#, #10:00:30 AM#))
            c.SelectedIndex = 8
            Assert.Equal("8974", CalculCodeTechnicien(c, #12/28/2026#, #11:59:59 PM#))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Sub LeCodeFISIEstComparéSansLesEspaces()
        ' Spaces around the code are ignored, while a code one digit off is refused.
        Assert.True(TechnicienFISI(New TextBox With {.Text = " 0307 "}, #3/14/2026#, #10:07:00 AM#))
        Assert.False(TechnicienFISI(New TextBox With {.Text = "0308"}, #3/14/2026#, #10:07:00 AM#))
    End Sub

End Class
