' Loads the contents of a SAP UI DataTable without knowing its columns in advance and keeps them
' in memory. ReadDataTable serializes the table to XML and fills SAV_DataTable, typing each cell
' from its column type. The default indexed property, DataTable_Count and DataTable_DupliqueRow
' then work on that copy. ReadDataTable must be called first, because SAV_DataTable is only
' created there.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml
Imports LorriNo.SBOTools
Imports ObsaTix.General
''' <summary>
''' Class permettant de lire le contenu d'un objet DataTable SAP sans connaitre à priori son format
''' </summary>
''' <remarks></remarks>

Public Class clsSBOFormsReader
    ''' <summary>
    ''' Outer keys are row indices 0, 1, 2… in XML order, and each value is a Hashtable from column
    ''' UID to its typed value. Each call to ReadDataTable replaces the whole table.
    ''' </summary>
    Private SAV_DataTable As Hashtable

    ''' <summary>
    ''' Returns Nothing both for an unknown row and for an unknown field, so a missing cell can't be
    ''' told apart from a stored Nothing.
    ''' </summary>
    Default Public Property DataTable_Value(ByVal Row As Integer, ByVal Field As String) As Object
        Get
            Dim htRow As Hashtable
            If SAV_DataTable.ContainsKey(Row) Then
                htRow = SAV_DataTable.Item(Row)
            Else      '--- SAV_DataTable.ContainsKey(Row)
                DataTable_Value = Nothing
                Exit Property
            End If      '--- SAV_DataTable.ContainsKey(Row)
            If htRow.ContainsKey(Field) Then
                DataTable_Value = htRow.Item(Field)
            Else      '--- htRow.ContainsKey(Field)
                DataTable_Value = Nothing
            End If      '--- htRow.ContainsKey(Field)

        End Get
        Set(ByVal Value As Object)
            ' Only existing rows are written; an unknown row index is ignored without error. The
            ' remove-then-add step is needed because Hashtable.Add throws on an existing key.
            If SAV_DataTable.ContainsKey(Row) Then
                Dim htRow As Hashtable = SAV_DataTable.Item(Row)
                If htRow.ContainsKey(Field) Then
                    htRow.Remove(Field)
                End If      '--- htRow.ContainsKey(Field)
                htRow.Add(Field, Value)
            End If      '--- SAV_DataTable.ContainsKey(Row)
        End Set
    End Property

    Public ReadOnly Property DataTable_Count() As Integer
        Get
            Return SAV_DataTable.Count
        End Get
    End Property

    Public Sub ReadDataTable(ByRef pDataTable As SAPbouiCOM.DataTable)
        SAV_DataTable = New Hashtable
        SBOTools.SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        Dim htRow As Hashtable

        Dim dt1 As DateTime = Now
        Dim xmlDoc As New XmlDocument
        ' Only the data is serialized, so column types are read separately from pDataTable.Columns
        ' below.
        xmlDoc.InnerXml = pDataTable.SerializeAsXML(SAPbouiCOM.BoDataTableXmlSelect.dxs_DataOnly)
        dt1 = Now

        Dim i As Integer = 0
        Dim htColumns As Hashtable = New Hashtable
        Dim j As Integer
        ' Each column falls into one of three categories: "Date", "Alpha" (not defined,
        ' alphanumeric or text), or "Num" for every other field type.
        For j = 0 To pDataTable.Columns.Count - 1
            Dim oColumn As SAPbouiCOM.DataColumn
            oColumn = pDataTable.Columns.Item(j)
            Select Case oColumn.Type
                Case SAPbouiCOM.BoFieldsType.ft_Date
                    htColumns.Add(oColumn.Name, "Date")
                Case SAPbouiCOM.BoFieldsType.ft_NotDefined, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, SAPbouiCOM.BoFieldsType.ft_Text
                    htColumns.Add(oColumn.Name, "Alpha")
                Case Else
                    htColumns.Add(oColumn.Name, "Num")
            End Select
        Next
        dt1 = Now

        '--- creation de la table de valeur
        Dim doc As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        i = 0

        For Each ocCells As XmlNode In xmlDoc.SelectNodes("//DataTable/Rows/Row/Cells")
            htRow = New Hashtable
            For Each ocCell As XmlNode In ocCells.ChildNodes
                Dim ColumnUID As String = ""
                Dim ColumnValue As String = ""
                ' The ColumnUid child names the column, and the text of any other child is taken
                ' as the value.
                For Each oc As XmlNode In ocCell.ChildNodes
                    If oc.Name = "ColumnUid" Then
                        ColumnUID = oc.InnerText
                    Else      '--- oc.Name = "ColumnUid"
                        ColumnValue = oc.InnerText
                    End If      '--- oc.Name = "ColumnUid"
                Next      '--- oc In ocCell.ChildNodes

                ' A UID missing from htColumns yields Nothing, which falls to Case Else and keeps
                ' the raw string. A UID repeated within one row makes Add throw.
                Select Case htColumns.Item(ColumnUID)
                    Case "Date"
                        Try
                            htRow.Add(ColumnUID, DStr2Date(ColumnValue))
                        Catch ex As Exception
                            ' When DStr2Date throws, the cell holds Date.MinValue instead of
                            ' stopping the read.
                            htRow.Add(ColumnUID, Date.MinValue)
                        End Try
                    Case "Num"
                        ' Val reads the leading numeric part as a Double, for example "12.5" gives
                        ' 12.5, "12abc" gives 12 and "" gives 0.
                        htRow.Add(ColumnUID, Val(ColumnValue))
                    Case Else
                        htRow.Add(ColumnUID, ColumnValue)
                End Select
            Next      '--- ocCell In ocCells.ChildNodes
            SAV_DataTable.Add(i, htRow)
            i += 1
        Next      '--- ocCells In xmlDoc.SelectNodes("//DataTable/Rows/Row/Cells")

        dt1 = Now
    End Sub

    ''' <summary>
    ''' Makes a shallow copy of a row and appends it at index DataTable_Count, which is the next
    ''' free index while keys stay contiguous. For example, with rows 0–4, duplicating row 2 returns
    ''' 5. An unknown row returns -1.
    ''' </summary>
    Public Function DataTable_DupliqueRow(ByVal row As Integer) As Integer
        If SAV_DataTable.ContainsKey(row) Then
            Dim htRow As New Hashtable
            Dim oKey
            For Each oKey In SAV_DataTable.Item(row).Keys
                htRow.Add(oKey, SAV_DataTable.Item(row).Item(oKey))
            Next
            DataTable_DupliqueRow = DataTable_Count
            SAV_DataTable.Add(DataTable_DupliqueRow, htRow)
        Else      '--- SAV_DataTable.ContainsKey(row)
            DataTable_DupliqueRow = -1
        End If      '--- SAV_DataTable.ContainsKey(row)
    End Function

End Class
