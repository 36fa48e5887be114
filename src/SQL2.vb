Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports Devart.Data.Universal
Imports System.Data.OleDb

Public Class SQL2
#Region "CONSTANTs"
    Public Const appVars_allowCloseDbConnection As String = "AppAllowCloseDbConnection"
    ''' <summary>
    ''' Application-state key under which the List(Of DB_Connection) is stored. GetDbType, GetDbConn
    ''' and GetDbConnection read it, so it must be filled before any query runs. There is no
    ''' fallback when it is missing.
    ''' </summary>
    Public Const appVars_dbConnections As String = "AppDbConnections"
    ''' <summary>
    ''' Session key holding the Index of the connection chosen for the current user. Every resolver
    ''' reads it with CInt inside an empty Try, so a missing key, a non-numeric value or a missing
    ''' session all end up as index 0.
    ''' </summary>
    Public Const sessVars_dbConnectionIndex As String = "SessDbConnectionIndex"

#End Region

#Region "INI CONFIG"
    ''' <summary>
    ''' One configured connection entry, as read by ReadDbConnections and written by
    ''' SaveDbConnections. Index is the value matched against the session's selected index. DBType
    ''' decides which nested backend class the dispatchers call.
    ''' </summary>
    Public Class DB_Connection
        Public Index As Integer
        Public ServerID As String
        Public DBType As dbTypes
        Public ConnectionString As String

        ''' <summary>
        ''' The constructor fills only Database among these fields. Host, Port, User and Password
        ''' keep their default values unless the caller assigns them.
        ''' </summary>
        Public Host As String
        Public Port As Integer
        Public Database As String
        Public User As String
        Public Password As String

        Public Sub New(_index As Integer, _serverId As String, _dbType As dbTypes, _connectionString As String)
            Index = _index
            ServerID = _serverId
            DBType = _dbType
            ConnectionString = _connectionString

            ' A UniConnection is built only to parse the connection string and read its Database
            ' name; it is never opened here. A malformed string throws at this point, which inside
            ' ReadDbConnections ends the read loop through its Catch.
            Dim dbConn As New Devart.Data.Universal.UniConnection(_connectionString)
            Database = dbConn.Database
        End Sub
    End Class

    Friend Class ConnectionString_MYSQL_Element
        Public Property name As String
        Public Property value As String
    End Class

    ''' <summary>
    ''' Builds a "name=value; name=value" string in a fixed order, with provider=MySQL first, and
    ''' inserts every value verbatim. Example: ("h", 3306, "d", "u", "p", 30, True, False) gives
    ''' "provider=MySQL; Host=h; Port=3306; Database=d; User=u; Pwd=p; Connect Timeout=30;
    ''' Pooling=true; Unicode=false".
    ''' </summary>
    Public Shared Function BuildConnectionString_MYSQL(host As String, port As Integer, database As String, user As String, pwd As String, connectTimeout As Integer, pooling As Boolean, unicode As Boolean) As String

        'PER AVERE TUTTI I PARAMETRI SENZA SPAZI COME DA CONNECTION-STRING NATIVA
        Dim elements As New List(Of ConnectionString_MYSQL_Element)
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "provider", .value = "MySQL"})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Host", .value = host})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Port", .value = CStr(port)})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Database", .value = database})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "User", .value = user})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Pwd", .value = pwd})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Connect Timeout", .value = CStr(connectTimeout)})
        ' Boolean.ToString yields "True" or "False". Lowercasing it makes the value read "true" or
        ' "false" in the connection string.
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Pooling", .value = pooling.ToString.ToLower})
        elements.Add(New ConnectionString_MYSQL_Element() With {.name = "Unicode", .value = unicode.ToString.ToLower})

        Dim pairs As New ArrayList
        For Each c As ConnectionString_MYSQL_Element In elements
            pairs.Add(String.Format("{0}={1}", c.name, c.value))
        Next

        ' The "; " separator goes only between pairs, so the result has no trailing separator,
        ' unlike the SQLite and OLEDB builders below.
        Return String.Join("; ", pairs.ToArray)
    End Function

    Public Shared Function BuildConnectionString_SQLITE(dataSource As String) As String
        ' The data source path is inserted as given. The string ends with a semicolon, and the
        ' provider token is the only part the rest of the class depends on.
        Return String.Format("provider=SQLite; FailIfMissing=false; Locking=Normal; Data Source={0};", dataSource)
    End Function

    Public Shared Function BuildConnectionString_OLEDB(dataSource As String) As String
        ' The literal "MS Access" token matters. OleDB.GetOleDBConnection replaces exactly that
        ' text with the Jet provider name before opening an OleDbConnection, so changing it here
        ' breaks every Access call.
        Return String.Format("provider=MS Access; Data Source={0};", dataSource)
    End Function

    ''' <summary>
    ''' Reads every db_connection element, each of which needs index, id, type and connection_string
    ''' children. Errors are not thrown; they are handed back through ex. Entries parsed before a
    ''' failure stay in the returned list, so a partial list is possible. ex is left untouched on
    ''' success, so callers should pass it in as Nothing and test it afterwards.
    ''' </summary>
    Public Shared Function ReadDbConnections(IniConfigFilePath As String, rootNodeName As String, ByRef ex As Exception) As List(Of DB_Connection)
        Dim l As New List(Of DB_Connection)

        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(IniConfigFilePath)
            Dim xRoot As XmlElement = xmlDoc.DocumentElement
            Dim xpath As String = String.Format("/{0}/db_connections/db_connection", rootNodeName)
            ' The XPath starts with "/", so it is evaluated from the document root whatever the
            ' context node is. If rootNodeName differs from the real document element's name, no
            ' nodes match and an empty list comes back with no exception.
            Dim xNodes As XmlNodeList = xRoot.SelectNodes(xpath)
            For Each xNode As XmlNode In xNodes
                ' A missing child element makes SelectSingleNode return Nothing. The property
                ' access then throws, and non-numeric text makes CInt throw. Both land in the
                ' Catch and stop the loop at that entry.
                Dim index As Integer = CInt(xNode.SelectSingleNode("index").InnerXml)
                Dim serverID As String = xNode.SelectSingleNode("id").InnerXml
                Dim dbType As Integer = CInt(xNode.SelectSingleNode("type").InnerXml)
                ' InnerText, unlike the InnerXml used above, returns the unescaped text. A
                ' connection string containing & or < therefore comes back as written, matching
                ' the InnerText assignment in SaveDbConnections.
                Dim connectionString As String = xNode.SelectSingleNode("connection_string").InnerText

                ' The integer is cast to dbTypes without a range check. For example, 2 becomes
                ' SQLite, while 7 stays an unnamed enum value that matches no Select Case branch
                ' in the dispatchers, so those calls do nothing.
                l.Add(New DB_Connection(index, serverID, CType(dbType, dbTypes), connectionString))
            Next
        Catch ex1 As Exception
            ex = ex1
        End Try

        Return l
    End Function

    ''' <summary>
    ''' Replaces the whole db_connections section with the given list and saves the file. When the
    ''' load succeeds, the rest of the document is kept. When the load fails, the file is rebuilt
    ''' with only an empty root element, so everything it held before is lost. Returns True whenever
    ''' it reaches the end; exceptions after the recovery step propagate to the caller.
    ''' </summary>
    Public Shared Function SaveDbConnections(IniConfigFilePath As String, rootNodeName As String, dbConnections As List(Of DB_Connection)) As Boolean
        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(IniConfigFilePath)
        Catch ex As Exception
            'BRILEVIA v.2020-07-29 - inizio
            'SE C'E' UN ERRORE, RIFACCIO IL FILE DA ZERO... STO PERDENDO DELLE CONNESSIONI MA
            'IL PROGRAMMA NON E' CRASHATO... NON RICORDO IL MOTIVO PER CUI MI SONO INVENTATO
            'QUESTA STRANA PROCEDURA DI SALVATAGGIO DELLE CONNESSIONI NEL PASSATO
            File.Delete(IniConfigFilePath)
            ' The rebuilt document is UTF-8, indented by two spaces, with a standalone declaration
            ' and an empty root element. It is reloaded straight away so the code below always
            ' works on a parsed document.
            Dim xtw As New XmlTextWriter(IniConfigFilePath, Encoding.UTF8)
            xtw.Formatting = System.Xml.Formatting.Indented
            xtw.Indentation = 2
            xtw.WriteStartDocument(True)
            xtw.WriteStartElement(rootNodeName)
            xtw.WriteEndElement()
            xtw.WriteEndDocument()
            xtw.Close()

            xmlDoc.Load(IniConfigFilePath)
            'BRILEVIA v.2020-07-29 - fine
        End Try

        Dim xNodePath As String = String.Format("/{0}/db_connections", rootNodeName)
        ' XML.MakeXPath is called so that the db_connections path exists before it is selected.
        ' The SelectSingleNode on the next line relies on that node being present.
        XML.MakeXPath(xmlDoc, xmlDoc, xNodePath, "")
        Dim xNode As XmlNode = xmlDoc.SelectSingleNode(xNodePath)
        ' RemoveAll drops every child and attribute of db_connections. The saved list therefore
        ' fully replaces the earlier entries: an entry missing from dbConnections disappears from
        ' the file.
        xNode.RemoveAll()
        For Each dbConnection As DB_Connection In dbConnections
            Dim connectionNode As XmlNode = xmlDoc.CreateElement("db_connection")
            XML.MakeXPath(xmlDoc, connectionNode, "index", CStr(dbConnection.Index))
            XML.MakeXPath(xmlDoc, connectionNode, "id", dbConnection.ServerID)
            ' The type is stored as its integer value, for example SQLite as "2", which is the
            ' form ReadDbConnections reads back with CInt.
            XML.MakeXPath(xmlDoc, connectionNode, "type", CStr(CInt(dbConnection.DBType)))
            ' Assigning InnerText escapes XML-special characters. This pairs with the InnerText
            ' read in ReadDbConnections so the connection string round-trips unchanged.
            XML.MakeXPath(xmlDoc, connectionNode, "connection_string", "").InnerText = dbConnection.ConnectionString
            xNode.AppendChild(connectionNode)
        Next
        xmlDoc.Save(IniConfigFilePath)

        Return True
    End Function
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' These numbers are saved in the config file's type element, so renumbering them changes how
    ''' existing files are read. No Select Case in this class has an MSSQL branch.
    ''' </summary>
    Public Enum dbTypes
        NotSet = -1
        MySQL = 0
        OleDB = 1
        SQLite = 2
        MSSQL = 3
    End Enum

    ''' <summary>
    ''' The names ASC and DESC are written into SQL through Enum.GetName in QUERY_SELECT_FROM_TABLE.
    ''' Renaming a member changes the generated ORDER BY text.
    ''' </summary>
    Public Enum OrderBY
        NotSet = 0
        ASC = 1
        DESC = 2
    End Enum

    ''' <summary>
    ''' LogQuery writes these member names into the query log, so the names, not the numbers, are
    ''' what appear in the file.
    ''' </summary>
    Private Enum LogQueryType
        SELECT_DATATABLE = 0
        SELECT_DATAROW = 1
        SELECT_SCALAR = 2
        SELECT_ARRAYLIST = 3
        EXECUTE_COMMAND = 4
        SELECT_FROM_TABLE = 5
        SAVE_ROW = 6
        SAVE_MULTI_ROW = 7
        UPDATE_MULTI_ROW = 8
    End Enum

    ''' <summary>
    ''' When True, the single-value and condition overloads of DELETE_FROM_TABLE, plus CLEAR_TABLE
    ''' and DROP_TABLE, insert a row through WRITE_DB_LOG before running their statement. The field
    ''' is Shared, so the setting applies to every request in the process.
    ''' </summary>
    Private Shared _writeDbLogs As Boolean = False
    Public Shared WriteOnly Property WriteDbLogs As Boolean
        Set(value As Boolean)
            _writeDbLogs = value
        End Set
    End Property

    ''' <summary>
    ''' Table that WRITE_DB_LOG saves into. It must name an existing table with the expected columns
    ''' whenever WriteDbLogs is on, otherwise the log save fails quietly.
    ''' </summary>
    Private Shared _dbLogsTableName As String = ""
    Public Shared WriteOnly Property DbLogsTableName As String
        Set(value As String)
            _dbLogsTableName = value
        End Set
    End Property

    ''' <summary>
    ''' Copied into the callerFunction column of log rows. Being Shared, it holds whatever value was
    ''' set last by any thread.
    ''' </summary>
    Private Shared _callerFunction As String = ""
    Public Shared WriteOnly Property CallerFunction As String
        Set(value As String)
            _callerFunction = value
        End Set
    End Property

    ''' <summary>
    ''' Gate checked first by LogQuery. While it is False, LogQuery returns before touching the file
    ''' system.
    ''' </summary>
    Private Shared DoLogQueries As Boolean = False
#End Region

#Region "DBO"
    ''' <summary>
    ''' Returns the DBType of the connection whose Index equals the session index. The loop has no
    ''' Exit For, so if two entries share an index, the last one wins. With no match the result is
    ''' NotSet, which makes every dispatcher skip its Select Case. Needs HttpContext.Current and the
    ''' application list; iterating a missing list throws.
    ''' </summary>
    Public Shared Function GetDbType() As dbTypes
        Dim dbType As dbTypes = dbTypes.NotSet
        Dim ctx As HttpContext = HttpContext.Current
        Dim ctxApp As HttpApplicationState = ctx.Application
        Dim ctxSess As SessionState.HttpSessionState = ctx.Session

        Dim dbConnectionIndex As Integer = 0
        Try
            ' CInt(Nothing) gives 0, so a missing session key selects index 0. A non-numeric value
            ' or a missing session throws inside the Try and also leaves 0.
            dbConnectionIndex = CInt(ctxSess(sessVars_dbConnectionIndex))
        Catch
        End Try

        For Each dbConn As DB_Connection In ctxApp(appVars_dbConnections)
            If dbConn.Index = dbConnectionIndex Then
                dbType = dbConn.DBType
            End If
        Next

        Return dbType
    End Function

    ''' <summary>
    ''' Returns the first entry whose Index matches, via List.Find. Note the difference from
    ''' GetDbType, where the last match wins. Returns Nothing when there is no match, or when the
    ''' application entry is missing or is not a List(Of DB_Connection).
    ''' </summary>
    Public Shared Function GetDbConn() As DB_Connection
        Dim ctx As HttpContext = HttpContext.Current
        Dim ctxApp As HttpApplicationState = ctx.Application
        Dim ctxSess As SessionState.HttpSessionState = ctx.Session

        Dim dbConnectionIndex As Integer = 0
        Try
            dbConnectionIndex = CInt(ctxSess(sessVars_dbConnectionIndex))
        Catch
        End Try

        Dim dbConnections As List(Of DB_Connection) = TryCast(ctxApp(appVars_dbConnections), List(Of DB_Connection))
        If dbConnections IsNot Nothing Then
            Return dbConnections.Find(Function(x) x.Index = dbConnectionIndex)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Creates a new UniConnection on every call. The caller owns it and must close and dispose it,
    ''' as every backend method here does. With no index match it falls back to the first list
    ''' entry. In that case GetDbType can report NotSet while a connection to entry 0 is still
    ''' returned.
    ''' </summary>
    Public Shared Function GetDbConnection(Open As Boolean) As UniConnection
        Dim dbConn As UniConnection = Nothing

        Dim ctx As HttpContext = HttpContext.Current
        Dim ctxApp As HttpApplicationState = ctx.Application
        Dim ctxSess As SessionState.HttpSessionState = ctx.Session

        Dim dbConnectionIndex As Integer = 0
        Try
            dbConnectionIndex = CInt(ctxSess(sessVars_dbConnectionIndex))
        Catch
        End Try

        For Each db As DB_Connection In ctxApp(appVars_dbConnections)
            If db.Index = dbConnectionIndex Then
                dbConn = New UniConnection(db.ConnectionString)
                Exit For
            End If
        Next

        ' VB's And does not short-circuit, so the DirectCast and Count are evaluated even when
        ' dbConn is set. The application entry must therefore be a List(Of DB_Connection) or this
        ' line throws.
        If dbConn Is Nothing And DirectCast(ctxApp(appVars_dbConnections), List(Of DB_Connection)).Count > 0 Then
            Dim connString As String = DirectCast(ctxApp(appVars_dbConnections), List(Of DB_Connection))(0).ConnectionString
            dbConn = New UniConnection(connString)
        End If

        If Open And dbConn IsNot Nothing Then
            If dbConn.State <> ConnectionState.Open Then
                Try
                    ' Open failures are swallowed, so the returned connection may be closed. Every
                    ' caller tests State = Open before using it and treats a closed connection as
                    ' "no result".
                    dbConn.Open()
                Catch ex As Exception
                End Try
            End If
        End If

        Return dbConn
    End Function

    ''' <summary>
    ''' Creates an empty Access database file through ADOX with the Jet 4.0 provider, but only when
    ''' no file exists at the path. If the file already exists, it returns False and leaves err
    ''' unchanged. On failure err receives the exception message.
    ''' </summary>
    Public Shared Function CreateADODatabase(oleDbFilePath As String, ByRef err As String) As Boolean
        Dim fi As New IO.FileInfo(oleDbFilePath)
        Dim retVal As Boolean = False

        If fi.Exists = False Then
            Try
                Dim x As New ADOX.Catalog()
                x.Create(" Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + oleDbFilePath)
                x = Nothing
                retVal = True
            Catch ex As Exception
                err = ex.Message
            End Try
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Probes by asking GetDbConnection for an opened connection. Only an open connection counts;
    ''' it is closed and disposed before True is returned.
    ''' </summary>
    Public Shared Function DbIsAccessible() As Boolean
        Dim dbConn As UniConnection = GetDbConnection(True)
        If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
            dbConn.Close()
            dbConn.Dispose()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rewrites a MySQL-style trailing LIMIT into Access's SELECT TOP. Example: "SELECT * FROM t
    ''' WHERE a=1 limit 5;" gives l = "SELECT * FROM t WHERE a=1" and r = "5" once spaces and
    ''' semicolons are removed, producing "SELECT TOP 5 * FROM t WHERE a=1". When the remainder is
    ''' not numeric, the query is returned unchanged.
    ''' </summary>
    Private Shared Function TranslateQueryForOleDB(query As String) As String
        Dim s As String = " limit "
        ' The search runs on a lowercased copy, so " LIMIT " and " limit " are both found. The
        ' Left and Right calls then cut the original text at the same index, since lowercasing
        ' keeps the length.
        If query.ToLower.IndexOf(s) > 0 Then
            'Access non ha il LIMIT
            Dim l As String = Left(query, query.ToLower.IndexOf(s))
            Dim r As String = Right(query, query.Length - query.ToLower.IndexOf(s) - s.Length)
            r = Replace(r, " ", "")
            r = Replace(r, ";", "")
            If IsNumeric(r) Then
                Dim topCount As Integer = CInt(r)
                ' Access has no equivalent of LIMIT 0, so 0 becomes TOP 1.
                ' SELECT_FROM_TABLE_LIMIT_0 on Access therefore returns up to one row instead of
                ' none.
                If topCount = 0 Then topCount = 1
                ' Replace is case-sensitive and hits every "SELECT " in the prefix, subqueries
                ' included. A query written with lowercase select has its LIMIT cut off and gets
                ' no TOP.
                query = Replace(l, "SELECT ", String.Format("SELECT TOP {0} ", topCount))
            End If
        End If

        Return query
    End Function

    Private Shared Function TranslateQueryForSQLite(query As String) As String
        ' Returns the query unchanged; SQLite accepts LIMIT as written. This keeps every
        ' dispatcher's SQLite branch shaped like the OleDB one.
        Return query
    End Function

    ''' <summary>
    ''' Wraps the value in single quotes and doubles any embedded quote. On MySQL, backslashes are
    ''' doubled first so they are taken literally. Example on MySQL: O'B\x becomes 'O''B\\x'.
    ''' Convert.ToString(Nothing) is "", so Nothing becomes ''. Because it calls GetDbType, it needs
    ''' an HttpContext.
    ''' </summary>
    Private Shared Function QuoteValue(value As Object) As String
        Dim s As String = Convert.ToString(value)
        If GetDbType() = dbTypes.MySQL Then s = s.Replace("\", "\\")
        Return String.Format("'{0}'", s.Replace("'", "''"))
    End Function
#End Region

#Region "QUERIES DRIVERS"
    Public Shared Function SELECT_FROM_TABLE(tableName As String, Optional condition As String = "", Optional limit As String = "") As DataTable
        ' Every SELECT_FROM_TABLE overload builds its text with QUERY_SELECT_FROM_TABLE and runs
        ' it through GetDataTable. Results therefore get the same value normalization and SQLite
        ' date handling.
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition, limit))
    End Function

    Public Shared Function SELECT_FROM_TABLE(tableName As String, Optional conditionArray As ArrayList = Nothing, Optional limit As String = "") As DataTable
        Dim condition As String = ""
        If conditionArray IsNot Nothing Then
            If conditionArray.Count > 0 Then
                ' List items are joined with " AND ", so each item must be a complete predicate
                ' such as "a=1". A Nothing or empty list means no WHERE clause at all.
                condition = Common.ArrayToString(conditionArray, " AND ")
            End If
        End If

        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, condition, limit))
    End Function

    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, Optional condition As String = "", Optional limit As Integer = 0) As DataTable
        ' A limit of 0 becomes "0", which QUERY_SELECT_FROM_TABLE ignores because it needs a value
        ' above 0. The default of 0 therefore means no LIMIT.
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, CStr(limit)))
    End Function

    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, Optional conditionArray As ArrayList = Nothing, Optional limit As Integer = 0) As DataTable
        Dim condition As String = ""
        If conditionArray IsNot Nothing Then
            If conditionArray.Count > 0 Then
                condition = Common.ArrayToString(conditionArray, " AND ")
            End If
        End If

        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, CStr(limit)))
    End Function

    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, condition As String, limitIndex As Integer, limitLength As Integer) As DataTable
        ' The "index,length" text becomes " LIMIT index, length", the offset-then-count form. For
        ' example, 20 and 10 skip 20 rows and return at most 10.
        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, String.Format("{0},{1}", limitIndex, limitLength)))
    End Function

    Public Shared Function SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, orderBy As OrderBY, conditionArray As ArrayList, limitIndex As Integer, limitLength As Integer) As DataTable
        Dim condition As String = ""
        If conditionArray IsNot Nothing Then
            If conditionArray.Count > 0 Then
                condition = Common.ArrayToString(conditionArray, " AND ")
            End If
        End If

        Return GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, columns, orderByColumn, orderBy, condition, String.Format("{0},{1}", limitIndex, limitLength)))
    End Function

    Public Shared Function SELECT_FROM_TABLE_LIMIT_0(tableName As String) As DataTable
        ' Used as a schema probe that returns the full column set with no rows. SaveRow(Of T), the
        ' CheckDB classes and SELECT_EMPTY_ROW_FROM_TABLE depend on it. On OleDB the LIMIT 0 is
        ' translated to TOP 1, so one row may come back.
        Return GetDataTable(String.Format("SELECT * FROM {0} LIMIT 0", tableName))
    End Function

    Public Shared Function SELECT_EMPTY_ROW_FROM_TABLE(tableName As String) As DataRow
        Dim dt As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
        ' NewRow gives a detached row with the table's columns and defaults. It is not added to
        ' dt, so the caller decides what to do with it.
        Dim dr As DataRow = dt.NewRow
        Return dr
    End Function

    ''' <summary>
    ''' Returns the first row matching conditions, or Nothing when there is none. The returned row
    ''' stays attached to its DataTable.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditions As String, useOnlyConditions As Boolean) As DataRow
        Dim dr As DataRow = Nothing

        Dim DT As DataTable = GetDataTable(QUERY_SELECT_FROM_TABLE(tableName, conditions))
        If DT.Rows.Count > 0 Then
            dr = DT.Rows(0)
        End If

        Return dr
    End Function

    Public Shared Function SELECT_ROW_FROM_TABLE(tableName As String, conditionValue As String, Optional conditionField As String = "GUID", Optional moreConditions As String = "") As DataRow
        Dim dr As DataRow = Nothing

        Dim query As New StringBuilder
        ' The value is quoted unless it is numeric and the field name does not contain "guid".
        ' Example: ("u", "42", "id") gives id=42, ("u", "42") gives GUID='42' and ("u", "abc",
        ' "id") gives id='abc'. Because Or is not short-circuit, both tests always run.
        If Not IsNumeric(conditionValue) Or conditionField.ToLower.IndexOf("guid") > -1 Then conditionValue = QuoteValue(conditionValue)
        query.AppendFormat("SELECT * FROM {0} WHERE {1}={2}", tableName, conditionField, conditionValue)
        ' In VB string comparison a Nothing string equals "", so both Nothing and "" skip the
        ' extra condition. Any non-empty text is appended after AND as written.
        If moreConditions > "" Then
            query.AppendFormat(" AND {0}", moreConditions)
        End If
        Dim DT As DataTable = GetDataTable(query.ToString)
        If DT.Rows.Count > 0 Then
            dr = DT.Rows(0)
        End If

        Return dr
    End Function

    Public Shared Function SELECT_COUNT_FROM_TABLE(tableName As String, condition As String) As Integer
        Dim query As New StringBuilder
        query.AppendFormat("SELECT COUNT(*) FROM {0}", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)

        ' The COUNT(*) result passes through Common.NotNullValue with Integer before CInt. A
        ' Nothing scalar, such as when no connection could be opened, still goes through that call
        ' first.
        Return CInt(Common.NotNullValue(GetScalar(query), GetType(Integer)))
    End Function

    Public Shared Function SELECT_SCALAR_FROM_TABLE(tableName As String, fieldName As String, condition As String, fieldType As Type) As Object
        Dim query As New StringBuilder
        ' The field text is inserted as given, so it can be an expression such as MAX(x).
        ' ExecuteScalar returns the first column of the first row.
        query.AppendFormat("SELECT {0} FROM {1}", fieldName, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)

        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function

    Public Shared Function SELECT_SCALAR_FROM_TABLE(query As String, fieldType As Type) As Object
        ' The overload that takes a whole query applies the same NotNullValue treatment to a query
        ' the caller wrote.
        Return Common.NotNullValue(GetScalar(query), fieldType)
    End Function

    Public Shared Function DELETE_FROM_TABLE(tableName As String, GUID As String, Optional GUIDField As String = "GUID") As Boolean
        Dim query As New StringBuilder
        ' Quoting follows the same rule as SELECT_ROW_FROM_TABLE: numeric values stay raw unless
        ' the key field's name contains "guid". The log row is written before the delete runs, so
        ' it exists even if the delete then fails.
        If Not IsNumeric(GUID) Or GUIDField.ToLower.IndexOf("guid") > -1 Then GUID = QuoteValue(GUID)
        query.AppendFormat("DELETE FROM {0} WHERE {1}={2}", tableName, GUIDField, GUID)
        If _writeDbLogs Then
            WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        End If

        ' True means only that the statement ran on an open connection, not that any row matched.
        ' A command error propagates as an exception from the backend class.
        Return ExecuteCommand(query)
    End Function

    Public Shared Function DELETE_FROM_TABLE(tableName As String, arrGUIDs As ArrayList, Optional GUIDField As String = "GUID") As Boolean
        'inizio check iniziale
        If arrGUIDs Is Nothing Then Return False
        ' A Nothing or empty list returns False without sending any SQL, since "IN ()" would not
        ' be valid.
        If arrGUIDs.Count = 0 Then Return False
        'fine check iniziale

        'inizio check numerici
        Dim format As String = ""
        For Each x In arrGUIDs
            ' A single non-numeric item switches the whole list to quoted form. For example {1, 2,
            ' "a"} gives IN ('1','2','a') while {1, 2} gives IN (1,2). This overload neither
            ' checks the field name for "guid" nor writes a log row.
            If Not IsNumeric(x) Then
                format = "'"
                Exit For
            End If
        Next
        'fine check numerici

        Dim items As New ArrayList
        For Each x In arrGUIDs
            items.Add(If(format = "", x, QuoteValue(x)))
        Next

        Return ExecuteCommand(String.Format("DELETE FROM {0} WHERE {1} IN ({2})", tableName, GUIDField, Common.ArrayToString(items, ",")))
    End Function

    Public Shared Function DELETE_FROM_TABLE(tableName As String, condition As StringBuilder) As Boolean
        Dim query As New StringBuilder
        ' The condition is inserted verbatim after WHERE and the statement is logged before it
        ' runs. An empty condition leaves "WHERE " with nothing after it.
        query.AppendFormat("DELETE FROM {0} WHERE {1}", tableName, condition.ToString)
        If _writeDbLogs Then
            WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        End If

        Return ExecuteCommand(query)
    End Function

    Public Shared Function CLEAR_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        ' The TRUNCATE statement is sent unchanged to whichever backend the session selects. It is
        ' logged first when WriteDbLogs is on.
        query.AppendFormat("TRUNCATE TABLE {0}", tableName)
        If _writeDbLogs Then
            WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        End If

        Return ExecuteCommand(query)
    End Function

    Public Shared Function DROP_TABLE(tableName As String) As Boolean
        Dim query As New StringBuilder
        ' The table name is wrapped in backticks. The statement is logged first when WriteDbLogs
        ' is on.
        query.AppendFormat("DROP TABLE `{0}`", tableName)
        If _writeDbLogs Then
            WRITE_DB_LOG("", _callerFunction, tableName, query.ToString)
        End If

        Return ExecuteCommand(query)
    End Function

    Private Shared Function WRITE_DB_LOG(agentGUID As String, callerFunction As String, dbTable As String, sqlQuery As String) As Boolean
        Try
            Dim arr As New ArrayList
            ' A new GUID keys each log row. Because that key does not exist yet, SaveRow's select
            ' finds no row and takes the insert branch. SaveRow does not call WRITE_DB_LOG itself,
            ' so no recursion is possible.
            Dim GUID As String = Common.NewGUID(32)
            arr.Add(New FieldValue("GUID", GUID))
            arr.Add(New FieldValue("agentGUID", agentGUID))
            arr.Add(New FieldValue("callerFunction", callerFunction))
            arr.Add(New FieldValue("dbTable", dbTable))
            arr.Add(New FieldValue("sqlQuery", sqlQuery))
            Return SaveRow(_dbLogsTableName, arr, "GUID", GUID, False)
        Catch ex As Exception
            ' Any failure while logging returns False. The caller ignores the result, so the
            ' logged statement runs anyway.
            Return False
        End Try
    End Function

    Private Shared Sub LogQuery(query As String, queryType As LogQueryType)
        ' Returns before any file work while DoLogQueries is False, so normal queries pay no
        ' logging cost.
        If Not DoLogQueries Then Exit Sub

        Try
            ' The file name contains the date and the hour with "00" minutes, so entries are
            ' grouped into one file per hour. Each entry is a newline, a timestamp, a tab, the
            ' LogQueryType name, a tab and the query.
            Dim fileName As String = String.Format("C:\NinjaAutoprovAppData\logs\Queries\queries_{0:yyyy-MM-dd-HH00}.log", Now)
            ' The StreamWriter opens in append mode, and Using closes it even on error. Write
            ' errors fall into the empty Catch so logging never interrupts a query.
            Using sw As New StreamWriter(fileName, True)
                sw.Write(Environment.NewLine)
                sw.Write(Format(Now, "yyyy-MM-ddTHH:mm:ss"))
                sw.Write(vbTab)
                sw.Write(System.Enum.GetName(GetType(LogQueryType), queryType))
                sw.Write(vbTab)
                sw.Write(query)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO CON DATASET COME RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <param name="tableNames">array di stringhe per nominare le tabelle restituite (e.g.: {"TranslationsAppCustomers", "TranslationsAppPA_v1_0_1"})</param>
    ''' <returns>un DataSet valorizzato</returns>
    Public Shared Function GetDataSet(query As String, tableNames As Array) As DataSet
        '2020-04-16 - inizio
        LogQuery(query, LogQueryType.SELECT_DATATABLE)
        '2020-04-16 - fine

        Dim DS As DataSet = Nothing
        ' GetDataSet writes its log entry as SELECT_DATATABLE, since LogQueryType has no DataSet
        ' member.
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            ' Only the MySQL backend has a DataSet implementation in this class.
            Case dbTypes.MySQL : DS = MySQL.GetDataSet(query, tableNames)
        End Select

        '2020-07-28 - inizio
        For Each DT As DataTable In DS.Tables
            Dim columns As DataColumnCollection = DT.Columns
            For Each DR As DataRow In DT.Rows
                For Each c As DataColumn In columns
                    DR(c.ColumnName) = Common.NotNullValue(DR(c.ColumnName), c.DataType)
                Next
            Next
        Next
        '2020-07-28 - fine

        Return DS
    End Function

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO CON DATATABLE COME RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <returns>un DataTable (se criticità, null)</returns>
    Public Shared Function GetDataTable(query As String) As DataTable
        ' Flow: log the query, then dispatch to the backend with its query translation. After
        ' that, every cell is normalized and, on SQLite, Double columns whose names look like
        ' dates are turned into DateTime columns. A backend that cannot open its connection
        ' returns an empty DataTable, which passes through the loops unchanged.
        LogQuery(query, LogQueryType.SELECT_DATATABLE)

        Dim DT As DataTable = Nothing
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : DT = MySQL.GetDataTable(query)
            Case dbTypes.OleDB : DT = OleDB.GetDataTable(TranslateQueryForOleDB(query))
            Case dbTypes.SQLite : DT = SQLite.GetDataTable(TranslateQueryForSQLite(query))
        End Select

        ' columns is the live DT.Columns collection, not a copy. The temporary columns added below
        ' therefore show up in it, and the cell loop further down visits them too.
        Dim columns As DataColumnCollection = DT.Columns
        Dim listOfDateColumns As New ArrayList
        If dbType = dbTypes.SQLite Then
            For Each c As DataColumn In columns
                If c.DataType Is GetType(Double) Then
                    ' On SQLite, a Double column counts as a date when its lowercased name
                    ' contains "timestamp" or "date", or equals "lastlogin" or "validuntil". For
                    ' example, a Double "createddate" is paired with a new DateTime column
                    ' "TEMP_COL_createddate".
                    If c.ColumnName.ToLower.IndexOf("timestamp") > -1 Or c.ColumnName.ToLower.IndexOf("date") > -1 Or c.ColumnName.ToLower = "lastlogin" Or c.ColumnName.ToLower = "validuntil" Then
                        'CONVERT TO DATETIME
                        listOfDateColumns.Add(New TempDataColumn(c.ColumnName))
                    End If
                End If
            Next
            For Each dc As TempDataColumn In listOfDateColumns
                ' A DataColumn's DataType cannot change once the table holds data. A parallel
                ' DateTime column is added instead, filled per row, then takes over the original
                ' name in the final loop.
                DT.Columns.Add(New DataColumn(dc.TempColName, GetType(DateTime)))
            Next
        End If
        For Each DR As DataRow In DT.Rows
            For Each c As DataColumn In columns
                ' NotNullValue runs on the Double cell before the conversion below, so the Julian
                ' conversion always receives the normalized value.
                DR(c.ColumnName) = Common.NotNullValue(DR(c.ColumnName), c.DataType)

                If dbType = dbTypes.SQLite And c.DataType Is GetType(Double) Then
                    If listOfDateColumns.Count > 0 Then
                        For Each dc As TempDataColumn In listOfDateColumns
                            If dc.ColName = c.ColumnName Then
                                ' The Double value is converted with Converts.JulianToDate and
                                ' stored in the row's DateTime column that matches this Double
                                ' column.
                                DR(dc.TempColName) = Converts.JulianToDate(CDbl(DR(c.ColumnName)))
                            End If
                        Next
                    End If
                End If
            Next
        Next
        For Each dc As TempDataColumn In listOfDateColumns
            ' Removing the Double column and renaming the DateTime one keeps the original column
            ' name. The column moves to the end of the column order, so code that reads by ordinal
            ' sees a different layout on SQLite.
            DT.Columns.Remove(dc.ColName)
            DT.Columns(dc.TempColName).ColumnName = dc.ColName
        Next

        Return DT
    End Function

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO CON DATAROW COME RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <returns>un DataRow</returns>
    Public Shared Function GetDataRow(query As String) As DataRow
        ' GetDataRow logs as SELECT_DATAROW, and GetDataTable then logs the same query again as
        ' SELECT_DATATABLE. One call therefore writes two log entries.
        LogQuery(query, LogQueryType.SELECT_DATAROW)

        Dim dataRow As DataRow = Nothing
        Dim DT As DataTable = GetDataTable(query)
        ' Only the first row is returned, still attached to its table. An empty result returns
        ' Nothing, and the caller must check for it.
        If DT.Rows.Count > 0 Then
            dataRow = DT.Rows(0)

            Dim columns As DataColumnCollection = DT.Columns
            Dim listOfDateColumns As New ArrayList
            Dim dbType As dbTypes = GetDbType()
            If dbType = dbTypes.SQLite Then
                For Each c As DataColumn In columns
                    If c.DataType Is GetType(Double) Then
                        ' The name test here covers only "timestamp" and "date", narrower than
                        ' GetDataTable's, which also matches lastlogin and validuntil. It checks
                        ' columns that are still Double after GetDataTable has run.
                        If c.ColumnName.ToLower.IndexOf("timestamp") > -1 Or c.ColumnName.ToLower.IndexOf("date") > -1 Then
                            'CONVERT TO DATETIME
                            listOfDateColumns.Add(New TempDataColumn(c.ColumnName))
                        End If
                    End If
                Next
                For Each dc As TempDataColumn In listOfDateColumns
                    DT.Columns.Add(New DataColumn(dc.TempColName, GetType(DateTime)))
                Next
            End If
            For Each c As DataColumn In columns
                ' Only the first row is normalized and converted, because only that row is
                ' returned.
                dataRow(c.ColumnName) = Common.NotNullValue(dataRow(c.ColumnName), c.DataType)

                If dbType = dbTypes.SQLite And c.DataType Is GetType(Double) Then
                    If listOfDateColumns.Count > 0 Then
                        For Each dc As TempDataColumn In listOfDateColumns
                            If dc.ColName = c.ColumnName Then
                                dataRow(dc.TempColName) = Converts.JulianToDate(CDbl(dataRow(c.ColumnName)))
                            End If
                        Next
                    End If
                End If
            Next
            For Each dc As TempDataColumn In listOfDateColumns
                ' Same swap as in GetDataTable: the Double column is removed and the DateTime
                ' column renamed to its name, so the returned row exposes a DateTime under the
                ' original name.
                DT.Columns.Remove(dc.ColName)
                DT.Columns(dc.TempColName).ColumnName = dc.ColName
            Next
        End If

        Return dataRow
    End Function

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO CON OBJECT COME RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <returns>il risultato della query restituito come un generico oggetto</returns>
    Public Shared Function GetScalar(query As String) As Object
        LogQuery(query, LogQueryType.SELECT_SCALAR)

        Dim obj As Object = Nothing
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            ' The raw scalar is returned. It may be Nothing (no connection, no row or unhandled
            ' backend) or DBNull (a NULL value). The public typed wrappers pass it through
            ' NotNullValue.
            Case dbTypes.MySQL : obj = MySQL.GetScalar(query)
            Case dbTypes.OleDB : obj = OleDB.GetScalar(TranslateQueryForOleDB(query))
            Case dbTypes.SQLite : obj = SQLite.GetScalar(TranslateQueryForSQLite(query))
        End Select

        Return obj
    End Function

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO CON ARRAYLIST COME RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <returns>un array list valorizzato</returns>
    Public Shared Function GetArrayList(query As String) As ArrayList
        LogQuery(query, LogQueryType.SELECT_ARRAYLIST)

        Dim arrayList As ArrayList = Nothing
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            ' Each backend collects the first column of every row of the result, in reader order.
            Case dbTypes.MySQL : arrayList = MySQL.GetArrayList(query)
            Case dbTypes.OleDB : arrayList = OleDB.GetArrayList(TranslateQueryForOleDB(query))
            Case dbTypes.SQLite : arrayList = SQLite.GetArrayList(TranslateQueryForSQLite(query))
        End Select

        Return arrayList
    End Function

    ''' <summary>
    ''' METODO GENERICO DI QUERY CONTROLLATO SENZA RISULTATO
    ''' </summary>
    ''' <param name="query">query da eseguire</param>
    ''' <returns>True se l'esecuzione è andata a buon fine, altrimenti False</returns>
    Public Shared Function ExecuteCommand(query As String) As Boolean
        ' True means the backend had an open connection and ExecuteNonQuery returned. Command
        ' errors are not caught here and reach the caller as exceptions. False covers a connection
        ' that could not be opened and an unhandled backend type.
        LogQuery(query, LogQueryType.EXECUTE_COMMAND)

        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : retVal = MySQL.ExecuteCommand(query)
            Case dbTypes.OleDB : retVal = OleDB.ExecuteCommand(TranslateQueryForOleDB(query))
            Case dbTypes.SQLite : retVal = SQLite.ExecuteCommand(TranslateQueryForSQLite(query))
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Inserts a row or updates the row keyed by guidField = guidValue, depending on whether the
    ''' backend's select finds it. An empty string is logged because the SQL is generated later by
    ''' the backend's command builder.
    ''' </summary>
    Public Shared Function SaveRow(tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        LogQuery("", LogQueryType.SAVE_ROW)

        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            ' dbType is passed down so SetRowValues can choose timestamp handling per backend
            ' without calling GetDbType again.
            Case dbTypes.MySQL : retVal = MySQL.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.OleDB : retVal = OleDB.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.SQLite : retVal = SQLite.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
        End Select

        Return retVal
    End Function

    Public Shared Function SaveRow(tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        LogQuery("", LogQueryType.SAVE_ROW)

        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : retVal = MySQL.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.OleDB : retVal = OleDB.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.SQLite : retVal = SQLite.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Inserts every record as a new row in one adapter Update. The ByRef countUpdates receives the
    ''' number of rows the adapter reports as written, and the Boolean result is True when that
    ''' count is above zero.
    ''' </summary>
    Public Shared Function SaveMultiRows(tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
        LogQuery("", LogQueryType.SAVE_MULTI_ROW)

        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : retVal = MySQL.SaveMultiRows(dbType, tableName, records, guidField, guidFieldType, countUpdates)
            Case dbTypes.OleDB : retVal = OleDB.SaveMultiRows(dbType, tableName, records, guidField, guidFieldType, countUpdates)
            Case dbTypes.SQLite : retVal = SQLite.SaveMultiRows(dbType, tableName, records, guidField, guidFieldType, countUpdates)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Only MySQL implements the multi-row update. Every other backend returns False and leaves
    ''' countUpdates at the value the caller passed in.
    ''' </summary>
    Public Shared Function UpdateMultiRows(tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
        LogQuery("", LogQueryType.UPDATE_MULTI_ROW)

        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : retVal = MySQL.UpdateMultiRows(dbType, tableName, records, guidField, guidFieldType, countUpdates)
        End Select

        Return retVal
    End Function
#End Region

#Region "NEW QUERIES DRIVERS"
    ''' <summary>
    ''' Maps an object's properties onto table columns and then saves like SaveRow. A property is
    ''' used only when a column with the same name exists; other properties are skipped. Properties
    ''' are read from GetType(T), so members added only by a more derived runtime type are not seen.
    ''' This overload writes no LogQuery entry.
    ''' </summary>
    Public Shared Function SaveRow(Of T)(tableName As String, obj As T, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
        Dim retVal As Boolean = False
        Dim dbType As dbTypes = GetDbType()

        Dim fieldValues As New List(Of FieldValue)

        'gestione new method
        Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
        Dim columnNames As New ArrayList(DT.Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName).ToArray)
        'gestione new method

        Dim props As System.ComponentModel.PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(GetType(T))
        For Each [property] As ComponentModel.PropertyDescriptor In props
            ' ArrayList.Contains compares strings with Equals, so matching is case-sensitive. A
            ' property Name does not match a column name.
            If columnNames.Contains([property].Name) Then
                fieldValues.Add(New FieldValue([property].Name, [property].GetValue(obj)))
            End If
        Next

        Select Case dbType
            Case dbTypes.MySQL : retVal = MySQL.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.OleDB : retVal = OleDB.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
            Case dbTypes.SQLite : retVal = SQLite.SaveRow(dbType, tableName, fieldValues, guidField, guidValue, forceInsert)
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Insert branch (no row loaded, or forceInsert): builds one new row with key, creation-time
    ''' and default values, overlays fieldValues, and adds the row. Update branch: writes
    ''' fieldValues into every loaded row, normally the one selected by guid, and stamps changeddate
    ''' and robotimestamp. DT is changed in place; the caller then hands it to its adapter's Update.
    ''' </summary>
    Private Shared Sub SetRowValues(ByRef DT As DataTable, dbType As dbTypes, tableName As String, forceInsert As Boolean, fieldValues As ArrayList, guidField As String, guidValue As Object)
        If DT.Rows.Count = 0 Or forceInsert Then
            Dim DR As DataRow = DT.NewRow
            For Each c As DataColumn In DT.Columns
                Dim colType As Type = c.DataType
                Dim colName As String = c.ColumnName.ToLower

                'RECORD ID
                If colName = guidField.ToLower Then
                    If colType Is GetType(String) Then
                        ' guidValue is an Object compared with "" through late binding. With
                        ' forceInsert a new GUID is always generated and any supplied key is
                        ' ignored. SaveMultiRows relies on this by passing "" and True for each
                        ' record.
                        If guidValue = "" Or forceInsert = True Then guidValue = Common.NewGUID(32)
                        DR(c) = guidValue
                    Else
                        ' For a non-string key, such as an auto-increment integer, the cell is
                        ' left empty and AllowDBNull is relaxed. The schema loaded by FillSchema
                        ' can mark the key non-null, which would otherwise reject the row before
                        ' the server assigns a value.
                        c.AllowDBNull = True
                    End If
                ElseIf colName = "createddate" Or colName = "changeddate" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE

                    If colType Is GetType(DateTime) Then
                        ' DateTime columns get Now and Double columns get
                        ' Converts.DateToJulian(Now). Columns of any other type are left with
                        ' NewRow's default.
                        DR(c) = Now
                    ElseIf colType Is GetType(Double) Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                ElseIf colName = "robotimestamp" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO L'ORARIO ATTUALE
                    If dbType = dbTypes.MySQL Then
                        c.AllowDBNull = True
                    ElseIf dbType = dbTypes.SQLite Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                Else
                    ' Every other column takes Common.NotNullValue of its NewRow default, so each
                    ' column holds a value of its own type before the caller's values are applied.
                    DR(c) = Common.NotNullValue(DR(c), colType)
                End If
            Next
            For Each v As FieldValue In fieldValues
                Dim colName As String = v.ColumnName
                ' The DataColumnCollection indexer returns Nothing for an unknown name. Values for
                ' columns the table does not have are therefore skipped in the insert branch.
                If DT.Columns(colName) Is Nothing Then Continue For
                Dim colValue As Object = v.Value
                ' A DateTime supplied for a Double column, the SQLite REAL layout, is converted to
                ' a Julian number before normalization.
                If TypeOf colValue Is DateTime And DT.Columns(colName).DataType Is GetType(Double) Then colValue = Converts.DateToJulian(CDate(colValue))
                colValue = Common.NotNullValue(colValue, DT.Columns(colName).DataType)

                If v.ColumnName.ToLower = guidField.ToLower Then
                    'EVENTUALMENTE CORREGGO VALORE GUID IF NECESSARIO
                    If DT.Columns(colName).DataType Is GetType(String) Then
                        ' A supplied string key that is empty, or that already exists in the
                        ' table, is replaced with a new GUID, overriding the key set earlier. Each
                        ' check runs one COUNT query. Inserts through this path therefore never
                        ' reuse an existing key.
                        If colValue = "" OrElse SELECT_COUNT_FROM_TABLE(tableName, String.Format("{0}={1}", guidField, QuoteValue(colValue))) > 0 Then colValue = Common.NewGUID(32)
                    End If
                End If

                DR(colName) = colValue
            Next
            DT.Rows.Add(DR)
        Else
            ' Update branch: each row the select returned gets the supplied values. Normally the
            ' guid condition returned a single row.
            For Each DR As DataRow In DT.Rows
                Dim robotimestampFound As Boolean = False

                'INSERIMENTO VALORI LIBERI
                For Each v As FieldValue In fieldValues
                    Dim colName As String = v.ColumnName
                    Dim colType As Type = DT.Columns(colName).DataType
                    Dim colValue As Object = v.Value
                    If TypeOf colValue Is DateTime And colType Is GetType(Double) Then colValue = Converts.DateToJulian(CDate(colValue))
                    colValue = Common.NotNullValue(colValue, colType)

                    DR(colName) = colValue

                    'SE ROBOTIMESTAMP CONTENUTO IN LISTA VALORI, ME LO RICORDO
                    If v.ColumnName.ToLower = "robotimestamp" Then robotimestampFound = True
                Next

                'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL:
                ' - SE IL TIPO E' TIMESTAMP, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE
                'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE:
                ' - SE IL TIPO E' REAL, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE 
                Dim timeStampValue = IIf(dbType = dbTypes.MySQL, Now, IIf(dbType = dbTypes.SQLite, Converts.DateToJulian(Now), Nothing))

                'SETTO IL VALORE chaneddate
                If DT.Columns.Contains("changeddate") Then DR("changeddate") = timeStampValue

                'SE IN DEFAULT VALUES NON TROVAVO ROBOTIMESTAMP, SETTO CON changeddate, SE ESISTE
                If Not robotimestampFound And DT.Columns.Contains("robotimestamp") Then DR("robotimestamp") = timeStampValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same rules as the ArrayList overload. The one difference is that the update branch also
    ''' skips names that are not columns of the table.
    ''' </summary>
    Private Shared Sub SetRowValues(ByRef DT As DataTable, dbType As dbTypes, tableName As String, forceInsert As Boolean, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object)
        If DT.Rows.Count = 0 Or forceInsert Then
            Dim DR As DataRow = DT.NewRow
            For Each c As DataColumn In DT.Columns
                Dim colType As Type = c.DataType
                Dim colName As String = c.ColumnName.ToLower

                'RECORD ID
                If colName = guidField.ToLower Then
                    If colType Is GetType(String) Then
                        If guidValue = "" Or forceInsert = True Then guidValue = Common.NewGUID(32)
                        DR(c) = guidValue
                    Else
                        c.AllowDBNull = True
                    End If
                ElseIf colName = "createddate" Or colName = "changeddate" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE

                    If colType Is GetType(DateTime) Then
                        DR(c) = Now
                    ElseIf colType Is GetType(Double) Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                ElseIf colName = "robotimestamp" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO L'ORARIO ATTUALE
                    If dbType = dbTypes.MySQL Then
                        c.AllowDBNull = True
                    ElseIf dbType = dbTypes.SQLite Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                Else
                    DR(c) = Common.NotNullValue(DR(c), colType)
                End If
            Next
            For Each v As FieldValue In fieldValues
                Dim colName As String = v.ColumnName
                Dim colValue As Object = v.Value
                If DT.Columns(colName) Is Nothing Then Continue For
                If TypeOf colValue Is DateTime And DT.Columns(colName).DataType Is GetType(Double) Then colValue = Converts.DateToJulian(CDate(colValue))
                colValue = Common.NotNullValue(colValue, DT.Columns(colName).DataType)

                If v.ColumnName.ToLower = guidField.ToLower Then
                    'EVENTUALMENTE CORREGGO VALORE GUID IF NECESSARIO
                    If DT.Columns(colName).DataType Is GetType(String) Then
                        If colValue = "" OrElse SELECT_COUNT_FROM_TABLE(tableName, String.Format("{0}={1}", guidField, QuoteValue(colValue))) > 0 Then colValue = Common.NewGUID(32)
                    End If
                End If

                DR(colName) = colValue
            Next
            DT.Rows.Add(DR)
        Else
            For Each DR As DataRow In DT.Rows
                Dim robotimestampFound As Boolean = False

                'INSERIMENTO VALORI LIBERI
                For Each v As FieldValue In fieldValues
                    Dim colName As String = v.ColumnName
                    If DT.Columns(colName) Is Nothing Then Continue For
                    Dim colType As Type = DT.Columns(colName).DataType
                    Dim colValue As Object = v.Value
                    If TypeOf colValue Is DateTime And colType Is GetType(Double) Then colValue = Converts.DateToJulian(CDate(colValue))
                    colValue = Common.NotNullValue(colValue, colType)

                    DR(colName) = colValue

                    'SE ROBOTIMESTAMP CONTENUTO IN LISTA VALORI, ME LO RICORDO
                    If v.ColumnName.ToLower = "robotimestamp" Then robotimestampFound = True
                Next

                'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL:
                ' - SE IL TIPO E' TIMESTAMP, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE
                'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE:
                ' - SE IL TIPO E' REAL, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE 
                Dim timeStampValue = IIf(dbType = dbTypes.MySQL, Now, IIf(dbType = dbTypes.SQLite, Converts.DateToJulian(Now), Nothing))

                'SETTO IL VALORE chaneddate
                If DT.Columns.Contains("changeddate") Then DR("changeddate") = timeStampValue

                'SE IN DEFAULT VALUES NON TROVAVO ROBOTIMESTAMP, SETTO CON changeddate, SE ESISTE
                If Not robotimestampFound And DT.Columns.Contains("robotimestamp") Then DR("robotimestamp") = timeStampValue
            Next
        End If
    End Sub

    ''' <summary>
    ''' Used by UpdateMultiRows once per record against a table preloaded with all targeted rows. If
    ''' a row with the record's key exists, only the first match is updated in place; otherwise a
    ''' new row is appended with the insert-branch defaults.
    ''' </summary>
    Private Shared Sub SetRowValues_FOR_MultiUpdate(ByRef DT As DataTable, dbType As dbTypes, tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, guidFieldType As Type)
        ' Builds a DataTable.Select filter. Integer keys are emitted raw and other keys are quoted
        ' with embedded quotes doubled. For example, key a'b becomes "GUID='a''b'" and integer 7
        ' becomes "id=7".
        Dim DRS() As DataRow = DT.Select(String.Format("{0}={1}", guidField,
                                                       IIf(guidFieldType Is GetType(Integer),
                                                           guidValue,
                                                           String.Format("'{0}'", Convert.ToString(guidValue).Replace("'", "''")))))
        If DRS.Length > 0 Then
            'LOOP ON ROWS (NO LOOP)
            Dim DR As DataRow = DRS(0)
            Dim robotimestampFound As Boolean = False

            'INSERIMENTO VALORI LIBERI
            For Each v As FieldValue In fieldValues
                Dim colName As String = v.ColumnName
                If DT.Columns(colName) Is Nothing Then Continue For
                Dim colType As Type = DT.Columns(colName).DataType
                Dim colValue As Object = v.Value

                ' Values are stored after NotNullValue only. This update path has no
                ' DateTime-to-Julian step like the one in SetRowValues.
                DR(colName) = Common.NotNullValue(colValue, colType)

                'SE ROBOTIMESTAMP CONTENUTO IN LISTA VALORI, ME LO RICORDO
                If v.ColumnName.ToLower = "robotimestamp" Then robotimestampFound = True
            Next

            'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL:
            ' - SE IL TIPO E' TIMESTAMP, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE
            'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE:
            ' - SE IL TIPO E' REAL, AGGIORNO CON LO STESSO VALORE CHANGEDDATE; ELSE METTO L'ORARIO ATTUALE 
            Dim timeStampValue = IIf(dbType = dbTypes.MySQL, Now, IIf(dbType = dbTypes.SQLite, Converts.DateToJulian(Now), Nothing))

            'SETTO IL VALORE chaneddate
            If DT.Columns.Contains("changeddate") Then DR("changeddate") = timeStampValue

            'SE IN DEFAULT VALUES NON TROVAVO ROBOTIMESTAMP, SETTO CON changeddate, SE ESISTE
            If Not robotimestampFound And DT.Columns.Contains("robotimestamp") Then DR("robotimestamp") = timeStampValue
        Else
            ' The key was not found among the loaded rows, so a new row is built. Its defaults
            ' follow the SetRowValues insert branch.
            Dim DR As DataRow = DT.NewRow
            For Each c As DataColumn In DT.Columns
                Dim colType As Type = c.DataType
                Dim colName As String = c.ColumnName.ToLower

                'RECORD ID
                If colName = guidField.ToLower Then
                    If colType Is GetType(String) Then
                        ' With no forceInsert here, a supplied key is kept and a new GUID is
                        ' generated only for an empty one.
                        If guidValue = "" Then guidValue = Common.NewGUID(32)
                        DR(c) = guidValue
                    Else
                        c.AllowDBNull = True
                    End If
                ElseIf colName = "createddate" Or colName = "changeddate" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO VUOTO
                    'SE IL TIPO E' DATETIME, METTO L'ORARIO ATTUALE

                    If colType Is GetType(DateTime) Then
                        DR(c) = Now
                    ElseIf colType Is GetType(Double) Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                ElseIf colName = "robotimestamp" Then
                    'IN CASO DI INSERIMENTO IN UNA TABELLA MYSQL
                    'SE IL TIPO E' TIMESTAMP, METTO VUOTO
                    'IN CASO DI INSERIMENTO IN UNA TABELLA SQLITE
                    'SE IL TIPO E' REAL, METTO L'ORARIO ATTUALE
                    If dbType = dbTypes.MySQL Then
                        c.AllowDBNull = True
                    ElseIf dbType = dbTypes.SQLite Then
                        DR(c) = Converts.DateToJulian(Now)
                    End If
                Else
                    DR(c) = Common.NotNullValue(DR(c), colType)
                End If
            Next
            For Each v As FieldValue In fieldValues
                Dim colName As String = v.ColumnName
                If DT.Columns(colName) Is Nothing Then Continue For
                Dim colValue As Object = v.Value
                If TypeOf colValue Is DateTime And DT.Columns(colName).DataType Is GetType(Double) Then colValue = Converts.DateToJulian(CDate(colValue))
                colValue = Common.NotNullValue(colValue, DT.Columns(colName).DataType)

                If v.ColumnName.ToLower = guidField.ToLower Then
                    'EVENTUALMENTE CORREGGO VALORE GUID IF NECESSARIO
                    If DT.Columns(colName).DataType Is GetType(String) Then
                        ' A supplied string key that is empty, or already present in the table, is
                        ' replaced by a new GUID, as in SetRowValues.
                        If colValue = "" OrElse SELECT_COUNT_FROM_TABLE(tableName, String.Format("{0}={1}", guidField, QuoteValue(colValue))) > 0 Then colValue = Common.NewGUID(32)
                    End If
                End If

                DR(colName) = colValue
            Next
            DT.Rows.Add(DR)
        End If
    End Sub
#End Region

#Region "OBJECTs DRIVERS"
    Public Shared Function GetDataTable(query As StringBuilder) As DataTable
        ' The StringBuilder overloads only call ToString and forward, so logging, translation and
        ' normalization all happen in the String versions.
        Return GetDataTable(query.ToString)
    End Function

    Public Shared Function GetScalar(query As StringBuilder) As Object
        Return GetScalar(query.ToString)
    End Function

    Public Shared Function GetArrayList(query As StringBuilder) As ArrayList
        Return GetArrayList(query.ToString)
    End Function

    Public Shared Function ExecuteCommand(query As StringBuilder) As Boolean
        Return ExecuteCommand(query.ToString)
    End Function
#End Region

#Region "QUERIES BUILDERs"
    ''' <summary>
    ''' Builds "SELECT * FROM table [WHERE condition] [LIMIT ...]". A single number is used only
    ''' when it is numeric and above zero. "a,b" becomes " LIMIT a, b" without checks, and any other
    ''' shape is ignored. Example: ("t", "x=1", "5") gives "SELECT * FROM t WHERE x=1 LIMIT 5",
    ''' while ("t", "", "0") gives "SELECT * FROM t".
    ''' </summary>
    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, Optional condition As String = "", Optional limit As String = "") As String
        Dim query As StringBuilder = New StringBuilder
        query.AppendFormat("SELECT * FROM {0}", tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        If limit > "" Then
            Dim limitArray As String() = Split(limit, ",")
            If limitArray.Length = 1 Then
                ' AndAlso stops CInt from being called on non-numeric text, which would throw.
                If IsNumeric(limitArray(0)) AndAlso CInt(limitArray(0)) > 0 Then query.AppendFormat(" LIMIT {0}", limit)
            ElseIf limitArray.Length = 2 Then
                query.AppendFormat(" LIMIT {0}, {1}", limitArray(0), limitArray(1))
            End If
        End If
        ' The built text is logged here as SELECT_FROM_TABLE. GetDataTable then logs it again when
        ' it runs.
        LogQuery(query.ToString, LogQueryType.SELECT_FROM_TABLE)

        Return query.ToString
    End Function

    Private Shared Function QUERY_SELECT_FROM_TABLE(tableName As String, columns As String, orderByColumn As String, sortOrder As OrderBY, Optional condition As String = "", Optional limit As String = "") As String
        Dim query As StringBuilder = New StringBuilder
        query.AppendFormat("SELECT {0} FROM {1}", columns, tableName)
        If condition > "" Then query.AppendFormat(" WHERE {0}", condition)
        ' ORDER BY is added only when both a sort order and a column are given. The enum name
        ' supplies the keyword. Example: ("name", DESC) appends " ORDER BY name DESC" before any
        ' LIMIT, which keeps the clauses in SQL order.
        If sortOrder <> OrderBY.NotSet And orderByColumn > "" Then
            query.AppendFormat(" ORDER BY {0} {1}", orderByColumn, System.Enum.GetName(GetType(OrderBY), sortOrder))
        End If
        If limit > "" Then
            Dim limitArray As String() = Split(limit, ",")
            If limitArray.Length = 1 Then
                If IsNumeric(limitArray(0)) AndAlso CInt(limitArray(0)) > 0 Then query.AppendFormat(" LIMIT {0}", limit)
            ElseIf limitArray.Length = 2 Then
                query.AppendFormat(" LIMIT {0}, {1}", limitArray(0), limitArray(1))
            End If
        End If
        LogQuery(query.ToString, LogQueryType.SELECT_FROM_TABLE)

        Return query.ToString
    End Function
#End Region

#Region "CHECK TABLES"
    ''' <summary>
    ''' tableFields must hold the TableField structure of the matching backend's CheckDB class,
    ''' because each CheckTable casts every item with CType. A list built for MySQL fails on SQLite.
    ''' </summary>
    Public Shared Sub CheckDBTable(tableName As String, tableFields As ArrayList)
        Dim dbType As dbTypes = GetDbType()

        Select Case dbType
            Case dbTypes.MySQL : MySQL.CheckDB.CheckTable(tableName, tableFields)
            Case dbTypes.OleDB : OleDB.CheckDB.CheckTable(tableName, tableFields)
            Case dbTypes.SQLite : SQLite.CheckDB.CheckTable(tableName, tableFields)
        End Select
    End Sub
#End Region

#Region "INSIDE CLASSES"
    ''' <summary>
    ''' MySQL backend. Every method gets its own connection from GetDbConnection(True), runs one
    ''' command, then closes and disposes the connection. When no open connection is available it
    ''' returns an empty result: an empty DataSet, DataTable or ArrayList, Nothing, or False.
    ''' </summary>
    Public Class MySQL
        Friend Shared Function GetDataSet(query As String, tableNames As Array) As DataSet
            Dim DS As New DataSet
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DA As New UniDataAdapter(query, dbConn)
                DA.Fill(DS)

                dbConn.Close()
                dbConn.Dispose()
                DA.Dispose()
            End If

            ' Names are assigned by position. Extra names are ignored and tables beyond the array
            ' keep the adapter's default names. DS is always a new DataSet here, so the check
            ' always passes.
            If DS IsNot Nothing Then
                For i As Integer = 0 To tableNames.Length - 1
                    If DS.Tables.Count > i Then
                        DS.Tables(i).TableName = CStr(tableNames(i))
                    End If
                Next
            End If

            Return DS
        End Function

        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DA As New UniDataAdapter(query, dbConn)
                ' Fill returns an empty DataTable when the connection could not be opened.
                ' SQL2.GetDataTable then runs its loops over zero rows.
                DA.Fill(DT)

                dbConn.Close()
                dbConn.Dispose()
                DA.Dispose()
            End If

            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim obj As Object = Nothing
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DC As New UniCommand(query, dbConn)
                ' ExecuteScalar gives the first column of the first row, Nothing when there are no
                ' rows and DBNull for a NULL value.
                obj = DC.ExecuteScalar

                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            Return obj
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim arrayList As New ArrayList
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DC As New UniCommand(query, dbConn)
                Dim DR As UniDataReader = DC.ExecuteReader

                While DR.Read
                    arrayList.Add(DR.GetValue(0))
                End While

                ' The reader is closed before the connection because an open reader holds the
                ' connection busy.
                DR.Close()
                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            Return arrayList
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim retVal As Boolean = False
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)
            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then

                Dim DC As UniCommand = New UniCommand(query, dbConn)
                ' ExecuteNonQuery's affected-row count is discarded. retVal only records that the
                ' command ran without throwing.
                DC.ExecuteNonQuery()
                retVal = True

                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Loads the row matching the key, or nothing, applies SetRowValues, and lets a command
        ''' builder generate the INSERT, UPDATE and DELETE that DA.Update runs. The result is True
        ''' when at least one row was written. SetAllValues = False asks the builder, in the ADO.NET
        ''' sense, to put only changed columns in UPDATE statements.
        ''' </summary>
        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0

            ' String keys are quoted and other keys are emitted raw. For example, 7 gives "GUID=7"
            ' and "ab" gives "GUID='ab'". IIf evaluates both branches, so QuoteValue runs even for
            ' non-string keys.
            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                ' FillSchema runs before Fill so the table carries the source's key and
                ' nullability settings before any data arrives. SetRowValues then relaxes
                ' AllowDBNull on some of those columns.
                DA.FillSchema(DT, SchemaType.Source)
                DA.Fill(DT)

                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                ' With ContinueUpdateOnError, a row that fails is marked with a RowError and
                ' skipped instead of throwing. A failed save therefore shows up only as a count of
                ' zero and a False result.
                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0

            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                DA.FillSchema(DT, SchemaType.Source)
                DA.Fill(DT)

                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        ''' <summary>
        ''' Loads the schema through a select on a key value of 0 or '', which normally returns no
        ''' rows. Every record is then added as a new row and all are written in one Update. An
        ''' empty list returns False without opening a connection or changing countUpdates.
        ''' </summary>
        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If records.Count = 0 Then Return False

            Dim condition As String = String.Format("{0}={1}", guidField, IIf(guidFieldType Is GetType(Integer), "0", "''"))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                ' SchemaType.Mapped applies the adapter's table mappings. No mappings are added to
                ' DA here.
                DA.FillSchema(DT, SchemaType.Mapped)
                DA.Fill(DT)

                For Each r As List(Of FieldValue) In records
                    ' forceInsert True with key "" makes every record a new row, and any string
                    ' key is replaced by a new GUID.
                    SetRowValues(DT, dbType, tableName, True, r, guidField, "")
                Next

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        ''' <summary>
        ''' Collects the key of every record, loads all matching rows with one IN query, then
        ''' updates or inserts each record through SetRowValues_FOR_MultiUpdate, and writes
        ''' everything in one Update. Example: string keys {"a", "b"} give "GUID IN ('a','b')" and
        ''' integer keys {1, 2} give "id IN (1,2)".
        ''' </summary>
        Friend Shared Function UpdateMultiRows(dbType As dbTypes, tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If records.Count = 0 Then Return False

            'PREPARING DATA
            Dim itemsFormatted As New ArrayList
            For Each fv As List(Of FieldValue) In records
                Dim l As List(Of FieldValue) = fv
                ' Find compares ColumnName with guidField exactly, so case matters here, unlike
                ' SetRowValues, which lowercases both names.
                Dim item As FieldValue = l.Find(Function(x) x.ColumnName = guidField)
                If item IsNot Nothing Then itemsFormatted.Add(fv.Find(Function(x) x.ColumnName = guidField).Value)
            Next
            If itemsFormatted.Count = 0 Then
                If guidFieldType Is GetType(Integer) Then
                    ' When no record carries a key, a single 0 or '' placeholder keeps the IN list
                    ' from being empty, which would not be valid SQL.
                    itemsFormatted.Add(0)
                ElseIf guidFieldType Is GetType(String) Then
                    itemsFormatted.Add("")
                End If
            End If
            Dim itemsQuoted As New ArrayList
            For Each v In itemsFormatted
                itemsQuoted.Add(QuoteValue(v))
            Next
            ' Integer keys use the raw list and all other types use the quoted list. IIf builds
            ' both strings before choosing one.
            Dim arrToString As Object = IIf(guidFieldType Is GetType(Integer), Common.ArrayToString(itemsFormatted, ","), Common.ArrayToString(itemsQuoted, ","))

            Dim condition As String = String.Format("{0} IN ({1})", guidField, arrToString)
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                DA.FillSchema(DT, SchemaType.Mapped)
                DA.Fill(DT)

                For Each fv As List(Of FieldValue) In records
                    Dim guidItem As FieldValue = fv.Find(Function(x) x.ColumnName = guidField)
                    ' A record without a key becomes "NULL" for integer keys, which matches no row
                    ' in DataTable.Select and so leads to an insert, or a new GUID for string
                    ' keys. For any other key type the literal two-quote text stays as the key.
                    Dim guidValue As String = "''"
                    If guidItem IsNot Nothing Then
                        guidValue = CStr(guidItem.Value)
                    Else
                        If guidFieldType Is GetType(Integer) Then
                            guidValue = "NULL"
                        ElseIf guidFieldType Is GetType(String) Then
                            guidValue = Common.NewGUID(32)
                        End If
                    End If
                    SetRowValues_FOR_MultiUpdate(DT, dbType, tableName, fv, guidField, guidValue, guidFieldType)
                Next

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Public Class CheckDB
            ''' <summary>
            ''' Server version shared by every caller of this class. It is filled on first use by
            ''' SetMySqlServerVersion and read by GetFieldType, SetField and CreateTable. A
            ''' MajorVersion of 0 means "not yet known" and triggers another read.
            ''' </summary>
            Private Shared pMySqlServerVersion As MySqlServerVersion

            Private Class MySqlServerVersion
                Friend Property MajorVersion As Integer
                Friend Property MinorVersion As Integer
                Friend Property PatchVersion As Integer
                Friend Property IsMariaDB As Boolean
                Friend Property MariaDbMajorVersion As Integer
                Friend Property MariaDbMinorVersion As Integer
                Friend Property MariaDbPatchVersion As Integer
            End Class
            ''' <summary>
            ''' Member names encode column DDL as type_size_attribute, which GetFieldType splits on
            ''' underscores. For example, smallint_4_unsigned becomes SMALLINT(4) UNSIGNED. Renaming
            ''' a member changes the generated column type.
            ''' </summary>
            Public Enum FieldType
                varchar_2 = 0
                varchar_3 = 1
                varchar_12 = 2
                varchar_17 = 3
                varchar_20 = 4
                varchar_32 = 5
                varchar_40 = 6
                varchar_45 = 7
                varchar_64 = 8
                varchar_255 = 9
                tinyint_1_unsigned = 10
                tinyint_2 = 11
                smallint_1_unsigned = 12
                smallint_2_unsigned = 13
                smallint_3_unsigned = 14
                smallint_4 = 15
                smallint_4_unsigned = 16
                smallint_5_unsigned = 17
                smallint_6 = 18
                smallint_6_unsigned = 19
                int_10_unsigned = 20
                [double] = 21
                timestamp = 22
                [date] = 23
                [datetime] = 24
                [text] = 25
                mediumtext = 26
                blob = 27
                mediumblob = 28
                largeblob = 29
            End Enum
            ''' <summary>
            ''' Describes one column for CheckTable. addAfterField positions a column added by
            ''' ALTER, and an empty defaultValue lets SetField choose a base default for NOT NULL
            ''' columns.
            ''' </summary>
            Public Structure TableField
                Public fieldName As String
                Public fieldType As FieldType
                Public addAfterField As String
                Public allowNull As Boolean
                Public defaultValue As String
                Public isPrimaryKey As Boolean
                Public isAutoIncrement As Boolean
                Public comment As String

                ''' <summary>
                ''' Only name, type and position are required. The optional arguments default to a
                ''' NOT NULL column with no key, no auto-increment and no comment.
                ''' </summary>
                Sub New(inFieldName As String, inFieldType As FieldType, inAddAfterField As String, Optional inAllowNull As Boolean = False, Optional inDefaultValue As String = "", Optional inIsPrimaryKey As Boolean = False, Optional inIsAutoIncrement As Boolean = False, Optional inComment As String = "")
                    fieldName = inFieldName
                    fieldType = inFieldType
                    addAfterField = inAddAfterField
                    allowNull = inAllowNull
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                    isAutoIncrement = inIsAutoIncrement
                    comment = inComment
                End Sub
            End Structure

            ''' <summary>
            ''' Parses ServerVersion split on "-" and ".". Example: "5.7.30-log" gives 5.7.30 and is
            ''' not MariaDB. "5.5.5-10.3.22-MariaDB" gives 5.5.5 with IsMariaDB set and MariaDB
            ''' version 10.3.22. Only the third dash-separated part is checked for "mariadb".
            ''' </summary>
            Private Shared Sub SetMySqlServerVersion()
                If pMySqlServerVersion Is Nothing OrElse pMySqlServerVersion.MajorVersion = 0 Then
                    pMySqlServerVersion = New MySqlServerVersion
                    Dim DBC As UniConnection = SQL2.GetDbConnection(True)
                    ' When no connection is available, the new object keeps MajorVersion 0, so the
                    ' next call tries again.
                    If DBC IsNot Nothing Then
                        Dim sv As String = DBC.ServerVersion
                        Dim versionParts As String() = Split(sv, "-")

                        Dim versionNumbers As String() = Split(versionParts(0), ".")
                        If IsNumeric(versionNumbers(0)) Then pMySqlServerVersion.MajorVersion = CInt(versionNumbers(0))
                        If versionNumbers.Length > 1 AndAlso IsNumeric(versionNumbers(1)) Then pMySqlServerVersion.MinorVersion = CInt(versionNumbers(1))
                        If versionNumbers.Length > 2 AndAlso IsNumeric(versionNumbers(2)) Then pMySqlServerVersion.PatchVersion = CInt(versionNumbers(2))

                        If versionParts.Length > 2 Then
                            If versionParts(2) > "" AndAlso versionParts(2).ToLower = "mariadb" Then
                                pMySqlServerVersion.IsMariaDB = True

                                Dim mariaDbVersionNumbers As String() = Split(versionParts(1), ".")
                                If IsNumeric(mariaDbVersionNumbers(0)) Then pMySqlServerVersion.MariaDbMajorVersion = CInt(mariaDbVersionNumbers(0))
                                If mariaDbVersionNumbers.Length > 1 AndAlso IsNumeric(mariaDbVersionNumbers(1)) Then pMySqlServerVersion.MariaDbMinorVersion = CInt(mariaDbVersionNumbers(1))
                                If mariaDbVersionNumbers.Length > 2 AndAlso IsNumeric(mariaDbVersionNumbers(2)) Then pMySqlServerVersion.MariaDbPatchVersion = CInt(mariaDbVersionNumbers(2))
                            End If
                        End If

                        DBC.Close()
                        DBC.Dispose()
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Creates the table when it is missing; otherwise adds only the columns not already
            ''' present. Existing columns are never altered or dropped. SetMySqlServerVersion must
            ''' run first because the DDL builders read the cached version.
            ''' </summary>
            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                SetMySqlServerVersion()

                ' The database name comes from an unopened connection, used here only to read its
                ' Database property.
                Dim checkTableCondition As String = String.Format("TABLE_SCHEMA='{0}' AND TABLE_NAME='{1}'", SQL2.GetDbConnection(False).Database, tableName)
                ' The count goes through the SQL2 dispatcher and therefore through GetDbType. It
                ' reaches MySQL only when the session's selected connection is MySQL.
                Dim checkTable As Boolean = SELECT_COUNT_FROM_TABLE("INFORMATION_SCHEMA.TABLES", checkTableCondition) > 0

                If checkTable Then
                    Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each o In tableFields
                        Dim tf As TableField = CType(o, TableField)
                        ' DataColumnCollection.Contains ignores case, so a column that differs
                        ' from the field only in case counts as present and is not added.
                        If Not DT.Columns.Contains(tf.fieldName) Then AddField(tableName, tf)
                    Next
                Else
                    CreateTable(tableName, tableFields)
                End If
            End Sub

            Public Shared Function GetPrimaryKeys(tableName As String) As ArrayList
                Dim retVal As New ArrayList

                ' SHOW KEYS returns one row per column of the PRIMARY index. Their Column_name
                ' values are collected in row order.
                Dim query As String = String.Format("SHOW KEYS FROM {0} WHERE Key_name='PRIMARY'", tableName)
                Dim DT As DataTable = SQL2.MySQL.GetDataTable(query)
                For Each DR As DataRow In DT.Rows
                    retVal.Add(DR("Column_name"))
                Next

                Return retVal
            End Function

            Public Shared Sub AddPrimaryKeys(tableName As String, keys As ArrayList)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE `{0}`", tableName)
                ' The existing primary key is dropped and the new one added in a single ALTER, so
                ' the table is expected to already have a primary key.
                query.Append(" DROP PRIMARY KEY,")
                query.AppendFormat(" ADD PRIMARY KEY ({0})", Common.ArrayToString(keys, ", ", "`", "`"))

                SQL2.MySQL.ExecuteCommand(query.ToString)
            End Sub

            Public Shared Sub AddUniqueIndex(tableName As String, uniqueIndexName As String, keys As ArrayList)
                Dim dbConnection As UniConnection = SQL2.GetDbConnection(False)
                Dim query As New StringBuilder
                ' Counts every UNIQUE constraint on the table, whatever its name. Any existing
                ' unique constraint therefore prevents this index from being added.
                Dim conditionUniqueIndex As String = String.Format("TABLE_SCHEMA='{0}' AND TABLE_NAME='{1}' AND CONSTRAINT_TYPE='UNIQUE'", dbConnection.Database, tableName)
                Dim checkPK As Integer = SQL2.SELECT_COUNT_FROM_TABLE("information_schema.TABLE_CONSTRAINTS", conditionUniqueIndex)

                If checkPK = 0 Then
                    query.AppendFormat("ALTER TABLE `{0}`", tableName)
                    query.AppendFormat(" ADD UNIQUE INDEX `{0}` ({1})", uniqueIndexName, Common.ArrayToString(keys, ", ", "`", "`"))

                    SQL2.MySQL.ExecuteCommand(query.ToString)
                End If
            End Sub

            Private Shared Function GetFieldType(fldType As FieldType) As String
                ' Splits the enum name on "_" into type, size and attribute. Example:
                ' tinyint_1_unsigned gives TINYINT, (1) and UNSIGNED, so the result is "TINYINT(1)
                ' UNSIGNED". varchar_255 gives "VARCHAR(255)" and datetime gives "DATETIME".
                Dim ss() As String = Split(System.Enum.GetName(GetType(FieldType), fldType), "_")
                Dim type As String = ""
                Dim size As String = ""
                Dim attribs As String = ""

                'FIELD TYPE
                If ss.Length > 0 Then
                    If ss(0) > "" Then type = ss(0).ToUpper
                End If

                'FIELD SIZE
                If ss.Length > 1 Then
                    ' Only a numeric second part becomes a size. A name with a single part, such
                    ' as double, gets no parentheses.
                    If IsNumeric(ss(1)) Then size = String.Format("({0})", ss(1))
                End If

                'FIELD ATTRIBUTES
                If ss.Length > 2 Then
                    If ss(2) > "" Then attribs = String.Format(" {0}", ss(2).ToUpper)
                End If
                '2018-11-19 - inizio
                '                MARIADB 5.5.56 con timestamp(14) genera errore
                '                -- cannot determine length of type timestamp. Valid lengths are 6, 8, 10, or 12
                If fldType = FieldType.timestamp Then
                    If Not pMySqlServerVersion.IsMariaDB Then
                        ' TIMESTAMP gets size (14) only on servers that are not MariaDB and report
                        ' major 4 or lower, or major 5 or lower with minor 5 or lower. Example:
                        ' 5.5 gives TIMESTAMP(14), while 5.7 and 8.0 give plain TIMESTAMP. A
                        ' MariaDB server never gets the size.
                        If pMySqlServerVersion.MajorVersion <= 4 Or (pMySqlServerVersion.MajorVersion <= 5 And pMySqlServerVersion.MinorVersion <= 5) Then
                            size = "(14)"
                        End If
                    End If
                End If
                '2018-11-19 - fine

                Return String.Format("{0}{1}{2}", type, size, attribs)
            End Function

            Private Shared Function CreateTable(dbTable As String, tableFields As ArrayList) As Boolean
                Dim fieldsDefinition As New ArrayList
                Dim primaryKey As New ArrayList
                For Each o In tableFields
                    Dim tf As TableField = CType(o, TableField)
                    ' The primary key columns are collected in list order, and a table-level
                    ' PRIMARY KEY clause is appended after all column definitions.
                    If tf.isPrimaryKey Then primaryKey.Add(tf.fieldName)
                    fieldsDefinition.Add(SetField(tf))
                Next
                If primaryKey.Count > 0 Then fieldsDefinition.Add(String.Format("PRIMARY KEY ({0})", Common.ArrayToString(primaryKey, ",", "`", "`")))

                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE `{0}` (", dbTable)
                query.Append(Common.ArrayToString(fieldsDefinition, ","))
                query.Append(") COLLATE='utf8_general_ci'")
                query.Append(" CHARACTER SET='utf8'")
                ' The storage-engine keyword is TYPE for servers below major 5 and ENGINE
                ' otherwise. Tables are created as MyISAM with utf8 charset and collation.
                query.AppendFormat(" {0}=MyISAM", IIf(pMySqlServerVersion.MajorVersion < 5, "TYPE", "ENGINE"))

                Return SQL2.MySQL.ExecuteCommand(query.ToString)
            End Function

            ''' <summary>
            ''' Builds a single column definition. Example: an id field of type int_10_unsigned, not
            ''' nullable and auto-increment, gives " `id` INT(10) UNSIGNED NOT NULL AUTO_INCREMENT".
            ''' The base default "0" is chosen but then not emitted because of AUTO_INCREMENT.
            ''' </summary>
            Private Shared Function SetField(tf As TableField) As String
                Dim flds As New StringBuilder
                flds.AppendFormat(" `{0}`", tf.fieldName)
                flds.AppendFormat(" {0}", GetFieldType(tf.fieldType))

                '2018-11-19 - inizio
                If tf.fieldType = FieldType.timestamp Then
                    '                MARIADB 5.5.56 con timestamp(14) genera errore
                    '                -- Invalid default value for 'work_begin'
                    If pMySqlServerVersion.MajorVersion > 4 Then
                        If pMySqlServerVersion.MinorVersion > 5 Then
                            flds.Append(" DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                        Else
                            flds.Append(" NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                        End If
                    End If
                Else
                    If Not tf.allowNull Then
                        flds.Append(" NOT NULL")

                        'SETTING A BASE DEFAULT VALUE
                        If tf.defaultValue = "" Then
                            Select Case tf.fieldType
                                Case FieldType.date
                                    tf.defaultValue = Common.MySqlDate(New DateTime(1899, 12, 31), False)
                                Case FieldType.datetime
                                    tf.defaultValue = Common.MySqlDate(New DateTime(1899, 12, 31), True)
                                Case FieldType.tinyint_1_unsigned, FieldType.tinyint_2, FieldType.smallint_1_unsigned, FieldType.smallint_2_unsigned, FieldType.smallint_3_unsigned, FieldType.smallint_4, FieldType.smallint_4_unsigned, FieldType.smallint_5_unsigned, FieldType.smallint_6, FieldType.smallint_6_unsigned, FieldType.int_10_unsigned, FieldType.double
                                    tf.defaultValue = "0"
                                Case Else
                                    tf.defaultValue = ""
                            End Select
                        End If
                    End If

                    If tf.isAutoIncrement Then
                        flds.Append(" AUTO_INCREMENT")
                    Else
                        ' The default is emitted only for columns that are not auto-increment,
                        ' inserted verbatim between single quotes.
                        If tf.defaultValue <> "" Then flds.AppendFormat(" DEFAULT '{0}'", tf.defaultValue)
                    End If

                    ' The comment text is inserted verbatim between single quotes.
                    If tf.comment > "" Then flds.AppendFormat(" COMMENT '{0}'", tf.comment)
                End If
                '2018-11-19 - fine

                Return flds.ToString
            End Function

            Private Shared Sub AddField(tableName As String, tf As TableField)
                Dim query As New StringBuilder
                query.AppendFormat("ALTER TABLE `{0}`", tableName)
                query.AppendFormat(" ADD {0}", SetField(tf))

                ' Without addAfterField the column is added at the end of the table.
                If tf.addAfterField > "" Then query.AppendFormat(" AFTER `{0}`", tf.addAfterField)
                SQL2.MySQL.ExecuteCommand(query.ToString)
            End Sub

            Private Sub RenameColumn(tableName As String, oldColumnName As String, newColumnName As String, fldType As FieldType)
                ' CHANGE needs the full column type, which comes from GetFieldType alone. NOT
                ' NULL, default and comment are not part of the new definition.
                Dim query As String = String.Format("ALTER TABLE {0} CHANGE {1} {2} {3}", tableName, oldColumnName, newColumnName, GetFieldType(fldType))
                SQL2.MySQL.ExecuteCommand(query)
            End Sub

            Public Shared Sub DropColumn(dbName As String, tableName As String, columnName As String)
                ' Checks information_schema for the column in the named database before dropping
                ' it, so dropping a column that does not exist sends no ALTER. The query goes
                ' straight to MySQL.GetScalar and bypasses the SQL2 dispatcher.
                Dim sqlCheckColumn As String = String.Format("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='{0}' AND TABLE_NAME='{1}' AND COLUMN_NAME='{2}'", dbName, tableName, columnName)
                If CInt(MySQL.GetScalar(sqlCheckColumn)) > 0 Then
                    Dim query As String = String.Format("ALTER TABLE `{0}` DROP COLUMN `{1}`", tableName, columnName)
                    SQL2.MySQL.ExecuteCommand(query)
                End If
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Access backend. Each call asks GetDbConnection for the session's UniConnection, closes it,
    ''' then opens a separate OleDbConnection built from the same connection string and runs the
    ''' command on that.
    ''' </summary>
    Public Class OleDB
        Private Shared Function GetOleDBConnection(dbConnection As UniConnection) As OleDbConnection
            ' The UniConnection opened by GetDbConnection(True) is closed here, so only the
            ' OleDbConnection holds the database file while the command runs.
            If dbConnection.State <> ConnectionState.Closed Then dbConnection.Close()
            ' Turns the provider token into the Jet name. Example: "provider=MS Access; Data
            ' Source=x.mdb;" becomes "provider=Microsoft.Jet.OLEDB.4.0; Data Source=x.mdb;".
            Dim cns As String = Replace(dbConnection.ConnectionString, "MS Access", "Microsoft.Jet.OLEDB.4.0")
            Return New OleDbConnection(cns)
        End Function

        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            ' A new OleDbConnection always starts Closed, so Open runs every time. An open failure
            ' throws here rather than returning an empty result.
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                Dim DA As New OleDbDataAdapter(query, oleDBConn)
                DA.Fill(DT)

                oleDBConn.Close()
                oleDBConn.Dispose()
                DA.Dispose()
            End If

            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim obj As Object = Nothing
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then

                Dim oleDBCmd As New OleDbCommand(query, oleDBConn)
                obj = oleDBCmd.ExecuteScalar

                oleDBConn.Close()
                oleDBConn.Dispose()
                oleDBCmd.Dispose()
            End If

            Return obj
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim arrayList As New ArrayList
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                Dim oleDBCmd As New OleDbCommand(query, oleDBConn)
                Dim DR As OleDbDataReader = oleDBCmd.ExecuteReader

                While DR.Read
                    arrayList.Add(DR.GetValue(0))
                End While

                DR.Close()
                oleDBConn.Close()
                oleDBConn.Dispose()
                oleDBCmd.Dispose()
            End If

            Return arrayList
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim retVal As Boolean = False
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                Dim oleDBCmd As New OleDbCommand(query, oleDBConn)
                oleDBCmd.ExecuteNonQuery()
                retVal = True

                oleDBConn.Close()
                oleDBConn.Dispose()
                oleDBCmd.Dispose()
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Same save flow as the MySQL SaveRow, but without FillSchema. The command builder wraps
        ''' identifiers in backticks through QuotePrefix and QuoteSuffix, and the statements run on
        ''' the OleDbConnection.
        ''' </summary>
        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0
            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            Dim DA As New OleDbDataAdapter(query, oleDBConn)
            Dim DT As New DataTable
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                DA.Fill(DT)
                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New OleDbCommandBuilder(DA)
                CB.SetAllValues = False
                CB.QuotePrefix = "`"
                CB.QuoteSuffix = "`"

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                oleDBConn.Close()
                oleDBConn.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0
            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            Dim DA As New OleDbDataAdapter(query, oleDBConn)
            Dim DT As New DataTable
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                DA.Fill(DT)
                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New OleDbCommandBuilder(DA)
                CB.SetAllValues = False
                CB.QuotePrefix = "`"
                CB.QuoteSuffix = "`"

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                oleDBConn.Close()
                oleDBConn.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        ''' <summary>
        ''' Loads the schema with a select on a key value of '' or 0, which normally returns no
        ''' rows, then adds every record as a new row and writes them all in one Update.
        ''' </summary>
        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If records.Count = 0 Then Return False

            Dim condition As String = "{0}=''"
            If guidFieldType Is GetType(Integer) Then condition = "{0}=0"
            condition = String.Format(condition, guidField)
            Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, condition)
            Dim uniConn As UniConnection = SQL2.GetDbConnection(True)
            Dim oleDBConn As OleDbConnection = GetOleDBConnection(uniConn)
            Dim DA As New OleDbDataAdapter(query, oleDBConn)
            Dim DT As New DataTable
            If oleDBConn.State = ConnectionState.Closed Or oleDBConn.State = ConnectionState.Broken Then
                oleDBConn.Open()
            End If

            If oleDBConn.State = ConnectionState.Open Then
                DA.Fill(DT)
                For Each r As List(Of FieldValue) In records
                    SetRowValues(DT, dbType, tableName, True, r, guidField, "")
                Next

                Dim CB As New OleDbCommandBuilder(DA)
                CB.SetAllValues = False
                CB.QuotePrefix = "`"
                CB.QuoteSuffix = "`"

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                oleDBConn.Close()
                oleDBConn.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        ''' <summary>
        ''' Existence is tested by running the zero-row select. Any exception, not only a missing
        ''' table, is treated as "table missing" and triggers CreateTable.
        ''' </summary>
        Public Class CheckDB

            Public Enum FieldType
                autoincrement = 0
                nvarchar_12 = 1
                nvarchar_20 = 2
                nvarchar_21 = 3
                nvarchar_32 = 4
                nvarchar_40 = 5
                nvarchar_45 = 6
                nvarchar_50 = 7
                nvarchar_64 = 8
                nvarchar_100 = 9
                nvarchar_255 = 10
                [byte] = 11
                smallint = 12
                [int] = 13
                [double] = 14
                [date] = 15
                [datetime] = 16
                memo = 17
                OLEObject = 18
            End Enum
            Public Structure TableField
                Public fieldName As String
                Public fieldType As FieldType
                Public defaultValue As String
                Public isPrimaryKey As Boolean

                Sub New(inFieldName As String, inFieldType As FieldType, inDefaultValue As String, Optional inIsPrimaryKey As Boolean = False)
                    fieldName = inFieldName
                    fieldType = inFieldType
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                End Sub
            End Structure

            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)

                Try
                    Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each o In tableFields
                        Dim tf As TableField = CType(o, TableField)
                        If Not DT.Columns.Contains(tf.fieldName) Then AlterTable(tableName, tf)
                    Next
                Catch ex As Exception
                    CreateTable(tableName, tableFields)
                End Try
            End Sub

            ''' <summary>
            ''' Explicit map from enum member to Access type text. autoincrement maps to the
            ''' AUTOINCREMENT counter type and int maps to INTEGER.
            ''' </summary>
            Private Shared Function GetFieldType(fldType As FieldType) As String
                Dim type As String = ""
                Select Case fldType
                    Case FieldType.autoincrement : type = "AUTOINCREMENT"
                    Case FieldType.nvarchar_12 : type = "NVARCHAR(12)"
                    Case FieldType.nvarchar_20 : type = "NVARCHAR(20)"
                    Case FieldType.nvarchar_21 : type = "NVARCHAR(21)"
                    Case FieldType.nvarchar_32 : type = "NVARCHAR(32)"
                    Case FieldType.nvarchar_40 : type = "NVARCHAR(40)"
                    Case FieldType.nvarchar_45 : type = "NVARCHAR(45)"
                    Case FieldType.nvarchar_50 : type = "NVARCHAR(50)"
                    Case FieldType.nvarchar_64 : type = "NVARCHAR(64)"
                    Case FieldType.nvarchar_100 : type = "NVARCHAR(100)"
                    Case FieldType.nvarchar_255 : type = "NVARCHAR(255)"
                    Case FieldType.byte : type = "BYTE"
                    Case FieldType.smallint : type = "SMALLINT"
                    Case FieldType.int : type = "INTEGER"
                    Case FieldType.double : type = "DOUBLE"
                    Case FieldType.date : type = "DATE"
                    Case FieldType.datetime : type = "DATETIME"
                    Case FieldType.memo : type = "MEMO"
                    Case FieldType.OLEObject : type = "OLEObject"
                End Select

                Return type
            End Function

            Private Shared Sub AlterTable(tableName As String, tableField As TableField)
                Dim query As New StringBuilder
                ' Adds the column with its default in double quotes and NOT NULL, so every added
                ' column must have a usable default. The field name is not quoted.
                query.AppendFormat("ALTER TABLE `{0}` ADD COLUMN {1} {2} DEFAULT ""{3}"" NOT NULL", tableName, tableField.fieldName, GetFieldType(tableField.fieldType), tableField.defaultValue)
                SQL2.OleDB.ExecuteCommand(query.ToString)
            End Sub

            ''' <summary>
            ''' Each SetField result ends in a comma, and the last comma is removed before the
            ''' closing parenthesis. Example: id (autoincrement, primary key) and name (nvarchar_50)
            ''' give "CREATE TABLE `t` (`id` AUTOINCREMENT NOT NULL UNIQUE CONSTRAINT pkid PRIMARY
            ''' KEY,`name` NVARCHAR(50))".
            ''' </summary>
            Private Shared Sub CreateTable(tableName As String, tableFields As ArrayList)
                Dim query As New StringBuilder
                query.AppendFormat("CREATE TABLE `{0}` (", tableName)
                For Each o In tableFields
                    Dim tf As TableField = CType(o, TableField)
                    query.Append(SetField(tf))
                Next
                query.Remove(query.Length - 1, 1)
                query.Append(")")

                OleDB.ExecuteCommand(query.ToString)
            End Sub

            Private Shared Function SetField(tableField As TableField) As String
                Dim query As New StringBuilder
                query.Append("`{0}` {1}")
                ' The template is assembled first and filled later, so {0} supplies both the
                ' column name and the constraint name, which is "pk" plus the field name.
                ' defaultValue plays no part in table creation.
                If tableField.isPrimaryKey Then query.Append(" NOT NULL UNIQUE CONSTRAINT pk{0} PRIMARY KEY")
                query.Append(",")

                Dim formattedQuery As String = String.Format(query.ToString, tableField.fieldName, GetFieldType(tableField.fieldType))
                Return formattedQuery
            End Function

        End Class
    End Class

    ''' <summary>
    ''' SQLite backend with the same open, run, close pattern as the MySQL class. GetScalar
    ''' additionally turns date-like results into DateTime values.
    ''' </summary>
    Public Class SQLite
        Friend Shared Function GetDataTable(query As String) As DataTable
            Dim DT As New DataTable
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DA As New UniDataAdapter(query, dbConn)
                DA.Fill(DT)

                dbConn.Close()
                dbConn.Dispose()
                DA.Dispose()
            End If

            Return DT
        End Function

        Friend Shared Function GetScalar(query As String) As Object
            Dim obj As Object = Nothing
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DC As New UniCommand(query, dbConn)
                obj = DC.ExecuteScalar

                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            '2020-04-13 - inizio
            If query > "" Then
                If query.IndexOf(" FROM") > -1 Then
                    Dim field As String = Left(query, query.IndexOf(" FROM"))
                    If field > "" Then
                        If field.ToLower.IndexOf("date") > -1 Or field.ToLower.IndexOf("timestamp") > -1 Then
                            If obj Is DBNull.Value OrElse obj = 0 Then
                                obj = New DateTime(1899, 12, 31)
                            Else
                                obj = Converts.JulianToDate(CDbl(obj))
                            End If
                        End If
                    End If
                End If
            End If
            '2020-04-13 - fine

            Return obj
        End Function

        Friend Shared Function GetArrayList(query As String) As ArrayList
            Dim arrayList As New ArrayList
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)

            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then
                Dim DC As New UniCommand(query, dbConn)
                Dim DR As UniDataReader = DC.ExecuteReader

                While DR.Read
                    arrayList.Add(DR.GetValue(0))
                End While

                DR.Close()
                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            Return arrayList
        End Function

        Friend Shared Function ExecuteCommand(query As String) As Boolean
            Dim retVal As Boolean = False
            Dim dbConn As UniConnection = SQL2.GetDbConnection(True)
            If dbConn IsNot Nothing AndAlso dbConn.State = ConnectionState.Open Then

                Dim DC As UniCommand = New UniCommand(query, dbConn)
                DC.ExecuteNonQuery()
                retVal = True

                dbConn.Close()
                dbConn.Dispose()
                DC.Dispose()
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Same save flow as the MySQL SaveRow, using the Mapped schema and an extra correction
        ''' step on the generated commands.
        ''' </summary>
        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As ArrayList, guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0

            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                DA.FillSchema(DT, SchemaType.Mapped)
                DA.Fill(DT)

                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                'CORREGGO COMANDI
                DA.InsertCommand.CommandText = Replace(DA.InsertCommand.CommandText, "main.main.", "main.")
                ' Each generated statement is rewritten so that any doubled "main.main." prefix
                ' becomes a single "main.". The rewrite must come after the Get*Command calls and
                ' before Update, which runs the text as it stands then.
                DA.UpdateCommand.CommandText = Replace(DA.UpdateCommand.CommandText, "main.main.", "main.")
                DA.DeleteCommand.CommandText = Replace(DA.DeleteCommand.CommandText, "main.main.", "main.")

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Friend Shared Function SaveRow(dbType As dbTypes, tableName As String, fieldValues As List(Of FieldValue), guidField As String, guidValue As Object, forceInsert As Boolean) As Boolean
            Dim countUpdates As Integer = 0

            Dim condition As String = IIf(TypeOf (guidValue) Is String, String.Format("{0}={1}", guidField, QuoteValue(guidValue)), String.Format("{0}={1}", guidField, guidValue))
            Dim query As String = QUERY_SELECT_FROM_TABLE(tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                DA.FillSchema(DT, SchemaType.Mapped)
                DA.Fill(DT)

                SetRowValues(DT, dbType, tableName, forceInsert, fieldValues, guidField, guidValue)

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                'CORREGGO COMANDI
                DA.InsertCommand.CommandText = Replace(DA.InsertCommand.CommandText, "main.main.", "main.")
                DA.UpdateCommand.CommandText = Replace(DA.UpdateCommand.CommandText, "main.main.", "main.")
                DA.DeleteCommand.CommandText = Replace(DA.DeleteCommand.CommandText, "main.main.", "main.")

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                CB.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Friend Shared Function SaveMultiRows(dbType As dbTypes, tableName As String, records As List(Of List(Of FieldValue)), guidField As String, guidFieldType As Type, Optional ByRef countUpdates As Integer = 0) As Boolean
            If records.Count = 0 Then Return False

            Dim condition As String = "{0}=''"
            If guidFieldType Is GetType(Integer) Then condition = "{0}=0"
            condition = String.Format(condition, guidField)
            Dim query As String = String.Format("SELECT * FROM `{0}` WHERE {1}", tableName, condition)
            Dim DBC As UniConnection = SQL2.GetDbConnection(True)
            Dim DA As New UniDataAdapter(query, DBC)
            Dim DT As New DataTable

            If DBC IsNot Nothing AndAlso DBC.State = ConnectionState.Open Then
                DA.FillSchema(DT, SchemaType.Mapped)
                DA.Fill(DT)

                For Each r As List(Of FieldValue) In records
                    SetRowValues(DT, dbType, tableName, True, r, guidField, "")
                Next

                Dim CB As New UniCommandBuilder(DA)
                CB.SetAllValues = False

                DA.ContinueUpdateOnError = True
                DA.InsertCommand = CB.GetInsertCommand
                DA.UpdateCommand = CB.GetUpdateCommand
                DA.DeleteCommand = CB.GetDeleteCommand

                'CORREGGO COMANDI
                Dim s1 As String = String.Format("main.main.{0}", tableName)
                Dim s2 As String = String.Format("main.{0}", tableName)
                DA.InsertCommand.CommandText = Replace(DA.InsertCommand.CommandText, s1, s2)
                DA.UpdateCommand.CommandText = Replace(DA.UpdateCommand.CommandText, s1, s2)
                DA.DeleteCommand.CommandText = Replace(DA.DeleteCommand.CommandText, s1, s2)

                countUpdates = DA.Update(DT)
                DT.AcceptChanges()

                DBC.Close()
                DBC.Dispose()
                DA.Dispose()
            End If

            Return countUpdates > 0
        End Function

        Public Class CheckDB
            ''' <summary>
            ''' GetFieldType turns member names into type text with underscores removed, so INTEGER_
            ''' becomes INTEGER and FLOAT stays FLOAT.
            ''' </summary>
            Public Enum FieldType
                NULL = 0
                INTEGER_ = 1
                [FLOAT] = 2
                [TEXT] = 3
                BLOB = 4
            End Enum
            Public Structure TableField
                Public fieldName As String
                Public fieldType As FieldType
                Public defaultValue As String
                Public isPrimaryKey As Boolean
                Public isAutoIncrement As Boolean

                Sub New(inFieldName As String, inFieldType As FieldType, inDefaultValue As String, Optional inIsPrimaryKey As Boolean = False, Optional inIsAutoIncrement As Boolean = False)
                    fieldName = inFieldName
                    fieldType = inFieldType
                    defaultValue = inDefaultValue
                    isPrimaryKey = inIsPrimaryKey
                    isAutoIncrement = inIsAutoIncrement
                End Sub
            End Structure

            ''' <summary>
            ''' Existence is probed with the zero-row select. Any exception sends the whole field
            ''' list to CreateTable.
            ''' </summary>
            Public Shared Sub CheckTable(tableName As String, tableFields As ArrayList)
                Try
                    Dim DT As DataTable = SELECT_FROM_TABLE_LIMIT_0(tableName)
                    For Each o In tableFields
                        Dim tf As TableField = CType(o, TableField)
                        If Not DT.Columns.Contains(tf.fieldName) Then AlterTableAddColumn(tableName, tf)
                    Next
                Catch ex As Exception
                    CreateTable(tableName, tableFields)
                End Try
            End Sub

            Private Shared Function GetFieldType(fldType As FieldType) As String
                Dim type As String = System.Enum.GetName(GetType(FieldType), fldType)
                type = Replace(type, "_", "")

                Return type
            End Function

            ''' <summary>
            ''' ALTER TABLE `main`.`towns` ADD COLUMN nuova int;
            ''' </summary>
            Private Shared Sub AlterTableAddColumn(tableName As String, tableField As TableField)
                Dim sb As New StringBuilder
                ' The definition is built without a trailing comma. Neither default nor NOT NULL
                ' is added, so the new column allows NULL.
                sb.AppendFormat("ALTER TABLE {0} ADD COLUMN {1}", tableName, SetField(tableField, False))
                SQLite.ExecuteCommand(sb.ToString)
            End Sub

            ''' <summary>
            ''' Each SetField call appends a comma, and the last one is removed before ")". Example:
            ''' id (INTEGER_, primary key, auto) and name (TEXT) give "CREATE TABLE t (id INTEGER
            ''' PRIMARY KEY AUTOINCREMENT,name TEXT)".
            ''' </summary>
            Private Shared Sub CreateTable(tableName As String, tableFields As ArrayList)
                Dim sb As New StringBuilder
                sb.AppendFormat("CREATE TABLE {0} (", tableName)
                For Each o In tableFields
                    Dim tf As TableField = CType(o, TableField)
                    sb.Append(SetField(tf, True))
                Next
                sb.Remove(sb.Length - 1, 1)
                sb.Append(")")

                SQLite.ExecuteCommand(sb.ToString)
            End Sub

            Private Shared Function SetField(tableField As TableField, appendComma As Boolean) As String
                Dim sb As New StringBuilder
                sb.Append("{0} {1}")
                If tableField.isPrimaryKey Then
                    sb.Append(" PRIMARY KEY")
                    ' AUTOINCREMENT is emitted only together with PRIMARY KEY; setting
                    ' isAutoIncrement on a non-key field has no effect.
                    If tableField.isAutoIncrement Then sb.Append(" AUTOINCREMENT")
                End If
                If appendComma Then sb.Append(",")

                Return String.Format(sb.ToString, tableField.fieldName, GetFieldType(tableField.fieldType))
            End Function

        End Class
    End Class
#End Region

#Region "OTHER CLASSES"
    ''' <summary>
    ''' Pairs a SQLite Double date column with a DateTime column named "TEMP_COL_" plus its name.
    ''' The pair lets GetDataTable and GetDataRow fill the new column and then swap it in under the
    ''' original name.
    ''' </summary>
    Private Class TempDataColumn
        Public ColName As String
        Public TempColName As String

        Public Sub New(inColName As String)
            ColName = inColName
            TempColName = String.Format("TEMP_COL_{0}", inColName)
        End Sub
    End Class

    ''' <summary>
    ''' Column and value pair consumed by SaveRow, SaveMultiRows and UpdateMultiRows. The
    ''' constructor converts date-like values at creation time, so a FieldValue should be built in
    ''' the same session whose backend will store it.
    ''' </summary>
    Public Class FieldValue
        Public ColumnName As String
        Public Value As Object
        Public Sub New(inColumnName As String, inValue As Object)
            ColumnName = inColumnName

            Dim cName As String = ColumnName.ToLower
            If GetDbType() = dbTypes.SQLite Then
                ' On SQLite, names containing "timestamp" or "date", or equal to "create_dt" or
                ' "mod_dt", are treated as dates. DateTime values become Julian numbers. DBNull
                ' becomes a fixed early DateTime, which SetRowValues later converts to a Julian
                ' number when the target column is Double.
                If cName.IndexOf("timestamp") > -1 Or cName.IndexOf("date") > -1 Or cName = "create_dt" Or cName = "mod_dt" Then
                    If inValue Is DBNull.Value Then
                        inValue = New DateTime(1899, 12, 31)
                    ElseIf TypeOf inValue Is DateTime Then
                        inValue = Converts.DateToJulian(CDate(inValue))
                    End If
                End If
            End If
            Value = inValue
        End Sub
    End Class
#End Region

End Class
