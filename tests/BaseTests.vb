''' <summary>
''' Runs the base operations on a fresh base file, built from the schema and a few rows and named by
''' a baseenvoi line in the test's own ini. Etats reads every lot back as idps-nolot:state pairs
''' sorted by practitioner and lot, so one compare checks both the rows that must change and those
''' that must not.
''' </summary>
Public Class BaseTests

    Private Const Praticiens As String = "insert into praticien (idps, nomps) values (1, 'MARTIN'), (2, 'DURAND');"

    Private Function OuvrirBase(ByVal b As String) As frmMain
        OuvrirBase = Ouvrir("[general]", "baseenvoi=" & b)
    End Function

    Private Function Etats(ByVal b As String) As String
        Etats = Lire(b, "select group_concat(idps || '-' || nolot || ':' || etat, ' ') from (select * from lot order by idps, nolot)")
    End Function

    <Fact>
    Sub LesLotsChoisisDuPraticienChangentDEtat()
        ' Lot rows are (nolot, idps, etat), as the expected strings show; lot 12 exists for both
        ' practitioners, so only practitioner 1's may change.
        Dim b As String = NouvelleBase(Praticiens & "insert into lot values (10, 1, 0), (11, 1, 0), (12, 1, 0), (13, 1, 0), (14, 1, 0), (12, 2, 0);")
        Dim frm As frmMain = OuvrirBase(b)
        frm.cboPraticien.SelectedIndex = 0
        frm.txtLots.Text = "10;12-13"
        ' No state is chosen yet, so this run changes nothing and writes the refusal.
        frm.ExecuterOperation(0)
        Assert.Equal("1-10:0 1-11:0 1-12:0 1-13:0 1-14:0 2-12:0", Etats(b))
        frm.cboEtat.SelectedIndex = ETATLOT.ENVOYE_3
        frm.ExecuterOperation(0)
        Assert.Equal("1-10:3 1-11:0 1-12:3 1-13:3 1-14:0 2-12:0", Etats(b))
        frm.cboEtat.SelectedIndex = ETATLOT.ARLRECU_4
        frm.txtLots.Text = ""
        ' An empty lots text with a state chosen reaches no lot and reports 0.
        frm.ExecuterOperation(0)
        Assert.Equal("1-10:3 1-11:0 1-12:3 1-13:3 1-14:0 2-12:0", Etats(b))
        Assert.Equal("Aucun état choisi", frm.lstResultat.Items(0))
        Assert.StartsWith("3 lot(s)", frm.lstResultat.Items(1))
        Assert.StartsWith("0 lot(s)", frm.lstResultat.Items(2))
        frm.Close()
    End Sub

    <Fact>
    Sub LesLotsATraiterManuellementPassentATraites()
        Dim b As String = NouvelleBase(Praticiens & "insert into lot values (10, 1, 6), (11, 1, 5), (12, 2, 6);")
        Dim frm As frmMain = OuvrirBase(b)
        frm.ExecuterOperation(7)
        Assert.Equal("1-10:7 1-11:5 2-12:7", Etats(b))
        Assert.StartsWith("2 lot(s)", frm.lstResultat.Items(0))
        frm.Close()
    End Sub

    ''' <summary>
    ''' 1 compacts, 2 repairs and 8 does both; each must reopen the base with its rows and with a
    ''' practitioner list that is not doubled.
    ''' </summary>
    <Theory, InlineData(1), InlineData(2), InlineData(8)>
    Sub LaBaseCompacteeOuRepareeSeRouvreAvecSesLignes(ByVal operation As Integer)
        Dim b As String = NouvelleBase(Praticiens & "insert into lot values (10, 1, 6);")
        Dim frm As frmMain = OuvrirBase(b)
        frm.ExecuterOperation(operation)
        Assert.DoesNotContain(frm.lstResultat.Items.Cast(Of String), Function(l) l.StartsWith("Erreur"))
        Assert.Equal(2, frm.cboPraticien.Items.Count)
        Assert.Equal("1-10:6", Etats(b))
        Assert.Equal("ok", Lire(b, "pragma integrity_check"))
        frm.Close()
    End Sub

    <Fact>
    Sub UnFichierQuiNEstPasUneBaseEstSignaleEtNonRepare()
        Dim b As String = Fichier(NouveauDossier(), "envoi.mdb", "ceci n'est pas une base")
        Dim frm As frmMain = OuvrirBase(b)
        Assert.StartsWith("Base de télétransmission non ouverte", frm.lstResultat.Items(0))
        ' The base never opened, so repair fails and the handler writes the error as the second
        ' line.
        frm.ExecuterOperation(2)
        Assert.StartsWith("Erreur", frm.lstResultat.Items(1))
        frm.Close()
    End Sub

End Class
