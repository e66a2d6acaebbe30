Imports System.Data.Common
Imports drabeTia.dbItems.sql

''' <summary>
''' Reconnecting uses the details of the last sqlDbItem.Connect in the process (dbItem's shared fields),
''' so these tests run while no other test class runs.
''' </summary>
<CollectionDefinition("dbItem shared connection details", DisableParallelization:=True)>
Public Class sharedConnectionDetails
End Class

''' <summary>
''' drabeTia's SQL Server access against the stand-in that tests/run starts as localhost\LSOFTETR10DB;
''' each test works in a database of its own.
''' </summary>
<Collection("dbItem shared connection details")>
Public Class sqlServerTests
    Implements IDisposable

    Private Const INSTANCE As String = "localhost\LSOFTETR10DB"
    ''' <summary>
    ''' Each test instance gets its own database name: "drabetia" plus the first 12 hex digits of a
    ''' new GUID. xUnit builds a new instance for every test, so no two tests share tables. The
    ''' backup test also uses this name for its temporary folder.
    ''' </summary>
    Private ReadOnly vDbName As String = "drabetia" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' Opened in the constructor and closed in Dispose. The backup test replaces it with a new
    ''' connection, and Dispose then closes that one.
    ''' </summary>
    Private vConn As DbConnection

    ''' <summary>
    ''' Sets up two schema items for Connect. The first is keyed on the table m_item and carries its
    ''' CREATE statement. The second is keyed on the column note and carries the ALTER statement in
    ''' its last argument. countsExistenceAndSchemaWithTheDbModifiesApplied expects note among the
    ''' columns after connecting, and only the ALTER adds it. So both items take effect on a fresh
    ''' database.
    ''' </summary>
    Public Sub New()
        Dim vModifies As New ArrayList From {
            New dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.TableExists, "m_item", "",
                             New List(Of String) From {"CREATE TABLE m_item (id int NOT NULL PRIMARY KEY, name nvarchar(20), price float, born datetime, active bit, big bigint)"}, Nothing),
            New dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.ColumnExists, "m_item", "note",
                             Nothing, New List(Of String) From {"ALTER TABLE m_item ADD note nvarchar(20)"})}
        ' Connect also stores these details in dbItem's shared fields.
        ' retryReconnectsAClosedConnection relies on them when it reopens the connection.
        vConn = sqlDbItem.Connect(Nothing, INSTANCE, "sa", "test", vDbName, "sqlServerTests", vModifies, -1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dbItem.Disconnect(vConn)
    End Sub

    ''' <summary>
    ''' Builds its parameters from the connection rather than from a DB_TYPE. pTr lets
    ''' rolledBackTransactionLeavesNoRow insert inside an open transaction; Nothing runs the insert
    ''' outside one.
    ''' </summary>
    Private Sub insertItem(ByVal pId As Integer, ByVal pName As Object, Optional ByVal pTr As DbTransaction = Nothing)
        Dim vParams As ArrayList = dbItem.setDbParameter(vConn, Nothing, "@id", pId)
        vParams = dbItem.setDbParameter(vConn, vParams, "@name", pName)
        dbItem.executeSQL(vConn, "INSERT INTO m_item (id, name) VALUES (@id, @name)", vParams, pTr)
    End Sub

    ''' <summary>
    ''' Row 1 fills every typed column. Row 2 sets only id, so all its other columns are NULL. That
    ''' NULL row exercises the getters' default-value arguments.
    ''' </summary>
    <Fact>
    Public Sub storesAndReadsTypedFields()
        Dim vParams As ArrayList = Nothing
        ' Passing Nothing as the list starts a new parameter list. Each later call returns the
        ' list with one more parameter appended.
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@id", 1)
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@name", "山田")
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@price", 12.5)
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@born", New Date(2001, 2, 3, 4, 5, 6))
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@active", True)
        vParams = dbItem.setDbParameter(dbItem.DB_TYPE.SQLSV, vParams, "@big", 12345678901L)
        dbItem.executeSQL(vConn, "INSERT INTO m_item (id, name, price, born, active, big) VALUES (@id, @name, @price, @born, @active, @big)", vParams)
        dbItem.executeSQL(vConn, "INSERT INTO m_item (id) VALUES (2)")

        ' ORDER BY id makes the fully typed row come first and the NULL row second.
        Using vDr As DbDataReader = dbItem.getDataReader(vConn, "SELECT * FROM m_item ORDER BY id")
            Assert.True(vDr.Read())
            ' With the third argument False and no default, each getter returns the stored value
            ' of its column.
            Assert.Equal(1, dbItem.getIntField(vDr, "id", False))
            Assert.Equal("山田", dbItem.getStringField(vDr, "name", False))
            Assert.Equal(12.5, dbItem.getDoubleField(vDr, "price", False))
            Assert.Equal(New Date(2001, 2, 3, 4, 5, 6), dbItem.getDateTimeField(vDr, "born", False))
            Assert.True(dbItem.getBoolField(vDr, "active", False))
            Assert.Equal(12345678901L, dbItem.getLongField(vDr, "big", False))
            Assert.True(vDr.Read())
            ' On the NULL row, passing True with a default returns that default. For example, the
            ' NULL name gives back "none".
            Assert.Equal("none", dbItem.getStringField(vDr, "name", True, "none"))
            Assert.Equal(-1.0, dbItem.getDoubleField(vDr, "price", True, -1))
            Assert.Equal(#1/1/2000#, dbItem.getDateTimeField(vDr, "born", True, #1/1/2000#))
            ' active is NULL in row 2, so True here is the default passed in, not a stored value.
            Assert.True(dbItem.getBoolField(vDr, "active", True, True))
            Assert.Equal(-5L, dbItem.getLongField(vDr, "big", True, -5))
            ' note exists only because of the ALTER item, and no insert fills it, so the default 9
            ' is returned.
            Assert.Equal(9, dbItem.getIntField(vDr, "note", True, 9))
            ' With False and no default, a NULL column throws, and the exception message contains
            ' "Null".
            Assert.Contains("Null", Assert.ThrowsAny(Of Exception)(Function() dbItem.getStringField(vDr, "name", False)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub countsExistenceAndSchemaWithTheDbModifiesApplied()
        insertItem(1, "a")
        insertItem(2, "b")
        Dim vParams As ArrayList = dbItem.setDbParameter(vConn, Nothing, "@name", "b")
        Assert.Equal(2, dbItem.getRecordCount(vConn, "m_item"))
        ' The filter refers to @name, so the same parameter list must be passed along with it.
        ' Only row 2 is named "b", so the count is 1.
        Assert.Equal(1, dbItem.getRecordCount(vConn, "m_item", "name = @name", "", vParams))
        Assert.True(dbItem.getIsExists(vConn, "m_item", "name = @name", "", vParams))
        ' Counting again with the same list after getIsExists still gives 1. So that list stays
        ' usable after another call has used it.
        Assert.Equal(1, dbItem.getRecordCount(vConn, "m_item", "name = @name", "", vParams))
        Assert.False(dbItem.getIsExists(vConn, "m_item", "id = 99"))
        ' Columns come back in table order: the six from CREATE TABLE, then note, which the ALTER
        ' appended last.
        Assert.Equal({"id", "name", "price", "born", "active", "big", "note"}, dbItem.getFieldNames(vConn, "m_item"))
        ' An unknown table yields Nothing rather than an empty array.
        Assert.Null(dbItem.getFieldNames(vConn, "nosuch"))
        Assert.True(dbItem.isExistsColumn(vConn, "m_item", "note"))
        Assert.False(dbItem.isExistsColumn(vConn, "m_item", "nope"))
    End Sub

    <Fact>
    Public Sub rolledBackTransactionLeavesNoRow()
        insertItem(1, "a")
        Dim vTr As DbTransaction = vConn.BeginTransaction()
        insertItem(2, "b", vTr)
        ' The count is given vTr so that it runs inside the pending transaction. SqlClient rejects
        ' commands on such a connection unless they are enlisted in it. Inside the transaction the
        ' uncommitted row 2 is visible, giving 2.
        Assert.Equal(2, dbItem.getRecordCount(vConn, "m_item", "", "", Nothing, vTr))
        dbItem.rollbackTransaction(vTr)
        ' After the rollback, only the row inserted outside the transaction remains.
        Assert.Equal(1, dbItem.getRecordCount(vConn, "m_item"))
    End Sub

    <Fact>
    Public Sub retryReconnectsAClosedConnection()
        ' A closed connection is opened again with the details of the last Connect, and the statement re-run.
        vConn.Close()
        ' The reopen takes its server and database from dbItem's shared fields. That is why this
        ' class's collection disables parallel runs: another class's Connect in between would
        ' change them.
        dbItem.executeSQLForReTry(vConn, "INSERT INTO m_item (id) VALUES (@id)", dbItem.setDbParameter(vConn, Nothing, "@id", 1))
        Assert.Equal(ConnectionState.Open, vConn.State)
        Assert.Equal(1, dbItem.getRecordCount(vConn, "m_item"))

        ' A failing statement: re-run once on the new connection, then thrown.
        vConn.Close()
        Dim vEx As Exception = Assert.ThrowsAny(Of Exception)(Sub() dbItem.executeSQLForReTry(vConn, "INSERT INTO nosuch VALUES (1)"))
        Assert.Contains("nosuch", vEx.Message)
        ' The connection is open again even though the statement failed, so the reconnect happened
        ' before the failing re-run.
        Assert.Equal(ConnectionState.Open, vConn.State)

        ' On an open connection a failing statement is thrown at once.
        Assert.ThrowsAny(Of Exception)(Function() dbItem.getDataReaderForReTry(vConn, "SELECT * FROM nosuch"))
        Assert.ThrowsAny(Of Exception)(Function() dbItem.getRecordCountForReTry(vConn, "nosuch"))
        ' DirectCast succeeds because sqlDbItem.Connect returned a SqlConnection. The
        ' SqlConnection overload of getDataReader is checked separately from dbItem's.
        Dim vSqlConn As SqlClient.SqlConnection = DirectCast(vConn, SqlClient.SqlConnection)
        Assert.ThrowsAny(Of Exception)(Function() sqlDbItem.getDataReader(vSqlConn, "SELECT * FROM nosuch"))
    End Sub

    <Fact>
    Public Sub backupThenRestoreBringsBackTheRows()
        ' The backup goes to a temporary folder named after this test's database. The Finally
        ' block removes that folder recursively even when an assertion fails.
        Dim vFolder As String = Path.Combine(Path.GetTempPath(), vDbName)
        Directory.CreateDirectory(vFolder)
        Try
            insertItem(1, "a")
            insertItem(2, "b")
            ' Both rows exist when the backup is taken.
            sqlDbItem.backup(INSTANCE, "sa", "test", "master", "sqlServerTests", vFolder, "diff", "full.bak", vDbName)
            ' Deleting the rows after the backup lets the later count of 2 prove the rows came
            ' back from the backup file.
            dbItem.executeSQL(vConn, "DELETE FROM m_item")
            ' The test's own connection is closed first, because SQL Server needs exclusive access
            ' to a database it restores.
            dbItem.Disconnect(vConn)
            sqlDbItem.recovery(INSTANCE, "sa", "test", "master", "sqlServerTests", vDbName, Path.Combine(vFolder, "full.bak"))
            ' No schema items are passed this time: the restored database already has m_item with
            ' all its columns.
            vConn = sqlDbItem.Connect(Nothing, INSTANCE, "sa", "test", vDbName, "sqlServerTests", Nothing, -1)
            Assert.Equal(2, dbItem.getRecordCount(vConn, "m_item"))
            ' Restoring from a file that does not exist throws. The exception carries the recovery
            ' error text checked here.
            Assert.Contains("リカバリー", Assert.ThrowsAny(Of Exception)(
                Sub() sqlDbItem.recovery(INSTANCE, "sa", "test", "master", "sqlServerTests", vDbName, Path.Combine(vFolder, "none.bak"))).Message)
        Finally
            Directory.Delete(vFolder, True)
        End Try
    End Sub

End Class
