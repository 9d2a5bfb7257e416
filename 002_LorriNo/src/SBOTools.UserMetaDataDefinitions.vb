' Reads a semicolon-separated UTF-8 definition file into the manager's DataSet, checks it against
' the connected SAP Business One company database, and asks the user to confirm what is missing.
' LoadDefs must run first, because SearchWhatToDo throws while ds is Nothing. SearchWhatToDo fills
' three collections: tables, user fields and indexes not found in the database.
' GetUserConfirmation then shows those collections in a dialog. The three collections are shared
' state between the last two calls and are not cleared here, so repeated searches add to them.
Imports System.IO
Imports System.Windows.Forms
Imports SAPbobsCOM

Imports ObsaTix

Partial Public Class SBOTools

    Partial Public Class DI

        Partial Public Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Each line is split on ";" with double-quoted parts kept whole. A "TABLE" line maps
            ''' field positions to column names, and each following data line whose first field
            ''' names a known table adds one row to that table. For example, the header
            ''' "TABLE;TableName;Descr;…" followed by the line "OUTB;MYTAB;My table;…" sets
            ''' TableName to MYTAB and Descr to "My table".
            ''' </summary>
            Public Sub LoadDefs(ByVal pFileName As String)

                Dim aCurrentLine As String
                Dim ArrDatas() As String
                Dim aTable As DataTable
                Dim aRow As DataRow
                Dim asr As StreamReader

                ' The reader is closed in the Finally block, even when a line fails to parse or
                ' convert.
                asr = New StreamReader(pFileName, System.Text.Encoding.UTF8)
                Try
                    ' The Case branches below look up ds.Tables by name, so Init_ds has to run
                    ' before any line is read.
                    Me.Init_ds()

                    Dim aColName As Hashtable 'Stock les noms des colonnes à renseigner (prise en compte de l'ordre dans la def !!!)

                    ' The mapping stays Nothing until the first TABLE line, so the file must start
                    ' with a TABLE line before its first data line.
                    aColName = Nothing

                    Do While Not asr.EndOfStream

                        aCurrentLine = asr.ReadLine

                        ArrDatas = ObsaTix.Objets.StrSplitWithDblQuote(aCurrentLine, ";")

                        ' Lines with fewer than five fields are skipped, whether they are headers
                        ' or data.
                        If ArrDatas.Length > 4 Then 'Pour éviter les erreurs dans le fichier

                            Select Case ArrDatas(0)

                                Case "TABLE"
                                    aColName = New Hashtable

                                    ' Keys are positions starting at 1, so field 0 (the record
                                    ' type) is never mapped to a column.
                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        aColName.Add(idx.ToString, ArrDatas(idx))
                                    Next

                                    ' A header line is not data, so no row is added for it.
                                    Continue Do

                                Case "OUTB"

                                    aTable = ds.Tables("OUTB")

                                    ' The row is added to the table first and its fields are
                                    ' filled afterwards.
                                    aRow = aTable.Rows.Add

                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        ' The Hashtable returns Nothing for a missing key. So
                                        ' extra fields beyond the header are dropped, and so are
                                        ' header names that are not columns of this table. Values
                                        ' are stored as strings and converted to each column's
                                        ' type.
                                        If aColName(idx.ToString()) IsNot Nothing AndAlso aTable.Columns.Contains(aColName(idx.ToString())) Then
                                            aRow(aColName(idx.ToString())) = ArrDatas(idx)
                                        End If

                                    Next

                                Case "CUFD"

                                    aTable = ds.Tables("CUFD")

                                    aRow = aTable.Rows.Add

                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        If aColName(idx.ToString()) IsNot Nothing AndAlso aTable.Columns.Contains(aColName(idx.ToString())) Then
                                            aRow(aColName(idx.ToString())) = ArrDatas(idx)
                                        End If

                                    Next

                                ' Same column mapping as the OUTB branch.
                                Case "UFD1"

                                    aTable = ds.Tables("UFD1")

                                    aRow = aTable.Rows.Add

                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        If aColName(idx.ToString()) IsNot Nothing AndAlso aTable.Columns.Contains(aColName(idx.ToString())) Then
                                            aRow(aColName(idx.ToString())) = ArrDatas(idx)
                                        End If

                                    Next

                                Case "OUKD"

                                    aTable = ds.Tables("OUKD")

                                    aRow = aTable.Rows.Add

                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        If aColName(idx.ToString()) IsNot Nothing AndAlso aTable.Columns.Contains(aColName(idx.ToString())) Then
                                            aRow(aColName(idx.ToString())) = ArrDatas(idx)
                                        End If

                                    Next

                                Case "UKD1"

                                    aTable = ds.Tables("UKD1")

                                    aRow = aTable.Rows.Add

                                    For idx As Integer = 1 To ArrDatas.Length - 1
                                        If aColName(idx.ToString()) IsNot Nothing AndAlso aTable.Columns.Contains(aColName(idx.ToString())) Then
                                            aRow(aColName(idx.ToString())) = ArrDatas(idx)
                                        End If

                                    Next

                            End Select

                        End If

                    Loop

                Finally
                    asr.Close()
                End Try

            End Sub

            ''' <summary>
            ''' Returns True when at least one table, field or index must be created. It returns
            ''' False when all three collections are empty.
            ''' </summary>
            Public Function SearchWhatToDo() As Boolean

                If ds Is Nothing Then
                    Throw New Exception("UserMetaDataDefinitionsManager.SearchWhatToDo can't be called before UserMetaDataDefinitionsManager.LoadDefs !")
                End If

                Dim aTable As DataTable

                Dim AliasID As String
                Dim TableId As String
                Dim KeyName As String

                Dim PrevTable As String = ""


                ' The recordset is released in the Finally block.
                Dim aRst As Recordset = DirectCast(SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
                Dim aSelect As String
                Dim aResult As String = ""
                Dim i As Integer


                Try
                    ' Table
                    aTable = ds.Tables("OUTB")

                    For i = 0 To aTable.Rows.Count - 1

                        TableId = CStr(aTable.Rows(i)("TableName"))

                        ' GetSelect returning an empty string means no row matched. The name is
                        ' upper-cased and passed through StrClean before it goes into the SQL
                        ' text.
                        aSelect = "SELECT 1 FROM OUTB WHERE ""TableName""='" & ObsaTix.Objets.StrClean(TableId.ToUpper) & "'"
                        aResult = GetSelect(aSelect)

                        If aResult = "" Then
                            ' The Collection is keyed by table name, so a duplicate TableName in
                            ' the file makes Add throw.
                            ColTablesToCreate.Add(TableId, TableId)
                        End If

                    Next


                    ' User Fields
                    aTable = ds.Tables("CUFD")
                    aTable.DefaultView.Sort = "TableID, AliasID"


                    For i = 0 To aTable.Rows.Count - 1

                        TableId = CStr(aTable.Rows(i)("TableID"))
                        AliasID = CStr(aTable.Rows(i)("AliasID"))

                        ' Removing "@" lets a field TableID such as "@MYTAB" match the OUTB name
                        ' "MYTAB". Every field of a table to be created is queued without querying
                        ' the database.
                        If ColTablesToCreate.Contains(TableId.Replace("@", "")) Then
                            ColFieldsToCreate.Add(TableId & "." & AliasID)
                        Else

                            ' Rows are read from aTable.Rows in file order, so the schema query
                            ' runs again each time TableID changes. Grouping a table's fields
                            ' together in the file avoids repeated queries.
                            If TableId <> PrevTable Then
                                aRst.DoQuery("SELECT * FROM """ & TableId.ToUpper & """ WHERE 1=2")
                                ' The XML of the empty result is searched for the field's U_
                                ' element. Replacing "/>" turns a self-closed <U_Name/> into
                                ' <U_Name>, so one test covers both forms.
                                aResult = aRst.GetAsXML.Replace("/>", ">")
                                PrevTable = TableId
                            End If

                            ' The check is case-sensitive: AliasID "Code" looks for "<U_Code>".
                            If aResult.Contains("<U_" & AliasID & ">") = False Then
                                ColFieldsToCreate.Add(TableId & "." & AliasID)
                            End If

                        End If

                    Next


                    ' Index
                    aTable = ds.Tables("OUKD")

                    For i = 0 To aTable.Rows.Count - 1

                        TableId = CStr(aTable.Rows(i)("TableName"))
                        KeyName = CStr(aTable.Rows(i)("KeyName"))

                        ' An index counts as existing only when both the table name and the key
                        ' name match.
                        aSelect = "SELECT 1 FROM OUKD WHERE ""TableName""='" & ObsaTix.Objets.StrClean(TableId.ToUpper) & "' AND ""KeyName""='" & ObsaTix.Objets.StrClean(KeyName) & "'"
                        aResult = GetSelect(aSelect)

                        If aResult = "" Then
                            ColIndexsToCreate.Add(TableId & "." & KeyName)
                        End If

                    Next
                Finally
                    Marshal.ReleaseComObject(aRst)
                    aRst = Nothing
                End Try

                If ColTablesToCreate.Count <= 0 AndAlso ColFieldsToCreate.Count <= 0 AndAlso ColIndexsToCreate.Count <= 0 Then
                    Return False
                End If

                Return True

            End Function

            ''' <summary>
            ''' Indexes and fields that belong to tables being created are not listed, since the
            ''' table entry covers them. If pExitAddOnIfNot is set and the user declines, the add-on
            ''' is told to exit, and the method still returns False.
            ''' </summary>
            Public Function GetUserConfirmation(Optional ByVal pExitAddOnIfNot As Boolean = False) As Boolean

                Dim aFrm As New frmConfirmeMetaData
                Dim aItem As ListViewItem


                For Each aStr As String In ColTablesToCreate
                    aItem = aFrm.lvElts.Items.Add("Table")
                    aItem.SubItems.Add(aStr)
                Next

                For Each aStr As String In ColIndexsToCreate
                    ' Entries are built as "table.name" by SearchWhatToDo, so the text before the
                    ' first dot is the table. For example, "@MYTAB.IDX1" gives "MYTAB".
                    If Me.ColTablesToCreate.Contains(aStr.Substring(0, aStr.IndexOf(".")).Replace("@", "")) = False Then

                        aItem = aFrm.lvElts.Items.Add("Index")
                        aItem.SubItems.Add(aStr)
                    End If
                Next

                For Each aStr As String In ColFieldsToCreate
                    If Me.ColTablesToCreate.Contains(aStr.Substring(0, aStr.IndexOf(".")).Replace("@", "")) = False Then
                        aItem = aFrm.lvElts.Items.Add("Champs")
                        aItem.SubItems.Add(aStr)
                    End If
                Next


                ' ShowDialog blocks until the form closes. Result is read from the form object
                ' after Dispose.
                aFrm.ShowDialog()
                aFrm.Dispose()


                If pExitAddOnIfNot AndAlso aFrm.Result <> MsgBoxResult.Ok Then
                    MsgBox("Impossible de continuer si la structure de la base n'est pas modifiée." & vbNewLine & "L'add-on va se terminer.", MsgBoxStyle.Information)
                    ' Application.Exit closes the Windows Forms message loops, and execution
                    ' continues to the Return below.
                    Application.Exit()
                End If

                Return aFrm.Result = MsgBoxResult.Ok
            End Function

        End Class

    End Class

End Class
