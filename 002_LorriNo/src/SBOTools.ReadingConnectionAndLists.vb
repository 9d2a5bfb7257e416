Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports ObsaTix.Objets

Partial Public Class SBOTools

    Private Class FormLoader

        Friend AppName As String
        Friend XML As Xml.XmlDocument
        Friend FormUID As String
        Friend Form As SAPbouiCOM.Form

        Friend Sub Load()

            FormUID = XML.SelectSingleNode("/Application/forms/action/form/@uid").Value

            ' The form stays hidden while the batch loads and its settings are applied, and is
            ' only shown at the end. Showing it earlier would display it before the settings take
            ' effect.
            SBOTools.FormXMLSetVisible(XML, False)
            SBOTools.SBOapp.LoadBatchActions(XML.InnerXml)
            SBOTools.FormLoadSettings(Me.AppName, Me.FormUID, True, False)

            ' FormUID was read from the XML before loading because it is the only way to find the
            ' new form in the forms collection.
            Me.Form = SBOTools.SBOforms.Item(FormUID)
            Me.Form.Visible = True

        End Sub

    End Class

    Shared Function GetReadingCnxString(ByVal pAppname As String) As String

        Dim Rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The decryption key comes from the app name, so it must match the key used when
        ' U_Password was stored. GetReadingCnx and CreateHanaLinkedServer derive it the same way.
        Dim pass = MD5(pAppname & "SALT_PLACEHOLDER" & "", False)

        Rst.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname) & "'")
        If Rst.EoF = False Then
            ' This uses the 32-bit HANA ODBC driver. The database is always the current company
            ' database, not a stored setting. U_Active is not checked here.
            Return "DRIVER={HDBODBC32};UID=" + _
            Rst.Fields.Item("U_Login").Value + ";PWD=" + _
            StrDecrypt(Rst.Fields.Item("U_Password").Value, pass, False) + _
            ";SERVERNODE=" + Rst.Fields.Item("U_Server").Value + ":" + _
            Rst.Fields.Item("U_Port").Value + ";DATABASE=" + SBOcomp.CompanyDB
        Else
            Return Nothing
        End If

    End Function

    Shared Function GetReadingCnx(ByVal pAppname As String) As ADODB.Connection

        Dim Rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim pass = MD5(pAppname & "SALT_PLACEHOLDER" & "", False)

        Rst.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname) & "'")
        If Rst.EoF = False Then

            ' An inactive row returns Nothing before any connection is attempted.
            If Rst.Fields.Item("U_Active").Value = "N" Then Return Nothing

            Dim Cnx As New ADODB.Connection
            Dim sConnStr As String
            Try
                sConnStr = GetReadingCnxString(pAppname)
                Cnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                Cnx.ConnectionString = sConnStr
                Cnx.Open()
                ' The schema is set to the company database so queries on this connection can use
                ' table names without a schema prefix.
                Cnx.Execute("SET SCHEMA """ & SBOcomp.CompanyDB & """")
                Return Cnx
            Catch ex As Exception
                ' A failure also returns Nothing, like a missing or inactive row, but with
                ' LastErrorNum -1 and its cause in LastErrorString.
                LastErrorNum = -1
                LastErrorString = ex.Message
                Return Nothing
            End Try
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' If a server with this name already exists, the method exits without changing it. So the
    ''' options below only apply when the server is first created, and a missing parameters row is
    ''' not reported in that case.
    ''' </summary>
    Shared Sub CreateHanaLinkedServer(ByVal pAppname As String, ByVal Adocn As ADODB.Connection, ByVal LinkedServerName As String)

        'Var
        Dim CLrs As ADODB.Recordset
        Dim SBOrs As SAPbobsCOM.Recordset
        Dim pass As Object

        'On vérifie que le Linked Server n'existe pas
        If Not Adocn.Execute("SELECT * FROM master..sysservers where srvname = '" & StrClean(LinkedServerName) & "'").EOF Then Exit Sub

        '2015/11/04 : on reviens à un mode de déduction de l'OS du serveur pour déterminer si c'est une petite ou une grande connexion
        CLrs = Adocn.Execute("SELECT SERVERPROPERTY('Edition')")


        SBOrs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        pass = MD5(pAppname & "SALT_PLACEHOLDER" & "", False)
        SBOrs.DoQuery("Select * from [@IXVINOR_SBO_READPARAMS] where Name='" & StrClean(pAppname) & "'")
        If SBOrs.EoF = False Then

            '================================================================================================================================================================== 
            '20141226 : On ne teste plus le présence du driver mais la présence du mot 64-bit dans l'OS
            If CLrs.Fields(0).Value.ToString.Contains("64-bit") Then
                ' If the edition text contains "64-bit", the 64-bit HANA driver is used; otherwise
                ' the 32-bit one is used.
                Adocn.Execute("EXEC master.dbo.sp_addlinkedserver @server = N'" & StrClean(LinkedServerName) & "', @srvproduct=N'" & StrClean(LinkedServerName) & "', @provider=N'MSDASQL', @provstr=N'DRIVER={HDBODBC};UID=" & StrClean(SBOrs.Fields.Item("U_Login").Value.ToString) & ";PWD=" & StrClean(StrDecrypt(SBOrs.Fields.Item("U_Password").Value.ToString, pass, False)) & ";SERVERNODE= " & SBOrs.Fields.Item("U_Server").Value.ToString & ":" & SBOrs.Fields.Item("U_Port").Value.ToString & ";DATABASE=" & StrClean(SBOcomp.CompanyDB) & "'")
            Else
                Adocn.Execute("EXEC master.dbo.sp_addlinkedserver @server = N'" & StrClean(LinkedServerName) & "', @srvproduct=N'" & StrClean(LinkedServerName) & "', @provider=N'MSDASQL', @provstr=N'DRIVER={HDBODBC32};UID=" & StrClean(SBOrs.Fields.Item("U_Login").Value.ToString) & ";PWD=" & StrClean(StrDecrypt(SBOrs.Fields.Item("U_Password").Value.ToString, pass, False)) & ";SERVERNODE= " & SBOrs.Fields.Item("U_Server").Value.ToString & ":" & SBOrs.Fields.Item("U_Port").Value.ToString & ";DATABASE=" & StrClean(SBOcomp.CompanyDB) & "'")
            End If

            ' With useself False and locallogin NULL, every local login connects with the stored
            ' HANA login and password.
            Adocn.Execute("EXEC master.dbo.sp_addlinkedsrvlogin @rmtsrvname=N'" & StrClean(LinkedServerName) & "',@useself=N'False',@locallogin=NULL,@rmtuser=N'" & StrClean(SBOrs.Fields.Item("U_Login").Value.ToString) & "',@rmtpassword='" & StrClean(StrDecrypt(SBOrs.Fields.Item("U_Password").Value.ToString, pass, False)) & "'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'collation compatible', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'data access', @optvalue=N'true'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'dist', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'pub', @optvalue=N'false'")
            ' RPC is turned off in both directions, so the linked server can be queried but cannot
            ' run remote procedures.
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'rpc', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'rpc out', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'sub', @optvalue=N'false'")
            ' A value of 0 leaves the connect and query timeouts to the SQL Server instance
            ' defaults.
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'connect timeout', @optvalue=N'0'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'collation name', @optvalue=null")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'lazy schema validation', @optvalue=N'false'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'query timeout', @optvalue=N'0'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'use remote collation', @optvalue=N'true'")
            Adocn.Execute("EXEC master.dbo.sp_serveroption @server=N'" & StrClean(LinkedServerName) & "', @optname=N'remote proc transaction promotion', @optvalue=N'true'")

        Else
            ' This is only reached when no parameters row exists for pAppname.
            Throw New Exception("Paramètres insuffisants")
        End If
    End Sub

    ''' <summary>
    ''' The combo is only filled when empty, so repeated calls do not add duplicates. Substring(4)
    ''' drops the "dst_" prefix, so "dst_MSSQL2012" becomes "MSSQL2012". Str2ServerType adds
    ''' it back, so both must stay in step.
    ''' </summary>
    Shared Shadows Sub CBLoadServerType(ByVal pCB As System.Windows.Forms.ComboBox, Optional ByVal pSuppServType As SupportedServerType = SupportedServerType.MSSQL)

        Dim ServeurType As String

        ' controle existence valeur dans combo
        If pCB.Items.Count = 0 Then

            'Valeur possible en MSSQL pour le type de dataServer
            'dst_MSSQL2005,dst_MSSQL2008,dst_MSSQL2012
            For Each ServeurType In [Enum].GetNames(GetType(SAPbobsCOM.BoDataServerTypes))
                ' MSSQL_AND_HANA accepts names containing either MSSQL or HANA.
                If (ServeurType.Contains("MSSQL") AndAlso _
                   (pSuppServType = SupportedServerType.MSSQL OrElse _
                    pSuppServType = SupportedServerType.MSSQL_AND_HANA)) OrElse _
                   (ServeurType.Contains("HANA") AndAlso _
                    (pSuppServType = SupportedServerType.HANA OrElse _
                     pSuppServType = SupportedServerType.MSSQL_AND_HANA)) Then
                    pCB.Items.Add(ServeurType.Substring(4))
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Remplie la CheckedListBox listant les Magasins (Entrepot)
    ''' </summary>
    ''' <param name="pCLB">CheckedListBox à remplir</param>
    ''' <remarks>Peut-être utile de passer SBOrs au lieu de SBOcomp afin de mutualiser les recordset...</remarks>
    Shared Sub CLBLoadStores(ByVal pCLB As CheckedListBox)

        Dim SBOrs As SAPbobsCOM.Recordset
        Dim vSQL As String

        ' controle existence valeur dans combo
        If pCLB.Items.Count = 0 Then
            SBOrs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            vSQL = "SELECT ""WhsCode"", ""WhsName"" FROM ""OWHS"""
            SBOrs.DoQuery(vSQL)
            While SBOrs.EoF = False
                ' Only warehouse names are added, all unchecked. The codes are not kept, so
                ' callers must match on the name.
                pCLB.Items.Add(SBOrs.Fields.Item("WhsName").Value.ToString(), False)
                SBOrs.MoveNext()
            End While
            'Libération du recordset
            Marshal.ReleaseComObject(SBOrs)
        End If

    End Sub

    Shared Sub CLBLoadZU(ByVal pCLB As CheckedListBox, ByVal idTable As String)

        Dim SBOrs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            ' controle existence valeur dans combo
            If pCLB.Items.Count = 0 Then

                Dim vSQL As String = "SELECT ""Descr"" FROM ""CUFD"" TZU WHERE TZU.""TableID"" = '" & Replace(idTable, "'", "''") & "'"
                SBOrs.DoQuery(vSQL)
                While SBOrs.EoF = False
                    pCLB.Items.Add(SBOrs.Fields.Item("Descr").Value.ToString(), False)
                    SBOrs.MoveNext()
                End While

            End If

            'Libération du recordset
            Marshal.ReleaseComObject(SBOrs)

        Catch ex As Exception
            ' The recordset is released on both paths. Errors go to the status bar and are not
            ' rethrown.
            Marshal.ReleaseComObject(SBOrs)
            SetStatusBarMessage("SBOTools : CLBLoadZU : " & ex.Message, 20, True)
        End Try

    End Sub

    Shared Sub CBLoadListePrix(ByVal pCB As ComboBox)

        Dim SBOrs As SAPbobsCOM.Recordset
        Dim vSQL As String

        'ajout des éléments dans le combobox
        If pCB.Items.Count = 0 Then
            SBOrs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            vSQL = "SELECT ""ListName"" FROM ""OPLN"""
            SBOrs.DoQuery(vSQL)
            While SBOrs.EoF = False
                pCB.Items.Add(SBOrs.Fields.Item("ListName").Value.ToString())
                SBOrs.MoveNext()
            End While
            'Libération du recordset
            Marshal.ReleaseComObject(SBOrs)
        End If

    End Sub

    Public Shared Function Str2ServerType(ByVal pStr As String) As SAPbobsCOM.BoDataServerTypes

        Return [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), "dst_" & pStr)

    End Function

    Shared Function GetObjectTypeList() As Hashtable

        Dim TabObjectTypesReal As New Hashtable
        Dim TabObjectTypesTemp As Hashtable
        Dim Flux As StreamReader
        Dim Ligne As String

        Try

            'On force l'utilisation de la ressource Embedded
            TabObjectTypesTemp = New Hashtable

            Flux = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
            Ligne = Flux.ReadLine
            ' The first line of the file is skipped. Reading stops at the first empty line or at
            ' end of file, since Nothing equals "" in this comparison.
            Ligne = Flux.ReadLine

            While Ligne <> ""
                ' Each line needs at least two ";" fields. A repeated first field makes Add throw.
                TabObjectTypesTemp.Add(Ligne.Split(";")(0), Ligne.Split(";")(1))
                Ligne = Flux.ReadLine
            End While
            Flux.Close()


            'Remplie TabObjectTypesReal en remplacant les cases vides de TabObjectTypesTemp
            Dim enuObjType As Type = Type.GetType("SAPbobsCOM.BoObjectTypes,Interop.SAPbobsCOM", False, True)
            Dim strKey As String = "-1"
            Dim strValue As String = ""

            For i As Integer = 0 To [Enum].GetValues(enuObjType).Length - 1
                strKey = [Enum].GetValues(enuObjType)(i)
                Try
                    ' Every value of BoObjectTypes must have a row in the file; otherwise the
                    ' whole load fails and names the missing key.
                    strValue = TabObjectTypesTemp.Item(strKey).ToString
                Catch ex As Exception
                    Throw New Exception("ObjType " & strKey & " est manquant dans le fichier resObjectTypesNames.txt")
                End Try
                TabObjectTypesReal.Add(strKey, strValue)
            Next

            'Ajout dans TabObjectTypesReal tout ce que TabObjectTypesTemp contient en plus
            '20091130 ADD
            For Each strKey In TabObjectTypesTemp.Keys
                ' Hashtable.Item returns Nothing for a missing key, so rows not matching any enum
                ' value are added after the enum entries.
                If TabObjectTypesReal.Item(strKey) Is Nothing Then
                    TabObjectTypesReal.Add(strKey, TabObjectTypesTemp.Item(strKey).ToString)
                End If
            Next

        Catch ex As Exception
            ' Every error is rethrown with the original message and stack trace, so callers only
            ' see this wrapper.
            Throw New Exception("GetObjectTypeListe : " & ex.Message & vbCrLf & "StackTrace : " & ex.StackTrace)
        End Try

        Return TabObjectTypesReal

    End Function

    ''' <summary>
    ''' Renvoie l'Id du type d'objet SBO
    ''' </summary>
    ''' <param name="pStrObjectString">Nom de l'objet</param>
    ''' <returns>Id du type d'objet</returns>
    ''' <remarks>Fonction utile pour faire des Query</remarks>
    Shared Function GetObjectTypeFromStrings(ByVal pStrObjectString As String) As String

        'Var
        Static TabObjectTypesReal As Hashtable
        Dim Flux As StreamReader
        Dim Ligne As String
        Dim Champs As String()

        ' The table is built once, on first call, and kept for later calls. It maps the
        ' upper-cased second field to the first field, so the lookup ignores case. Two names that
        ' differ only in case make Add throw.
        If TabObjectTypesReal Is Nothing Then
            '--- Init
            TabObjectTypesReal = New Hashtable
            Flux = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))

            Ligne = Flux.ReadLine
            Ligne = Flux.ReadLine
            While Ligne <> ""
                Champs = Ligne.Split(";")
                TabObjectTypesReal.Add(Champs(1).ToUpper, Champs(0))
                Ligne = Flux.ReadLine
            End While
            Flux.Close()
        End If

        Try
            ' An unknown name yields Nothing rather than an exception. The message is only raised
            ' when the lookup itself fails.
            GetObjectTypeFromStrings = TabObjectTypesReal.Item(pStrObjectString.ToUpper)
        Catch ex As Exception
            Throw New Exception("GetObjectTypeFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
        End Try

    End Function

    ''' <summary>
    ''' Renvoie la valeur du champ Document "DocEntry" depuis un NumAtCard (DocNum au lieu DocEntry)
    ''' </summary>
    ''' <param name="pStrObjectString">Nom de l'objet</param>
    ''' <param name="pStrObjectKey">Valeur du DocNul</param>
    ''' <returns>DocEntry</returns>
    ''' <remarks>GetObjectKeyFromStrings("ORDR","150")->"34"; pensez à vérifier si oui ou non ces valeurs sont compatibles avec le RecordSet</remarks>
    Shared Function GetObjectKeyFromStrings(ByVal pStrObjectString As String, ByVal pStrObjectKey As String) As String

        'Var
        Static TabObjectTypesReal As Hashtable
        Dim Flux As StreamReader
        Dim Ligne As String
        Dim Champs As String()

        If TabObjectTypesReal Is Nothing Then
            '--- Init
            TabObjectTypesReal = New Hashtable
            Flux = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))

            Ligne = Flux.ReadLine
            Ligne = Flux.ReadLine
            While Ligne <> ""
                Champs = Ligne.Split(";")
                ' This maps the first field to the third and fourth fields joined by "|". Neither
                ' field may contain "|" or the split below would read the wrong parts.
                TabObjectTypesReal.Add(Champs(0), Champs(2) & "|" & Champs(3))
                Ligne = Flux.ReadLine
            End While
            Flux.Close()
        End If

        Try
            ' A fourth field of 1 turns a DocNum into a DocEntry by querying the document table. A
            ' value of 0 returns the key unchanged. Any other value, or a failed query, is reported
            ' as such; a missing key reaches the Catch and is reported as not defined.
            Select Case TabObjectTypesReal.Item(pStrObjectString).ToString().Split("|")(1)
                Case 1
                    ' The table name is "O" followed by the third field; if that field is "RDR",
                    ' the query reads "ORDR".
                    GetObjectKeyFromStrings = GetSelect("SELECT ""DocEntry"" FROM ""O" & TabObjectTypesReal.Item(pStrObjectString).ToString().Split("|")(0) & """ WHERE ""DocNum"" = '" & Replace(pStrObjectKey, "'", "''") & "'")
                Case 0
                    Return pStrObjectKey
                Case Else
                    Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'a pas de statut de document (0 ou 1) dans le fichier.")
            End Select
        Catch ex As NullReferenceException
            Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
        End Try

    End Function

    Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent

        Try

            ' The licence form's events go to LicenseLib, the selection and search dialogs check
            ' their own form type, and the registered forms get theirs. Exceptions are shown in a
            ' message box and not rethrown, so BubbleEvent keeps whatever the handler set.
            If pVal.FormTypeEx = "IXVINOR_Licence" Then
                LicenseLib.FrmLicense_ItemEvent(FormUID, pVal, BubbleEvent)
            End If
            frmSelect.ItemEvents(FormUID, pVal, BubbleEvent)
            frmSearch.ItemEvents(FormUID, pVal, BubbleEvent)
            UI.SBOApp_ItemEvent(FormUID, pVal, BubbleEvent)

        Catch ex As Exception

            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")

        End Try

    End Sub

    Partial Public Class clsAddressFormater
        Public Rue As String = ""
        Public Ville As String = ""
        Public CP As String = ""
        Public District As String = ""
        Public CodeEtatFederal As String = ""
        Public EtatFederal As String = ""
        Public CodePays As String = ""
        Public Pays As String = ""
        Public Batiments As String = ""
        Public BatimentsEtagePorte As String = ""
        Public TypeAdresse As String = ""
        Public NRue As String = ""
        Public IdAdresse2 As String = ""
        Public IdAdresse3 As String = ""
        Public Prenom As String = ""
        Public DeuxiemePrenom As String = ""
        Public Nom As String = ""
        Public Titre As String = ""
        Public Poste As String = ""
        Public CodeLieuFonction As String = ""

        Private StringFormat As String = ""
        Private ResultString As String = ""

        Private iC As Integer = 0
        Private nC As Integer = 0

        Private LengthNextField As Integer = -1

        Private Function DoStyle(ByVal pStr As String, ByVal pStyle As String) As String

            Dim Res As String = pStr

            ' With style "P", an empty pStr throws because Substring(0, 1) needs one character.
            ' "U" and "O" are applied afterwards, so when both are given the result is lower case.
            If pStyle.Contains("P") Then Res = Res.Substring(0, 1).ToUpper & Res.Substring(1)
            If pStyle.Contains("U") Then Res = Res.ToUpper
            If pStyle.Contains("O") Then Res = Res.ToLower

            DoStyle = Res

        End Function

    End Class

End Class
