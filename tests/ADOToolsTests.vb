Imports System.IO
Imports System.Windows.Forms
Imports ObsaTix

Public Class ADOToolsTests

    ''' <summary>An ADO connection to that database through the connection string the code builds, after
    ''' running the setup statements on it.</summary>
    Private Shared Function Cnx(db As String, ParamArray setup() As String) As ADODB.Connection
        Dim cn As New ADODB.Connection
        ' Each call opens a new connection on the given database and runs the setup statements in
        ' order, so a DROP followed by a CREATE gives every test a fresh table, whatever an
        ' earlier run left behind.
        cn.ConnectionString = "Provider=SQLNCLI11;Integrated Security=SSPI;Data Source=" & MariaDbBridge.Db.DefaultServer & ";Initial Catalog=" & db
        cn.Open()
        For Each s In setup
            cn.Execute(s)
        Next
        Return cn
    End Function

    ''' <summary>Every row of the query, as text.</summary>
    Private Shared Function Rows(cn As ADODB.Connection, sql As String) As String
        ' Each field value is followed by "|" and each row ends with vbLf. A row (1, 'a') gives
        ' "1|a|" & vbLf, a NULL value (DBNull) gives an empty text, and a query with no rows gives
        ' "".
        Dim rs = cn.Execute(sql), s = ""
        Do While Not rs.EOF
            For i = 0 To rs.Fields.Count - 1
                s &= rs.Fields(i).Value.ToString & "|"
            Next
            s &= vbLf
            rs.MoveNext()
        Loop
        Return s
    End Function

    <Fact>
    Public Sub TableExists_FindsTablesInBothModes()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS te_T", "CREATE TABLE te_T (a INT)")
        Try
            ' ADOTools.OptimizationMode is shared state, so both modes are checked on the same
            ' table: with a bracketed name, and with a table that does not exist.
            For Each m In {ADOTools.enumModes.ModeCompatible, ADOTools.enumModes.ModeAccess}
                ADOTools.OptimizationMode = m
                Assert.True(ADOTools.TableExists(cn, "[te_T]"))
                Assert.False(ADOTools.TableExists(cn, "te_None"))
            Next
        Finally
            ' The mode is set back even when an assertion fails, so that other tests find the
            ' compatible mode.
            ADOTools.OptimizationMode = ADOTools.enumModes.ModeCompatible
        End Try
        ' Back in compatible mode, a name in another case still finds the table.
        Assert.True(ADOTools.TableExists(cn, "TE_t"))
    End Sub

    <Fact>
    Public Sub FieldExists_MatchesNamesIgnoringCase()
        Dim cn = Cnx("ado_tools")
        Dim rs = cn.Execute("SELECT 1 AS Code, 2 AS Name")
        ' Field names are matched ignoring case: "NAME" finds the column Name.
        Assert.True(ADOTools.FieldExists(rs, "NAME"))
        Assert.False(ADOTools.FieldExists(rs, "Other"))
        ' A DROP returns no columns, and FieldExists must give False there rather than fail.
        Assert.False(ADOTools.FieldExists(cn.Execute("DROP TABLE IF EXISTS fe_None"), "Code"))
    End Sub

    <Fact>
    Public Sub FGet_ReadValuesAndDefaultMissingFields()
        Dim rs = Cnx("ado_tools").Execute("SELECT 2.5 AS Qty, 'abc' AS Txt, CAST('2024-03-15 10:30:00' AS DATETIME) AS Dt, NULL AS Nul")
        Assert.Equal(2.5, ADOTools.FGetVal(rs, "qty"))
        Assert.Equal("abc", ADOTools.FGetStr(rs, "TXT"))
        Assert.Equal(#3/15/2024 10:30:00 AM#, ADOTools.FGetDate(rs, "Dt"))
        ' A NULL date and a missing field give different defaults: 12/31/1899 for the NULL, and
        ' Nothing (Date's default) for the missing field.
        Assert.Equal(#12/31/1899#, ADOTools.FGetDate(rs, "Nul"))
        ' Missing fields give 0 and "" instead of raising.
        Assert.Equal(0.0, ADOTools.FGetVal(rs, "Missing"))
        Assert.Equal("", ADOTools.FGetStr(rs, "Missing"))
        Assert.Equal(Nothing, ADOTools.FGetDate(rs, "Missing"))
    End Sub

    <Fact>
    Public Sub GetSelect_ReturnsFirstValueOrEmpty()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS gs_T", "CREATE TABLE gs_T (Id INT, Name VARCHAR(10))", "INSERT INTO gs_T VALUES (1, 'x'), (2, 'y')")
        ' Two rows match and the first in Id order, 'x', is returned. When no row matches, the
        ' result is "".
        Assert.Equal("x", ADOTools.GetSelect(cn, "SELECT Name FROM gs_T ORDER BY Id"))
        Assert.Equal("", ADOTools.GetSelect(cn, "SELECT Name FROM gs_T WHERE Id = 3"))
    End Sub

    Private Shared Function CopySource() As ADODB.Connection
        ' The rows cover an apostrophe ('B''s'), a NULL date, a seven-digit price that must not be
        ' rounded, and Qty values 1 to 3 that the "Qty < 3" filter splits.
        Return Cnx("ado_tools", "DROP TABLE IF EXISTS ct_T", "CREATE TABLE ct_T (Code VARCHAR(20), Qty INT, Price DOUBLE, Dt DATETIME)",
                   "INSERT INTO ct_T VALUES ('A', 1, 1234567.89, '2024-03-15'), ('B''s', 2, 2.25, NULL), ('C', 3, 0.5, '2023-12-31')")
    End Function

    <Fact>
    Public Sub CopyTable_GivesTheSameRowsInAnotherDatabase()
        Dim src = CopySource(), dst = Cnx("ado_copy")
        ' Copying into the other database builds the table there. The row texts from both sides
        ' must then match exactly, NULL date included.
        Assert.True(ADOTools.CopyTable(src, dst, "ct_T", pForceMonoThread:=True))
        Assert.Equal(Rows(src, "SELECT * FROM ct_T ORDER BY Code"), Rows(dst, "SELECT * FROM ct_T ORDER BY Code"))
        ' Another server's dialect: the table is emptied, then its dates written as literals that any server reads.
        Assert.True(ADOTools.CopyTable(src, dst, "ct_T", , "SQLServer", pDoNotRebuildTable:=True, pForceMonoThread:=True))
        ' The second copy must leave the same three rows, so the emptying before it must have
        ' taken place, or every row would appear twice.
        Assert.Equal(Rows(src, "SELECT * FROM ct_T ORDER BY Code"), Rows(dst, "SELECT * FROM ct_T ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub CopyTable_InSqlMode_CreatesTheTableWithSqlServersTypes()
        Dim src = CopySource(), dst = Cnx("ado_copy", "DROP TABLE IF EXISTS ct_S")
        ' In "SQL" mode the copy is written under the bracketed name ct_S. Only Code, Qty and
        ' Price are compared, and 1234567.89 must come back unchanged.
        Assert.True(ADOTools.CopyTable(src, dst, "ct_T", "[ct_S]", "SQL", pForceMonoThread:=True))
        Assert.Equal("A|1|1234567.89|" & vbLf & "B's|2|2.25|" & vbLf & "C|3|0.5|" & vbLf, Rows(dst, "SELECT Code, Qty, Price FROM ct_S ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub CopyTable_AppendsFilteredRowsAndCollectsFailures()
        ' The destination already has row 'A' under a primary key on Code, so inserting A again
        ' must fail.
        Dim src = CopySource(), dst = Cnx("ado_copy", "DROP TABLE IF EXISTS ct_T", "CREATE TABLE ct_T (Code VARCHAR(20) PRIMARY KEY, Qty INT, Price DOUBLE, Dt DATE)", "INSERT INTO ct_T VALUES ('A', 9, 9, NULL)")
        Dim errs As New Collection, pb As New ProgressBar
        ' With append set and the filter "Qty < 3", only A and B are sent. The insert of A fails
        ' on the key and goes into errs, B lands, and the copy still returns True.
        Assert.True(ADOTools.CopyTable(src, dst, "ct_T", , , pb, "Qty < 3", True, errs, pForceMonoThread:=True))
        ' The existing row A keeps its values 9, 9 and NULL; B arrives with an empty date.
        Assert.Equal("A|9|9||" & vbLf & "B's|2|2.25||" & vbLf, Rows(dst, "SELECT * FROM ct_T ORDER BY Code"))
        Assert.Equal(1, errs.Count)
        Assert.Contains("'A'", errs(1).Requete)
        ' The bar counts the two filtered rows sent, failed one included.
        Assert.Equal(2, pb.Value)
    End Sub

    <Fact>
    Public Sub CopyTable_InBackground_WaitsForEachInsertAndTellsOfFailures()
        Dim src = CopySource(), dst = Cnx("ado_copy", "DROP TABLE IF EXISTS ct_T", "CREATE TABLE ct_T (Code VARCHAR(20) PRIMARY KEY, Qty INT, Price DOUBLE, Dt DATE)", "INSERT INTO ct_T VALUES ('C', 9, 9, NULL)")
        ' Without pForceMonoThread and without a collection for errors, the failed insert of C
        ' makes the result False. A and B still land, and C keeps its Qty of 9.
        Assert.False(ADOTools.CopyTable(src, dst, "ct_T", pAppend:=True))
        Assert.Equal("A|1|" & vbLf & "B's|2|" & vbLf & "C|9|" & vbLf, Rows(dst, "SELECT Code, Qty FROM ct_T ORDER BY Code"))
        Dim errs As New Collection
        ' In the positional arguments, the eighth is append, followed by the error collection. All
        ' three rows now exist, so all three inserts fail and are collected, and the result is
        ' True.
        Assert.True(ADOTools.CopyTable(src, dst, "ct_T", , , , , True, errs))
        Assert.Equal(3, errs.Count)
        ' The second failure belongs to B, and its statement holds the apostrophe doubled, as it
        ' was sent.
        Assert.Contains("'B''s'", errs(2).Requete)
    End Sub

    <Fact>
    Public Sub CopyTable_LeavesOutBinaryAndUnknownFields_TellingOnce()
        ' The LONGBLOB and ENUM columns are the fields the copy must leave out, over three rows
        ' with some NULLs.
        Dim src = Cnx("ado_tools", "DROP TABLE IF EXISTS cu_T", "CREATE TABLE cu_T (Code VARCHAR(5), Img LONGBLOB, Kind ENUM('x', 'y'))", "INSERT INTO cu_T VALUES ('A', 0x01, 'x'), ('B', NULL, 'y'), ('C', 0x02, NULL)")
        Dim dst = Cnx("ado_copy", "DROP TABLE IF EXISTS cu_T"), told As New HashSet(Of Form)
        ' Message boxes are modal, so the forms timer ticks inside their message loop. Every 50 ms
        ' it records each open message box and closes it, so the copy can go on.
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
        AddHandler tm.Tick, Sub()
                                For Each m In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToArray
                                    told.Add(m) : m.Close()
                                Next
                            End Sub
        Assert.True(ADOTools.CopyTable(src, dst, "cu_T", pForceMonoThread:=True))
        tm.Dispose()
        Assert.Equal("A|" & vbLf & "B|" & vbLf & "C|" & vbLf, Rows(dst, "SELECT * FROM cu_T ORDER BY Code"))
        ' Two boxes for two left-out fields over three rows: one message per field, not one per
        ' row.
        Assert.Equal(2, told.Count)
    End Sub

    <Fact>
    Public Sub DataSetToDB_DeletesFirstAndLoadsEveryTable()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS ds_A", "CREATE TABLE ds_A (Id INT, Name VARCHAR(20))", "INSERT INTO ds_A VALUES (9, 'old')",
                     "DROP TABLE IF EXISTS ds_B", "CREATE TABLE ds_B (Id INT, Qty DOUBLE)")
        Dim ds As New DataSet, a = ds.Tables.Add("ds_A"), b = ds.Tables.Add("ds_B"), pb As New ProgressBar
        a.Columns.Add("Id", GetType(Integer)) : a.Columns.Add("Name")
        a.Rows.Add(1, "one") : a.Rows.Add(2, "two")
        b.Columns.Add("Id", GetType(Integer)) : b.Columns.Add("Qty", GetType(Double))
        b.Rows.Add(1, 1.5)
        ' With the delete flag set, the old row 9 of ds_A is removed before loading. The bar ends
        ' at 3, the total of 2 + 1 rows.
        ADOTools.DataSetToDB(ds, cn, True, pb)
        Assert.Equal("1|one|" & vbLf & "2|two|" & vbLf, Rows(cn, "SELECT * FROM ds_A ORDER BY Id"))
        Assert.Equal("1|1.5|" & vbLf, Rows(cn, "SELECT * FROM ds_B"))
        Assert.Equal(3, pb.Value)
        ' With a step bar, the global bar counts the tables.
        Dim pbGlobal As New ProgressBar
        ADOTools.DataSetToDB(ds, cn, True, pbGlobal, pb)
        ' Given a step bar as well, the global bar counts the two tables instead of the rows.
        Assert.Equal(2, pbGlobal.Value)
    End Sub

    Private Shared Function KeyedTable(ParamArray rows()() As Object) As DataTable
        ' The table name matches the database table dt_T, which DataTableToDB writes into.
        Dim dt As New DataTable("dt_T")
        dt.Columns.Add("Id", GetType(Integer)) : dt.Columns.Add("Name")
        For Each r In rows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub DataTableToDB_ReplacesRowsByKeyInATransaction()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS dt_T", "CREATE TABLE dt_T (Id INT PRIMARY KEY, Name VARCHAR(30))", "INSERT INTO dt_T VALUES (1, 'a'), (2, 'b')")
        ' "Id" is passed as the key. Row 2 is replaced, row 3 is added, and row 1, absent from the
        ' DataTable, is kept.
        ADOTools.DataTableToDB(KeyedTable({2, "O'Brien"}, {3, "c"}), cn, False, True, "Id", Nothing, True, True)
        Assert.Equal("1|a|" & vbLf & "2|O'Brien|" & vbLf & "3|c|" & vbLf, Rows(cn, "SELECT * FROM dt_T ORDER BY Id"))
        ' The apostrophe in O'Brien survives the round trip.
        Assert.Equal("O'Brien", ADOTools.GetSelect(cn, "SELECT Name FROM dt_T WHERE Id = 2"))
    End Sub

    <Fact>
    Public Sub DataTableToDB_RollsBackWhenAnInsertFails()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS dt_T", "CREATE TABLE dt_T (Id INT PRIMARY KEY, Name VARCHAR(30))", "INSERT INTO dt_T VALUES (1, 'a')")
        ' The second row repeats Id 1 and fails on the key. The exception message names
        ' LastInsert.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() ADOTools.DataTableToDB(KeyedTable({2, "x"}, {1, "dup"}), cn, pUseTransaction:=True))
        Assert.Contains("LastInsert", ex.Message)
        ' Only the original row remains, so the insert of Id 2, made before the failure, was
        ' rolled back.
        Assert.Equal("1|a|" & vbLf, Rows(cn, "SELECT * FROM dt_T"))
        ' The background insert keeps its reason before it tells of the failure: a race, so many tries.
        For i = 1 To 1000
            ' The state is set to Running before each launch so that the wait below ends only when
            ' this run has finished.
            ADOTools.Background_Execute_Return = ADOTools.enBackground_Execute_Return.Running
            ' BeginInvoke runs the insert on another thread. Id 1 already exists, so the insert
            ' fails.
            ADOTools.Background_Execute.BeginInvoke(cn, "INSERT INTO dt_T VALUES (1, 'dup')", Nothing, Nothing)
            Do While ADOTools.Background_Execute_Return = ADOTools.enBackground_Execute_Return.Running
            Loop
            ' Once the state has left Running, the error text must already be set.
            Assert.NotEqual("", ADOTools.LastErrorString)
        Next
    End Sub

    <Fact>
    Public Sub DataTableToDB_LandsDatesAsDates_AndTextsAsSent()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS dd_T", "CREATE TABLE dd_T (Id INT, Txt VARCHAR(30), D DATE)")
        Dim dt As New DataTable("dd_T")
        dt.Columns.Add("Id", GetType(Integer)) : dt.Columns.Add("Txt") : dt.Columns.Add("D", GetType(Date))
        ' Texts that look like a date literal or end in a backslash must be stored as they are.
        ' The dates 12/31/2024 and 1/2/2024 are December 31 and January 2.
        dt.Rows.Add(1, "#01/02/2024#", #12/31/2024#) : dt.Rows.Add(2, "C:\", #1/2/2024#)
        ADOTools.DataTableToDB(dt, cn)
        ' DATE_FORMAT gives a fixed text, so 1/2/2024 must read 2024-01-02, not a swapped day and
        ' month.
        Assert.Equal("1|#01/02/2024#|2024-12-31|" & vbLf & "2|C:\|2024-01-02|" & vbLf, Rows(cn, "SELECT Id, Txt, DATE_FORMAT(D, '%Y-%m-%d') FROM dd_T ORDER BY Id"))
    End Sub

    <Fact>
    Public Sub RenommeChamp_RenamesTheColumn()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS rn_T", "CREATE TABLE rn_T (OldName INT)")
        ' The old name is given in lower case and must still be found.
        Assert.True(ADOTools.RenommeChamp(cn, "rn_T", "oldname", "NewName"))
        Dim rs = cn.Execute("SELECT * FROM rn_T")
        Assert.True(ADOTools.FieldExists(rs, "NewName"))
        Assert.False(ADOTools.FieldExists(rs, "OldName"))
    End Sub

    <Fact>
    Public Sub RecodeChamp_RetypesThenChainsTheMappings()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS rc_T", "CREATE TABLE rc_T (Id INT, Code INT)", "INSERT INTO rc_T VALUES (1, 10), (2, 30)",
                     "DROP TABLE IF EXISTS rc_Map", "CREATE TABLE rc_Map (Source VARCHAR(10), Destination VARCHAR(10))", "INSERT INTO rc_Map VALUES ('10', '20'), ('20', 'X''Y')")
        ' The Code column is INT, yet the mapping ends in text. Code 10 maps to 20, and 20 in turn
        ' to X'Y, so row 1 ends as X'Y; 30 has no mapping and stays.
        Assert.True(ADOTools.RecodeChamp(cn, "rc_T", "Code", cn, "rc_Map"))
        Assert.Equal("1|X'Y|" & vbLf & "2|30|" & vbLf, Rows(cn, "SELECT Id, Code FROM rc_T ORDER BY Id"))
    End Sub

    <Fact>
    Public Sub AddIndex_Access_CreatesTheIndexOnce()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS ai_T", "CREATE TABLE ai_T (a INT, b INT)")
        Assert.True(ADOTools.AddIndex_Access(cn, "ai_T", "ix_ai", "a, b"))
        ' The index on "a, b" gives one STATISTICS row per column, hence 2. COUNT comes back as a
        ' Long.
        Assert.Equal(2L, ADOTools.GetSelect(cn, "SELECT COUNT(*) FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = DATABASE() AND INDEX_NAME = 'ix_ai'"))
        ' A second call with an existing index name returns False.
        Assert.False(ADOTools.AddIndex_Access(cn, "ai_T", "ix_ai", "a"))
    End Sub

    <Fact>
    Public Sub SqlBlob2File_WritesTheFirstValueOnly()
        Dim cn = Cnx("ado_tools", "DROP TABLE IF EXISTS sb_T", "CREATE TABLE sb_T (Id INT, Data LONGBLOB)", "INSERT INTO sb_T VALUES (1, 0x00FF10), (2, 0x01)")
        Dim f = Path.Combine(Path.GetTempPath(), "ado_blob.bin"), none = Path.Combine(Path.GetTempPath(), "ado_none.bin")
        ' The file is deleted first, so its absence afterwards shows that nothing was written.
        File.Delete(none)
        ADOTools.SqlBlob2File(cn, "SELECT Data FROM sb_T ORDER BY Id", f)
        ' The query returns two rows; only the first value, 00 FF 10, is written.
        Assert.Equal(New Byte() {0, 255, 16}, File.ReadAllBytes(f))
        ADOTools.SqlBlob2File(cn, "SELECT Data FROM sb_T WHERE Id = 3", none)
        ' With no row, no file is created.
        Assert.False(File.Exists(none))
    End Sub

End Class
