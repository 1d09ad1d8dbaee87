Imports DAO
Imports Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' Groups general-purpose helpers for a Windows Forms application that uses DAO: Win32 calls for
''' system folders, disk space, timing, window placement and processes, plus string and path
''' splitting, SQL fragment building, null and empty conversions for database fields, and log and
''' file access through VB numbered file handles. The members keep no shared state and are called
''' independently, though some rely on others: the folder lookups trim their API buffers with
''' Buffer2String, DecomposerChaine hands dash ranges to JCdecomposerchainerange, AAAAMMJJ2Date goes
''' through VideSiNull, and WaitEnMsec sleeps through ArreterExecution. Methods that take a file
''' number open and close it within the same call, so the caller only has to pass a number that is
''' currently free.
''' </summary>
Friend Class TLB_Outils
    ''' <summary>
    ''' Platform identifiers compared with dwPlatformId in VersionWindows and with the
    ''' GetWinPlatform result in SousWindowsNT.
    ''' </summary>
    Private Const VER_PLATFORM_WIN32s As Short = 0
    Private Const VER_PLATFORM_WIN32_WINDOWS As Short = 1
    Private Const VER_PLATFORM_WIN32_NT As Short = 2
    ''' <summary>
    ''' Eight 16-bit fields, in the order GetLocalTime fills them; DateHeureEnMillisecondes reads
    ''' them back to get millisecond resolution.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure
    Private Declare Sub GetLocalTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)
    Private Declare Function GetTickCount Lib "kernel32" () As Integer
    Private Declare Function OpenProcess Lib "kernel32.dll" (ByVal dwDesiredAccess As Integer, ByVal blnheritHandle As Integer, ByVal dwAppProcessId As Integer) As Integer
    Private Declare Function ProcessFirst Lib "kernel32.dll" Alias "Process32First" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Private Declare Function ProcessNext Lib "kernel32.dll" Alias "Process32Next" (ByVal hSnapshot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Private Declare Function CreateToolhelpSnapshot Lib "kernel32.dll" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByRef lProcessID As Integer) As Integer
    Private Declare Function TerminateProcess Lib "kernel32.dll" (ByVal ApphProcess As Integer, ByVal uExitCode As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As Integer) As Integer
    ''' <summary>
    ''' Loaded from VB5STKIT.DLL rather than a system DLL, so SousWindowsNT can only run where that
    ''' library can be found.
    ''' </summary>
    Private Declare Function GetWinPlatform Lib "VB5STKIT.DLL" () As Integer
    ''' <summary>
    ''' The ANSI string APIs write into a String that the caller allocates and sizes beforehand; the
    ''' text ends at the first null character, which Buffer2String trims off.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer
    Private Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' Extended version layout. szCSDVersion is marshalled as a fixed block of 128 characters,
    ''' which gives 156 bytes in total; VersionWindows passes that size so the service pack fields
    ''' get filled.
    ''' </summary>
    Private Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Public szCSDVersion() As Char
        Dim wServicePackMajor As Short
        Dim wServicePackMinor As Short
        Dim wSuiteMask As Short
        Dim wProductType As Byte
        Dim wReserved As Byte
    End Structure
    Private Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
    ''' <summary>
    ''' Only the first Integer is read back after SHGetSpecialFolderLocation; DossierMesDocuments
    ''' passes that value on to SHGetPathFromIDList and to FreeCoTaskMem.
    ''' </summary>
    Private Structure ITEMIDLIST
        Dim mkid As SHITEMID
    End Structure
    Private Structure SHITEMID
        Dim cb As Integer '//Size of the ID (including itself)
        Dim abID As Byte  '//The item ID (variable length)
    End Structure
    Private Const CSIDL_PERSONAL As Integer = &H5
    Private Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByRef pidl As ITEMIDLIST) As Integer
    Private Declare Function SHGetPathFromIDList Lib "shell32.dll" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    ''' <summary>
    ''' Z-order positions and SetWindowPos flags used by FormAuPremierPlan; NoActivate leaves the
    ''' keyboard focus where it was.
    ''' </summary>
    Private Const conHwndTopmost As Short = -1
    Private Const conHwndNoTopmost As Short = -2
    Private Const conSwpNoActivate As Integer = &H10
    Private Const conSwpShowWindow As Integer = &H40
    Private Const conSwpNoSize As Integer = &H1
    Private Const conSwpNoMove As Integer = &H2
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    ''' <summary>
    ''' Shows a message only when the VB Err object still holds a nonzero number, so it must be
    ''' called before Err.Clear or before a Resume resets it.
    ''' </summary>
    Public Sub AfficherErreur()

        If Err.Number Then
            MsgBox("Erreur " & Err.Number & " : " & ErrorToString(), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Une erreur s'est produite")
        End If
    End Sub
    ''' <summary>
    ''' Opens LogFile in append mode and closes it again on every call, so the log is not held open
    ''' between entries. The timestamp is Now converted to text with the current culture and is
    ''' joined to msg with no separator. Because of On Error Resume Next, a failure such as a busy
    ''' file number or a missing folder loses the line without any error.
    ''' </summary>
    Public Sub AjouterAuJournal(ByRef msg As String, ByRef LogFile As String, ByRef AjouterHeure As Boolean, ByRef FileNoToUse As Short)
        On Error Resume Next
        Dim dateheure As String
        If AjouterHeure Then
            dateheure = Now
        Else
            dateheure = ""
        End If
        FileOpen(FileNoToUse, LogFile, OpenMode.Append)
        ' An empty msg writes a blank line and drops the timestamp even when AjouterHeure is True.
        If Len(msg) Then
            PrintLine(FileNoToUse, dateheure + msg)
        Else
            PrintLine(FileNoToUse, "")
        End If
        FileClose(FileNoToUse)
    End Sub
    ''' <summary>
    ''' Builds one condition in parentheses over several calls. Adding "a=1" with "AND" to an empty
    ''' clause gives " (a=1"; adding "b=2" with "OR" then gives " (a=1 OR b=2"; a final call with
    ''' DBNull closes it as " (a=1 OR b=2)". The closing call returns "" when nothing was added
    ''' before.
    ''' </summary>
    Public Function AjouterClauseWhere(ByRef pWhereClause As String, ByRef pOperator As Object, ByRef pWhereClauseToAdd As Object) As String
        If IsDBNull(pWhereClauseToAdd) Then
            If Len(pWhereClause) = 0 Or IsDBNull(pWhereClause) Then
                AjouterClauseWhere = ""
            Else
                AjouterClauseWhere = pWhereClause & ")"
            End If
        Else
            If Len(pWhereClause) = 0 Or IsDBNull(pWhereClause) Then
                AjouterClauseWhere = " ("
            Else
                AjouterClauseWhere = pWhereClause & " " & pOperator & " "
            End If
            AjouterClauseWhere = AjouterClauseWhere & pWhereClauseToAdd
        End If
    End Function
    'Calculer la nouvelle date+heure de fin de calcul après avoir ajouté un délai d'attente
    'Utiliser DoEvents pour ne pas geler l'application
    Public Sub Attendre(ByRef sec As Short)
        Dim ech As Date
        ech = DateAdd(DateInterval.Second, sec, Now)
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop While Now < ech
    End Sub
    'Convertit les buffers renvoyés par GetTempPath, GetCurrentDirectory et GetSystemDirectory
    Public Function Buffer2String(ByRef buffer As String) As String
        Dim pos As Integer = InStr(buffer, vbNullChar)
        If pos > 0 Then
            Buffer2String = Microsoft.VisualBasic.Left(buffer, pos - 1)
        Else
            Buffer2String = buffer
        End If
    End Function
    'Calculer les places disque libres et totales
    'Avec API Windows32s
    'Si ca rate : GetLastError
    Public Function CalculerEspaceLibre(ByRef lettredisque As String, ByRef Klibre As Double, ByRef Mlibre As Double, ByRef Glibre As Double, ByRef Ktotal As Double, ByRef Mtotal As Double, ByRef Gtotal As Double) As Boolean
        Dim SectorsPerCluster As Integer
        Dim BytesPerSector As Integer
        Dim NumberOfFreeClusters As Integer
        Dim TotalNumberOfClusters As Integer
        Dim lres As Integer
        On Error GoTo errCalc
        lres = GetDiskFreeSpace(Microsoft.VisualBasic.Left(lettredisque, 1) + ":\", SectorsPerCluster, BytesPerSector, NumberOfFreeClusters, TotalNumberOfClusters)
        Klibre = Format(BytesPerSector * SectorsPerCluster * (NumberOfFreeClusters / 1024), "0")
        Ktotal = Format(BytesPerSector * SectorsPerCluster * (TotalNumberOfClusters / 1024), "0")
        Mlibre = Format(Klibre / 1024, "0.00")
        Mtotal = Format(Ktotal / 1024, "0.00")
        Glibre = Format(Mlibre / 1024, "0.00")
        Gtotal = Format(Mtotal / 1024, "0.00")
        CalculerEspaceLibre = lres
        Exit Function
' Any runtime error returns False, and the ByRef outputs keep whatever had been assigned before
' the error.
errCalc:
        CalculerEspaceLibre = False
    End Function
    'Centre une fenêtre sur l'écran principal
    Public Sub CentrerForm(ByRef frm As System.Windows.Forms.Form)
        ' The vertical centre is taken at 85% of the screen height, so the form sits above the
        ' true centre. On a screen 1080 px high with 15 twips per pixel and a form 400 px high:
        ' 16200 × 0.85 = 13770, \2 = 6885, minus 3000 = 3885 twips, which is 259 px.
        frm.Top = TwipsToPixelsY(PixelsToTwipsY(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) * 0.85 \ 2 - PixelsToTwipsY(frm.Height) \ 2)
        frm.Left = TwipsToPixelsX(PixelsToTwipsX(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) \ 2 - PixelsToTwipsX(frm.Width) \ 2)
    End Sub
    'Compter les fichiers et répertoires
    Public Sub CompterFichiers(ByRef p As String, ByRef nbfic As Integer, ByRef nbdir As Integer)
        Dim fic As String
        Dim dirs() As String
        Dim nbr As Integer
        Dim i As Integer
        Dim pa As String
        On Error GoTo fin
        ' A path that does not exist adds nothing.
        If Dir(p, FileAttribute.Directory) = "" Then Exit Sub
        'Empiler tous les répertoires
        pa = p
        If Microsoft.VisualBasic.Right(pa, 1) <> "\" Then pa = pa + "\"
        nbr = 0
        fic = Dir(pa, FileAttribute.Directory)
        Do While Len(fic) > 0
            If fic <> "." And fic <> ".." Then
                nbr = nbr + 1
                ReDim Preserve dirs(nbr)
                dirs(nbr) = fic
            End If
            fic = Dir()
        Loop
        'Parcourir récursivement sous-répertoires
        For i = 1 To nbr
            nbdir = nbdir + 1
            CompterFichiers(pa + dirs(i), nbfic, nbdir)
        Next i
        'Attribut lecture seule -> 1 ; caché -> 2 ; système -> 4 ; archive -> 32
        fic = Dir(pa, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)
        Do While Len(fic) > 0
            nbfic = nbfic + 1
            fic = Dir()
        Loop
        Exit Sub
fin:
        ' Error 52 in a nested call takes back the folder count that the caller had just added for
        ' that entry.
        If Err.Number = 52 Then nbdir = nbdir - 1
    End Sub
    'Découper un chemin complet en Path, FileName et Ext
    Public Sub DecomposerChemin(ByRef filepath As String, ByRef Path As String, ByRef FileName As String, ByRef ext As String)
        Dim pos1, pos2 As Short
        pos1 = InStrRev(filepath, "\")
        If pos1 = 0 Then
            Path = ""
        Else
            Path = Microsoft.VisualBasic.Left(filepath, pos1)
        End If
        pos2 = InStrRev(filepath, ".")
        If pos2 = 0 Then
            ext = ""
        Else
            ' A dot that sits before the last backslash belongs to a folder name:
            ' "C:\v1.2\lisezmoi" gives ext "" and FileName "lisezmoi".
            If pos2 < pos1 Then
                pos2 = 0
                ext = ""
            Else
                ext = Microsoft.VisualBasic.Right(filepath, Len(filepath) - pos2)
            End If
        End If
        If pos1 = 0 And pos2 = 0 Then
            FileName = filepath
        Else
            If pos1 = 0 Then
                FileName = Microsoft.VisualBasic.Left(filepath, pos2 - 1)
            ElseIf pos2 = 0 Then
                FileName = Microsoft.VisualBasic.Mid(filepath, pos1 + 1)
            Else
                FileName = Microsoft.VisualBasic.Mid(filepath, pos1 + 1, pos2 - pos1 - 1)
            End If
        End If
    End Sub
    'Retourner le path de Mes documents
    Public Function DossierMesDocuments() As String
        Dim retour As Integer
        Dim pidl As ITEMIDLIST
        ' A nonzero result leaves the function returning Nothing.
        retour = SHGetSpecialFolderLocation(100, CSIDL_PERSONAL, pidl)
        If retour = 0 Then
            Dim path As String = New String(Chr(0), 512)
            retour = SHGetPathFromIDList(pidl.mkid.cb, path)
            ' The 512-character buffer is cut at the first null written by the API.
            DossierMesDocuments = Microsoft.VisualBasic.Left(path, InStr(path, vbNullChar) - 1)
            ' Releases the item list that the shell allocated, after the path has been read from
            ' it.
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(New IntPtr(pidl.mkid.cb))
        Else
            DossierMesDocuments = Nothing
        End If
    End Function
    'Renvoie le Windows Directory
    Public Function DossierWindows() As String
        ' When the API returns 0 the function value is never assigned, so the caller receives
        ' Nothing; the same applies to DossierWindowsSystem and DossierWindowsTemp.
        Dim fWindowsDir As String = Space(255)
        If GetWindowsDirectory(fWindowsDir, 255) Then
            DossierWindows = Buffer2String(fWindowsDir)
        End If
    End Function
    'Renvoie le Windows\System Directory
    Public Function DossierWindowsSystem() As String
        Dim fWinSystemDir As String = Space(255)
        If GetSystemDirectory(fWinSystemDir, 255) Then
            DossierWindowsSystem = Buffer2String(fWinSystemDir)
        End If
    End Function
    'Retourner le path du directory des Fichiers temp
    Public Function DossierWindowsTemp() As String
        Dim fBuf As String = Space(1000)
        ' GetTempPath returns the path with a trailing backslash.
        If GetTempPath(1000, fBuf) Then
            DossierWindowsTemp = Buffer2String(fBuf)
        End If
    End Function
    'Vérifier si un fichier resp. une table est en cours d'accès par soi ou par un autre utilisateur
    'Renvoie True si le fichier est ouvert par quelqu'un et utilisé, False sinon
    'Attention : modification du timestamp (recopier ensuite la date originelle)
    Public Function EnCoursUtilisation(ByRef fichier As Object, ByRef FileNoToUse As Integer) As Boolean
        'Si accès au fichier impossible, alors il est verrouillé par une autre instance
        On Error GoTo VerifOK
        FileOpen(FileNoToUse, fichier, OpenMode.Append)
        FileClose(FileNoToUse)
        Return False
VerifOK:
        Return True
    End Function
    ''' <summary>
    ''' Compares Form.Name against FormName with the default string equality and stops at the first
    ''' match.
    ''' </summary>
    Public Function FormEstOuverte(ByRef FormName As String) As Boolean
        'Renvoie si le form FormName est ouverte ou non
        Dim i As Short
        Dim gefunden As Boolean = False
        For i = 0 To My.Application.OpenForms.Count - 1
            If My.Application.OpenForms.Item(i).Name = FormName Then
                gefunden = True
                Exit For
            End If
        Next
        FormEstOuverte = gefunden
    End Function
    ''' <summary>
    ''' The form is always made topmost first, which brings it in front of other windows. If the
    ''' setting is not to be permanent, the topmost flag is then removed, so the form stays in front
    ''' without being pinned. The form's current bounds are passed, so neither its position nor its
    ''' size changes.
    ''' </summary>
    Public Sub FormAuPremierPlan(ByRef w As System.Windows.Forms.Form, ByRef ToujoursAuPremierPlan As Boolean)
        Call SetWindowPos(w.Handle.ToInt32, conHwndTopmost, w.Left, w.Top, w.Width, w.Height, conSwpNoActivate Or conSwpShowWindow)
        If Not ToujoursAuPremierPlan Then
            Call SetWindowPos(w.Handle.ToInt32, conHwndNoTopmost, w.Left, w.Top, w.Width, w.Height, conSwpNoActivate Or conSwpShowWindow)
        End If
    End Sub
    'Remplacer une chaine vide par null
    'Utilisé pour préparer les données avant une insertion dans une table
    Public Function NullSiVide(ByRef entree As Object) As Object
        ' DBNull or zero-length values become DBNull.Value; non-empty values, numbers included,
        ' come back as the same object.
        If IsDBNull(entree) Or Len(entree) = 0 Then
            NullSiVide = DBNull.Value
        Else
            NullSiVide = entree
        End If
    End Function
    'Retourne le contenu de la chaine soumis au controle SQL
    Public Function PreparerPourSQL(ByRef chaine As String) As String
        Dim result As String
        Dim i As Short
        Dim cc As String
        For i = 1 To Len(chaine)
            cc = Microsoft.VisualBasic.Mid(chaine, i, 1)
            Select Case cc
                Case "'" ' un accent
                    result = result & " "
                Case """" ' guillemets droits
                    result = result & " "
                Case Else
                    result = result & Microsoft.VisualBasic.Mid(chaine, i, 1)
            End Select
        Next i
        PreparerPourSQL = result
    End Function
    'Renvoie le nom du programme associé au fichier défini par filesource
    'Ex: filesource = a:\essai\toto.txt renvoie Notepad (Microsoft Windows)
    Public Function ProgrammeAssocie(ByRef filesource As String) As String
        Dim s As String, temp As String
        Dim pos As Integer, i As Short, c As String
        s = Space(260)
        ' FindExecutable reports success with a value above 32; the 260-character buffer holds the
        ' executable path.
        If (FindExecutable(Trim(filesource), "", s) > 32) Then
            temp = Trim(s)
            pos = Len(temp)
            For i = 1 To pos
                c = Mid(temp, i, 1)
                If Asc(c) = 0 Or c = Chr(0) Then
                    ProgrammeAssocie = Microsoft.VisualBasic.Left(temp, i - 1)
                    ' Setting i to pos ends the loop at the first null. If the buffer contains no
                    ' null, the function value is never assigned.
                    i = pos
                End If
            Next
        Else
            ProgrammeAssocie = ""
        End If
    End Function
    ''' <summary>
    ''' CR and LF each become one space, so a CRLF pair gives two spaces; null characters are
    ''' dropped. An empty input returns Nothing.
    ''' </summary>
    Public Function RemplacerCRLFparBlanc(ByRef p As String) As String
        Dim i As Short
        For i = 1 To Len(p)
            Select Case Asc(Microsoft.VisualBasic.Mid(p, i, 1))
                Case 0 'Rien
                Case 13 'CR
                    RemplacerCRLFparBlanc = RemplacerCRLFparBlanc + " "
                Case 10 'LF
                    RemplacerCRLFparBlanc = RemplacerCRLFparBlanc + " "
                Case Else
                    RemplacerCRLFparBlanc = RemplacerCRLFparBlanc + Microsoft.VisualBasic.Mid(p, i, 1)

            End Select
        Next
    End Function
    '1. Appeler une application externe windows32 graphique
    '2. Attendre la fin du processus associé
    '3. Tester par OpenProcess si le process est encore actif
    Public Function ExecutionSynchrone(ByRef pathname As String, ByRef windowsstyle As Integer) As Integer
        Dim pid As Integer, hid As Integer
        pid = Shell(pathname, windowsstyle, False)
        Do
            System.Windows.Forms.Application.DoEvents()
            hid = OpenProcess(&H400, 1, pid)
            If hid <> 0 Then
                CloseHandle(hid)
            End If
        Loop While hid
        ExecutionSynchrone = pid
    End Function
    Public Function SousWindowsNT() As Boolean
        ' Tests the bit for VER_PLATFORM_WIN32_NT in the platform value returned by the DLL.
        If ((GetWinPlatform() And VER_PLATFORM_WIN32_NT)) Then
            SousWindowsNT = True
        Else
            SousWindowsNT = False
        End If
    End Function
    'Effacer un répertoire avec ses fichiers contenus et sous-répertoires
    'Si le dernier caractère du dossier n'est pas "\", il est ajouté.
    Public Sub SuppressionDossier(ByRef Dossier As String)
        On Error Resume Next
        If Microsoft.VisualBasic.Right(Dossier, 1) <> "\" Then Dossier = Dossier + "\"
        Dim dirs() As String
        Dim nbr As Integer, i As Integer
        Dim fic As String = Dir(Dossier, FileAttribute.Directory)
        Do While Len(fic) > 0
            If fic <> "." And fic <> ".." Then
                nbr = nbr + 1
                ReDim Preserve dirs(nbr)
                dirs(nbr) = fic
            End If
            fic = Dir()
        Loop
        For i = 1 To nbr
            SuppressionDossier(Dossier + dirs(i))
        Next
        Kill(Dossier + "*.*")
        RmDir(Dossier)
    End Sub
    'entree = zone TextBox liée à un champ d'une source de données
    'champ null : retourne ""
    Public Function VideSiNull(ByRef entree As Object) As String
        If IsDBNull(entree) Then
            VideSiNull = ""
        Else
            VideSiNull = entree
        End If
    End Function
    'Retourner 0 quand le parametre représente un champ null
    Public Function ZeroSiNull(ByRef entree As Object) As Object
        If IsDBNull(entree) Then
            ZeroSiNull = "0"
        Else
            ZeroSiNull = entree
        End If
    End Function
    ''' <summary>
    ''' A yyyyMMdd string is rearranged to "dd/MM/yyyy" and parsed by CDate with the current
    ''' culture, so the result relies on a day-first culture. Any other length returns the OLE
    ''' Automation zero date.
    ''' </summary>
    Public Function AAAAMMJJ2Date(ByRef p As String) As Date
        If Len(VideSiNull(p)) = 8 Then
            AAAAMMJJ2Date = (CDate(Microsoft.VisualBasic.Right(p, 2) & "/" & Mid(p, 5, 2) & "/" & Microsoft.VisualBasic.Left(p, 4)))
        Else
            AAAAMMJJ2Date = System.DateTime.FromOADate(0)
        End If
    End Function
    'Décomposer une chaine possédant un tiret en ses membres complets
    'exemple: "1-15" devient "1", "2", "3", "4" ... "15"
    'attention, renvoyer au maximum 100 item et retour non signalé
    Public Function JCdecomposerchainerange(ByRef tableau() As String, ByRef nombre As Short, ByRef chaine As String)
        Dim element() As String
        element = Split(chaine, "-")
        If UBound(element) = 1 And IsNumeric(element(0)) And IsNumeric(element(1)) Then
            If Val(element(0)) < Val(element(1)) Then
                If Val(element(1)) - Val(element(0)) > 0 Then
                    nombre = nombre - 1
                    Dim j As Integer
                    For j = element(0) To element(1)
                        nombre = nombre + 1
                        tableau(nombre) = Trim(Str(j))
                        ' Stops after 100 values, with a message, unless the range holds exactly
                        ' 100 values: "1-100" runs silently to the end, while "1-150" stops after
                        ' writing "100".
                        If j >= element(0) + 99 And Not (element(0) + 99 = element(1)) Then
                            MsgBox("Limite à 100 de l'intervalle " & chaine)
                            Exit For
                        End If

                    Next
                Else
                    tableau(nombre) = chaine
                End If
            Else
                tableau(nombre) = chaine
            End If
        Else
            tableau(nombre) = chaine
        End If
    End Function
    ''' <summary>
    ''' Fills resultat(1..n) with the pieces of chaine and then puts the count, as a string, into
    ''' resultat(0); the array must already be large enough. "a;b;;c" with ";" gives "a", "b", "",
    ''' "c" and count "4". A trailing delimiter adds no empty piece. With accepterrange, "1;3-5"
    ''' gives "1", "3", "4", "5".
    ''' </summary>
    Public Function DecomposerChaine(ByRef chaine As String, ByRef delimiteur As String, ByRef resultat() As String, Optional ByRef accepterrange As Boolean = False)
        Dim chainecopy As String
        Dim pos, Nombre As Short
        chainecopy = chaine
        Nombre = 0
        Do
            pos = InStr(chainecopy, delimiteur)
            If pos = 0 Then
                If Len(chainecopy) > 0 Then
                    Nombre = Nombre + 1
                    If accepterrange = False Then
                        resultat(Nombre) = chainecopy
                    ElseIf InStr(1, chainecopy, "-") = 0 Then
                        resultat(Nombre) = chainecopy
                    Else
                        JCdecomposerchainerange(resultat, Nombre, chainecopy)
                    End If
                End If
            Else
                Nombre = Nombre + 1
                If accepterrange = False Then
                    resultat(Nombre) = Microsoft.VisualBasic.Left(chainecopy, pos - 1)
                ElseIf InStr(1, Microsoft.VisualBasic.Left(chainecopy, pos - 1), "-") = 0 Then
                    resultat(Nombre) = Microsoft.VisualBasic.Left(chainecopy, pos - 1)
                Else
                    JCdecomposerchainerange(resultat, Nombre, Microsoft.VisualBasic.Left(chainecopy, pos - 1))
                End If
                ' Keeps only the text after the piece just taken and its delimiter, so
                ' multi-character delimiters work too.
                chainecopy = Microsoft.VisualBasic.Right(chainecopy, Len(chainecopy) - pos - Len(delimiteur) + 1)
            End If
        Loop While pos > 0
        resultat(0) = Nombre
    End Function
    'Obtenir la valeur maximale d'un champ du type numérique ou alphanumérique
    'db: resp. la base associée
    Public Function RécupererIdentMax(ByRef db As DAO.Database, ByRef table As String, ByRef colonne As String, ByRef numerique As Boolean)
        Dim rs As DAO.Recordset
        rs = db.OpenRecordset("select " & colonne & " from " & table & " order by " & colonne & " desc")
        If rs.EOF Then
            If numerique Then
                RécupererIdentMax = 0
            Else
                RécupererIdentMax = ""
            End If
        Else
            RécupererIdentMax = rs.Fields(colonne).Value
        End If
        rs.Close()
    End Function
    ''' <summary>
    ''' Replaces every non-overlapping occurrence from left to right, searching only the remaining
    ''' text, so inserted text is never searched again: "aaa" with "aa" replaced by "b" gives "ba".
    ''' </summary>
    Public Function RemplacerChaine(ByRef chaine As String, ByRef ancien As String, ByRef nouveau As String) As String
        Dim TmpPos As Integer   ' Position of string inside TmpString
        Dim TmpString As String ' Temporary buffer
        TmpString = chaine
        RemplacerChaine = ""
        TmpPos = 0

        ' Process entire string
        Do
            TmpPos = InStr(TmpString, ancien)
            ' String found! Replace it
            If TmpPos Then
                RemplacerChaine = RemplacerChaine + Microsoft.VisualBasic.Left(TmpString, TmpPos - 1)
                RemplacerChaine = RemplacerChaine + nouveau
                ' Change temp buffer
                TmpString = Microsoft.VisualBasic.Right(TmpString, Len(TmpString) - TmpPos + 1 - Len(ancien))
            Else
                ' String not found, update buffer
                RemplacerChaine = RemplacerChaine + TmpString
            End If
        Loop While TmpPos > 0
    End Function
    ''' <summary>
    ''' Reads the whole file, FileLen bytes long, in binary mode into one String and closes the file
    ''' number it was given.
    ''' </summary>
    Public Function LireFichierBinaire(ByRef FileName As String, ByRef FileHandle As Short) As String
        Dim fsize As Integer
        'Obtenir le taille du fichier sous l'UNC
        fsize = FileLen(FileName)
        FileOpen(FileHandle, FileName, OpenMode.Binary)
        LireFichierBinaire = InputString(FileHandle, fsize)
        FileClose(FileHandle)
    End Function
    'Renvoie la date+heure de maintenant convertie en chaine avec millisecondes
    Public Function DateHeureEnMillisecondes() As String
        ' GetLocalTime is used because it gives milliseconds. The output is "dd/MM/yyyy
        ' HH:mm:ss:fff", with a colon, not a dot, before the milliseconds.
        Dim st As SYSTEMTIME
        GetLocalTime(st)
        DateHeureEnMillisecondes = ""
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wDay, "00") & "/"
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wMonth, "00") & "/"
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wYear, "0000") & " "
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wHour, "00") & ":"
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wMinute, "00") & ":"
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wSecond, "00") & ":"
        DateHeureEnMillisecondes = DateHeureEnMillisecondes & Format(st.wMilliseconds, "000")
    End Function

    ''' <summary>
    ''' Blocks the calling thread for the whole delay without pumping messages.
    ''' </summary>
    Public Sub ArreterExecution(ByRef msec As Integer)
        Sleep(msec)
    End Sub
    ''' <summary>
    ''' Waits by tick count while pumping messages, sleeping the given number of milliseconds on
    ''' each pass to reduce CPU use. With 500 and 10, it loops about 50 times until the remaining
    ''' time fin drops to 0 or below. Any runtime error in the tick arithmetic, such as an Integer
    ''' overflow, jumps to Fin and returns at once.
    ''' </summary>
    Public Sub WaitEnMsec(ByVal attente_globale_ms As Integer, ByRef arret_a_chaque_boucle_ms As Integer)
        On Error GoTo Fin
        Dim debut As Integer
        Dim fin As Integer
        debut = GetTickCount() + attente_globale_ms
        Do
            fin = debut - GetTickCount
            ' A remaining time larger than the whole wait means the tick count has gone backwards,
            ' so the deadline is set again from the current tick.
            If fin > attente_globale_ms Then debut = GetTickCount() + attente_globale_ms
            System.Windows.Forms.Application.DoEvents()
            If arret_a_chaque_boucle_ms > 0 Then ArreterExecution(arret_a_chaque_boucle_ms)
        Loop While fin > 0
Fin:
        Exit Sub
    End Sub
    ''' <summary>
    ''' clauseselect is a condition without the WHERE keyword. The value is taken from the first row
    ''' the recordset returns, with no ORDER BY, and is DBNull.Value when no row matches.
    ''' </summary>
    Public Function LireChampTable(ByRef bd As DAO.Database, ByRef table As String, ByRef clauseselect As String, ByRef champ As String) As Object
        Dim strselect As String
        Dim rs As DAO.Recordset
        strselect = "select * from " + table
        If clauseselect <> "" Then strselect = strselect + " where " + clauseselect
        rs = bd.OpenRecordset(strselect)
        If Not rs.EOF Then
            LireChampTable = rs.Fields(champ).Value
        Else
            LireChampTable = DBNull.Value
        End If
        rs.Close()
    End Function
    'Renvoie le numero de version Windows
    Public Function VersionWindows() As String
        Dim info As OSVERSIONINFO
        ' The API uses this size to decide which fields to fill; 156 bytes includes the service
        ' pack fields.
        info.dwOSVersionInfoSize = 156
        info.szCSDVersion = Space(128)
        GetVersionExA(info)
        Select Case info.dwPlatformId
            Case VER_PLATFORM_WIN32s : VersionWindows = "Windows 3.1"
            Case VER_PLATFORM_WIN32_WINDOWS
                Select Case info.dwMinorVersion
                    Case 0 : VersionWindows = "Windows 95"
                    ' This build number is compared on its low 16 bits only.
                    Case 10 : If (info.dwBuildNumber And &HFFFF&) = &H8AE Then VersionWindows = "Windows 98SE" Else VersionWindows = "Windows 98"
                    Case 90 : VersionWindows = "Windows Me"
                End Select
            Case VER_PLATFORM_WIN32_NT
                Select Case info.dwMajorVersion
                    Case 3 : VersionWindows = "Windows NT 3.51"
                    Case 4 : VersionWindows = "Windows NT 4.0"
                    Case 5 : Select Case info.dwMinorVersion
                            Case 0 : VersionWindows = "Windows 2000"
                            Case 1 : VersionWindows = "Windows XP"
                            Case 2 : VersionWindows = "Windows Server 2003"
                        End Select
                    ' A version with no matching case leaves the name as Nothing, and the service
                    ' pack text can still be appended to it.
                    Case 6 : VersionWindows = "Windows Vista"
                End Select
            Case Else : VersionWindows = "Inconnu"
        End Select
        ' Adds the service pack when its major number is nonzero, for example " Service Pack 3.0".
        If VersionWindows <> "Failed" And info.wServicePackMajor Then VersionWindows = VersionWindows & " Service Pack " & Trim(Str(info.wServicePackMajor)) & "." & Trim(Str(info.wServicePackMinor))
    End Function
    ''' <summary>
    ''' Process entry layout for the Toolhelp snapshot functions, with the executable name
    ''' marshalled as a fixed block of 260 characters.
    ''' </summary>
    Private Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        <VBFixedString(260), _
        System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, _
            SizeConst:=260)> _
        Public szexeFile() As Char
    End Structure
End Class
