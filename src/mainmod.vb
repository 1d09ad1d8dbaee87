' Maintenance helpers for a teletransmission installation: they fill combo boxes with operations
' and message categories, derive and check technician codes from a date and time, and read paths
' from the ini file named by tcini. OuvrirBases opens the send database into db_envoi, so tcini
' must be set before it, and ChargerPraticiens only works after it; FermerBases closes the
' database. ListerFichiersBAL collects the files of every mailbox reception folder, and
' NettoyerBAL deletes them. AnalyserMessage tallies message categories into the shared
' tabmsg/nbmsg tables. Log appends timestamped lines to TCmaint.log beside the executable.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Module mainmod

#Region "Déclarations générales"

    ''' <summary>
    ''' Lot states; the digit suffix of each name repeats its stored value.
    ''' </summary>
    Public Enum ETATLOT
        ENCOURS_0 = 0
        AENVOYER_1 = 1
        DIFFERE_2 = 2
        ENVOYE_3 = 3
        ARLRECU_4 = 4
        ENVOIEC_5 = 5
        ATRAITERMAN_6 = 6
        TRAITEMAN_7 = 7
    End Enum

    ''' <summary>
    ''' Set by OuvrirBases and read by ChargerPraticiens; it is Nothing until OuvrirBases has run.
    ''' </summary>
    Public db_envoi As DAO.Database
    ''' <summary>
    ''' Path of the ini file that CheminBaseEnvoi and LireCheminsBAL read; it must be set before
    ''' either is called.
    ''' </summary>
    Public tcini As String
    ''' <summary>
    ''' Parallel 1-based tables filled by AnalyserMessage: tabmsg(i) is a category and nbmsg(i) its
    ''' count, with nbtabmsg entries in use, so the caller resets nbtabmsg to start a new tally.
    ''' </summary>
    Public tabmsg() As String
    Public nbmsg() As Integer
    Public nbtabmsg As Integer

#End Region

#Region "Routines Windows"

    Public Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer,
                       ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    ' Voir le source VB4STKIT dans le répertoire TOOLS de VB4 et VB5
    Public Declare Function GetWinPlatform Lib "VB5STKIT.DLL" () As Integer

    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    ' Paramètres :
    '   Pointeur sur une chaîne de caractères représentant une unité de disque ou un répertoire.
    '   Pointeur sur le nombre de secteurs par cluster (l'unité d'allocation).
    '   Pointeur sur le nombre d'octets par secteur.
    '   Pointeur sur le nombre de clusters libres.
    '   Pointeur sur le nombre total de clusters de l'unité de disque ou du répertoire.
    Public Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer
    Public Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Integer

#End Region

#Region "Routines Windows pour la gestion de fichiers .ini"

    ''' <summary>
    ''' Returns the number of characters copied into lpReturnedString, which callers use to cut the
    ''' padded buffer.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias _
               "GetPrivateProfileStringA" (ByVal lpApplicationName As String,
                        ByVal lpKeyName As String,
                        ByVal lpDefault As String,
                        ByVal lpReturnedString As String,
                        ByVal nSize As Integer,
                        ByVal lpFileName As String) As Integer

    Public Declare Function GetPrivateProfileInt Lib "kernel32" Alias _
                "GetPrivateProfileIntA" (ByVal lpApplicationName As String,
                             ByVal lpKeyName As String,
                             ByVal nDefault As Integer,
                             ByVal lpFileName As String) As Integer

    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias _
            "WritePrivateProfileStringA" (ByVal lpApplicationName As String,
            ByVal lpKeyName As String,
            ByVal lpString As String,
            ByVal lpFileName As String) As Integer

#End Region

#Region "Routines générales"

    ''' <summary>
    ''' Each entry's position is the SelectedIndex the caller sees, so reordering or inserting
    ''' entries shifts which operation an index means.
    ''' </summary>
    Public Sub ChargerOperation(ByRef c As ComboBox)
        c.Items.Clear()
        c.Items.Add("Changement d'état d'un ou plusieurs lots")
        c.Items.Add("Compactage de la base de télétransmission")
        c.Items.Add("Réparation de la base de télétransmission")
        c.Items.Add("Vidage de la boite aux lettres de télétransmission")
        c.Items.Add("Nettoyage du dossier BAL de TransCAM")
        c.Items.Add("Analyse et vidage sélectif de la BAL de télétransmission")
        c.Items.Add("Nettoyage du dossier temporaire de Windows")
        c.Items.Add("Passage à 'Traité manuellement' des lots 'A traiter manuellement'")
        c.Items.Add("Correction erreur 3167 en retour de visite TLA")
    End Sub

    ''' <summary>
    ''' The last entry, "AUTRES", is also the category AnalyserMessage gives to a message without a
    ''' CONTENT-DESCRIPTION header.
    ''' </summary>
    Public Sub ChargerCD(ByRef c As ComboBox)
        c.Items.Clear()
        c.Items.Add("Analyser les messages présents dans la BAL")
        c.Items.Add("ARL/NOEMIE")
        c.Items.Add("ARL/NOEMIE/Z")
        c.Items.Add("ARLDRE/NOEMIE")
        c.Items.Add("ARLDRE/NOEMIE/Z")
        c.Items.Add("RSP/NOEMIE")
        c.Items.Add("RSP/NOEMIE/Z")
        c.Items.Add("RSPDRE/NOEMIE")
        c.Items.Add("RSPDRE/NOEMIE/Z")
        c.Items.Add("ARLTEST/NOEMIE")
        c.Items.Add("ARLTEST/NOEMIE/Z")
        c.Items.Add("ARLDRETEST/NOEMIE")
        c.Items.Add("ARLDRETEST/NOEMIE/Z")
        c.Items.Add("RSPTEST/NOEMIE")
        c.Items.Add("RSPTEST/NOEMIE/Z")
        c.Items.Add("RSPDRETEST/NOEMIE")
        c.Items.Add("RSPDRETEST/NOEMIE/Z")
        c.Items.Add("ARLDEMO/NOEMIE")
        c.Items.Add("ARLDEMO/NOEMIE/Z")
        c.Items.Add("ARLDREDEMO/NOEMIE")
        c.Items.Add("ARLDREDEMO/NOEMIE/Z")

        ' Ajout des catégories système pour permettre de nettoyer la BAL d'entrée
        c.Items.Add("SERVICE/REJET_VIRUS")
        c.Items.Add("SERVICE/AR_PROVISOIRE")
        c.Items.Add("SERVICE/REJET_SMTP")
        c.Items.Add("SERVICE/REJET_FICHIER")
        c.Items.Add("SERVICE/REJET_CHIFFREMENT")
        ' Indiqué par l'ANS pour annuler un envoi en cours...
        c.Items.Add("SERVICE/OPPV_LISTE")


        c.Items.Add("AUTRES")
        ' Selects the first entry, so the box never starts with an empty selection.
        c.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Stays False unless both checks below pass.
    ''' </summary>
    Public Function TechnicienFISI(ByRef c As TextBox, ByRef d As Date, ByRef t As Date) As Boolean
        Dim s As String

        ' The box, trimmed, must hold four digits: the month of d followed by the minutes of t.
        ' For 14/03 and 10:07 the code is "0307".
        If Len(Trim(c.Text)) = 4 Then
            s = VB6.Format(d, "mm") & VB6.Format(t, "nn")
            If s = Trim(c.Text) Then
                TechnicienFISI = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns a four-digit code, or "" when nothing is selected or d or t is not a date; the
    ''' selected index weights the result, so each entry gives a different code for the same moment.
    ''' </summary>
    Public Function CalculCodeTechnicien(ByRef c As ComboBox, ByRef d As Date, ByRef t As Date) As String
        Dim dat(6) As Integer, i As Short, ent As Long

        ' Round-trips d and t through their text form, and the parts below are then cut from that
        ' text by position.
        d = Trim(d)
        t = Trim(t)

        If c.SelectedIndex < 0 Or Not IsDate(d) Or Not IsDate(t) Then
            CalculCodeTechnicien = ""
        Else
            ' dat(1..3) are the first two, middle two and last two characters of d's text, and
            ' dat(4..6) likewise of t.
            dat(1) = Val(Left(d, 2))
            dat(2) = Val(Mid(d, 4, 2))
            dat(3) = Val(Right(d, 2))
            dat(4) = Val(Left(t, 2))
            dat(5) = Val(Mid(t, 4, 2))
            dat(6) = Val(Right(t, 2))
            ent = dat(1) * (c.SelectedIndex + 1)
            For i = 2 To 6
                ' A zero part, such as second 0, counts as 7, so the product is never zero.
                If dat(i) <> 0 Then
                    ' Long arithmetic: the largest product of the parts fits.
                    ent = ent * dat(i)
                Else
                    ent = ent * 7
                End If
            Next i
            ' Multiplies by the golden ratio and rounds back to Long. For example, with index 0
            ' and parts 14, 3, 24, 10, 7, 0, ent is 14·3·24·10·7·7 = 493920, times 1.618034 gives
            ' 799179, and the code is "9179".
            ent = ent * ((Math.Sqrt(5) + 1) / 2)
            ' Keeps the last four digits, zero-padded to four.
            CalculCodeTechnicien = VB6.Format(Right(ent, 4), "0000")
        End If
    End Function

    ''' <summary>
    ''' Any error, such as an unwritable folder, is swallowed, so logging never interrupts the
    ''' caller.
    ''' </summary>
    Public Sub Log(ByRef msg As String)
        Dim fichier As String

        On Error GoTo GestionErreur

        fichier = My.Application.Info.DirectoryPath

        If Right(fichier, 1) <> "\" Then
            fichier = fichier & "\"
        End If

        fichier = fichier & "TCmaint.log"

        ' Uses file number 1 directly, so no other file may hold number 1 while Log runs.
        FileOpen(1, fichier, OpenMode.Append)

        PrintLine(1, Today & " " & TimeOfDay & " : " & msg)

        FileClose(1)
        Exit Sub

GestionErreur:

    End Sub

    Public Sub ChargerPraticiens(ByRef c As ComboBox)

        Dim rs As DAO.Recordset

        c.Items.Clear()

        ' Each praticien row becomes one entry showing its id, billing id with key, national id
        ' and name.
        rs = db_envoi.OpenRecordset("select * from praticien")

        While Not rs.EOF
            c.Items.Add(rs.Fields("idps").Value & " - " & "IdFacturation:" & rs.Fields("noidentfac").Value & rs.Fields("cleidentfac").Value & " IdNational:" & rs.Fields("noidentnat").Value & " (" & rs.Fields("nomps").Value & " " & rs.Fields("prenomps").Value & ")")
            rs.MoveNext()
        End While
        rs.Close()

    End Sub

    ''' <summary>
    ''' The teletransmission base that [general] baseenvoi of tcini names.
    ''' </summary>
    Public Function CheminBaseEnvoi() As String
        Dim ind As Integer
        Dim ret As String = Space(255)

        ind = GetPrivateProfileString("general", "baseenvoi", "", ret, 255, tcini)
        CheminBaseEnvoi = Left(ret, ind)
    End Function

    Public Sub OuvrirBases()
        ' Opening fails if tcini is unset or the base path is empty.
        db_envoi = UpgradeSupport.DAODBEngine_definst.OpenDatabase(CheminBaseEnvoi())
    End Sub

    Public Sub FermerBases()
        ' Lets closing succeed quietly even if the database was never opened.
        On Error Resume Next
        db_envoi.Close()
    End Sub

    Public Sub NettoyerBAL()
        Dim n As Integer
        Dim fichiers() As String, nbf As Short

        ' A file that cannot be deleted, for example one that is locked, is skipped, and the loop
        ' moves on.
        On Error Resume Next

        nbf = ListerFichiersBAL(fichiers)

        ' Does nothing when the count is 0, since fichiers is then never filled.
        For n = 1 To nbf
            Kill(fichiers(n))
        Next

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Reads from tcini the mailbox folder and the reception folder inside each of its folders,
    ''' each ending in "\".
    ''' </summary>
    Public Sub LireCheminsBAL(ByRef BAL As String, ByRef BALIn As String)
        Dim n As Integer
        Dim s As VB6.FixedLengthString

        s = New VB6.FixedLengthString(255)

        s.Value = ""
        ' Falls back to the given default when the key is absent; the result is trimmed and always
        ' ends in "\".
        n = GetPrivateProfileString("general", "balpath", "C:\TransCAM\BAL\", s.Value, 255, tcini)
        BAL = Trim(Left(s.Value, n))
        If Right(BAL, 1) <> "\" Then
            BAL = BAL & "\"
        End If

        s.Value = ""
        ' The reception folder is relative: it is appended to each folder inside the mailbox, not
        ' to the mailbox itself.
        n = GetPrivateProfileString("inbox", "balinpath", "In\", s.Value, 255, tcini)
        BALIn = Trim(Left(s.Value, n))
        If Right(BALIn, 1) <> "\" Then
            BALIn = BALIn & "\"
        End If
    End Sub

    ''' <summary>
    ''' Lists into fichiers, 1-based, the files directly in the reception folder of each folder of
    ''' the mailbox, and returns their count.
    ''' </summary>
    Public Function ListerFichiersBAL(ByRef fichiers() As String) As Short
        Dim n As Integer
        Dim BAL As String
        Dim ssdir, f As String, dossiers() As String
        Dim nbdir As Short
        Dim BALIn As String
        Dim nbf As Short

        ' Errors are ignored, so an unreadable or missing mailbox simply yields a count of 0.
        On Error Resume Next

        LireCheminsBAL(BAL, BALIn)

        nbdir = 0
        nbf = 0

        ' On sélectionne tous les sous-répertoires du répertoire BAL
        ssdir = Dir(BAL & "*.*", vbDirectory)

        While Len(ssdir) > 0
            If Left(ssdir, 1) <> "." Then
                nbdir = nbdir + 1
                ReDim Preserve dossiers(nbdir)
                dossiers(nbdir) = ssdir
            End If
            ssdir = Dir()
        End While

        ' Si le dossier de réception n'existe pas, on retire le sous-dossier de la liste des candidats
        For n = 1 To nbdir
            If Dir(BAL & dossiers(n) & "\" & BALIn, vbDirectory) = "" Then
                dossiers(n) = ""
            End If
        Next n

        For n = 1 To nbdir
            If Len(dossiers(n)) > 0 Then
                Log("Nettoyage du dossier : " & BAL & dossiers(n) & "\" & BALIn)
                ' Default attributes list only normal files, so subfolders of the reception folder
                ' are not included.
                f = Dir(BAL & dossiers(n) & "\" & BALIn & "*.*")
                While Len(f) > 0
                    nbf = nbf + 1
                    ReDim Preserve fichiers(nbf)
                    fichiers(nbf) = BAL & dossiers(n) & "\" & BALIn & f
                    f = Dir()
                End While
            End If
        Next n

        ListerFichiersBAL = nbf
    End Function

    ''' <summary>
    ''' Returns the category of msg and adds one to its count in tabmsg/nbmsg, appending a new entry
    ''' the first time a category is seen.
    ''' </summary>
    Public Function AnalyserMessage(ByRef msg As String) As String
        Dim i As Integer
        Dim s As String
        Dim s1 As String, carres As Boolean
        Dim matrouve As Boolean

        ' The search is case-sensitive, so the header must appear in capitals.
        i = InStr(msg, "CONTENT-DESCRIPTION")

        If i > 0 Then
            ' Skips the 19-character header name plus two more characters, the separator and
            ' space. For "CONTENT-DESCRIPTION: ARL/NOEMIE" followed by a line break, the category
            ' is "ARL/NOEMIE".
            s = Mid(msg, i + 21)

            carres = False
            s1 = ""
            For i = 1 To Len(s)
                Select Case Asc(Mid(s, i, 1))
                ' The first CR or LF ends the category, and everything after it is ignored.
                Case 13, 10
                    carres = True
                Case Else
                    If Not carres Then
                        s1 = s1 & Mid(s, i, 1)
                    End If
                End Select
            Next i
        Else
            s1 = "AUTRES"
        End If

        matrouve = False
        ' Matching is exact and case-sensitive, so categories that differ only in spaces or case
        ' count separately.
        For i = 1 To nbtabmsg
            If tabmsg(i) = s1 Then
                matrouve = True
                nbmsg(i) = nbmsg(i) + 1
            End If
        Next i
        If Not matrouve Then
            nbtabmsg = nbtabmsg + 1
            ReDim Preserve tabmsg(nbtabmsg)
            ReDim Preserve nbmsg(nbtabmsg)
            tabmsg(nbtabmsg) = s1
            nbmsg(nbtabmsg) = 1
        End If

        AnalyserMessage = s1

    End Function

    ''' <summary>
    ''' Empties Dossier recursively, deleting its files and those of its subfolders, and removes
    ''' Dossier itself only when AvecRMDIR is True. Dossier is passed by reference, so the caller
    ''' sees the trailing "\" that is added here.
    ''' </summary>
    Public Sub SuppressionDossier(ByRef Dossier As String, ByRef AvecRMDIR As Boolean)
        Dim ss, w As String, r() As String, s() As String
        Dim ind As Integer, cpts As Integer, cptf As Integer

        On Error Resume Next

        If Right(Dossier, 1) <> "\" Then
            Dossier = Dossier & "\"
        End If

        ' Names are collected before recursing because the recursive call's Dir would restart the
        ' enumeration in progress.
        ss = Dir(Dossier, vbDirectory)

        While Len(ss) > 0
            If ss <> "." And ss <> ".." Then
                cpts = cpts + 1
                ReDim Preserve r(cpts)
                r(cpts) = ss
            End If
            ss = Dir()
        End While

        For ind = 1 To cpts
            w = Dossier & r(ind)
            ' Nested folders are always removed, whatever AvecRMDIR is for the top folder.
            SuppressionDossier(w, True)
        Next
        ss = Dir(Dossier, vbNormal)

        While Len(ss) > 0
            If ss <> "." And ss <> ".." Then
                cptf = cptf + 1
                ReDim Preserve s(cptf)
                s(cptf) = ss
            End If
            ss = Dir()
        End While

        For ind = 1 To cptf
            ' Errors are ignored, so files that cannot be deleted are left behind and the final
            ' RmDir then fails silently.
            Kill(Dossier & s(ind))
        Next

        If AvecRMDIR Then
            RmDir(Dossier)
        End If
    End Sub

#End Region

End Module
