' Provides shared helpers over ADO connections. They check whether tables and fields exist, read
' typed values from recordsets, and copy data into a table by building SQL text one row at a time.
' CopyTable reads a source recordset, can drop or truncate the destination and rebuild it from the
' source field types, then issues one INSERT per row. DataTableToDB does the same from an
' in-memory DataTable into an existing table, and DataSetToDB calls it for each table in a
' DataSet. Inserts can run on another thread through the Background_Execute delegate, which
' reports through the single shared Background_Execute_Return status, so each caller waits with
' Background_Execute_Failed before starting the next insert. Failures are kept in the shared
' LastError fields, which persist from one call to the next.
Imports ADODB
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Windows.Forms


Public Class ADOTools
    ''' <summary>
    ''' Shared by every caller and overwritten by CopyTable, AddIndex_Access and
    ''' Proc_Background_Execute. Proc_Background_Execute and DataTableToDB clear LastErrorString
    ''' before work, so read these fields right after the failing call.
    ''' </summary>
    Public Shared LastErrorNum As Integer, LastErrorString As String, LastErrorSource As String
    ''' <summary>
    ''' Only TableExists reads this. ModeAccess probes with a query, and any other value scans the
    ''' ADOX catalog.
    ''' </summary>
    Public Shared OptimizationMode As enumModes = enumModes.ModeCompatible
    ''' <summary>
    ''' Running means an insert was started and has not finished yet. Ok and Failed are final states
    ''' that Background_Execute_Failed stops waiting on.
    ''' </summary>
    Public Enum enBackground_Execute_Return
        Running = 0
        Ok = 1
        Failed = 2
    End Enum
    ''' <summary>
    ''' A single status shared by every background call. Proc_Background_Execute writes it, and
    ''' DataTableToDB and CopyTable poll it between inserts.
    ''' </summary>
    Public Shared Background_Execute_Return As enBackground_Execute_Return
    Public Enum enumModes
        ModeCompatible = 0
        ModeAccess = 1
        ModeSQLServer = 2
    End Enum

    ''' <summary>
    ''' Case-insensitive check for a table, by one of two methods. In ModeAccess it tries to open
    ''' the table and treats any error as "absent". Otherwise it strips one pair of brackets,
    ''' upper-cases the name and compares it with each catalog table name in turn. For example,
    ''' "[Clients]" becomes "CLIENTS" before the scan.
    ''' </summary>
    Public Shared Function TableExists(ByRef pADOcn As ADODB.Connection, ByVal pTable As String) As Boolean
        Dim tmpStr As String, i As Integer, ADOrs As ADODB.Recordset
        If OptimizationMode = enumModes.ModeAccess Then
            Try
                ADOrs = New ADODB.Recordset
                tmpStr = pTable
                If tmpStr.StartsWith("[") = False Then
                    tmpStr = "[" + tmpStr + "]"
                End If
                ' The 1=2 condition returns no rows, so only opening the table is tested. Any
                ' failure, whether a syntax or permission error, reads as the table not existing.
                ADOrs.Open("SELECT * FROM " + tmpStr + " WHERE 1=2", pADOcn)
                ADOrs.Close()
                ReleaseComObject(ADOrs)
                ADOrs = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Dim pCat As New ADOX.Catalog
            tmpStr = pTable
            If tmpStr.StartsWith("[") Then
                tmpStr = tmpStr.Substring(1)
            End If
            If tmpStr.EndsWith("]") Then
                tmpStr = tmpStr.Substring(0, tmpStr.Length - 1)
            End If
            tmpStr = tmpStr.ToUpper()
            pCat.ActiveConnection = pADOcn
            i = 0
            ' The scan stops on a match or at the last index, Count - 1, so the return line
            ' decides by comparing the table it stopped on. With three tables and no match, i
            ' stops at 2 and the result is False.
            Do While i < pCat.Tables.Count - 1 And pCat.Tables(i).Name.ToUpper <> tmpStr
                i = i + 1
            Loop
            Return pCat.Tables(i).Name.ToUpper = tmpStr
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive field lookup that returns False on a recordset with no fields. It uses the
    ''' same stop-at-last-index scan as TableExists, so the final comparison gives the answer.
    ''' </summary>
    Public Shared Function FieldExists(ByRef pRecordSet As ADODB.Recordset, ByVal pNomChamp As String) As Boolean
        Dim pos As Integer, ChampF As String
        ChampF = pNomChamp.ToUpper
        pos = 0
        If pRecordSet.Fields.Count = 0 Then Return False
        Do While pos < pRecordSet.Fields.Count - 1 And pRecordSet.Fields(pos).Name.ToUpper <> ChampF
            pos = pos + 1
        Loop
        Return pRecordSet.Fields(pos).Name.ToUpper = ChampF
    End Function

    ''' <summary>
    ''' A field that is absent returns 0 without touching the recordset. A present field's value
    ''' goes to Objets.GetVal together with a fallback of 0.
    ''' </summary>
    Public Shared Function FGetVal(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Double
        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetVal(pRecordSet.Fields(pFieldName).Value, 0)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A field that is absent yields an empty string. A present field's value goes to
    ''' Objets.GetStr.
    ''' </summary>
    Public Shared Function FGetStr(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As String
        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetStr(pRecordSet.Fields(pFieldName).Value, False)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' A field that is absent returns Nothing, which for Date is DateTime.MinValue. That differs
    ''' from the 12/31/1899 fallback handed to Objets.GetDate when the field exists, so callers must
    ''' test for both.
    ''' </summary>
    Public Shared Function FGetDate(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Date
        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetDate(pRecordSet.Fields(pFieldName).Value, #12/31/1899#)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Renames a column by setting its Name through an ADOX catalog bound to the connection. The
    ''' result is always True, and errors for an unknown table or column propagate to the caller.
    ''' </summary>
    Public Shared Function RenommeChamp(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, _
        ByVal pAncienNom As String, ByVal pNouveauNom As String) As Boolean

        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = ADOcn
        cat.Tables(pTable).Columns(pAncienNom).Name = pNouveauNom
        Return True
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as Object. When the query returns no rows, the
    ''' result is an empty string. A database null comes back as DBNull, so callers must handle
    ''' three kinds of result.
    ''' </summary>
    Public Shared Function GetSelect(ByVal ADOcn As ADODB.Connection, ByVal ReqSql As String) As Object
        Dim CurSet As New ADODB.Recordset

        CurSet.Open(ReqSql, ADOcn)
        If CurSet.EOF Then
            GetSelect = ""
        Else
            GetSelect = CurSet.Fields(0).Value
        End If

        ReleaseComObject(CurSet)
        CurSet = Nothing
    End Function

    ''' <summary>
    ''' Runs one non-row-returning statement and records its outcome in Background_Execute_Return.
    ''' It is called either directly or on a thread-pool thread through BeginInvoke. On failure, the
    ''' message and stack trace go to the shared error fields.
    ''' </summary>
    Private Shared Sub Proc_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
        LastErrorString = ""
        Background_Execute_Return = enBackground_Execute_Return.Running
        Try
            ' adExecuteNoRecords tells ADO not to build a recordset, and adCmdText marks the
            ' statement as SQL text. The two enum values are summed into the options argument.
            ADOdestination.Execute(ReqSql, , ADODB.ExecuteOptionEnum.adExecuteNoRecords + ADODB.CommandTypeEnum.adCmdText)
            Background_Execute_Return = enBackground_Execute_Return.Ok
        Catch ex As Exception
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            Background_Execute_Return = enBackground_Execute_Return.Failed
        End Try
    End Sub
    Delegate Sub Delegate_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
    ''' <summary>
    ''' BeginInvoke on this delegate runs Proc_Background_Execute on a thread-pool thread and
    ''' returns at once. Callers learn when it has finished only from Background_Execute_Return or,
    ''' in AddIndex_Access, from the IAsyncResult.
    ''' </summary>
    Public Shared Background_Execute As New Delegate_Background_Execute(AddressOf Proc_Background_Execute)
    ''' <summary>Waits for the background insert in flight, if any; True when it failed.</summary>
    Private Shared Function Background_Execute_Failed() As Boolean
        ' Pumps the message loop while waiting so the form stays responsive. It returns
        ' immediately when no insert is Running, which is why callers reset the status to Ok
        ' before their first row.
        While Background_Execute_Return = enBackground_Execute_Return.Running
            Application.DoEvents()
        End While
        Return Background_Execute_Return = enBackground_Execute_Return.Failed
    End Function

    ''' <summary>
    ''' Copies rows from a table, optionally filtered, on one connection into a table on another,
    ''' and returns True on success. The destination name "*" means the same bracketed name as the
    ''' source. ModeCompatibilite "Access" selects Access column types and date literals, and any
    ''' other value selects SQL Server ones. pAppend keeps the destination as it is.
    ''' pDoNotRebuildTable truncates instead of dropping. pColErreurs turns row errors into entries
    ''' instead of aborting, and pForceMonoThread runs each INSERT on the calling thread.
    ''' </summary>
    Public Shared Function CopyTable(ByVal ADOsource As ADODB.Connection, ByVal ADOdestination As ADODB.Connection, _
                                ByVal pNomTable As String, _
                                Optional ByVal NomTableDestination As String = "*", _
                                Optional ByVal ModeCompatibilite As String = "Access", _
                                Optional ByRef pProgressBar As ProgressBar = Nothing, _
                                Optional ByVal pFiltre As String = "", _
                                Optional ByVal pAppend As Boolean = False, _
                                Optional ByRef pColErreurs As Collection = Nothing, _
                                Optional pDoNotRebuildTable As Boolean = False, _
                                Optional pDoNotUseBrackets As Boolean = False, _
                                Optional pForceMonoThread As Boolean = False) As Boolean

        Dim pos As Integer, Nb_Col As Integer, clause_where As String, NomCol As String, ADOrs As New ADODB.Recordset
        Dim chaineType As String, NbIter As Long = 0, SqlInsert As String
        Dim cpt As Integer = 0, Access_Mode As Boolean, SqlTableName As String, SqlRequest As String

        ' Unless brackets are disabled, a name without a leading bracket is wrapped, so "Clients"
        ' becomes "[Clients]". A name that already starts with "[" is left as given.
        SqlTableName = pNomTable.Trim
        If Not pDoNotUseBrackets Then
            If SqlTableName.StartsWith("[") = False Then
                SqlTableName = "[" & SqlTableName & "]"
            End If
        End If
        NomCol = ""
        clause_where = ""
        ' pFiltre is inserted as given after WHERE. The same clause feeds both the count query and
        ' the data query, so the progress bar's Maximum matches the rows read.
        If pFiltre <> "" Then clause_where = " WHERE " & pFiltre
        If NomTableDestination = "*" Then NomTableDestination = SqlTableName

        ' From here on, every runtime error, including the exceptions thrown after a failed
        ' background insert, jumps to GestionErreur. There it can be retried, recorded or turned
        ' into False.
        On Error GoTo GestionErreur
        If Not pProgressBar Is Nothing Then
            ' The count is only needed to size the progress bar, so the extra query runs only when
            ' a bar is given.
            ADOrs.Open("SELECT count(*) FROM " & SqlTableName & clause_where, ADOsource)
            pProgressBar.Maximum = ADOrs.Fields(0).Value
            ADOrs.Close()
        End If

        SqlRequest = "SELECT * FROM " & SqlTableName & clause_where
        ADOrs.Open(SqlRequest, ADOsource)
        ' Nb_Col is the last field index, not the count, so the loops below run from 0 to Nb_Col
        ' inclusive.
        Nb_Col = ADOrs.Fields.Count - 1
        ' Any ModeCompatibilite other than "Access" gives SQL Server column types and 'yyyyMMdd'
        ' date literals.
        Access_Mode = ModeCompatibilite = "Access"

        ' In append mode the destination is neither dropped nor created. It must already exist
        ' with the columns the INSERT names.
        If pAppend = False Then
            'Suppression table destination
            If pDoNotRebuildTable Then
                If TableExists(ADOdestination, NomTableDestination) Then
                    ' TRUNCATE keeps the existing structure, so the CREATE step below is skipped
                    ' because the table still exists.
                    SqlRequest = "TRUNCATE TABLE " & NomTableDestination
                    ADOdestination.Execute(SqlRequest)
                End If
            Else
                If TableExists(ADOdestination, NomTableDestination) Then
                    ' DROP is followed by a CREATE from the source field types, so the
                    ' destination's own column types and indexes are not kept.
                    SqlRequest = "DROP TABLE " & NomTableDestination
                    ADOdestination.Execute(SqlRequest)
                End If
            End If

            'Création de la table destination
            If Not TableExists(ADOdestination, NomTableDestination) Then
                ' Runs whenever the destination is missing at this point. That covers a dropped
                ' table and one that never existed, including after a truncate request on a
                ' missing table.
                SqlRequest = "CREATE TABLE " & NomTableDestination & " ("
                chaineType = ""
                'On crée d'abord la table son type dans la chaîne chaineType
                For pos = 0 To Nb_Col
                    ' Binary fields (types 128, 204 and 205) are left out here and in the INSERT loop
                    ' alike, so the CREATE and the INSERT column lists match.
                    If ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adBinary And ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adVarBinary And ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adLongVarBinary _
                        Then
                        ' Objets.CleanNomChamp gives the destination column name. A field whose
                        ' cleaned name is empty is skipped here and in the INSERT loop alike, so
                        ' the two column lists stay aligned.
                        NomCol = Objets.CleanNomChamp(ADOrs.Fields(pos).Name)
                        If NomCol.Length > 0 Then
                            If Not pDoNotUseBrackets Then
                                chaineType = chaineType & ", [" & NomCol.Trim & "]"
                            Else
                                chaineType = chaineType & ", " & NomCol.Trim & " "
                            End If
                            Select Case (ADOrs.Fields(pos).Type)
                                Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar
                                    ' DefinedSize -1 (unbounded), more than 255 characters in
                                    ' Access mode, or more than 8000 characters gives "text".
                                    ' Anything else gives a varchar of that size.
                                    If ADOrs.Fields(pos).DefinedSize = -1 OrElse ((Access_Mode AndAlso ADOrs.Fields(pos).DefinedSize > 255) OrElse (ADOrs.Fields(pos).DefinedSize > 8000)) Then
                                        chaineType = chaineType & " text"
                                    Else
                                        ' Str puts a leading space before a positive number, so a
                                        ' DefinedSize of 50 gives " varchar( 50)", which SQL
                                        ' parsers accept.
                                        chaineType = chaineType & " varchar(" & Str(Objets.Min(ADOrs.Fields(pos).DefinedSize, 8000)) & ")"
                                    End If
                                ' Every date and time type becomes "date" for Access and
                                ' "smalldatetime" otherwise, so time and precision beyond what
                                ' those types hold are not carried over.
                                Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                                    If ModeCompatibilite = "Access" Then
                                        chaineType = chaineType & " date"
                                    Else
                                        chaineType = chaineType & " smalldatetime"
                                    End If
                                ' Every integer width, bigint included, maps to "integer".
                                Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adUnsignedBigInt
                                    chaineType = chaineType & " integer"
                                ' Exact numeric and decimal types are created as floating point:
                                ' "double" for Access and "float(53)" otherwise.
                                Case ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adVarNumeric, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adDecimal
                                    If ModeCompatibilite = "Access" Then
                                        chaineType = chaineType & " double"
                                    Else
                                        chaineType = chaineType & " float(53)"
                                    End If
                                Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adVarBinary
                                    chaineType = chaineType & " varbinary(" & Str(Objets.Min(ADOrs.Fields(pos).DefinedSize, 255)) & ")"
                                Case ADODB.DataTypeEnum.adLongVarBinary
                                    chaineType = chaineType & " varbinary(" & Str(Objets.Min(ADOrs.Fields(pos).DefinedSize, 255)) & ")"
                                Case ADODB.DataTypeEnum.adBoolean
                                    chaineType = chaineType & " bit"
                                Case Else
                                    ' The box blocks until dismissed and appears once per unknown
                                    ' field in the CREATE step. For example, with ", [Id] integer,
                                    ' [Raw]" the cut at the last comma leaves ", [Id] integer".
                                    MsgBox("ATTENTION: type " & Str(ADOrs.Fields(pos).Type) & " inconnu !  -champ " & ADOrs.Fields(pos).Name & " ignoré- ", MsgBoxStyle.Exclamation)
                                    ' The field is left out: its name goes again, with the ", " before it.
                                    chaineType = Left(chaineType, InStrRev(chaineType, ",") - 1)
                            End Select
                        End If
                    End If
                Next
                ' Mid from position 2 drops the leading comma. For example, ", [Id] integer, [Nom]
                ' varchar( 50)" yields "CREATE TABLE [Clients] ( [Id] integer, [Nom] varchar(
                ' 50))".
                SqlRequest = SqlRequest & Mid(chaineType, 2) & ")"
                ADOdestination.Execute(SqlRequest)
            End If
        End If

        ' The column list is built only on the first row. SqlRequest then keeps "INSERT INTO name
        ' (cols" and every later row reuses it.
        Dim SkipInsertIntoCols As Boolean = False
        If pProgressBar IsNot Nothing Then pProgressBar.Value = 0
        ' Reset to Ok so that a status left by an earlier call neither blocks nor fails the first row.
        Background_Execute_Return = enBackground_Execute_Return.Ok
        ' sbTextSQL holds only the VALUES part, from ") VALUES (" onward. It is emptied at the
        ' start of each row.
        Dim sbTextSQL As New StringBuilder
        While Not ADOrs.EOF
            If SkipInsertIntoCols = False Then
                SqlRequest = "INSERT INTO " & NomTableDestination & " ("
            End If
            sbTextSQL.Remove(0, sbTextSQL.Length)
            sbTextSQL.Append(") VALUES (")
            For pos = 0 To Nb_Col
                If ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adBinary And ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adVarBinary And ADOrs.Fields(pos).Type <> ADODB.DataTypeEnum.adLongVarBinary Then
                    NomCol = Objets.CleanNomChamp(ADOrs.Fields(pos).Name)
                    If NomCol.Length > 0 Then
                        If SkipInsertIntoCols = False Then
                            If Not pDoNotUseBrackets Then
                                ' Each column adds " [Name], " on the first row, and the trailing
                                ' ", " is cut once after the field loop.
                                SqlRequest = SqlRequest & " [" & NomCol.Trim & "], "
                            Else
                                SqlRequest = SqlRequest & NomCol.Trim & ", "
                            End If
                        End If
                        Select Case (ADOrs.Fields(pos).Type)
                            Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar
                                ' A null text becomes an empty string, not NULL. Other text has
                                ' each single quote doubled, so O'Brien is written as 'O''Brien'.
                                If IsDBNull(ADOrs.Fields(pos).Value) Then
                                    sbTextSQL.Append("'',")
                                Else
                                    sbTextSQL.Append("'")
                                    sbTextSQL.Append(ADOrs.Fields(pos).Value.Replace("'", "''"))
                                    sbTextSQL.Append("',")
                                End If
                            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp
                                If IsDBNull(ADOrs.Fields(pos).Value) Then
                                    ' A null date becomes NULL, unlike null text and numbers,
                                    ' which become '' and 0.
                                    sbTextSQL.Append("NULL,")
                                Else
                                    ' Both literals keep only the day, month and year and drop
                                    ' any time part; 'yyyyMMdd' reads alike in every language.
                                    If Access_Mode Then
                                        sbTextSQL.Append("#")
                                        ' The Access literal is #MM/dd/yyyy#, month first,
                                        ' whatever the current culture is.
                                        sbTextSQL.Append(Format(ADOrs.Fields(pos).Value, "MM/dd/yyyy"))
                                        sbTextSQL.Append("#,")
                                    Else
                                        sbTextSQL.Append(Format(ADOrs.Fields(pos).Value, "\'yyyyMMdd\'"))
                                        sbTextSQL.Append(",")
                                    End If
                                End If
                            ' A null number is written as 0, not NULL. Str always uses a period as
                            ' the decimal separator and puts a space before non-negative values,
                            ' so the SQL text does not depend on the culture.
                            Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric
                                If IsDBNull(ADOrs.Fields(pos).Value) Then
                                    sbTextSQL.Append("0,")
                                Else
                                    sbTextSQL.Append(Str(ADOrs.Fields(pos).Value))
                                    sbTextSQL.Append(",")
                                End If
                            Case ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adDecimal
                                If IsDBNull(ADOrs.Fields(pos).Value) Then
                                    sbTextSQL.Append("0,")
                                Else
                                    sbTextSQL.Append(Str(ADOrs.Fields(pos).Value))
                                    sbTextSQL.Append(",")
                                End If
                            Case ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary
                            ' A Boolean is written as 1 or 0, and null becomes 0, matching the
                            ' "bit" column created above.
                            Case ADODB.DataTypeEnum.adBoolean
                                If IsDBNull(ADOrs.Fields(pos).Value) Then
                                    sbTextSQL.Append("0,")
                                Else
                                    If ADOrs.Fields(pos).Value Then
                                        sbTextSQL.Append("1,")
                                    Else
                                        sbTextSQL.Append("0,")
                                    End If
                                End If
                            Case Else
                                ' The field is left out: on the first row its name, just appended with
                                ' its brackets and ", ", goes again, and the message shows once.
                                If SkipInsertIntoCols = False Then
                                    MsgBox("ATTENTION: type " & Str(ADOrs.Fields(pos).Type) & " inconnu !  -champ " & ADOrs.Fields(pos).Name & " ignoré- ", MsgBoxStyle.Exclamation)
                                    ' The bracketed form added len + 5 characters, so for "Memo"
                                    ' the nine characters " [Memo], " are removed. The unbracketed
                                    ' form added len + 2. Nothing is added to VALUES for that
                                    ' field on any row.
                                    SqlRequest = Left(SqlRequest, Len(SqlRequest) - Len(NomCol.Trim) - If(pDoNotUseBrackets, 2, 5))
                                End If
                        End Select
                    End If
                End If
            Next pos
            ' Cuts the trailing ", " once. For example, "INSERT INTO [T] ( [A],  [B], " becomes
            ' "INSERT INTO [T] ( [A],  [B]".
            If SkipInsertIntoCols = False Then SqlRequest = Left(SqlRequest, Len(SqlRequest) - 2)
            SkipInsertIntoCols = True
            ' In background mode the previous row's insert is awaited before SqlInsert moves on, so
            ' its failure reaches GestionErreur with its own statement.
            If Background_Execute_Failed() Then Throw New Exception(LastErrorString)
            ' The last character of the VALUES part, a comma, is dropped. With text 'x' and
            ' integer 1 the row becomes "INSERT INTO [T] ( [A],  [B]) VALUES ('x', 1)".
            SqlInsert = SqlRequest & sbTextSQL.ToString(0, sbTextSQL.Length - 1) & ")"

            If pForceMonoThread = True Then
                ' In single-thread mode an error jumps straight to GestionErreur, and SqlInsert
                ' still holds the failing statement.
                ADOdestination.Execute(SqlInsert, , ADODB.ExecuteOptionEnum.adExecuteNoRecords + ADODB.CommandTypeEnum.adCmdText)
            Else
                ' In background mode the insert runs while the next row is read; at most one is in
                ' flight.
                Background_Execute_Return = enBackground_Execute_Return.Running
                ' The status is set to Running before BeginInvoke, so the next wait cannot see a
                ' stale Ok left from the previous row before the thread starts.
                Background_Execute.BeginInvoke(ADOdestination, SqlInsert, Nothing, Nothing)
            End If
            NbIter = NbIter + 1
            If Not pProgressBar Is Nothing Then pProgressBar.Value += 1
            ' Lets the form repaint and the progress bar update between rows. It also gives
            ' pending UI messages a chance to run mid-copy.
            Application.DoEvents()
            ADOrs.MoveNext()
        End While
        ' The last background insert is awaited before the copy counts as done.
        If Background_Execute_Failed() Then Throw New Exception(LastErrorString)
        ADOrs.Close()
        CopyTable = True
        Exit Function

GestionErreur:
        ' For this one error number, Resume runs the failing statement again. cpt counts across
        ' the whole copy, so the first two such errors are retried and the third falls through to
        ' the recording below.
        If Err.Number = -2147467259 Then
            cpt = cpt + 1
            If cpt < 3 Then Resume
        End If
        LastErrorNum = Err.Number
        LastErrorString = Err.Description
        LastErrorSource = Err.Source
        ' With a collection given, every other error number except -2147217865 is recorded with
        ' the last INSERT text, and Resume Next continues after the failing statement. Without a
        ' collection, or for that number, the copy stops and returns False.
        If (Not pColErreurs Is Nothing) AndAlso (LastErrorNum <> -2147217865) Then
            Dim pError As sErreurCopie
            pError = New sErreurCopie
            pError.ErrNumber = Err.Number
            pError.ErrDescription = Err.Description
            pError.ErrSource = Err.Source
            pError.Requete = SqlInsert
            pColErreurs.Add(pError)
            Resume Next
        End If
        ' The details stay in LastErrorNum, LastErrorString and LastErrorSource for the caller to
        ' read.
        Return False
    End Function

    ''' <summary>
    ''' Recodes a column's values through a mapping table on another connection. The column is first
    ''' rebuilt as VARCHAR(255) through a temporary MG2Stmp column that is renamed back. Then one
    ''' UPDATE runs per mapping row, in the recordset's order. Because the updates run one after
    ''' another, mappings A to B followed by B to C leave former A values as C.
    ''' </summary>
    Public Shared Function RecodeChamp(ByRef pADOcn As ADODB.Connection, ByVal pTable As String, ByVal pChamp As String, _
                        ByRef pADOcnReco As ADODB.Connection, ByVal pTableReco As String, _
                        Optional ByVal pChampSourceReco As String = "Source", _
                        Optional ByVal pChampDestinationReco As String = "Destination") As Boolean
        Dim ADOrs As New ADODB.Recordset

        ' The copy, drop and rename move the column to the end of the table and change its type to
        ' VARCHAR(255). Values longer than 255 characters cannot fit in the temporary column.
        pADOcn.Execute("ALTER TABLE " & pTable & " ADD COLUMN MG2Stmp" & pChamp & " VARCHAR(255)", , -1)
        pADOcn.Execute("UPDATE " & pTable & " SET MG2Stmp" & pChamp & "=" & pChamp, , -1)
        System.Windows.Forms.Application.DoEvents()
        pADOcn.Execute("ALTER TABLE " & pTable & " DROP COLUMN " & pChamp, , -1)
        ' The ADOX rename gives the temporary column the original name, so the mapping UPDATEs
        ' address it as before.
        RenommeChamp(pADOcn, pTable, "MG2Stmp" & pChamp, pChamp)
        ADOrs.Open("SELECT " & pChampSourceReco & "," & pChampDestinationReco & " FROM " & pTableReco, pADOcnReco)
        Do While Not ADOrs.EOF
            ' Both the new and the matched value go through Objets.StrClean and are quoted. A row
            ' matches only when its text is equal to the mapped source value.
            pADOcn.Execute("UPDATE " & pTable & " SET " & pChamp & "='" & Objets.StrClean(ADOrs.Fields(pChampDestinationReco).Value.ToString) & "' WHERE " & pChamp & "='" & Objets.StrClean(ADOrs.Fields(pChampSourceReco).Value.ToString) & "'", , -1)
            System.Windows.Forms.Application.DoEvents()
            ADOrs.MoveNext()
        Loop
        Return True
    End Function


    Public Shared Function DiffTables(ByVal ADOcn1 As ADODB.Connection, ByVal ADOcn2 As ADODB.Connection, _
        ByVal ReqSql1 As String, ByVal ReqSql2 As String, ByVal ChampCle As String, ByVal ChampCleWhere As String, _
        ByVal ChampTitre As String) As String

        DiffTables = False
    End Function

    ''' <summary>
    ''' Creates an index with bracketed index and table names. pChamps is used as given, so it may
    ''' list several columns. With UseMultiThread, the index is built in the background only if no
    ''' earlier background index is still running, otherwise it is built on the calling thread. True
    ''' means the statement was started or finished without an exception. A background failure shows
    ''' only in Background_Execute_Return and LastErrorString.
    ''' </summary>
    Public Shared Function AddIndex_Access(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, ByVal pNomIndex As String, ByVal pChamps As String, Optional ByVal UseMultiThread As Boolean = False) As Boolean
        Dim pReq As String
        Try
            pReq = "CREATE INDEX [" & pNomIndex & "] ON [" & pTable & "] (" & pChamps & ")"
            ' Static keeps the last background request between calls, and being inside a Shared
            ' method it is one value for the whole program.
            Static ptLastRequest As IAsyncResult = Nothing

            If UseMultiThread = False Then
                ADOcn.Execute(pReq)
            Else
                If ptLastRequest Is Nothing Then
                    ptLastRequest = Background_Execute.BeginInvoke(ADOcn, pReq, Nothing, Nothing)
                ElseIf ptLastRequest.IsCompleted Then
                    ptLastRequest = Background_Execute.BeginInvoke(ADOcn, pReq, Nothing, Nothing)
                Else
                    ADOcn.Execute(pReq)
                End If
            End If
            Return True
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With only the global bar, its Maximum is the total row count of all tables. With a step bar,
    ''' each table restarts the step bar and advances the global bar, whose Maximum is the table count.
    ''' </summary>
    Public Shared Sub DataSetToDB(ByVal pDS As DataSet, ByVal pADOcn As ADODB.Connection, _
                            Optional ByVal pDeleteBefore As Boolean = False, _
                            Optional ByVal pPrgBarGlobal As ProgressBar = Nothing, _
                            Optional ByVal pPrgBarEtape As ProgressBar = Nothing)
        Dim pos, pos2 As Integer, NbRecords As Long
        If pPrgBarGlobal IsNot Nothing Then
            pPrgBarGlobal.Value = 0
            If pPrgBarEtape Is Nothing Then
                NbRecords = 0
                For pos = 0 To pDS.Tables.Count - 1
                    NbRecords = NbRecords + (pDS.Tables(pos).Rows.Count)
                Next
                pPrgBarGlobal.Maximum = NbRecords
            Else
                pPrgBarGlobal.Maximum = pDS.Tables.Count
            End If
        End If
        ' Tables are written in DataSet order to destination tables with the same names, without
        ' delete-by-row and without a transaction. pInitPrgBar is False for the global bar, so
        ' DataTableToDB keeps adding to it across tables. For the step bar it is True, so each
        ' table restarts it. An exception from one table stops the remaining ones.
        For pos2 = 0 To pDS.Tables.Count - 1
            If pPrgBarEtape Is Nothing Then
                DataTableToDB(pDS.Tables(pos2), pADOcn, pDeleteBefore, False, "", pPrgBarGlobal, False, False)
            Else
                DataTableToDB(pDS.Tables(pos2), pADOcn, pDeleteBefore, False, "", pPrgBarEtape, True, False)
                If pPrgBarGlobal IsNot Nothing Then pPrgBarGlobal.Value += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the rows of pDT into the existing table named pDT.TableName. Only the columns present
    ''' both in the destination and in the DataTable are inserted, in the destination's field order.
    ''' Each row can first delete destination rows matching the key fields. Every INSERT runs
    ''' through Background_Execute with at most one in flight. Any error, after an optional
    ''' rollback, is rethrown with the stage or the last statement text in its message.
    ''' </summary>
    Public Shared Sub DataTableToDB(ByRef pDT As DataTable, ByVal pADOcn As ADODB.Connection, _
                            Optional ByVal pDeleteBefore As Boolean = False, _
                            Optional ByVal pDeleteBeforeByRow As Boolean = False, _
                            Optional ByVal pKeyFieldForDeleteByRow As String = "", _
                            Optional ByVal pPrgBar As ProgressBar = Nothing, _
                            Optional ByVal pInitPrgBar As Boolean = True, _
                            Optional ByVal pUseTransaction As Boolean = False)
        Dim pos, pos2, pos3, NbLignes As Integer, colonnes As New Collection, ErrorSourceInfo As String
        Dim Champ As String, UseDeleteByRow As Boolean, StrDeleteByDataRow As String = "", UsePb As Boolean
        Dim NbRecords As Long = 0, ListeLignes As DataRowCollection, Row_Where_Delete_End, Row_Where_Delete_Begin() As String
        Dim Row_Where_Delete_key(), Row_Where_Delete_Value(), StrInsertIntoCol, StrInsertValues As String
        Dim sbTextSQL As StringBuilder, ADOrs As New ADODB.Recordset, TableSqlCible As String

        StrDeleteByDataRow = ""
        StrInsertValues = ""
        StrInsertIntoCol = ""
        ' Upper bound -1 makes the three arrays empty until the key list is split.
        ReDim Row_Where_Delete_Begin(-1), Row_Where_Delete_Value(-1), Row_Where_Delete_key(-1)
        Row_Where_Delete_End = ""
        ErrorSourceInfo = ""

        ' Deleting by row needs both the flag and a non-empty, comma-separated list of key fields.
        UseDeleteByRow = (pDeleteBeforeByRow AndAlso pKeyFieldForDeleteByRow <> "")
        UsePb = pPrgBar IsNot Nothing
        Try
            ' ErrorSourceInfo names the current stage, and later the last INSERT text, so the
            ' rethrown exception says where the failure happened.
            ErrorSourceInfo = "Avant accès table"
            TableSqlCible = pDT.TableName
            ' The transaction statements are sent as SQL text on the same connection that the
            ' background inserts use.
            If pUseTransaction Then ErrorSourceInfo = "START TRANSACTION" : pADOcn.Execute("BEGIN TRANSACTION")
            ErrorSourceInfo = "DELETE"
            If pDeleteBefore Then pADOcn.Execute("DELETE FROM [" & TableSqlCible & "]")
            ErrorSourceInfo = "Recup colonnage"
            'On récupère une table vide pour connaître les noms de colonnes
            ADOrs.Open("SELECT * FROM [" & TableSqlCible & "] WHERE 1=2", pADOcn)
            For pos = 0 To ADOrs.Fields.Count - 1
                Champ = ADOrs.Fields(pos).Name
                Try
                    ' Destination fields missing from the DataTable are left out of the INSERT.
                    ' DataTable columns missing from the destination are ignored.
                    If pDT.Columns.Contains(Champ) Then
                        colonnes.Add(Champ)
                    End If
                Catch ex As Exception
                End Try
            Next

            sbTextSQL = New StringBuilder
            sbTextSQL.Append("INSERT INTO [")
            sbTextSQL.Append(TableSqlCible)
            sbTextSQL.Append("] (")
            ' A VB Collection is indexed from 1, hence the range 1 to Count.
            For pos = 1 To colonnes.Count
                sbTextSQL.Append("[")
                sbTextSQL.Append(colonnes(pos))
                sbTextSQL.Append("], ")
            Next
            StrInsertIntoCol = sbTextSQL.ToString
            StrInsertIntoCol = Left(StrInsertIntoCol, Len(StrInsertIntoCol) - 2)
            ' Gives, for example, "INSERT INTO [T] ([A], [B]) VALUES (", which every row shares.
            StrInsertIntoCol = StrInsertIntoCol & ") VALUES ("

            If UseDeleteByRow Then
                StrDeleteByDataRow = "DELETE FROM [" & TableSqlCible & "] WHERE 1=1 "
                ' Split is used three times only to size three arrays. After the loop, Begin holds
                ' the trimmed key names, key holds " AND [F]=" plus an opening quote for text-like
                ' types, and Value holds the matching closing quote or "".
                Row_Where_Delete_key = pKeyFieldForDeleteByRow.Split(","c)
                Row_Where_Delete_Value = pKeyFieldForDeleteByRow.Split(","c)
                Row_Where_Delete_Begin = pKeyFieldForDeleteByRow.Split(","c)
                For pos = 0 To Row_Where_Delete_key.Length - 1
                    Champ = Row_Where_Delete_key(pos).Trim
                    Row_Where_Delete_Begin(pos) = Champ
                    Row_Where_Delete_key(pos) = " AND [" & Champ & "]="
                    ' A key name that is not a destination field makes Fields(Champ) throw, which
                    ' ends the whole call through the outer Catch.
                    Select Case (ADOrs.Fields(Champ).Type)
                        ' Text, binary, variant and all date types are compared as quoted
                        ' literals. Every other type is compared unquoted.
                        Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adArray, ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adLongVarBinary, ADODB.DataTypeEnum.adPropVariant, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adVariant, ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime
                            Row_Where_Delete_key(pos) = Row_Where_Delete_key(pos) & "'"
                            Row_Where_Delete_Value(pos) = "'"
                        Case Else
                            Row_Where_Delete_Value(pos) = ""
                    End Select
                Next
            End If

            ListeLignes = pDT.Rows
            NbLignes = ListeLignes.Count
            If UsePb Then
                ' Maximum and Value are set only when pInitPrgBar is True. NbRecords keeps the
                ' bar's Maximum so the bar is never stepped past it.
                If pInitPrgBar Then pPrgBar.Value = 0 : pPrgBar.Maximum = NbLignes
                NbRecords = pPrgBar.Maximum
            End If
            LastErrorString = ""
            Background_Execute_Return = enBackground_Execute_Return.Ok

            For pos = 0 To NbLignes - 1
                If UseDeleteByRow AndAlso pKeyFieldForDeleteByRow <> "" Then
                    Row_Where_Delete_End = StrDeleteByDataRow
                    For pos3 = 0 To Row_Where_Delete_key.Length - 1
                        ' With keys "Code, Year", Code text and Year integer, a row builds "DELETE
                        ' FROM [T] WHERE 1=1  AND [Code]='…' AND [Year]=…". The values pass
                        ' through Objets.StrClean.
                        Row_Where_Delete_End = Row_Where_Delete_End & Row_Where_Delete_key(pos3) & Objets.StrClean(ListeLignes(pos).Item(Row_Where_Delete_Begin(pos3)).ToString) & Row_Where_Delete_Value(pos3)
                    Next
                    ' The delete runs on the calling thread before this row's INSERT is issued.
                    pADOcn.Execute(Row_Where_Delete_End)
                End If

                'Insert
                sbTextSQL = New StringBuilder
                For pos2 = 1 To colonnes.Count
                    Champ = colonnes.Item(pos2)
                    Select Case (ADOrs.Fields(Champ).Type)
                        ' Text-like values are the cleaned result of ToString, in single quotes.
                        ' adDBTimeStamp belongs to this group, so timestamps are quoted like text.
                        Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adArray, ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adLongVarBinary, ADODB.DataTypeEnum.adPropVariant, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adVariant
                            Try
                                sbTextSQL.Append("'")
                                sbTextSQL.Append(Objets.StrClean(ListeLignes(pos).Item(Champ).ToString))
                                sbTextSQL.Append("',")
                            Catch ex As Exception
                                sbTextSQL.Append("',")
                            End Try
                        ' Other date types use the value's ToString, so the literal follows the
                        ' current culture's date format. An empty result becomes NULL.
                        Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime
                            Try
                                Dim DateTraitment As String
                                DateTraitment = Objets.StrClean(ListeLignes(pos).Item(Champ).ToString)
                                If DateTraitment <> "" Then
                                    sbTextSQL.Append("'")
                                    sbTextSQL.Append(DateTraitment)
                                    sbTextSQL.Append("',")
                                Else
                                    sbTextSQL.Append("NULL,")
                                End If
                            Catch ex As Exception
                                sbTextSQL.Append("NULL,")
                            End Try
                        Case Else
                            Try
                                ' All other types, numbers and Booleans included, are written
                                ' unquoted through Objets.ValClean.
                                sbTextSQL.Append(Objets.ValClean(ListeLignes(pos).Item(Champ).ToString, False, True))
                                sbTextSQL.Append(",")
                            Catch ex As Exception
                                sbTextSQL.Append(",")
                            End Try
                    End Select
                Next
                'Insert - suite
                StrInsertValues = sbTextSQL.ToString
                ' Cuts the trailing comma and closes the VALUES list with ") ;".
                StrInsertValues = Left(StrInsertValues, Len(StrInsertValues) - 1)
                StrInsertValues = StrInsertValues + ") ;"
                ErrorSourceInfo = StrInsertIntoCol & StrInsertValues

                ' Waits for the previous row's insert before this one starts, because the shared
                ' status can track only one insert at a time.
                If Background_Execute_Failed() Then
                    Throw New Exception(LastErrorString & vbCrLf & _
                        "LastInsert : " & ErrorSourceInfo)
                End If
                Background_Execute_Return = enBackground_Execute_Return.Running
                ' ErrorSourceInfo is passed by value, so later changes to it do not affect the
                ' insert already started.
                Background_Execute.BeginInvoke(pADOcn, ErrorSourceInfo, Nothing, Nothing)

                ' On a one-line If, everything after Then runs only when the condition holds, so
                ' DoEvents is skipped once the bar reaches NbRecords or when there is no bar.
                If UsePb AndAlso pPrgBar.Value < NbRecords Then pPrgBar.Value += 1 : Application.DoEvents()
            Next
            ' Waits for the last insert, so the commit below does not run while a row is still
            ' being written.
            If Background_Execute_Failed() Then
                Throw New Exception(LastErrorString & vbCrLf & _
                    "LastInsert : " & ErrorSourceInfo)
            End If

            ADOrs.Close()
            ' The commit runs only when no error text was recorded. Otherwise the exception leads
            ' to the rollback below.
            If LastErrorString <> "" Then
                Throw New Exception(LastErrorString & vbCrLf & _
                    "LastInsert : " & ErrorSourceInfo)
            Else
                If pUseTransaction Then
                    ErrorSourceInfo = "COMMIT TRANSACTION"
                    pADOcn.Execute("COMMIT TRANSACTION")
                End If
            End If
        Catch ex As Exception
            ' The rollback is attempted only when a transaction was started, and its own failure
            ' is ignored. The original exception is kept as InnerException.
            If pUseTransaction Then
                Try
                    pADOcn.Execute("ROLLBACK TRANSACTION")
                Catch ex2 As Exception
                End Try
            End If
            Throw New Exception(ex.Message & vbCrLf & "LastInsert : " & ErrorSourceInfo, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the query through an ADO Recordset and loads it with OleDbDataAdapter.Fill, which
    ''' accepts an ADO Recordset. The table name is set only when one is given.
    ''' </summary>
    Public Shared Function QueryToDataTable(ByVal pReqSql As String, ByVal pADOCn As ADODB.Connection, Optional ByVal pTableName As String = "") As DataTable
        Dim ADOrs As New ADODB.Recordset, ADOda As OleDbDataAdapter, dst As DataTable

        ADOrs.Open(pReqSql, pADOCn)
        ADOda = New OleDbDataAdapter
        dst = New DataTable
        If pTableName <> "" Then dst.TableName = pTableName
        ADOda.Fill(dst, ADOrs)
        ADOrs.Close()
        Return dst
    End Function

    ''' <summary>
    ''' Writes a query result to a semicolon-separated file, overwriting any existing one, and
    ''' returns the path used. An empty result throws instead of writing a file. The save directory
    ''' is created when missing. Without pFileName the file is pSavePath\base_yyyyMMddHHmm.csv, so
    ''' "Export" gives C:\Temp\Export_&lt;stamp&gt;.csv.
    ''' </summary>
    Public Shared Function ReqToCSV(ByVal pADOCn As ADODB.Connection, ByVal pReqSQL As String, Optional ByVal pBaseFileName As String = "", Optional ByVal pSavePath As String = "C:\Temp", Optional ByVal pFileName As String = "", Optional ByVal pEncoding As System.Text.Encoding = Nothing) As String
        Dim dst As DataTable
        Dim NewEncoding As System.Text.Encoding

        dst = QueryToDataTable(pReqSQL, pADOCn)
        If dst.Rows.Count = 0 Then Throw New Exception("Pas de résultat!")

        If Not Directory.Exists(pSavePath) Then Directory.CreateDirectory(pSavePath)
        Dim FileCompleteSavePath As String = ""
        If pFileName = "" Then
            FileCompleteSavePath = pSavePath & "\" & pBaseFileName & "_" & Now.ToString("yyyyMMddHHmm") & ".csv"
        Else
            FileCompleteSavePath = pFileName
            ' Any dot counts as an extension, so "rapport" becomes "rapport.csv", while a path
            ' with a dot in a folder name gets no ".csv" added.
            If Not FileCompleteSavePath.Contains(".") Then FileCompleteSavePath = FileCompleteSavePath & ".csv"
            ' A name with no slash is placed under pSavePath. A name containing "\" or "/" is used
            ' as given.
            If Not FileCompleteSavePath.Contains("\") AndAlso Not FileCompleteSavePath.Contains("/") Then
                FileCompleteSavePath = pSavePath & "\" & FileCompleteSavePath
            End If
        End If

        ' Encoding.Default is the system's default encoding, used when no encoding is passed.
        NewEncoding = System.Text.Encoding.Default
        If pEncoding IsNot Nothing Then NewEncoding = pEncoding

        Using sw As New StreamWriter(FileCompleteSavePath, False, NewEncoding)
            Objets.WriteDataTableInFile(dst, sw, ";", True)
        End Using
        Return FileCompleteSavePath
    End Function

    ''' <summary>
    ''' Saves the first column of the first row of the query as a binary file, overwriting any
    ''' existing file. A client-side static cursor makes RecordCount known. When the query returns
    ''' no rows, no file is written.
    ''' </summary>
    Public Shared Sub SqlBlob2File(ByVal pCnx As ADODB.Connection, ByVal pSQLRequest As String, ByVal pFileFullPath As String)
        Dim stream As New ADODB.Stream
        stream.Type = ADODB.StreamTypeEnum.adTypeBinary
        stream.Open(, ADODB.ConnectModeEnum.adModeUnknown, ADODB.StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "")

        Dim cmBin As New ADODB.Recordset
        cmBin.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        cmBin.Open(pSQLRequest, pCnx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        If cmBin.RecordCount > 0 Then
            stream.Write(cmBin.Fields(0).Value)
            stream.SaveToFile(pFileFullPath, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
        End If
        stream.Close()

        cmBin.Close()

        stream = Nothing
        cmBin = Nothing
    End Sub

    ''' <summary>
    ''' One entry for each CopyTable error recorded in pColErreurs. Requete holds the INSERT
    ''' statement that was current when the error occurred.
    ''' </summary>
    Public Structure sErreurCopie
        Dim ErrNumber As Integer, ErrDescription As String, ErrSource As String, Requete As String
    End Structure

End Class
