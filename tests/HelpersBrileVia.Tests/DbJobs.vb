Imports System.Web

''' <summary>
''' The test site's database jobs: the connections are put in Application and the chosen index in
''' Session, as a site does, then SQL2 is called; each result is written as a "name=value" line.
''' </summary>
Public Class DbJobs
    ''' <summary>
    ''' The property names match the GUID, name and age columns of the J19 table, so SaveRow can be
    ''' given an instance directly.
    ''' </summary>
    Public Class Person
        Public Property GUID As String
        Public Property name As String
        Public Property age As Integer
    End Class

    ''' <summary>
    ''' q carries the job code, the table name, the MySQL port, the SQLite file path and the index
    ''' of the connection to use.
    ''' </summary>
    Public Shared Sub Handle(context As HttpContext, q As Specialized.NameValueCollection)
        ' Index 0 is MySQL on the local host in database hbv as root. Index 1 is the SQLite file
        ' named in q.
        Dim conns As New List(Of SQL2.DB_Connection) From {
            New SQL2.DB_Connection(0, "maria", SQL2.dbTypes.MySQL, SQL2.BuildConnectionString_MYSQL("127.0.0.1", CInt(q("port")), "hbv", "root", "", 10, True, True)),
            New SQL2.DB_Connection(1, "lite", SQL2.dbTypes.SQLite, SQL2.BuildConnectionString_SQLITE(q("sqlite")))}
        ' Both values must be in place before any SQL2 call, since SQL2 picks its connection from
        ' the Application list by the Session index.
        context.Application(SQL2.appVars_dbConnections) = conns
        context.Session(SQL2.sessVars_dbConnectionIndex) = q("idx")
        Dim out As New List(Of String)
        ' Convert.ToString turns Nothing and DBNull into an empty string, so a missing value
        ' prints as "name=".
        Dim put = Sub(name As String, value As Object) out.Add(name & "=" & Convert.ToString(value))
        Dim table As String = q("table")

        ' An unknown job code adds no lines, so the response body is empty.
        Select Case q("job")
            Case "J16"
                SQL2.ExecuteCommand(String.Format("CREATE TABLE {0} (GUID VARCHAR(32) NOT NULL PRIMARY KEY, name VARCHAR(45), age INT, flag TINYINT(1))", table))
                ' The class source is generated from the schema of the table just created.
                put("class", Data.CreateGenericClassFromDbTable(table, True))
            Case "J18"
                SQL2.ExecuteCommand(String.Format("CREATE TABLE {0} (GUID VARCHAR(32) NOT NULL PRIMARY KEY, name VARCHAR(45) NULL, age INT NULL, born DATETIME NULL)", table))
                SQL2.ExecuteCommand(String.Format("INSERT INTO {0} VALUES ('g1','Ann',30,'2001-03-04 05:06:07'),('g2','Bob',25,NULL),('g3',NULL,NULL,NULL),('g4','Eve',41,NULL)", table))
                ' Of the four rows, age>20 matches g1, g2 and g4. g3's NULL age fails every
                ' comparison.
                put("condition", SQL2.SELECT_FROM_TABLE(table, "age>20").Rows.Count)
                put("conditionList", SQL2.SELECT_FROM_TABLE(table, New ArrayList From {"age>20", "name<>'Bob'"}).Rows.Count)
                put("limit", SQL2.SELECT_FROM_TABLE(table, "age>20", "2").Rows.Count)
                ' r(0) is the first column of each row. CStr would throw on DBNull, and age>0
                ' keeps g3, whose fields are all NULL, out of these results.
                put("ordered", String.Join(",", SQL2.SELECT_FROM_TABLE(table, "name", "age", SQL2.OrderBY.DESC, "age>0", 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
                put("orderedList", SQL2.SELECT_FROM_TABLE(table, "name", "age", SQL2.OrderBY.ASC, New ArrayList From {"age>0"}).Rows.Count)
                put("page", String.Join(",", SQL2.SELECT_FROM_TABLE(table, "name", "age", SQL2.OrderBY.ASC, "age>0", 1, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))))
                put("pageList", SQL2.SELECT_FROM_TABLE(table, "name", "age", SQL2.OrderBY.ASC, New ArrayList, 2, 5).Rows.Count)
                put("rowByGuid", SQL2.SELECT_ROW_FROM_TABLE(table, "g1")("name"))
                put("rowByAge", SQL2.SELECT_ROW_FROM_TABLE(table, "25", "age", "name='Bob'")("GUID"))
                put("rowByCondition", SQL2.SELECT_ROW_FROM_TABLE(table, "age=41", True)("name"))
                ' age IS NOT NULL holds for g1, g2 and g4.
                put("count", SQL2.SELECT_COUNT_FROM_TABLE(table, "age IS NOT NULL"))
                ' g3's age is NULL, so this shows what the scalar call returns for NULL when asked
                ' for an Integer.
                put("scalarNull", SQL2.SELECT_SCALAR_FROM_TABLE(table, "age", "GUID='g3'", GetType(Integer)))
                ' MAX over 30, 25 and 41 is 41; the aggregate skips the NULL.
                put("scalarQuery", SQL2.SELECT_SCALAR_FROM_TABLE("SELECT MAX(age) FROM " & table, GetType(Integer)))
                put("emptyRow", SQL2.SELECT_EMPTY_ROW_FROM_TABLE(table).Table.Columns.Count)
                ' Two statements in one command give two result tables, named in order from the
                ' array. The second holds COUNT(*) = 4.
                Dim ds As DataSet = SQL2.GetDataSet(String.Format("SELECT * FROM {0}; SELECT COUNT(*) FROM {0}", table), {"people", "total"})
                put("dataSet", ds.Tables(0).TableName & "," & ds.Tables(1).TableName & "," & ds.Tables(1).Rows(0)(0))
                Dim nullRow As DataRow = SQL2.GetDataRow(String.Format("SELECT * FROM {0} WHERE GUID='g3'", table))
                ' CStr and CDate throw on DBNull, so these lines only succeed if GetDataRow has
                ' replaced g3's NULLs. The brackets make an empty name visible.
                put("nullName", "[" & CStr(nullRow("name")) & "]")
                put("nullAge", nullRow("age"))
                put("nullBorn", CDate(nullRow("born")).ToString("yyyy-MM-dd"))
                ' The time part is printed to check that g1's DATETIME survives to the second.
                put("born", CDate(SQL2.GetDataTable(String.Format("SELECT born FROM {0} WHERE GUID='g1'", table)).Rows(0)(0)).ToString("yyyy-MM-dd HH:mm:ss"))
                put("scalar", SQL2.GetScalar("SELECT name FROM " & table & " WHERE GUID='g2'"))
                ' The list holds g1 to g4 in order, including g3, whose other fields are NULL.
                put("list", String.Join(",", SQL2.GetArrayList("SELECT GUID FROM " & table & " ORDER BY GUID").ToArray()))
            Case "J19"
                ' The NOT NULL defaults on name and age let an insert leave those columns out.
                SQL2.ExecuteCommand(String.Format("CREATE TABLE {0} (GUID VARCHAR(32) NOT NULL PRIMARY KEY, name VARCHAR(45) NOT NULL DEFAULT '', age INT NOT NULL DEFAULT 0)", table))
                SQL2.ExecuteCommand(String.Format("CREATE TABLE {0}_num (id INT NOT NULL PRIMARY KEY, v VARCHAR(10))", table))
                ' The _log table receives rows while WriteDbLogs is on below, and its
                ' callerFunction column is counted later.
                SQL2.ExecuteCommand(String.Format("CREATE TABLE {0}_log (GUID VARCHAR(32) NOT NULL PRIMARY KEY, agentGUID VARCHAR(32), callerFunction VARCHAR(255), dbTable VARCHAR(255), sqlQuery TEXT)", table))
                ' No GUID field is passed, yet GUID is a NOT NULL key, so the row's GUID comes
                ' from SaveRow. It is read back by name and must fit VARCHAR(32).
                put("insertArrayList", SQL2.SaveRow(table, New ArrayList From {New SQL2.FieldValue("name", "Ann"), New SQL2.FieldValue("age", 30)}, "GUID", "", False))
                Dim annGuid As String = CStr(SQL2.GetScalar(String.Format("SELECT GUID FROM {0} WHERE name='Ann'", table)))
                put("annGuidLength", annGuid.Length)
                put("updateArrayList", SQL2.SaveRow(table, New ArrayList From {New SQL2.FieldValue("age", 31)}, "GUID", annGuid, False))
                put("annAge", SQL2.GetScalar(String.Format("SELECT age FROM {0} WHERE GUID='{1}'", table, annGuid)))
                ' The key contains a quote, so both the value and the key lookup must be escaped
                ' for the statement to run.
                put("insertList", SQL2.SaveRow(table, New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "o'neil"), New SQL2.FieldValue("name", "O'Neil")}, "GUID", "o'neil", False))
                put("quotedKey", SQL2.SELECT_ROW_FROM_TABLE(table, "o'neil")("name"))
                put("updateList", SQL2.SaveRow(table, New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("age", 50)}, "GUID", "o'neil", False))
                ' The object is saved through its properties. The second call with the same key p1
                ' updates it, so CONCAT should give "Gen28".
                put("insertGeneric", SQL2.SaveRow(table, New Person With {.GUID = "p1", .name = "Gen", .age = 7}, "GUID", "p1", False))
                put("updateGeneric", SQL2.SaveRow(table, New Person With {.GUID = "p1", .name = "Gen2", .age = 8}, "GUID", "p1", False))
                put("generic", SQL2.GetScalar(String.Format("SELECT CONCAT(name, age) FROM {0} WHERE GUID='p1'", table)))
                Dim count As Integer
                ' count is passed ByRef, is filled by the call, and is reused by UpdateMultiRows.
                put("saveMulti", SQL2.SaveMultiRows(table, New List(Of List(Of SQL2.FieldValue)) From {
                    New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "m1"), New SQL2.FieldValue("name", "M1")},
                    New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "m2"), New SQL2.FieldValue("name", "M2")}}, "GUID", GetType(String), count))
                put("saveMultiCount", count)
                ' The m3 row does not exist and carries a nickname column the table lacks.
                ' multiAges shows how that row is treated.
                put("updateMulti", SQL2.UpdateMultiRows(table, New List(Of List(Of SQL2.FieldValue)) From {
                    New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "m1"), New SQL2.FieldValue("age", 11)},
                    New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "m2"), New SQL2.FieldValue("age", 12)},
                    New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "m3"), New SQL2.FieldValue("age", 13), New SQL2.FieldValue("nickname", "x")}}, "GUID", GetType(String), count))
                put("multiAges", String.Join(",", SQL2.GetArrayList(String.Format("SELECT age FROM {0} WHERE GUID IN ('m1','m2','m3') ORDER BY GUID", table)).ToArray()))
                ' Logging is shared state on SQL2. It stays on for the three deletes only, each
                ' tagged with CallerFunction J19 and written to the _log table, and is then
                ' switched off.
                SQL2.WriteDbLogs = True
                SQL2.DbLogsTableName = table & "_log"
                SQL2.CallerFunction = "J19"
                put("deleteOne", SQL2.DELETE_FROM_TABLE(table, "m1"))
                put("deleteList", SQL2.DELETE_FROM_TABLE(table, New ArrayList From {"m2", "m3", "o'neil"}))
                ' A StringBuilder argument is taken as a condition instead of a key.
                put("deleteCondition", SQL2.DELETE_FROM_TABLE(table, New Text.StringBuilder("name='Gen2'")))
                SQL2.WriteDbLogs = False
                put("left", String.Join(",", SQL2.GetArrayList("SELECT name FROM " & table).ToArray()))
                ' This counts the log rows written while logging was on.
                put("logged", SQL2.SELECT_COUNT_FROM_TABLE(table & "_log", "callerFunction='J19'"))
                SQL2.ExecuteCommand(String.Format("INSERT INTO {0}_num VALUES (1,'a'),(2,'b'),(3,'c')", table))
                ' The third argument names the key column id. Removing 1 and 3 from 1, 2, 3 should
                ' leave 2.
                put("deleteNumbers", SQL2.DELETE_FROM_TABLE(table & "_num", New ArrayList From {1, 3}, "id"))
                put("numbersLeft", String.Join(",", SQL2.GetArrayList("SELECT id FROM " & table & "_num").ToArray()))
                put("clear", SQL2.CLEAR_TABLE(table & "_num"))
                ' An empty condition counts all rows, which CLEAR_TABLE should have brought to 0.
                put("cleared", SQL2.SELECT_COUNT_FROM_TABLE(table & "_num", ""))
                put("drop", SQL2.DROP_TABLE(table & "_num"))
                ' information_schema belongs to the MySQL catalogue, so this drop check relies on
                ' the MySQL connection.
                put("dropped", SQL2.SELECT_COUNT_FROM_TABLE("information_schema.TABLES", String.Format("TABLE_NAME='{0}_num'", table)))
            Case "J20"
                Dim fields As New ArrayList From {
                    New SQL2.MySQL.CheckDB.TableField("GUID", SQL2.MySQL.CheckDB.FieldType.varchar_32, "", inIsPrimaryKey:=True),
                    New SQL2.MySQL.CheckDB.TableField("name", SQL2.MySQL.CheckDB.FieldType.varchar_45, ""),
                    New SQL2.MySQL.CheckDB.TableField("changed", SQL2.MySQL.CheckDB.FieldType.timestamp, "")}
                ' CheckDBTable takes MySQL TableField definitions here and SQLite ones in J21. On
                ' this first call it creates the table.
                SQL2.CheckDBTable(table, fields)
                put("created", String.Join(",", SQL2.SELECT_FROM_TABLE_LIMIT_0(table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                ' age is added to the list so that the next CheckTable finds it missing from the
                ' existing table and adds it.
                fields.Add(New SQL2.MySQL.CheckDB.TableField("age", SQL2.MySQL.CheckDB.FieldType.int_10_unsigned, "GUID"))
                SQL2.MySQL.CheckDB.CheckTable(table, fields)
                put("added", String.Join(",", SQL2.SELECT_FROM_TABLE_LIMIT_0(table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                SQL2.ExecuteCommand(String.Format("INSERT INTO {0} (GUID, name) VALUES ('a', 'x')", table))
                ' The insert names only GUID and name, so age shows the column's default.
                put("defaultAge", SQL2.GetScalar("SELECT age FROM " & table))
                put("timestamped", SQL2.SELECT_COUNT_FROM_TABLE(table, "changed IS NOT NULL"))
                ' The keys are read before and after AddPrimaryKeys widens the key to GUID and
                ' name.
                put("keys", String.Join(",", SQL2.MySQL.CheckDB.GetPrimaryKeys(table).ToArray()))
                SQL2.MySQL.CheckDB.AddPrimaryKeys(table, New ArrayList From {"GUID", "name"})
                put("keys2", String.Join(",", SQL2.MySQL.CheckDB.GetPrimaryKeys(table).ToArray()))
                SQL2.MySQL.CheckDB.AddUniqueIndex(table, "ux_age", New ArrayList From {"age"})
                ' hbv is the database named in the MySQL connection string.
                put("unique", SQL2.SELECT_COUNT_FROM_TABLE("information_schema.TABLE_CONSTRAINTS", String.Format("TABLE_SCHEMA='hbv' AND TABLE_NAME='{0}' AND CONSTRAINT_TYPE='UNIQUE'", table)))
                SQL2.MySQL.CheckDB.DropColumn("hbv", table, "age")
                put("dropped", String.Join(",", SQL2.SELECT_FROM_TABLE_LIMIT_0(table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            Case "J21"
                Dim fields As New ArrayList From {
                    New SQL2.SQLite.CheckDB.TableField("GUID", SQL2.SQLite.CheckDB.FieldType.TEXT, "", True),
                    New SQL2.SQLite.CheckDB.TableField("name", SQL2.SQLite.CheckDB.FieldType.TEXT, ""),
                    New SQL2.SQLite.CheckDB.TableField("birthdate", SQL2.SQLite.CheckDB.FieldType.FLOAT, "")}
                ' The second CheckDBTable call runs against the now existing table, with age added
                ' to the list.
                SQL2.CheckDBTable(table, fields)
                fields.Add(New SQL2.SQLite.CheckDB.TableField("age", SQL2.SQLite.CheckDB.FieldType.INTEGER_, ""))
                SQL2.CheckDBTable(table, fields)
                put("columns", String.Join(",", SQL2.SELECT_FROM_TABLE_LIMIT_0(table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                ' A Date goes into the FLOAT birthdate column. birthdate and birthdateType below
                ' show how it is read back.
                put("insert", SQL2.SaveRow(table, New List(Of SQL2.FieldValue) From {New SQL2.FieldValue("GUID", "s1"), New SQL2.FieldValue("name", "Ann"), New SQL2.FieldValue("birthdate", New Date(2001, 3, 4, 12, 0, 0)), New SQL2.FieldValue("age", 20)}, "GUID", "s1", False))
                put("update", SQL2.SaveRow(table, New ArrayList From {New SQL2.FieldValue("age", 21)}, "GUID", "s1", False))
                SQL2.ExecuteCommand(String.Format("INSERT INTO {0} (GUID, name) VALUES ('s2', 'Bob')", table))
                ' An empty condition and limit select all rows, so s1 and s2 give a count of 2.
                Dim rows As DataTable = SQL2.SELECT_FROM_TABLE(table, "", "")
                put("count", rows.Rows.Count)
                put("birthdate", CDate(rows.Rows(0)("birthdate")).ToString("yyyy-MM-dd HH:mm"))
                put("birthdateType", rows.Columns("birthdate").DataType.Name)
                put("age", SQL2.GetScalar(String.Format("SELECT age FROM {0} WHERE GUID='s1'", table)))
                put("scalarDate", CDate(SQL2.GetScalar(String.Format("SELECT birthdate FROM {0} WHERE GUID='s1'", table))).ToString("yyyy-MM-dd"))
                ' s2 was inserted without age, so this reads a NULL.
                put("nullName", SQL2.GetDataRow(String.Format("SELECT name, age FROM {0} WHERE GUID='s2'", table))("age"))
                put("list", String.Join(",", SQL2.GetArrayList("SELECT name FROM " & table & " ORDER BY name").ToArray()))
                put("delete", SQL2.DELETE_FROM_TABLE(table, "s2"))
                ' After s2 is deleted, s1 remains.
                put("left", SQL2.SELECT_COUNT_FROM_TABLE(table, ""))
            Case "J23"
                put("type", SQL2.GetDbType())
                ' GetDbConn may return Nothing, which is printed as "none".
                Dim conn As SQL2.DB_Connection = SQL2.GetDbConn()
                put("conn", If(conn Is Nothing, "none", conn.ServerID))
                ' The connection is handed to this code, which closes it after reading State and
                ' the first segment of its connection string.
                Dim uni As Devart.Data.Universal.UniConnection = SQL2.GetDbConnection(True)
                put("open", uni.State)
                put("provider", uni.ConnectionString.Split(";"c)(0))
                uni.Close()
                put("accessible", SQL2.DbIsAccessible())
        End Select
        ' The lines are joined with LF, and Response.End then stops the request so nothing more is
        ' written.
        context.Response.Write(String.Join(vbLf, out))
        context.Response.End()
    End Sub
End Class
