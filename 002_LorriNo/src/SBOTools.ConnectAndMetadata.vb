' Connects an add-in to the running SAP Business One client through the UI API and, depending on
' the mode, to the company database through the DI API. The application, its form collection and
' the DI company are stored in shared members that every other method here reads, so Connect or
' ConnectOnlyUI must run first. The metadata helpers either query the system tables CUFD, UFD1,
' OUKD and OUTB through a Recordset, or load UserTablesMD, UserFieldsMD or UserKeysMD objects to
' read, create, rename, resize or remove user tables, fields and keys. Each helper that obtains a
' business object releases it with Marshal.ReleaseComObject before a normal return. The form
' helpers scan SBOforms by unique ID or type and poll until a form appears.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml.XPath

Imports ObsaTix.Objets


Partial Public Class SBOTools

#Region "Connexion"
    ''' <summary>
    ''' Returns True when connected and False otherwise, with the error details left in
    ''' LastErrorNum, LastErrorString and LastErrorSource. In compatibility mode it creates a
    ''' separate DI company and logs it in with the UI user's session context. Otherwise it takes
    ''' the DI company straight from the UI.
    ''' </summary>
    Public Shared Function Connect(Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", Optional ByVal pForceSBO2005CompatibilityMode As Boolean = False) As Boolean
        Try
            If pForceSBO2005CompatibilityMode = True Then
                Dim SBO_GUI_API As New SAPbouiCOM.SboGuiApiClass
                SBO_GUI_API.Connect(pConnectionString)
                SBOapp = SBO_GUI_API.GetApplication(-1)
                SBOcomp = New SAPbobsCOM.CompanyClass
                Dim connectionContext As String
                Dim contextCookie As String
                ' The cookie comes from the new DI company and is exchanged with the UI company
                ' for a connection context, so the DI login reuses the client's current user
                ' without credentials.
                contextCookie = SBOcomp.GetContextCookie()
                connectionContext = SBOapp.Company.GetConnectionContext(contextCookie)
                ' Makes sure the company is not connected before the login context is applied to
                ' it.
                If SBOcomp.Connected Then SBOcomp.Disconnect()
                Dim vResult As Integer
                vResult = SBOcomp.SetSboLoginContext(connectionContext)
                ' A nonzero result returns False without touching the LastError members, so they
                ' keep whatever an earlier failure stored.
                If vResult <> 0 Then
                    Return False
                End If
                ' SBOapp and SBOforms are already set here, so a failed DI Connect below still
                ' leaves the UI members usable.
                SBOforms = SBOapp.Forms
                If SBOcomp.Connect() <> 0 Then
                    SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                    ' Only an exact "Resource error" text gets the French hint appended, which
                    ' tells the user to delete %TEMP%\SM_OBS_DLL and restart the client.
                    If LastErrorString = "Resource error" Then LastErrorString &= " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
                    Return False
                End If
            Else
                Dim SBO_GUI_API As New SAPbouiCOM.SboGuiApiClass
                SBO_GUI_API.Connect(pConnectionString)
                SBOapp = SBO_GUI_API.GetApplication(-1)
                SBOforms = SBOapp.Forms
                ' Reuses the DI company the client already holds for its session instead of
                ' opening a second connection.
                SBOcomp = SBOapp.Company.GetDICompany
            End If
            Return True
        Catch ex As Exception
            ' The legacy Err object is read here rather than ex, which fills the same three shared
            ' error members as the DI failure path.
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            If LastErrorString = "Resource error" Then LastErrorString &= " (essayez de supprimer le répertoire %TEMP%\SM_OBS_DLL et relancez SAP Business One)"
            LastErrorSource = Err.Source
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Attaches only to the UI. SBOcomp is cleared, so every DI-based method in this class fails if
    ''' it is called after this connection.
    ''' </summary>
    Public Shared Function ConnectOnlyUI(Optional ByVal pConnectionString As String = "0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056") As Boolean
        Try
            Dim SBO_GUI_API As New SAPbouiCOM.SboGuiApiClass
            SBO_GUI_API.Connect(pConnectionString)
            SBOapp = SBO_GUI_API.GetApplication(-1)
            SBOforms = SBOapp.Forms
            SBOcomp = Nothing
            Return True
        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source
            Return False
        End Try
    End Function

#End Region

#Region "Informations DB Référentiel"
#Region "UDT"
    Public Shared Function UDTExists(ByVal pNomTable As String) As Boolean
        Dim I As Integer
        Dim Cnt As Integer = SBOcomp.UserTables.Count
        If Cnt > 0 Then
            I = 0
            Do Until I >= Cnt - 1 Or SBOcomp.UserTables.Item(I).TableName.ToUpper = pNomTable.ToUpper
                I += 1
            Loop
            Return SBOcomp.UserTables.Item(I).TableName.ToUpper = pNomTable.ToUpper
        End If
        Return False
    End Function
#End Region
#Region "UDF"
    ''' <summary>
    ''' Works late-bound on any DI business object that exposes UserFields, and scans with the same
    ''' stop-at-last-index pattern as UDTExists.
    ''' </summary>
    Public Shared Function UDFExists(ByVal pSBO_Objet As Object, ByVal pNomUDF As String) As Boolean
        Dim I As Integer
        pNomUDF = pNomUDF.ToUpper
        ' Fields in this collection are named with the U_ prefix, so "myField" becomes "U_MYFIELD"
        ' before the scan.
        If pNomUDF.StartsWith("U_") = False Then pNomUDF = "U_" & pNomUDF
        Dim Cnt As Integer = pSBO_Objet.UserFields.Fields.Count
        If Cnt > 0 Then
            I = 0
            Do Until I >= Cnt - 1 Or pSBO_Objet.UserFields.Fields.Item(I).Name.ToString.ToUpper = pNomUDF
                I += 1
            Loop
            Return pSBO_Objet.UserFields.Fields.Item(I).Name.ToString.ToUpper = pNomUDF
        End If
        Return False
    End Function
    ''' <summary>
    ''' Unlike the object overload, this checks the database dictionary, so it works without loading
    ''' a business object.
    ''' </summary>
    Public Shared Function UDFExists(ByVal pTable As String, ByVal pNomUDF As String) As Boolean
        pTable = pTable.ToUpper
        ' Only names that start with IXVINOR or OPT1 get the leading "@". Any other table name is
        ' matched exactly as passed.
        If pTable.StartsWith("IXVINOR") OrElse pTable.StartsWith("OPT1") Then pTable = "@" & pTable
        ' CUFD stores the alias without U_, so " u_Code " is reduced to "CODE" before the query.
        pNomUDF = pNomUDF.ToUpper.Trim
        If pNomUDF.StartsWith("U_") Then pNomUDF = pNomUDF.Substring(2)
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            ' Both sides are uppercased in SQL, and any returned row makes the result True.
            .DoQuery("SELECT 1 FROM ""CUFD"" WHERE UPPER(""TableID"") =UPPER('" & StrClean(pTable) & "') AND UPPER(""AliasID"") =UPPER('" & StrClean(pNomUDF) & "')")
            UDFExists = Not .EoF
        End With
        Marshal.ReleaseComObject(rec)
    End Function
#End Region
#Region "Valid Value"
    ''' <summary>
    ''' True only when the field exists and the value appears among its valid values in UFD1, joined
    ''' to CUFD on TableID and FieldID, compared case-insensitively.
    ''' </summary>
    Public Shared Function ValidValueExists(ByVal pTable As String, ByVal pNomUDF As String, ByVal pValue As String) As Boolean
        pTable = pTable.ToUpper
        ' Unlike UDFExists, only IXVINOR names get the "@" here, so OPT1 tables must be passed
        ' with it.
        If pTable.StartsWith("IXVINOR") Then pTable = "@" & pTable
        pNomUDF = pNomUDF.ToUpper.Trim
        If pNomUDF.StartsWith("U_") Then pNomUDF = pNomUDF.Substring(2)
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            .DoQuery("SELECT 1 FROM ""CUFD"" INNER JOIN ""UFD1"" ON ""UFD1"".""TableID""=""CUFD"".""TableID"" AND ""UFD1"".""FieldID""=""CUFD"".""FieldID"" WHERE UPPER(""CUFD"".""TableID"")=UPPER('" & StrClean(pTable) & "') AND UPPER(""CUFD"".""AliasID"")=UPPER('" & StrClean(pNomUDF) & "')AND UPPER(""UFD1"".""FldValue"")=UPPER('" & StrClean(pValue) & "')")
            ValidValueExists = Not .EoF
        End With
        Marshal.ReleaseComObject(rec)
    End Function
#End Region
#Region "Index"
    ''' <summary>
    ''' Looks up a user key in OUKD by table and key name. A second lookup with "@" prepended to the
    ''' table name runs only when the first finds nothing, so the table can be passed with or
    ''' without the prefix.
    ''' </summary>
    Public Shared Function IndexExists(ByVal pTable As String, ByVal pIndexName As String) As Boolean
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            .DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('" & StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & StrClean(pIndexName) & "')")
            If .EoF Then
                .DoQuery("select * from ""OUKD""  where UPPER(""TableName"") = UPPER('@" & StrClean(pTable) & "') and UPPER(""KeyName"") =UPPER('" & StrClean(pIndexName) & "')")
            End If
            IndexExists = Not .EoF
        End With
        Marshal.ReleaseComObject(rec)
    End Function
#End Region
#End Region

#Region "Création Référentiel"
#Region "Index"
    ''' <summary>
    ''' Returns the result code of UserKeysMD.Add. The table name is uppercased but gets no "@"
    ''' here, unlike the UDF helpers. pUserFields holds one column alias or a comma-separated list.
    ''' </summary>
    Public Shared Function CreateIndex(ByVal pTable As String, ByVal pIndexName As String, ByVal pUserFields As String, Optional ByVal pUnique As Boolean = False) As Integer
        Dim Index As UserKeysMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserKeys)
        Index.TableName = pTable.ToUpper
        Index.KeyName = pIndexName
        ' No comma means the whole string is used as the single column alias.
        If pUserFields.IndexOf(",") < 1 Then
            Index.Elements.ColumnAlias = pUserFields
        Else
            Dim tbChamps() As String = pUserFields.Split(","c)
            ' Every alias except the last is followed by Elements.Add, which opens the next
            ' element. For "A, B, C" this sets A, adds, sets B, adds, then sets C below with no
            ' trailing Add.
            For I As Integer = 0 To tbChamps.Length - 2
                Index.Elements.ColumnAlias = tbChamps(I).Trim
                Index.Elements.Add()
            Next
            Index.Elements.ColumnAlias = tbChamps(tbChamps.Length - 1).Trim
        End If
        If pUnique Then Index.Unique = SAPbobsCOM.BoYesNoEnum.tYES Else Index.Unique = SAPbobsCOM.BoYesNoEnum.tNO
        ' The code from Add is returned as is, so callers must check it and read the DI last error
        ' themselves.
        CreateIndex = Index.Add()
        Marshal.ReleaseComObject(Index)
    End Function
#End Region
#End Region

#Region "Renommer"
#Region "UDT"
    ''' <summary>
    ''' Finds the table by its key exactly as passed, then returns the code from Update after
    ''' changing only the description.
    ''' </summary>
    Public Shared Function RenameUDT(ByVal pTable As String, ByVal pNewDesc As String) As Integer
        Dim Table As UserTablesMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        If Table.GetByKey(pTable) Then
            Table.TableDescription = pNewDesc
            RenameUDT = Table.Update
        End If
        Marshal.ReleaseComObject(Table)
    End Function
#End Region
#Region "UDF"
    ''' <summary>
    ''' UserFieldsMD is keyed by table name plus numeric field ID, which GetFieldID supplies.
    ''' GetFieldID returns -1 for an unknown field, and GetByKey then finds nothing.
    ''' </summary>
    Public Shared Function RenameUDF(ByVal pTable As String, ByVal pNomUDF As String, ByVal pNewDesc As String) As Integer
        Dim Champ As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        Dim T As String = pTable.ToUpper
        ' T already carries "@", and "@IXVINOR..." does not start with "IXVINOR", so GetFieldID
        ' does not add a second prefix.
        If T.StartsWith("IXVINOR") Then T = "@" & T
        If Champ.GetByKey(T, GetFieldID(T, pNomUDF)) Then
            Champ.Description = pNewDesc
            RenameUDF = Champ.Update
        End If
        Marshal.ReleaseComObject(Champ)
    End Function
#End Region
#End Region

#Region "Supprimer"
#Region "UDT"
    ''' <summary>
    ''' Loads the table by the name as passed and returns the code from Remove.
    ''' </summary>
    Public Shared Function RemoveUDT(ByVal pTable As String) As Integer
        Dim Table As UserTablesMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserTables)
        If Table.GetByKey(pTable) Then
            RemoveUDT = Table.Remove
        End If
        Marshal.ReleaseComObject(Table)
    End Function
#End Region
#Region "UDF"
    Public Shared Function RemoveUDF(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim Champ As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        Dim T As String = pTable.ToUpper
        If T.StartsWith("IXVINOR") Then T = "@" & T
        If Champ.GetByKey(T, GetFieldID(T, pNomUDF)) Then
            RemoveUDF = Champ.Remove
        End If
        Marshal.ReleaseComObject(Champ)
    End Function
#End Region
#End Region

#Region "Redimensionner"
#Region "UDF"
    ''' <summary>
    ''' Uses the same field lookup as RenameUDF and returns the code from Update after setting
    ''' EditSize to pNewsize.
    ''' </summary>
    Public Shared Function ResizeUDF(ByVal pTable As String, ByVal pNomUDF As String, ByVal pNewsize As Integer) As Integer
        Dim Champ As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
        Dim T As String = pTable.ToUpper
        If T.StartsWith("IXVINOR") Then T = "@" & T
        If Champ.GetByKey(T, GetFieldID(T, pNomUDF)) Then
            Champ.EditSize = pNewsize
            ResizeUDF = Champ.Update
        End If
        Marshal.ReleaseComObject(Champ)
    End Function
#End Region
#End Region

#Region "Obtenir Informations Référentiel"
#Region "UDT"
    ''' <summary>
    ''' Returns Nothing when OUTB has no table with that name, compared case-insensitively.
    ''' </summary>
    Public Shared Function GetUDTDescription(ByVal pTable As String) As String
        Dim Rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Rec.DoQuery("Select ""Descr"" from ""OUTB"" where UPPER(""TableName"")=UPPER('" & StrClean(pTable) & "')")
        If Rec.EoF Then
            GetUDTDescription = Nothing
        Else
            GetUDTDescription = Rec.Fields.Item(0).Value
        End If
        Marshal.ReleaseComObject(Rec)
    End Function
#End Region
#Region "UDF"
    ''' <summary>
    ''' Normalises the table and alias the same way as GetFieldID, and returns Nothing when CUFD has
    ''' no matching field.
    ''' </summary>
    Public Shared Function GetUDFDescription(ByVal pTable As String, ByVal pNomUDF As String) As String
        Dim T As String = pTable.ToUpper
        If T.StartsWith("IXVINOR") Then T = "@" & T
        pNomUDF = pNomUDF.ToUpper.Trim
        If pNomUDF.StartsWith("U_") Then pNomUDF = pNomUDF.Substring(2)
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            .DoQuery("SELECT ""Descr"" FROM CUFD WHERE UPPER(""TableID"")=UPPER('" & StrClean(T) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(pNomUDF) & "') ")
            If .EoF Then
                GetUDFDescription = Nothing
            Else
                GetUDFDescription = .Fields.Item(0).Value
            End If
        End With
        Marshal.ReleaseComObject(rec)
    End Function
    ''' <summary>
    ''' Returns -1 as a "not found" value, because a real SizeID read from CUFD is never negative.
    ''' </summary>
    Public Shared Function GetUDFSize(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim T As String = pTable.ToUpper
        If T.StartsWith("IXVINOR") Then T = "@" & T
        pNomUDF = pNomUDF.ToUpper.Trim
        If pNomUDF.StartsWith("U_") Then pNomUDF = pNomUDF.Substring(2)
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            .DoQuery("SELECT ""SizeID"" FROM ""CUFD"" WHERE UPPER(""TableID"")=UPPER('" & StrClean(T) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(pNomUDF) & "')")
            If .EoF Then
                GetUDFSize = -1
            Else
                GetUDFSize = .Fields.Item(0).Value
            End If
        End With
        Marshal.ReleaseComObject(rec)
    End Function
    ''' <summary>
    ''' Returns -1 when the field is absent. RenameUDF, RemoveUDF and ResizeUDF pass this value
    ''' straight to UserFieldsMD.GetByKey.
    ''' </summary>
    Public Shared Function GetFieldID(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim T As String = pTable.ToUpper
        If T.StartsWith("IXVINOR") Then T = "@" & T
        pNomUDF = pNomUDF.ToUpper.Trim
        If pNomUDF.StartsWith("U_") Then pNomUDF = pNomUDF.Substring(2)
        Dim rec As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        With rec
            .DoQuery("SELECT ""FieldID"" FROM ""CUFD"" WHERE UPPER(""TableID"")=UPPER('" & StrClean(T) & "') AND UPPER(""AliasID"")=UPPER('" & StrClean(pNomUDF) & "')")
            If .EoF Then
                GetFieldID = -1
            Else
                GetFieldID = .Fields.Item(0).Value
            End If
        End With
        Marshal.ReleaseComObject(rec)
    End Function
#End Region
#End Region

#Region "Informations de Formulaire"

#Region "Existences"
    ''' <summary>
    ''' Scans SBOforms with the stop-at-last-index pattern and re-tests the final item. The UniqueID
    ''' comparison is case-sensitive.
    ''' </summary>
    Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
        Dim I As Integer = 0
        Do Until I >= SBOforms.Count - 1 Or SBOforms.Item(I).UniqueID = pFormUID
            I += 1
        Loop
        Return SBOforms.Item(I).UniqueID = pFormUID
    End Function

    Public Shared Function FormTypeExists(ByVal pFormType As String) As Boolean
        Dim I As Integer = 0
        Do Until I >= SBOforms.Count - 1 Or SBOforms.Item(I).TypeEx = pFormType
            I += 1
        Loop
        Return SBOforms.Item(I).TypeEx = pFormType
    End Function

    ''' <summary>
    ''' Counts the open forms whose TypeEx matches, then asks for the instance with that count. For
    ''' example, two open forms of the type give K=2, which returns the second instance.
    ''' </summary>
    Public Shared Function GetLastFormByType(ByVal pFormType As String) As SAPbouiCOM.Form
        Dim I As Integer = 0
        Dim K As Integer = 0
        Do Until I >= SBOforms.Count
            If SBOforms.Item(I).TypeEx = pFormType Then K += 1
            I += 1
        Loop
        Return SBOforms.GetFormByTypeAndCount(pFormType, K)
    End Function
#End Region

#Region "Attendre"
    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object and holds a Boolean. It polls
    ''' until the form type is open, or is the active form when pActive is set, or until pTimeOut
    ''' seconds pass.
    ''' </summary>
    Public Shared Function WaitForm(ByVal pFormType As String, Optional ByVal pActive As Boolean = False, Optional ByVal pTimeOut As Integer = 5)
        Dim Start As Date = Date.Now
        Dim ToLimit As Date = Start.AddSeconds(pTimeOut)
        Do Until Date.Now > ToLimit
            ' Lets the client's UI events run between checks, so the form being awaited can
            ' actually open while this loop spins.
            Windows.Forms.Application.DoEvents()
            If pActive Then
                WaitForm = SBOforms.ActiveForm IsNot Nothing AndAlso SBOforms.ActiveForm.TypeEx = pFormType
            Else
                WaitForm = FormTypeExists(pFormType)
            End If
            If WaitForm Then Return True
        Loop
        ' On timeout the French message names the form type and the timeout, and it is logged at
        ' level 2 before False is returned.
        Dim MSG As String = "L'attente d'une fenêtre "
        If pActive Then MSG &= "active "
        MSG &= "de type " & pFormType & " a expiré. (TimeOut=" & pTimeOut.ToString & " secondes)"
        AddLog(MSG, 2)
        Return False
    End Function
#End Region

#Region "DBDataSource"
    Public Shared Function DBSourceExists(ByVal pFormUID As String, ByVal pDBDatasource As String) As Boolean
        If SBOforms.Item(pFormUID).DataSources.DBDataSources.Count = 0 Then
            Return False
        End If
        Dim I As Integer = 0
        Do Until I >= SBOforms.Item(pFormUID).DataSources.DBDataSources.Count - 1 Or SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(I).TableName.ToUpper.Trim = pDBDatasource.ToUpper.Trim
            I += 1
        Loop
        Return SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(I).TableName.ToUpper.Trim = pDBDatasource.ToUpper.Trim
    End Function
#End Region
#End Region

#Region "Divers"
    ''' <summary>
    ''' Returns the zero-based index of the first recordset field whose name matches, or -1.
    ''' "OITM.ItemCode" splits into table OITM and field ITEMCODE. A bare "ItemCode" matches on the
    ''' name alone.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal pName As String, ByVal pTb As SAPbobsCOM.Recordset) As Integer
        'eex : TypeTitre, Champs.Lib
        Dim Champ As String
        Dim Table As String
        ' Only a dot after the first character splits the name, so ".Name" is treated as a plain
        ' field name that includes the dot.
        If pName.IndexOf(".") > 0 Then
            Table = pName.Substring(0, pName.IndexOf(".")).ToUpper
            Champ = pName.Substring(pName.IndexOf(".") + 1).ToUpper
        Else
            Table = ""
            Champ = pName.ToUpper
        End If
        Dim I As Integer = 0
        Do Until I >= pTb.Fields.Count OrElse ((pTb.Fields.Item(I).LinkedTable.ToUpper = Table Or Table = "") And pTb.Fields.Item(I).Name.ToUpper = Champ)
            Dim T As String = pTb.Fields.Item(I).LinkedTable
            I += 1
        Loop

        If I < pTb.Fields.Count Then
            Return I
        Else
            Return -1
        End If
    End Function

#End Region

End Class
