' Stand-in for the DAO library: the members that TCmaint calls, handing on to an SQLite file
' through Mono.Data.Sqlite.

Namespace DAO

    Public Class DBEngine

        Private Function Connecter(ByVal Name As String) As SqliteConnection
            If Not IO.File.Exists(Name) Then
                Throw New IO.FileNotFoundException("Base introuvable : " & Name, Name)
            End If
            Connecter = New SqliteConnection("Data Source=" & Name)
            Connecter.Open()
        End Function

        Public Function OpenDatabase(ByVal Name As String) As Database
            OpenDatabase = New Database(Connecter(Name))
        End Function

        ' Writes a compacted copy of SrcName into DstName.
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String)
            Dim db As Database = OpenDatabase(SrcName)
            Try
                Dim qd As QueryDef = db.CreateQueryDef("", "vacuum into [dst]")
                qd.Parameters("dst").Value = DstName
                qd.Execute()
            Finally
                db.Close()
            End Try
        End Sub

        ' Checks the file and rebuilds its indexes; an error on a file that is not a base.
        Public Sub RepairDatabase(ByVal Name As String)
            Dim db As Database = OpenDatabase(Name)
            Try
                Dim rs As Recordset = db.OpenRecordset("pragma integrity_check")
                ' A damaged file is only reported in this stub, unlike DAO's RepairDatabase, which
                ' tries to repair it.
                If rs.Fields(0).Value <> "ok" Then
                    Throw New InvalidOperationException("Base endommagée : " & rs.Fields(0).Value)
                End If
                db.CreateQueryDef("", "reindex").Execute()
            Finally
                db.Close()
            End Try
        End Sub

    End Class

    Public Class Database

        Private ReadOnly cnx As SqliteConnection

        Friend Sub New(ByVal c As SqliteConnection)
            cnx = c
        End Sub

        Public Function OpenRecordset(ByVal Source As String) As Recordset
            Dim t As New DataTable
            Using da As New SqliteDataAdapter(Source, cnx)
                da.Fill(t)
            End Using
            OpenRecordset = New Recordset(t)
        End Function

        ' Bracketed names in SQLText are the query's parameters.
        Public Function CreateQueryDef(ByVal Name As String, ByVal SQLText As String) As QueryDef
            CreateQueryDef = New QueryDef(cnx.CreateCommand(), SQLText)
        End Function

        Public Sub Close()
            cnx.Close()
        End Sub

    End Class

    Public Class QueryDef

        Private ReadOnly cmd As SqliteCommand
        Public ReadOnly Property RecordsAffected As Integer

        Friend Sub New(ByVal c As SqliteCommand, ByVal SQLText As String)
            cmd = c
            ' Every bracketed word becomes a parameter in this stub; in DAO, a bracketed name that
            ' matches a field of the tables is that field, and only the other names are
            ' parameters.
            cmd.CommandText = Text.RegularExpressions.Regex.Replace(SQLText, "\[(\w+)\]",
                Function(m)
                    If Not cmd.Parameters.Contains("@" & m.Groups(1).Value) Then
                        cmd.Parameters.Add(New SqliteParameter("@" & m.Groups(1).Value))
                    End If
                    Return "@" & m.Groups(1).Value
                End Function)
        End Sub

        Public ReadOnly Property Parameters(ByVal Name As String) As Field
            Get
                Parameters = New Field(Function() cmd.Parameters("@" & Name).Value, Sub(v) cmd.Parameters("@" & Name).Value = v)
            End Get
        End Property

        Public Sub Execute()
            _RecordsAffected = cmd.ExecuteNonQuery()
        End Sub

    End Class

    Public Class Recordset

        Private ReadOnly t As DataTable
        Private pos As Integer

        Friend Sub New(ByVal table As DataTable)
            t = table
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                EOF = pos >= t.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            pos = pos + 1
        End Sub

        Public ReadOnly Property Fields(ByVal Index As Object) As Field
            Get
                Dim r As DataRow = t.Rows(pos)
                Fields = New Field(Function() r(Index), Nothing)
            End Get
        End Property

        Public Sub Close()
            t.Clear()
        End Sub

    End Class

    ' A field of a Recordset row, or a parameter of a QueryDef.
    Public Class Field

        Private ReadOnly lire As Func(Of Object)
        Private ReadOnly ecrire As Action(Of Object)

        Friend Sub New(ByVal l As Func(Of Object), ByVal e As Action(Of Object))
            lire = l
            ecrire = e
        End Sub

        Public Property Value As Object
            Get
                Value = lire()
            End Get
            Set(ByVal v As Object)
                ecrire(v)
            End Set
        End Property

    End Class

End Namespace
