' Test helpers: reloads the schema and the test data before each test, and creates the entity as the
' example joins it.
Imports System.Globalization
Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb

    Public Const DITTA As String = "PROVA"

    Private Function Root() As String
        Dim strDir As String = AppContext.BaseDirectory
        ' The loop climbs from the build folder to the one holding SytaVan.sln, and db and
        ' tests/data are found from there.
        Do Until File.Exists(Path.Combine(strDir, "SytaVan.sln"))
            strDir = Path.GetDirectoryName(strDir)
        Loop
        Return strDir
    End Function

    ''' <summary>Recreates every table and loads the files of tests/data in name order.</summary>
    Public Sub Reset()
        ' Dropping the schema with CASCADE removes every table and its rows. Each test therefore
        ' starts from schema.sql and the data files alone, all sent as one command.
        Dim strSql As String = "DROP SCHEMA public CASCADE; CREATE SCHEMA public;" & File.ReadAllText(Path.Combine(Root, "db", "schema.sql"))
        ' Ordinal order keeps the load sequence independent of the it-IT culture that NewEntity
        ' sets.
        For Each strFile As String In Directory.GetFiles(Path.Combine(Root, "tests", "data"), "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal)
            strSql &= File.ReadAllText(strFile)
        Next
        Exec(strSql)
    End Sub

    Public Sub Exec(ByVal strSql As String, ByVal ParamArray aParams() As Object)
        ' Each call opens its own connection from the SYTAVAN_DB variable, so no transaction spans
        ' two calls.
        Using oConn As New NpgsqlConnection(Environment.GetEnvironmentVariable("SYTAVAN_DB"))
            oConn.Open()
            Using oCmd As New NpgsqlCommand(strSql, oConn)
                For i As Integer = 0 To aParams.Length - 1
                    ' Parameters are named p0, p1… by position, to match @p0, @p1 in the SQL text.
                    oCmd.Parameters.AddWithValue("p" & i, aParams(i))
                Next
                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Query(ByVal strSql As String, ByVal ParamArray aParams() As Object) As DataTable
        Using oConn As New NpgsqlConnection(Environment.GetEnvironmentVariable("SYTAVAN_DB"))
            oConn.Open()
            Using oCmd As New NpgsqlCommand(strSql, oConn)
                For i As Integer = 0 To aParams.Length - 1
                    oCmd.Parameters.AddWithValue("p" & i, aParams(i))
                Next
                Dim dtt As New DataTable
                ' Load reads the whole result before the connection closes.
                dtt.Load(oCmd.ExecuteReader)
                Return dtt
            End Using
        End Using
    End Function

    ''' <summary>The entity created, joined and initialised as the example does; events go to aEvents.</summary>
    Public Function NewEntity(ByVal aEvents As List(Of String)) As CLEVEPNFA
        Dim oCulture As New CultureInfo("it-IT")
        ' With Italian culture, the tests compare dates as 28/02/2026 and amounts with a decimal
        ' comma, such as 553,33.
        CultureInfo.CurrentCulture = oCulture
        CultureInfo.CurrentUICulture = oCulture
        CLN__STD.bGestErrorCallThrow = False
        Dim oCle As New CLEVEPNFA
        ' Each event goes to the caller's list as "event: message".
        AddHandler oCle.RemoteEvent, Sub(sender As Object, ByRef e As NTSEventArgs) aEvents.Add(e.strEvent & ": " & e.strMessage)
        ' If Init fails, the test stops here.
        Assert.True(oCle.Init(New CLE__APP With {.Ditta = DITTA}, Nothing, New CLELBMENU, "", False, "", ""))
        Return oCle
    End Function

End Module
