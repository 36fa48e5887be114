Imports System.IO

<Collection("web")>
Public Class DbTests
    Private ReadOnly _web As WebHost
    Private ReadOnly _db As MariaDb
    ''' <summary>
    ''' Shared, so every test instance in this class uses the same SQLite file path for the whole
    ''' run; J21 and J23 both use connection index 1 and so point at this one file, while the GUID
    ''' in the name keeps separate runs from sharing it.
    ''' </summary>
    Private Shared ReadOnly SqliteFile As String = Path.Combine(Path.GetTempPath(), "hbv_" & Guid.NewGuid().ToString("N") & ".sqlite")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the two fields are per test while the WebHost
    ''' and MariaDb objects passed in are supplied by xUnit and shared across tests.
    ''' </summary>
    Public Sub New(web As WebHost, db As MariaDb)
        _web = web
        _db = db
    End Sub

    ''' <summary>Runs a database job on the test site (connection index idx) and reads its name=value lines.</summary>
    Private Function Job(name As String, Optional idx As Integer = 0, Optional port As Integer = 0) As Dictionary(Of String, String)
        ' Each call gets its own table name, "t" plus the first 8 hex digits of a fresh GUID (for
        ' example "t3f2a9c1b"), so jobs never collide on the shared MariaDB; the name is masked
        ' back to "TABLE" when the reply is parsed.
        Dim table As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A port of 0 means the MariaDb fixture's port; J23 passes another port so the job targets
        ' one where the database is not reached. Only the SQLite path is escaped, since it is the
        ' only value that can hold path separators or drive colons.
        Dim reply As WebHost.Reply = _web.Fetch(String.Format("job.aspx?job={0}&port={1}&sqlite={2}&idx={3}&table={4}", name, If(port = 0, _db.Port, port), Uri.EscapeDataString(SqliteFile), idx, table))
        ' On a non-200 reply the failure message is the body with markup tags and brace-delimited
        ' blocks blanked out, so the server's error text stays readable in the test output.
        Assert.True(reply.Status = 200, Text.RegularExpressions.Regex.Replace(reply.Body, "<[^>]+>|\{[^}]*\}", " "))
        Dim values As New Dictionary(Of String, String)
        ' The body is split on LF only, and every line must contain "=": a line without one makes
        ' IndexOf return -1 and Substring(0, -1) throw.
        For Each line As String In reply.Body.Split(ChrW(10))
            ' The key ends at the first "=", so values may themselves contain "="; a repeated key
            ' overwrites the earlier value. For example "class=Public Class t3f2a9c1b<br>..." is
            ' stored under "class" as "Public Class TABLE<br>...".
            values(line.Substring(0, line.IndexOf("="c))) = line.Substring(line.IndexOf("="c) + 1).Replace(table, "TABLE")
        Next
        Return values
    End Function

    <Fact>
    Public Sub J16_GenericClassFromTable()
        Assert.Equal("Public Class TABLE<br>Public Property GUID As String<br>Public Property name As String<br>Public Property age As Int32<br>Public Property flag As Boolean<br>End Class", Job("J16")("class"))
    End Sub

    <Fact>
    Public Sub J17_ConnectionSettings()
        ' The arguments line up with the expected string below: host, port, database, user,
        ' password, 15 as Connect Timeout, True as Pooling and False as Unicode.
        Dim mysql As String = SQL2.BuildConnectionString_MYSQL("127.0.0.1", 3306, "shop", "user", "pw", 15, True, False)
        Assert.Equal("provider=MySQL; Host=127.0.0.1; Port=3306; Database=shop; User=user; Pwd=pw; Connect Timeout=15; Pooling=true; Unicode=false", mysql)
        Assert.Equal("provider=SQLite; FailIfMissing=false; Locking=Normal; Data Source=/tmp/a.db;", SQL2.BuildConnectionString_SQLITE("/tmp/a.db"))
        Assert.Equal("provider=MS Access; Data Source=/tmp/a.mdb;", SQL2.BuildConnectionString_OLEDB("/tmp/a.mdb"))
        ' Database is expected to come from the Database= part of the connection string, here
        ' "shop".
        Dim conn As New SQL2.DB_Connection(3, "srv", SQL2.dbTypes.MySQL, mysql)
        Assert.Equal("shop", conn.Database)

        Dim file As String = Path.GetTempFileName()
        ' The target file already exists with non-XML content, so SaveDbConnections is expected to
        ' succeed writing over it rather than needing to parse it.
        IO.File.WriteAllText(file, "not xml")
        ' The password holds "&" and "<", so the equality at read(2) checks that XML-special
        ' characters survive the save and read round trip unchanged.
        Dim amp As String = SQL2.BuildConnectionString_MYSQL("127.0.0.1", 3306, "shop", "user", "p&w<x", 15, True, False)
        Assert.True(SQL2.SaveDbConnections(file, "config", New List(Of SQL2.DB_Connection) From {conn, New SQL2.DB_Connection(4, "lite", SQL2.dbTypes.SQLite, SQL2.BuildConnectionString_SQLITE("/tmp/a.db")), New SQL2.DB_Connection(5, "amp", SQL2.dbTypes.MySQL, amp)}))
        Dim ex As Exception = Nothing
        ' The list is expected back in saved order: index 0 is "srv", 1 the SQLite entry, 2 the
        ' "amp" entry.
        Dim read As List(Of SQL2.DB_Connection) = SQL2.ReadDbConnections(file, "config", ex)
        Assert.Null(ex)
        Assert.Equal(3, read.Count)
        Assert.Equal(amp, read(2).ConnectionString)
        Assert.Equal("srv", read(0).ServerID)
        Assert.Equal(mysql, read(0).ConnectionString)
        Assert.Equal(SQL2.dbTypes.SQLite, read(1).DBType)
        ' A missing file is expected to give an empty list rather than throw; ex was Nothing after
        ' the successful read, so the NotNull check shows this call set it.
        Assert.Empty(SQL2.ReadDbConnections(Path.Combine(Path.GetTempPath(), "missing.xml"), "config", ex))
        Assert.NotNull(ex)
    End Sub

    <Fact>
    Public Sub J18_Reads_On_MariaDB()
        Dim r As Dictionary(Of String, String) = Job("J18")
        Assert.Equal("3", r("condition"))
        Assert.Equal("2", r("conditionList"))
        Assert.Equal("2", r("limit"))
        Assert.Equal("Eve,Ann", r("ordered"))
        Assert.Equal("3", r("orderedList"))
        Assert.Equal("Ann,Eve", r("page"))
        Assert.Equal("2", r("pageList"))
        Assert.Equal("Ann", r("rowByGuid"))
        Assert.Equal("g2", r("rowByAge"))
        Assert.Equal("Eve", r("rowByCondition"))
        Assert.Equal("3", r("count"))
        ' The expectations below show how NULLs come back: a NULL scalar as 0, a NULL name as an
        ' empty string between brackets, a NULL age as 0 and a NULL date as 1899-12-31.
        Assert.Equal("0", r("scalarNull"))
        Assert.Equal("41", r("scalarQuery"))
        Assert.Equal("4", r("emptyRow"))
        Assert.Equal("people,total,4", r("dataSet"))
        Assert.Equal("[]", r("nullName"))
        Assert.Equal("0", r("nullAge"))
        Assert.Equal("1899-12-31", r("nullBorn"))
        Assert.Equal("2001-03-04 05:06:07", r("born"))
        Assert.Equal("Bob", r("scalar"))
        Assert.Equal("g1,g2,g3,g4", r("list"))
    End Sub

    <Fact>
    Public Sub J19_Writes_On_MariaDB()
        Dim r As Dictionary(Of String, String) = Job("J19")
        Assert.Equal("True", r("insertArrayList"))
        ' 32 is the length of a GUID written as hex digits without hyphens.
        Assert.Equal("32", r("annGuidLength"))
        Assert.Equal("True", r("updateArrayList"))
        Assert.Equal("31", r("annAge"))
        Assert.Equal("True", r("insertList"))
        ' A key holding an apostrophe must round-trip, so the helpers must quote it properly in
        ' the SQL they build.
        Assert.Equal("O'Neil", r("quotedKey"))
        Assert.Equal("True", r("updateList"))
        Assert.Equal("True", r("insertGeneric"))
        Assert.Equal("True", r("updateGeneric"))
        Assert.Equal("Gen28", r("generic"))
        Assert.Equal("True", r("saveMulti"))
        Assert.Equal("True", r("updateMulti"))
        Assert.Equal("11,12,13", r("multiAges"))
        Assert.Equal("True", r("deleteOne"))
        Assert.Equal("True", r("deleteList"))
        Assert.Equal("True", r("deleteCondition"))
        Assert.Equal("Ann", r("left"))
        Assert.Equal("2", r("logged"))
        Assert.Equal("True", r("deleteNumbers"))
        Assert.Equal("2", r("numbersLeft"))
        Assert.Equal("True", r("clear"))
        Assert.Equal("0", r("cleared"))
        Assert.Equal("True", r("drop"))
        Assert.Equal("0", r("dropped"))
    End Sub

    <Fact>
    Public Sub J20_Schema_On_MariaDB()
        Dim r As Dictionary(Of String, String) = Job("J20")
        Assert.Equal("GUID,name,changed", r("created"))
        ' The added column "age" is expected right after GUID, not at the end of the column list.
        Assert.Equal("GUID,age,name,changed", r("added"))
        Assert.Equal("0", r("defaultAge"))
        Assert.Equal("1", r("timestamped"))
        Assert.Equal("GUID", r("keys"))
        Assert.Equal("GUID,name", r("keys2"))
        Assert.Equal("1", r("unique"))
        Assert.Equal("GUID,name,changed", r("dropped"))
    End Sub

    <Fact>
    Public Sub J21_SQLite()
        ' Index 1 selects the SQLite connection on the job side, as J23 confirms ("lite", SQLite).
        Dim r As Dictionary(Of String, String) = Job("J21", 1)
        Assert.Equal("GUID,name,age,birthdate", r("columns"))
        Assert.Equal("True", r("insert"))
        Assert.Equal("True", r("update"))
        Assert.Equal("2", r("count"))
        Assert.Equal("2001-03-04 12:00", r("birthdate"))
        Assert.Equal("DateTime", r("birthdateType"))
        Assert.Equal("21", r("age"))
        Assert.Equal("2001-03-04", r("scalarDate"))
        Assert.Equal("0", r("nullName"))
        Assert.Equal("Ann,Bob", r("list"))
        Assert.Equal("True", r("delete"))
        Assert.Equal("1", r("left"))
    End Sub

    <Fact>
    Public Sub J22_CreateADODatabase_Through_ADOX()
        Dim file As String = Path.Combine(Path.GetTempPath(), "hbv_" & Guid.NewGuid().ToString("N") & ".mdb")
        Dim err As String = ""
        ' The second create on an existing file is expected to return False while leaving err
        ' empty, so a refusal here carries no error text.
        Assert.True(SQL2.CreateADODatabase(file, err))
        Assert.False(SQL2.CreateADODatabase(file, err))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub J23_ConnectionChoice()
        Dim sqlite As Dictionary(Of String, String) = Job("J23", 1)
        Assert.Equal("SQLite", sqlite("type"))
        Assert.Equal("lite", sqlite("conn"))
        Assert.Equal("Open", sqlite("open"))
        Assert.Equal("provider=SQLite", sqlite("provider"))
        ' Index 7 has no configured connection: the type reads NotSet and the name "none", yet the
        ' provider falls back to MySQL and is still reachable.
        Dim fallback As Dictionary(Of String, String) = Job("J23", 7)
        Assert.Equal("NotSet", fallback("type"))
        Assert.Equal("none", fallback("conn"))
        Assert.Equal("provider=MySQL", fallback("provider"))
        Assert.Equal("True", fallback("accessible"))
        ' Index 0 with the port from WebHost.FreePort aims the MySQL connection at a port where it
        ' is expected to stay Closed and not accessible.
        Dim closed As Dictionary(Of String, String) = Job("J23", 0, WebHost.FreePort())
        Assert.Equal("Closed", closed("open"))
        Assert.Equal("False", closed("accessible"))
    End Sub
End Class
