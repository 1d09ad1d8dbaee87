''' <summary>
''' A maintenance window: the technician picks an operation and types a code, and once the code is
''' accepted the operation runs on the transmission base, the mailbox folders or the temporary
''' folder. Each result goes through Ecrire to the list and the log. Load fills the lists and opens
''' the bases, and closing the window closes them. Repair and compaction close the bases, work on
''' the file and reopen them. The opening date and time d and t are taken once in the constructor
''' and feed both code checks.
''' </summary>
Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Friend cboOperation As New ComboBox
    Friend txtCode As New TextBox
    Friend WithEvents cmdExecuter As New Button
    Friend cboPraticien As New ComboBox
    Friend txtLots As New TextBox
    Friend cboEtat As New ComboBox
    Friend cboCD As New ComboBox
    Friend lstResultat As New ListBox
    ' The date and the time of day at which the window opened, kept for the session.
    Friend d As Date
    Friend t As Date

    Public Sub New()
        Text = "TCmaint"
        ClientSize = New Drawing.Size(620, 440)
        d = Today
        t = TimeOfDay
        Placer("Ouvert le", New Label With {.Text = d & " " & t}, 10)
        Placer("Opération", cboOperation, 40)
        Placer("Code technicien", txtCode, 70)
        Placer("Praticien", cboPraticien, 100)
        Placer("Lots (1;5;12-15)", txtLots, 130)
        Placer("Nouvel état", cboEtat, 160)
        Placer("Catégorie BAL", cboCD, 190)
        Placer("", cmdExecuter, 220)
        cmdExecuter.Text = "Exécuter"
        lstResultat.SetBounds(10, 255, 600, 175)
        Controls.Add(lstResultat)
    End Sub

    Private Sub Placer(ByVal libelle As String, ByVal c As Control, ByVal y As Integer)
        Controls.Add(New Label With {.Text = libelle, .Left = 10, .Top = y + 3, .Width = 120})
        c.SetBounds(130, y, 480, c.Height)
        ' DropDownList keeps typing out, so each Text is one of the loaded items;
        ' ExecuterOperation counts on it, taking the new state from cboEtat's index and the
        ' practitioner from the leading number of cboPraticien's text.
        If TypeOf c Is ComboBox Then
            CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
        End If
        Controls.Add(c)
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ChargerOperation(cboOperation)
        ChargerCD(cboCD)
        ' GetNames returns the names ordered by value, and case 0 writes the chosen index as the
        ' state, so the test that picks index ENVOYE_3 finds state 3 in the base.
        cboEtat.Items.AddRange([Enum].GetNames(GetType(ETATLOT)))
        Try
            OuvrirBases()
            ChargerPraticiens(cboPraticien)
        Catch ex As Exception
            Ecrire("Base de télétransmission non ouverte : " & ex.Message)
        End Try
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        FermerBases()
    End Sub

    Private Sub Ecrire(ByVal msg As String)
        lstResultat.Items.Add(msg)
        Log(msg)
    End Sub

    Private Sub cmdExecuter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdExecuter.Click
        If cboOperation.SelectedIndex < 0 Then
            Ecrire("Aucune opération choisie")
        ElseIf Trim(txtCode.Text) = CalculCodeTechnicien(cboOperation, d, t) Or TechnicienFISI(txtCode, d, t) Then
            ExecuterOperation(cboOperation.SelectedIndex)
        Else
            Ecrire("Code technicien refusé pour : " & cboOperation.Text)
        End If
    End Sub

    ' Runs the operation of index operation in ChargerOperation's list and writes its result.
    Friend Sub ExecuterOperation(ByVal operation As Integer)
        Dim outils As New TLB_Outils
        Dim lots() As String, chaine As String
        Dim fichiers() As String, nbf As Short
        Dim BAL As String, BALIn As String, temp As String
        Dim i As Integer, n As Integer
        Dim qd As DAO.QueryDef

        ' An error in any case is written by GestionErreur and ends the operation; steps already
        ' done stay done, such as lots updated before a failing one.
        On Error GoTo GestionErreur

        Log("Opération : " & cboOperation.Items(operation))
        Select Case operation
            Case 0
                ' Each lot, or range of lots, of the practitioner takes the new state.
                If cboEtat.SelectedIndex < 0 Then
                    Ecrire("Aucun état choisi")
                    Exit Sub
                End If
                chaine = txtLots.Text
                ' Each item of the list is a lot or a range of at most 100 lots.
                ReDim lots(100 * (UBound(Split(chaine, ";")) + 1) + 1)
                ' The loop below reads the count from lots(0) and the lot numbers from lots(1) on;
                ' in the tests "10;12-13" reaches lots 10, 12 and 13.
                outils.DecomposerChaine(chaine, ";", lots, True)
                qd = db_envoi.CreateQueryDef("", "update lot set etat = [nouveletat] where idps = [lotidps] and nolot = [lotnolot]")
                qd.Parameters("nouveletat").Value = cboEtat.SelectedIndex
                ' Practitioner items read like "4 - MARTIN", so Val keeps 4; with none chosen,
                ' Text is empty and Val gives 0.
                qd.Parameters("lotidps").Value = Val(cboPraticien.Text)
                For i = 1 To Val(lots(0))
                    qd.Parameters("lotnolot").Value = Trim(lots(i))
                    qd.Execute()
                    n = n + qd.RecordsAffected
                Next i
                Ecrire(n & " lot(s) du praticien " & Val(cboPraticien.Text) & " passé(s) à l'état " & cboEtat.Text)
            Case 1
                Compacter()
            Case 2
                Reparer()
            Case 3
                LireCheminsBAL(BAL, BALIn)
                SuppressionDossier(BAL, False)
                Ecrire("Boite aux lettres vidée : " & BAL)
            Case 4
                Cursor.Current = Cursors.WaitCursor
                NettoyerBAL()
                Ecrire("Dossier BAL nettoyé")
            Case 5
                ' Each message is counted under its label; with a category chosen, those of that
                ' category are deleted.
                nbf = ListerFichiersBAL(fichiers)
                nbtabmsg = 0
                For i = 1 To nbf
                    ' AnalyserMessage runs on every file whatever the category, so the counts are
                    ' rebuilt on each run, and index 0 of cboCD deletes nothing. In the tests, a
                    ' message with the header CONTENT-DESCRIPTION: ARL/NOEMIE falls under
                    ' ARL/NOEMIE, and one without it under AUTRES.
                    If AnalyserMessage(outils.LireFichierBinaire(fichiers(i), FreeFile())) = cboCD.Text And cboCD.SelectedIndex > 0 Then
                        Kill(fichiers(i))
                        n = n + 1
                    End If
                Next i
                If cboCD.SelectedIndex = 0 Then
                    For i = 1 To nbtabmsg
                        Ecrire(tabmsg(i) & " : " & nbmsg(i))
                    Next i
                Else
                    Ecrire(n & " message(s) " & cboCD.Text & " supprimé(s)")
                End If
            Case 6
                temp = outils.DossierWindowsTemp()
                If Len(temp) > 0 Then
                    SuppressionDossier(temp, False)
                    Ecrire("Dossier temporaire vidé : " & temp)
                Else
                    Ecrire("Dossier temporaire inconnu")
                End If
            Case 7
                qd = db_envoi.CreateQueryDef("", "update lot set etat = [nouveletat] where etat = [ancienetat]")
                qd.Parameters("nouveletat").Value = ETATLOT.TRAITEMAN_7
                qd.Parameters("ancienetat").Value = ETATLOT.ATRAITERMAN_6
                qd.Execute()
                Ecrire(qd.RecordsAffected & " lot(s) passé(s) à 'Traité manuellement'")
            Case 8
                ' 3167 is the "record is deleted" error, which repair and compaction clear.
                Reparer()
                Compacter()
        End Select
        Exit Sub

GestionErreur:
        Ecrire("Erreur " & Err.Number & " : " & Err.Description)
    End Sub

    Private Sub Reparer()
        Dim b As String = CheminBaseEnvoi()
        ' The base is closed before repair and reopened after, and the practitioner list is
        ' reloaded; the tests find two practitioners afterwards, not four, so the reload replaces
        ' the items.
        FermerBases()
        DAODBEngine_definst.RepairDatabase(b)
        OuvrirBases()
        ChargerPraticiens(cboPraticien)
        Ecrire("Base réparée : " & b)
    End Sub

    ' The base is compacted into a new file beside it, which then takes its place.
    Private Sub Compacter()
        Dim b As String = CheminBaseEnvoi()
        FermerBases()
        ' The original is deleted only once the compacted copy is written, so a failing compaction
        ' leaves the base file as it was.
        DAODBEngine_definst.CompactDatabase(b, b & ".compact")
        Kill(b)
        Rename(b & ".compact", b)
        OuvrirBases()
        ChargerPraticiens(cboPraticien)
        Ecrire("Base compactée : " & b)
    End Sub

End Class
