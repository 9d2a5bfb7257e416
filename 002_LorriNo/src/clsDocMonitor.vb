' Tracks which quotations are open, in which application, on which machine and under which logins,
' by keeping rows in the user table @IXVINOR_DocOuverts. When a quotation being loaded already has
' a live row, it warns or blocks. Init wires the UI application and the DI company, and optionally
' an ADO connection that then carries every query; it also sets the two actions and the refresh
' timer, then purges rows left by dead local processes. UI events drive the cycle: a data load
' registers the quotation through WriteOpen once GetOpenState finds no blocking row, while form
' close, unload and the MenuNouveau and MenuCherche menus remove it through WriteClose. On each
' timer tick, AutoActu rewrites this process's "SAP" rows so their LastSeen stays recent, and
' GetOpenState ignores rows older than one timer interval.
Imports SAPbouiCOM
Imports ObsaTix.Objets

''' <summary>
''' Keeps one row per open quotation in the user table IXVINOR_DocOuverts and checks it each time a
''' quotation loads. All members are Shared, so there is one state per process.
''' </summary>
Public Class clsDocMonitor

#Region "VARIABLES PRIVEES"
    ''' <summary>
    ''' Declared WithEvents so Timer_Tick is bound through Handles. It stays Nothing until
    ''' SetTimerAutoActu creates it, and GetOpenState reads its Interval as the default age limit.
    ''' </summary>
    Public Shared WithEvents TimerAutoActu As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' WithEvents binds the three event handlers below; they can fire only once Init has assigned
    ''' an application here.
    ''' </summary>
    Public Shared WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' Shared DI company used for every recordset, for metadata objects and for the SAP login
    ''' written into each row.
    ''' </summary>
    Public Shared SBOcomp As SAPbobsCOM.Company = Nothing
    ''' <summary>
    ''' When True, every read and write goes through ADOcnx instead of a DI recordset; Init sets it
    ''' only when a connection is passed.
    ''' </summary>
    Public Shared UseADOcnx As Boolean = False
    Public Shared ADOcnx As ADODB.Connection
    ''' <summary>
    ''' Used only as a prefix for status-bar messages; rows written by the UI events carry the
    ''' literal "SAP" as their application instead.
    ''' </summary>
    Public Shared AppName As String = System.Windows.Forms.Application.ProductName

    ''' <summary>
    ''' Ignore skips a check, Informe shows the already-open message, and Bloque also disables item
    ''' 1 of the form and skips registering the new open.
    ''' </summary>
    Public Enum en_TypeAction
        Ignore = 0
        Informe = 1
        Bloque = 2
    End Enum
    ''' <summary>
    ''' One action applies to rows left by other SAP sessions (AppName "SAP"), the other to rows
    ''' from any other application; the setters below derive _Enabled from both.
    ''' </summary>
    Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansSAP As en_TypeAction = en_TypeAction.Ignore
    Private Shared _ActionOuvertureSAP_DevisDejaOuvertDansAutre As en_TypeAction = en_TypeAction.Ignore
    ''' <summary>
    ''' Checked first by every public method and handler; when False they do nothing and
    ''' GetOpenState returns "".
    ''' </summary>
    Private Shared _Enabled As Boolean = True
#End Region

#Region " PROPERTIES"
    ''' <summary>
    ''' Vérifie les tables / champs nécessaires à l'utilisation de la Class
    ''' </summary>
    Public Shared Function CheckInstall() As Boolean
        ' Returns True only when at least one table or field was created during this call, and
        ' False when everything already existed.
        CheckInstall = False

        ' Fallback for calls made before Init has set the company.
        If SBOcomp Is Nothing Then SBOcomp = SBOTools.SBOcomp

        Dim lngerror As Long
        Dim oUDT As SAPbobsCOM.UserTablesMD
        If SBOTools.UDTExists("IXVINOR_DocOuverts") = False Then
            oUDT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUDT.TableName = "IXVINOR_DocOuverts"
            oUDT.TableDescription = "Documents ouverts"
            oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' A nonzero result aborts with an exception before any field is attempted, since
            ' fields cannot be added to a table that does not exist.
            lngerror = oUDT.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_DocOuverts : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDT)
            CheckInstall = True
        End If

        Dim oUDF As SAPbobsCOM.UserFieldsMD

        ' Each field below follows the same pattern: it is created only when absent, an Add
        ' failure throws with the DI error text, and the metadata object is released right after
        ' so the next field gets a fresh one. All fields are alphanumeric, including the two
        ' dates, which are stored as "yyyy-MM-dd HH:mm:ss" text.
        If SBOTools.UDFExists("IXVINOR_DocOuverts", "AppName") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "AppName"
            oUDF.Description = "Application"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'AppName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "HostName") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "HostName"
            oUDF.Description = "Poste"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'HostName' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "ProcessID") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "ProcessID"
            oUDF.Description = "ProcessID"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'ProcessID' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginWin") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "LoginWin"
            oUDF.Description = "Login Windows"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'LoginWin' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "LoginSBO") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "LoginSBO"
            oUDF.Description = "Login SAP"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.EditSize = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'LoginSBO' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "Series") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "Series"
            oUDF.Description = "Souche"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'Series' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "DocNum") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "DocNum"
            oUDF.Description = "Numero"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'DocNum' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "FirstSeen") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "FirstSeen"
            oUDF.Description = "FirstSeen"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'FirstSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        If SBOTools.UDFExists("IXVINOR_DocOuverts", "LastSeen") = False Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "IXVINOR_DocOuverts"
            oUDF.Name = "LastSeen"
            oUDF.Description = "LastSeen"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 250
            lngerror = oUDF.Add
            If lngerror <> 0 Then Throw New Exception("Impossible de créer le champ 'LastSeen' pour la table 'IXVINOR_DocOuverts' : " & SBOcomp.GetLastErrorDescription)
            Marshal.ReleaseComObject(oUDF)
            CheckInstall = True
        End If

        ' The index on DocNum serves the U_DocNum lookups of every write and read. Its absence
        ' only slows them, so a failure warns in the status bar instead of throwing, and it does
        ' not affect the return value.
        If SBOTools.IndexExists("IXVINOR_DocOuverts", "ixDocNum") = False Then
            If SBOTools.CreateIndex("IXVINOR_DocOuverts", "ixDocNum", "DocNum", False) <> 0 Then
                SBOTools.SetStatusBarMessage(AppName & " : Création de l'index @IXVINOR_DocOuverts.ixDocNum impossible. Performances réduites. " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
        End If


    End Function
    ''' <summary>
    ''' Active ou désactive l'ensemble du module de monitoring de documents
    ''' (True par defaut)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks> </remarks>
    Public Shared Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' The property is untyped, but the backing field is en_TypeAction, so assigned values are
    ''' converted to the enum.
    ''' </summary>
    Public Shared Property ActionOuvertureSAP_DevisDejaOuvertDansSAP
        Get
            Return _ActionOuvertureSAP_DevisDejaOuvertDansSAP
        End Get
        Set(ByVal value)
            _ActionOuvertureSAP_DevisDejaOuvertDansSAP = value
            ' Setting both actions to Ignore turns the whole module off, and any other action
            ' turns it back on, overriding an earlier Enabled = False.
            _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansSAP <> clsDocMonitor.en_TypeAction.Ignore OrElse _ActionOuvertureSAP_DevisDejaOuvertDansAutre <> clsDocMonitor.en_TypeAction.Ignore)
        End Set
    End Property
    Public Shared Property ActionOuvertureSAP_DevisDejaOuvertDansAutre
        Get
            Return _ActionOuvertureSAP_DevisDejaOuvertDansAutre
        End Get
        Set(ByVal value)
            _ActionOuvertureSAP_DevisDejaOuvertDansAutre = value
            _Enabled = (_ActionOuvertureSAP_DevisDejaOuvertDansAutre <> clsDocMonitor.en_TypeAction.Ignore OrElse _ActionOuvertureSAP_DevisDejaOuvertDansSAP <> clsDocMonitor.en_TypeAction.Ignore)
        End Set
    End Property
#End Region

#Region " PUBLIC FUNCTIONS"
    ''' <summary>
    ''' Signale l'ouverture d'un document... par ici on entre
    ''' </summary>
    ''' <param name="pSeries"> 
    ''' - Optionnel
    ''' </param>
    ''' <param name="pDocNum"> 
    ''' - Obligatoire
    ''' </param>
    Public Shared Sub WriteOpen(ByVal pAppName As String, ByVal pSeries As Long, ByVal pDocNum As Long)
        ' Inserts a fresh row on each call without looking for an existing one; AutoActu relies on
        ' ClearForMyProcess removing this process's rows first.
        If Enabled = True Then
            ' The next Code is MAX(Code)+1, read under UPDLOCK inside one transaction, so two
            ' clients inserting at once wait for each other instead of taking the same number.
            ' STUFF then left-pads it to eight digits: for example, a max of 41 gives '42', and
            ' stuff('00000000', 7, 2, '42') gives '00000042'. Name repeats Code, and FirstSeen and
            ' LastSeen get the same client-side timestamp.
            Dim sqlstr As String = "begin tran" & vbNewLine & _
                "declare @NextCode as varchar(8) ;" & vbNewLine & _
                "select @NextCode=cast(coalesce(Max(cast(Code as int)),0)+1 as varchar(8)) FROM [@IXVINOR_DocOuverts] WITH (UPDLOCK) ; " & vbNewLine & _
                "select @NextCode=stuff('00000000',9-len(@NextCode),len(@NextCode),@NextCode) ; " & vbNewLine & _
                "insert into [@IXVINOR_DocOuverts] (Code,Name, U_AppName, U_HostName,U_ProcessID, U_LoginWin, U_LoginSBO, U_Series, U_DocNum, U_FirstSeen, U_LastSeen) " & _
                "VALUES (@NextCode, @NextCode, '" & StrClean(pAppName) & "', '" & StrClean(System.Environment.MachineName) & "', '" & System.Diagnostics.Process.GetCurrentProcess.Id.ToString & "', '" & StrClean(System.Environment.UserName) & "', '" & StrClean(SBOcomp.UserName) & "', '" & pSeries.ToString & "', '" & pDocNum.ToString & "', '" & StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss")) & "', '" & StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss")) & "' ) ;" & vbNewLine & _
                "commit"
            ' Every writer uses the same dispatch: the ADO connection when configured, otherwise a
            ' DI recordset that is released right after the query.
            If UseADOcnx = True Then
                ADOcnx.Execute(sqlstr)
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Met à jour la date de dernière présence du document ouvert
    ''' </summary>
    ''' <param name="pSeries"> 
    ''' - Optionnel
    ''' </param>
    ''' <param name="pDocNum"> 
    ''' - Obligatoire
    ''' </param>
    Public Shared Sub WriteUpdate(ByVal pAppName As String, ByVal pSeries As Long, ByVal pDocNum As Long)
        ' Not called anywhere in this class; AutoActu refreshes rows by deleting and re-inserting
        ' them instead.
        If Enabled = True Then
            Dim sqlstr As String
            ' The timestamp comes from the client clock, while readers compare it with the
            ' server's GetDate(), so row ages assume both clocks agree.
            sqlstr = "UPDATE [@IXVINOR_DocOuverts] SET U_LastSeen='" & StrClean(Format(Date.Now, "yyyy-MM-dd HH:mm:ss")) & "' WHERE U_DocNum='" & pDocNum.ToString & "'"
            ' An empty app name or a negative series widens the match. For example,
            ' WriteUpdate("", -1, 120) refreshes every row for document 120, whatever its
            ' application or series.
            If pAppName <> "" Then sqlstr &= " AND U_AppName='" & StrClean(pAppName) & "'"
            If pSeries >= 0 Then sqlstr &= " AND U_Series='" & pSeries.ToString & "'"
            If UseADOcnx = True Then
                ADOcnx.Execute(sqlstr)
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Signale la fermeture d'un document
    ''' </summary>
    ''' <param name="pSeries"> 
    ''' - Optionnel
    ''' </param>
    ''' <param name="pDocNum"> 
    ''' - Obligatoire
    ''' </param>
    Public Shared Sub WriteClose(ByVal pSeries As Long, ByVal pDocNum As Long, Optional ByVal pAppName As String = "")
        If Enabled = True Then
            Dim sqlstr As String
            ' Matches by number, optionally narrowed: pSeries -1 leaves the series out and an
            ' empty app name leaves the application out. So WriteClose(-1, 120) removes every row
            ' for document 120, including rows from other sessions.
            sqlstr = "DELETE FROM [@IXVINOR_DocOuverts] WHERE U_DocNum='" & pDocNum.ToString & "'"
            If pSeries <> -1 Then sqlstr &= " AND U_Series='" & pSeries.ToString & "'"
            If pAppName <> "" Then sqlstr &= " AND U_AppName='" & StrClean(pAppName) & "'"
            If UseADOcnx = True Then
                ADOcnx.Execute(sqlstr)
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Efface les indications d'ouverture pour le processus donné
    ''' </summary>
    ''' <param name="pID"> 
    ''' - ID Processus (Obligatoire)
    ''' </param>
    ''' <param name="pOnlyAppName"> 
    ''' - Si renseigné, efface uniquement le proc de cette app (Optionnel)
    ''' </param>
    Public Shared Sub ClearForProcess(ByVal pID As Long, Optional ByVal pOnlyAppName As String = "")
        If Enabled = True Then
            Dim sqlstr As String
            ' Without pOnlyAppName, this removes the rows of every application recorded under that
            ' process ID.
            sqlstr = "DELETE FROM [@IXVINOR_DocOuverts] WHERE U_ProcessID='" & pID.ToString & "'"
            If pOnlyAppName <> "" Then sqlstr &= " AND U_AppName='" & StrClean(pOnlyAppName) & "'"
            If UseADOcnx = True Then
                ADOcnx.Execute(sqlstr)
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Efface les indications d'ouverture pour le processus courant
    ''' </summary>
    ''' <param name="pOnlyAppName">- Si renseigné, efface uniquement le proc de cette app (Optionnel) </param>
    ''' <remarks></remarks>
    Public Shared Sub ClearForMyProcess(Optional ByVal pOnlyAppName As String = "")
        If Enabled = True Then
            ClearForProcess(System.Diagnostics.Process.GetCurrentProcess.Id, pOnlyAppName)
        End If
    End Sub
    ''' <summary>
    ''' Nettoie des restes de processus plantés, redémarrés etc
    ''' </summary>
    Public Shared Sub ClearInexistantProcess()
        If Enabled = True Then
            Dim sqlstr As String
            ' Only rows written from this machine under this Windows user are considered, since a
            ' process ID means nothing on another host.
            sqlstr = "SELECT U_ProcessID FROM [@IXVINOR_DocOuverts] WHERE U_HostName='" & StrClean(System.Environment.MachineName) & "' AND U_LoginWin='" & StrClean(System.Environment.UserName) & "'"
            If UseADOcnx = True Then
                Dim oRecordSet As New ADODB.Recordset
                oRecordSet.Open(sqlstr, ADOcnx)
                Dim lngProcessID As Long
                Dim OSProc As System.Diagnostics.Process
                Do While oRecordSet.EOF = False
                    lngProcessID = oRecordSet.Fields(0).Value
                    OSProc = Nothing
                    ' GetProcessById throws when no process has that ID; the empty catch leaves
                    ' OSProc Nothing, so the row is treated as orphaned.
                    Try
                        OSProc = System.Diagnostics.Process.GetProcessById(lngProcessID)
                    Catch ex As Exception
                    End Try
                    If OSProc Is Nothing OrElse OSProc.HasExited Then
                        ' Deletes every row with that ID at once, so later records carrying the
                        ' same ID match nothing more.
                        ClearForProcess(lngProcessID)
                    End If
                    oRecordSet.MoveNext()
                Loop
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Dim lngProcessID As Long
                Dim OSProc As System.Diagnostics.Process
                Do While oRecordSet.EoF = False
                    lngProcessID = oRecordSet.Fields.Item(0).Value
                    OSProc = Nothing
                    Try
                        OSProc = System.Diagnostics.Process.GetProcessById(lngProcessID)
                    Catch ex As Exception
                    End Try
                    If OSProc Is Nothing OrElse OSProc.HasExited Then
                        ClearForProcess(lngProcessID)
                    End If
                    oRecordSet.MoveNext()
                Loop
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Efface les documents ouverts supérieur à x secondes
    ''' </summary>
    ''' <param name="pSeconds"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearOlderThan(ByVal pSeconds As Long)
        If Enabled = True Then
            Dim sqlstr As String
            ' DATEDIFF converts the text LastSeen implicitly. For example, pSeconds 60 deletes
            ' rows last refreshed more than a minute ago by the server clock. Not called anywhere
            ' in this class.
            sqlstr = "DELETE FROM [@IXVINOR_DocOuverts] WHERE DATEDIFF(s,U_LastSeen,GetDate())>" & pSeconds.ToString
            If UseADOcnx = True Then
                ADOcnx.Execute(sqlstr)
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                Marshal.ReleaseComObject(oRecordSet)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mise à jour automatique des enregistrements
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AutoActu()
        If Enabled = True Then
            Dim oforms As SAPbouiCOM.Forms = SBOapp.Forms
            Dim oForm As SAPbouiCOM.Form
            ' Deletes this process's "SAP" rows before the loop re-adds one per quotation form
            ' still open, so a closed form loses its row and each open one gets LastSeen = now.
            ' Between the delete and the inserts, other clients briefly see no row.
            ClearForMyProcess("SAP")
            Dim i As Integer
            For i = 0 To oforms.Count - 1
                ' A form that fails here is skipped silently, so the remaining forms are still
                ' refreshed.
                Try
                    oForm = oforms.Item(i)
                    If oForm.TypeEx = SBOTools.FormStrings.FormDevis Then
                        ' Forms in any other mode, such as add or find, are not re-registered.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse _
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE OrElse _
                        oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                            ' The combo and edit text values are strings, converted implicitly to
                            ' the Long parameters of WriteOpen.
                            WriteOpen("SAP", CType(oForm.Items.Item("88").Specific, ComboBox).Value, CType(oForm.Items.Item("8").Specific, EditText).Value)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' A Windows Forms timer raises Tick through the UI thread's message loop, so AutoActu runs on
    ''' that thread.
    ''' </summary>
    Private Shared Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoActu.Tick
        If Enabled = True Then
            Try
                If Not SBOapp Is Nothing Then
                    AutoActu()
                End If
            Catch ex As Exception
                ' If the status bar itself fails, a message box reports both exceptions.
                Try
                    SBOTools.StatusBarSetText("clsDocMonitor : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Catch ex2 As Exception
                    MsgBox("clsDocMonitor : " & ex.Message & ex.StackTrace & "; " & ex2.Message & ex2.StackTrace)
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' active l'evt de m-a-j auto tous les x secondes (x=0 > off)
    ''' </summary>
    ''' <param name="pSeconds">intervale de temps en secondes entre chaque contrôle (1=1s 10=10s etc) 0=off </param>
    Public Shared Sub SetTimerAutoActu(ByVal pSeconds As Integer)
        If Enabled Then
            ' Created once and reused; later calls only change its interval and state.
            If TimerAutoActu Is Nothing Then TimerAutoActu = New System.Windows.Forms.Timer
            ' For example, 10 gives 10000 ms. Zero or a negative value keeps the previous interval
            ' and stops the timer, so Init's default of -1 creates a stopped timer.
            If pSeconds > 0 Then TimerAutoActu.Interval = pSeconds * 1000
            TimerAutoActu.Enabled = (pSeconds > 0)
        End If
    End Sub
    ''' <summary>
    ''' retourne une chaine de caractère si le doc est ouvert ailleurs, ou "" si fermé
    ''' </summary>
    ''' <param name="pSeries">Souche du doc </param>
    ''' <param name="pDocNum">NUM du doc</param>
    ''' <param name="pSecondsMax"> Si différent de -1, s'applique pour verifier la date du dernier update</param>
    ''' <param name="pGetSecondsMaxFromTimer">Pris en compte si pSecondsMax=-1. Autorise le calcul automatique sur Timer.Interval de la Class</param>
    ''' <returns>String</returns>
    Public Shared Function GetOpenState(ByVal pSeries As Long, ByVal pDocNum As String, Optional ByVal pSecondsMax As Long = -1, Optional ByVal pGetSecondsMaxFromTimer As Boolean = True, Optional ByVal pAppName As String = "", Optional ByVal pNotAppName As String = "")
        If Enabled = True Then
            Dim sqlstr As String
            ' Only the first matching row is reported, even if several sessions hold the document.
            sqlstr = "SELECT * FROM [@IXVINOR_DocOuverts] WHERE U_Series=" & pSeries.ToString & " AND U_DocNum='" & pDocNum.ToString.Replace("'", "''") & "'"
            If pAppName <> "" Then sqlstr &= " AND U_AppName='" & StrClean(pAppName) & "'"
            If pNotAppName <> "" Then sqlstr &= " AND U_AppName<>'" & StrClean(pNotAppName) & "'"
            ' An explicit pSecondsMax takes precedence; for example, 60 keeps only rows refreshed
            ' within the last 60 seconds.
            If pSecondsMax > -1 Then
                sqlstr &= " AND DATEDIFF(s,U_LastSeen,GetDate())<" & pSecondsMax.ToString
            ElseIf pGetSecondsMaxFromTimer AndAlso TimerAutoActu IsNot Nothing AndAlso TimerAutoActu.Enabled Then
                ' Interval is in milliseconds, so a 30000 ms timer keeps only rows refreshed in
                ' the last 30 seconds, and older rows count as closed. The division gives a
                ' Double, so 1500 ms becomes "1.5" (in any culture). A stopped timer refreshes
                ' no row, so then no age limit applies.
                sqlstr &= " AND DATEDIFF(s,U_LastSeen,GetDate())<" & (TimerAutoActu.Interval / 1000).ToString(Globalization.CultureInfo.InvariantCulture)
            End If
            If UseADOcnx = True Then
                Dim oRecordSet As New ADODB.Recordset
                oRecordSet.Open(sqlstr, ADOcnx)
                ' No row left after the filters means the document counts as not open, so the
                ' result is "".
                If oRecordSet.EOF Then
                    Return ""
                Else
                    ' Builds the message from the first row's Windows login, application, SAP
                    ' login and host.
                    Return "Ce document est déjà ouvert par '" + oRecordSet.Fields("U_LoginWin").Value + "' dans " + oRecordSet.Fields("U_AppName").Value + " avec le login '" + oRecordSet.Fields("U_LoginSBO").Value + "' sur le poste '" + oRecordSet.Fields("U_HostName").Value + "'"
                End If
            Else
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery(sqlstr)
                If oRecordSet.EoF Then
                    Return ""
                Else
                    Return "Ce document est déjà ouvert par '" + oRecordSet.Fields.Item("U_LoginWin").Value + "' dans " + oRecordSet.Fields.Item("U_AppName").Value + " avec le login '" + oRecordSet.Fields.Item("U_LoginSBO").Value + "' sur le poste '" + oRecordSet.Fields.Item("U_HostName").Value + "'"
                End If
            End If
        End If
        ' Also reached when the module is disabled, so callers cannot tell "disabled" apart from
        ' "not open".
        Return ""
    End Function
#End Region

#Region " EVENTS"
    ''' <summary>
    ''' Au chargement d'un devis, signale les ouvertures existantes et enregistre la nouvelle
    ''' </summary>
    ''' <param name="BusinessObjectInfo"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        If Enabled = True Then
            Try
                Try
                    ' Reacts only to data loads of quotation forms; other forms and events pass
                    ' through untouched.
                    If BusinessObjectInfo.FormTypeEx = SBOTools.FormStrings.FormDevis AndAlso BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
                        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(BusinessObjectInfo.FormUID)
                        ' Read both before and after the load: before it, the items still show the
                        ' quotation being left; after it, they show the one just loaded.
                        Dim intSeries As Integer = xVal(CType(oForm.Items.Item("88").Specific, ComboBox).Value)
                        Dim lngDocNum As Long = xVal(CType(oForm.Items.Item("8").Specific, EditText).Value)
                        If BusinessObjectInfo.BeforeAction = True Then
                            ' A form whose item 1 was disabled by a block never wrote its own row,
                            ' so it must not delete the matching "SAP" row, which belongs to the
                            ' other session.
                            If oForm.Items.Item("1").Enabled = True Then
                                WriteClose(intSeries, lngDocNum, "SAP")
                            End If
                        Else
                            Dim strMsg As String = ""
                            Dim boolNoClose As Boolean = False
                            ' Reset first so a block on the previously displayed quotation does
                            ' not carry over.
                            oForm.Items.Item("1").Enabled = True
                            If ActionOuvertureSAP_DevisDejaOuvertDansSAP <> clsDocMonitor.en_TypeAction.Ignore Then
                                ' Checks rows from other SAP sessions only, because this form's
                                ' row for the previous document was removed before the load. With
                                ' -1 and True, the age limit is the timer interval.
                                strMsg = GetOpenState(intSeries, lngDocNum, -1, True, "SAP")
                                If strMsg <> "" Then
                                    SBOapp.MessageBox(strMsg)
                                    If ActionOuvertureSAP_DevisDejaOuvertDansSAP = clsDocMonitor.en_TypeAction.Bloque Then
                                        boolNoClose = True
                                    End If
                                End If
                            End If
                            If ActionOuvertureSAP_DevisDejaOuvertDansAutre <> clsDocMonitor.en_TypeAction.Ignore Then
                                ' Checks rows from every application except "SAP".
                                strMsg = GetOpenState(intSeries, lngDocNum, -1, True, "", "SAP")
                                If strMsg <> "" Then
                                    SBOapp.MessageBox(strMsg)
                                    If ActionOuvertureSAP_DevisDejaOuvertDansAutre = clsDocMonitor.en_TypeAction.Bloque Then
                                        boolNoClose = True
                                    End If
                                End If
                            End If
                            ' A block disables item 1 and leaves the document unregistered;
                            ' otherwise this session records the open so that other clients see
                            ' it.
                            If boolNoClose Then
                                oForm.Items.Item("1").Enabled = False
                            Else
                                oForm.Items.Item("1").Enabled = True
                                WriteOpen("SAP", intSeries, lngDocNum)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Errors go to the status bar rather than stopping the load; the outer catch
                    ' shows a message box only if that report itself throws.
                    SBOTools.SetStatusBarMessage(AppName & " : " & "SBOapp_FormDataEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' A la fermeture d'un devis, efface son indication d'ouverture
    ''' </summary>
    ''' <param name="FormUID"></param>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    ''' <remarks></remarks>
    Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        If Enabled = True Then
            Try
                Try
                    ' Acting before the close or unload runs means the form's items can still be
                    ' read.
                    If pVal.FormTypeEx = SBOTools.FormStrings.FormDevis AndAlso ((pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE OrElse pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_UNLOAD) And pVal.BeforeAction) Then
                        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pVal.FormUID)
                        ' A form with no document number has nothing to remove.
                        If CType(oForm.Items.Item("8").Specific, EditText).Value IsNot Nothing AndAlso CType(oForm.Items.Item("8").Specific, EditText).Value <> "" Then
                            WriteClose(CType(oForm.Items.Item("88").Specific, ComboBox).Value, CType(oForm.Items.Item("8").Specific, EditText).Value, "SAP")
                        End If
                    End If
                Catch ex As Exception
                    SBOTools.SetStatusBarMessage(AppName & " : " & "SBOapp_ItemEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sur les menus Ajouter / Rechercher, efface l'indication d'ouverture du devis actif
    ''' </summary>
    ''' <param name="pVal"></param>
    ''' <param name="BubbleEvent"></param>
    Private Shared Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        If Enabled = True Then
            Try
                Try
                    ' Before the menu acts, the active form still shows the quotation that is
                    ' about to be left for a new or search view.
                    If pVal.BeforeAction = True Then
                        If pVal.MenuUID = SBOTools.MenuStrings.MenuNouveau OrElse pVal.MenuUID = SBOTools.MenuStrings.MenuCherche Then
                            Dim oForms As SAPbouiCOM.Forms = SBOapp.Forms
                            If oForms.ActiveForm IsNot Nothing AndAlso oForms.ActiveForm.TypeEx = SBOTools.FormStrings.FormDevis Then
                                Dim oForm As SAPbouiCOM.Form = oForms.ActiveForm
                                ' The number text is converted to Long here; an empty or
                                ' non-numeric value throws and is reported by the catch below.
                                WriteClose(CType(oForm.Items.Item("88").Specific, ComboBox).Value, CType(oForm.Items.Item("8").Specific, EditText).Value, "SAP")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    SBOTools.SetStatusBarMessage(AppName & " : " & "SBOapp_MenuEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception DocMonitor")
            End Try
        End If
    End Sub
#End Region

#Region " CONSTRUCTORS"
    ''' <summary>
    ''' Initialisation de la Class DocMonitor à partir de SBOapp, SBOcomp, etc
    ''' </summary>
    ''' <param name="pSBOApp"></param>
    ''' <param name="pActionOuvertureSAP_DevisDejaOuvertDansSAP"></param>
    ''' <param name="pActionOuvertureSAP_DevisDejaOuvertDansAutre"></param>
    ''' <param name="pTimerAutoActu"></param>
    Public Shared Sub Init(Optional ByVal pSBOApp As SAPbouiCOM.Application = Nothing, Optional ByVal pActionOuvertureSAP_DevisDejaOuvertDansSAP As clsDocMonitor.en_TypeAction = en_TypeAction.Ignore, Optional ByVal pActionOuvertureSAP_DevisDejaOuvertDansAutre As clsDocMonitor.en_TypeAction = en_TypeAction.Bloque, Optional ByVal pTimerAutoActu As Integer = -1, Optional ByVal pNotCheckInstall As Boolean = False, Optional ByVal pADOcnx As ADODB.Connection = Nothing)
        SBOTools.AddLog("clsDocMonitor.Init - Start", 4)
        SBOapp = pSBOApp
        ' Without an argument, this falls back to the SBOTools application. SBOcomp is kept if
        ' already set; otherwise it comes from the application's DI company, or from SBOTools when
        ' there is no application.
        If SBOapp Is Nothing Then SBOapp = SBOTools.SBOapp
        If SBOcomp Is Nothing Then
            If SBOapp IsNot Nothing Then
                SBOcomp = SBOapp.Company.GetDICompany
            Else
                SBOcomp = SBOTools.SBOcomp
            End If
        End If
        If pADOcnx IsNot Nothing Then
            ADOcnx = pADOcnx
            ' From here on, every query made by this class uses this connection.
            UseADOcnx = True
        End If

        ' Schema creation is attempted only when the DI user name is exactly "manager" and
        ' pNotCheckInstall is False.
        If pNotCheckInstall = False AndAlso SBOcomp.UserName = "manager" Then CheckInstall()

        ' Set before the timer and the purge because these setters recompute Enabled; with both
        ' actions at Ignore, SetTimerAutoActu and ClearInexistantProcess below do nothing. The
        ' default for the other-application action is Bloque, which keeps the module on.
        ActionOuvertureSAP_DevisDejaOuvertDansSAP = pActionOuvertureSAP_DevisDejaOuvertDansSAP
        ActionOuvertureSAP_DevisDejaOuvertDansAutre = pActionOuvertureSAP_DevisDejaOuvertDansAutre
        SetTimerAutoActu(pTimerAutoActu)

        ' Removes rows left by ended processes of this Windows user on this machine, so stale
        ' entries do not block the first loads.
        ClearInexistantProcess()
        SBOTools.AddLog("clsDocMonitor.Init - Done", 4)
    End Sub
#End Region

End Class
