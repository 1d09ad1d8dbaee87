' The tests share tcini, db_envoi and the forms: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Essai

    ' A new folder of the test's own, in the build folder.
    Function NouveauDossier() As String
        NouveauDossier = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "essai", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(NouveauDossier)
    End Function

    ' Opens frmMain on a tcini of the test's own that holds these lines.
    Function Ouvrir(ByVal ParamArray lignes() As String) As frmMain
        tcini = IO.Path.Combine(NouveauDossier(), "TCmaint.ini")
        IO.File.WriteAllLines(tcini, lignes)
        Ouvrir = New frmMain
        Ouvrir.Show()
    End Function

    ' Runs sql on the base file b and returns the first column of the first row.
    Function Lire(ByVal b As String, ByVal sql As String) As Object
        Using cnx As New SqliteConnection("Data Source=" & b)
            cnx.Open()
            Using cmd As SqliteCommand = cnx.CreateCommand()
                cmd.CommandText = sql
                Lire = cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A base made from stubs/schema.sql, then these rows.
    Function NouvelleBase(ByVal lignes As String) As String
        NouvelleBase = IO.Path.Combine(NouveauDossier(), "envoi.mdb")
        Lire(NouvelleBase, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) & lignes)
    End Function

    Function Fichier(ByVal dossier As String, ByVal nom As String, Optional ByVal texte As String = "") As String
        Fichier = IO.Path.Combine(dossier, nom)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Fichier))
        IO.File.WriteAllText(Fichier, texte)
    End Function

End Module
