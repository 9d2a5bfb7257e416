Imports System.IO.File
Imports System.Security.Cryptography
Imports System.Net
Imports System.Text
Imports ObsaTix.Objets
Imports ObsaTix.DATA.DACFactory
Imports System.Xml
Imports System.Threading
Imports System.IO

Public Class LicenseLib

    ''' <summary>
    ''' Key string passed to RSALoadKeys once, by the shared constructor; every signature check in
    ''' the class relies on that load having happened.
    ''' </summary>
    Private Shared RSAPublicKey As String = "BgIAAACkAABSU0ExAAQAAAEAAQBxVjAqW9z4OWj49fc0kPDF7ovVWjE4GhldcLjZQlZyoOKey5rpZWeBn4Ybn5EiAiV7/JzOe6QFf5dbGV1+/PBR2pCd/oGa89JQviCPE0/4qo9j4qNSDjbkpoJ6DocwQTB84pXPK1BFR9RcxJyyUFCDwZAqe13LKxaq61614CqR1Q=="

    ''' <summary>
    ''' Prefix for every licensing web request: HttpGetLicense appends "data/" and the formatted
    ''' number, and the request functions append "reqlic.php" and a query string. It must end with a
    ''' slash because the paths are appended without one.
    ''' </summary>
    Private Shared BaseURL As String = "http://licensing.example/"

    ''' <summary>
    ''' Line separator used both to split imported licence text into fields and to rebuild the
    ''' signed text in IsSignatureValid, so both sides must use CR+LF.
    ''' </summary>
    Private Const S As String = vbCrLf

    Private Const PosCompany As Int32 = 0
    Private Const PosInstallNr As Int32 = 1
    Private Const PosLogiciel As Int32 = 2
    Private Const PosNbUsers As Int32 = 3
    Private Const PosExpire As Int32 = 4
    Private Const PosOptions As Int32 = 5

    ''' <summary>
    ''' Runs before any shared member is first used, so the key is loaded before ImporteLicence or
    ''' CheckLicense verify a signature.
    ''' </summary>
    Shared Sub New()
        RSALoadKeys(RSAPublicKey)
    End Sub

    ''' <summary>
    ''' Result of CheckLicense. ForValidate is only set by the loaders and means data was found but
    ''' not yet checked.
    ''' </summary>
    Public Enum enLicenseStatut
        Valid
        Corrupted
        Empty
        Expired
        InvalidUser
        InvalidInstallNr
        TooManyUsers
        ForValidate
    End Enum
    ''' <summary>
    ''' Where licence data is read and written: the company's user table through SBOcomp, or the
    ''' settings reached through GlobalGetSetting and GlobalSaveSetting.
    ''' </summary>
    Public Enum en_StorageType
        Database
        Registre
    End Enum

    ''' <summary>
    ''' Selects the licence row or settings section and, through the two names below, the per-user
    ''' licence field on OUSR.
    ''' </summary>
    Private Shared _AppName As String = Application.ProductName
    ''' <summary>
    ''' Field name built from the fixed 11-character prefix plus the app name with hyphens turned
    ''' into underscores, cut to 18 characters. For example "My-Addon" gives the prefix followed by
    ''' "My_Addo", 18 characters in all.
    ''' </summary>
    Shared _ZUName_sans_U As String = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
    ''' <summary>
    ''' SAP Business One exposes user-defined fields with a "U_" prefix, so SQL on OUSR uses this
    ''' form, while CheckInstall creates the field under the name without it.
    ''' </summary>
    Shared _ZUName_avec_U As String = "U_" & _ZUName_sans_U
    ''' <summary>
    ''' The setter recomputes both field names so they follow the name. Assign through the property,
    ''' as LoadFromReg and ImporteLicence do, not through _AppName.
    ''' </summary>
    Public Shared Property AppName() As String
        Get
            Return _AppName
        End Get
        Set(ByVal value As String)
            _AppName = value
            _ZUName_sans_U = Left("IXVINOR_Lic" & _AppName.Replace("-", "_"), 18)
            _ZUName_avec_U = "U_" & _ZUName_sans_U
        End Set
    End Property
    ''' <summary>
    ''' Licensed user count; CheckLicense compares it with the number of users flagged on OUSR.
    ''' </summary>
    Private Shared _NbUsers As Int32
    Public Shared ReadOnly Property NbUsers() As Int32
        Get
            Return _NbUsers
        End Get
    End Property
    ''' <summary>
    ''' Expiry from the licence; the loaders use 01/01/1980 when no licence exists.
    ''' </summary>
    Private Shared _ExpirationDate As Date
    Public Shared ReadOnly Property ExpirationDate() As Date
        Get
            Return _ExpirationDate
        End Get
    End Property
    ''' <summary>
    ''' Last result of loading or of CheckLicense; FrmLicense_Refresh displays it.
    ''' </summary>
    Private Shared _Statut As enLicenseStatut
    Public Shared ReadOnly Property Statut() As enLicenseStatut
        Get
            Return _Statut
        End Get
    End Property

    ''' <summary>
    ''' Options line of the licence, kept as text; it is part of the signed data.
    ''' </summary>
    Private Shared _Options As String
    Public Shared ReadOnly Property Options() As String
        Get
            Return _Options
        End Get
    End Property
    ''' <summary>
    ''' Installation number the licence is bound to, compared with the SAP installation id in
    ''' CheckLicense.
    ''' </summary>
    Private Shared _InstallNr As String
    Public Shared ReadOnly Property InstallNr() As String
        Get
            Return _InstallNr
        End Get
    End Property
    ''' <summary>
    ''' Text found after "sign=" in the licence; it has no public accessor and is only verified and
    ''' saved.
    ''' </summary>
    Private Shared _Signature As String

#Region "Tools"
    ''' <summary>
    ''' Matches the row name with hyphens turned into underscores on both sides, so "My-App" and
    ''' "My_App" find the same row. It sets Empty when no row exists and otherwise ForValidate,
    ''' leaving the actual checks to CheckLicense. Field indexes follow the SELECT order, and index
    ''' 0 (Name) is not read.
    ''' </summary>
    Public Shared Sub LoadFromDB()
        Dim rec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rec.DoQuery("SELECT ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"" FROM ""@IXVINOR_LIC"" WHERE REPLACE(""Name"",'-','_')='" & StrClean(_AppName.Replace("-", "_")) & "'")
        If rec.EoF Then
            _InstallNr = ""
            _NbUsers = 0
            _ExpirationDate = "01/01/1980"
            _Options = ""
            _Statut = enLicenseStatut.Empty
        Else
            _InstallNr = rec.Fields.Item(1).Value
            _NbUsers = rec.Fields.Item(2).Value
            _ExpirationDate = rec.Fields.Item(3).Value
            _Options = rec.Fields.Item(4).Value
            _Signature = rec.Fields.Item(5).Value
            _Statut = enLicenseStatut.ForValidate
        End If
    End Sub

    ''' <summary>
    ''' Reads each value from the "Licence" section under the application name, taking the given
    ''' default when a value is missing. AppName is assigned first, through the property, so the
    ''' OUSR field names are refreshed before the other reads.
    ''' </summary>
    Public Shared Sub LoadFromReg()
        AppName = GlobalGetSetting(AppName, "Licence", "Name", _AppName, Nothing)
        _InstallNr = GlobalGetSetting(AppName, "Licence", "InstallNr", "", Nothing)
        _NbUsers = GlobalGetSetting(AppName, "Licence", "NbUsers", 0, Nothing)
        _ExpirationDate = GlobalGetSetting(AppName, "Licence", "ExpirationDate", CDate("01/01/1980"), Nothing)
        _Options = GlobalGetSetting(AppName, "Licence", "Options", "", Nothing)
        _Signature = GlobalGetSetting(AppName, "Licence", "Signature", "", Nothing)
        ' Here only the presence of a signature decides Empty, whereas LoadFromDB decides on the
        ' presence of a row.
        If GlobalGetSetting(AppName, "Licence", "Signature", "", Nothing) = "" Then
            _Statut = enLicenseStatut.Empty
        Else
            _Statut = enLicenseStatut.ForValidate
        End If
    End Sub

    ''' <summary>
    ''' Replaces this application's row: it deletes every row that matches the hyphen-insensitive
    ''' name, then inserts a new one. The Code is the largest numeric Code plus one, falling back to
    ''' "0" only when the MAX query returns no row. The expiry is written in yyyyMMdd form.
    ''' </summary>
    Public Shared Sub SaveInDb()
        Dim rec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rec.DoQuery("DELETE FROM ""@IXVINOR_LIC"" WHERE REPLACE(""Name"",'-','_')='" & StrClean(_AppName.Replace("-", "_")) & "'")
        rec.DoQuery("select MAX(CAST(""Code"" as int)) from ""@IXVINOR_LIC"" ")
        Dim num As String = "0"
        If Not rec.EoF Then num = CStr((rec.Fields.Item(0).Value + 1).ToString)
        Dim strSQL As String = "INSERT INTO ""@IXVINOR_LIC"" (""Code"", ""Name"", ""U_InstallNr"", ""U_NbUsers"", ""U_Expire"", ""U_Options"", ""U_Signature"") " & _
        "VALUES ( '" & num & "', '" & StrClean(_AppName) & "', '" & StrClean(_InstallNr) & "', " & ValClean(_NbUsers, False, True) & ", '" & Format(_ExpirationDate, "yyyyMMdd") & "', '" & StrClean(_Options) & "', '" & StrClean(_Signature) & "')"
        rec.DoQuery(strSQL)
    End Sub

    ''' <summary>
    ''' Writes the same six keys, in the same section, that LoadFromReg reads; the two methods must
    ''' stay in step.
    ''' </summary>
    Public Shared Sub SaveInReg()
        GlobalSaveSetting(AppName, "Licence", "Name", _AppName, Nothing)
        GlobalSaveSetting(AppName, "Licence", "InstallNr", _InstallNr, Nothing)
        GlobalSaveSetting(AppName, "Licence", "NbUsers", _NbUsers, Nothing)
        GlobalSaveSetting(AppName, "Licence", "ExpirationDate", _ExpirationDate, Nothing)
        GlobalSaveSetting(AppName, "Licence", "Options", _Options, Nothing)
        GlobalSaveSetting(AppName, "Licence", "Signature", _Signature, Nothing)
    End Sub

    ''' <summary>
    ''' Expects the fields separated by CR+LF, then a line starting with "sign=" followed by the
    ''' signature. Everything before that line is verified as received. Only if it verifies are the
    ''' fields copied into the shared state and saved to the chosen store; otherwise it throws and
    ''' nothing is saved.
    ''' </summary>
    Public Shared Sub ImporteLicence(ByVal pDataAvecSign As String, Optional ByVal pSaveIn As en_StorageType = en_StorageType.Database)
        Dim LicenseData As String = pDataAvecSign
        ' A result below 1 rejects both a missing marker (-1) and a marker at position 0, which
        ' would leave no data before it.
        If pDataAvecSign.IndexOf("sign=") < 1 Then Throw New Exception("Invalid license data")
        _Signature = LicenseData.Substring(LicenseData.IndexOf("sign=") + "sign=".Length)
        ' Drops the separator before "sign=", so the verified text does not end in CR+LF. For
        ' example "A\r\nB\r\nsign=XYZ" has the marker at 6, which gives data "A\r\nB" (4
        ' characters) and signature "XYZ".
        LicenseData = LicenseData.Substring(0, LicenseData.IndexOf("sign=") - S.Length)
        If RSAVerifySignature(LicenseData, _Signature) Then
            ' A licence with fewer than six lines makes the index reads below throw. NbUsers and
            ' the expiry are converted from text implicitly, so a value that does not convert also
            ' throws.
            Dim LicDataProp As String() = Split(LicenseData, S)
            AppName = LicDataProp(PosLogiciel)
            _InstallNr = LicDataProp(PosInstallNr)
            _NbUsers = LicDataProp(PosNbUsers)
            _ExpirationDate = LicDataProp(PosExpire)
            _Options = LicDataProp(PosOptions)
        Else
            Throw New Exception("Invalid license data")
        End If

        ' The store written here is the one VerifieImport must then be told to check.
        If pSaveIn = en_StorageType.Database Then
            SaveInDb()
        Else
            SaveInReg()
        End If
    End Sub

    ''' <summary>
    ''' Runs CheckLicense again on the given store and reports the outcome. The SAP client message
    ''' box is used for the database, a Windows message box otherwise. InvalidUser counts as a
    ''' successful validation that still needs users assigned, because that check comes after the
    ''' signature, installation and expiry checks.
    ''' </summary>
    Public Shared Sub VerifieImport(Optional ByVal pSaveIn As en_StorageType = en_StorageType.Database)
        Dim MsgBoxStr As String = ""

        Select Case CheckLicense(pSaveIn)
            Case enLicenseStatut.Valid
                ' Without a company connection CheckLicense skips the installation number check,
                ' so the message says it is still pending.
                If pSaveIn = en_StorageType.Registre AndAlso SBOcomp Is Nothing Then
                    MsgBoxStr = "La licence a été correctement validée. Attention, le numéro d'installation ne pourra être vérifié que lors de la connection aux bases de données SAP."
                Else
                    MsgBoxStr = "La licence a été correctement validée."
                End If
            Case enLicenseStatut.InvalidUser
                MsgBoxStr = "La licence a été correctement validée." & vbCrLf & "Veuillez affecter la licence aux utilisateurs puis relancer " & AppName
            Case Else
                MsgBoxStr = "La licence n'est pas valide."
        End Select

        If MsgBoxStr <> "" Then
            If pSaveIn = en_StorageType.Database Then
                SBOapp.MessageBox(MsgBoxStr)
            Else
                MsgBox(MsgBoxStr, MsgBoxStyle.Exclamation, AppName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the signed text from the loaded values in licence field order and tries two company
    ''' lines: first "*", which is then accepted for any company, then the given company name. The
    ''' date must have been signed in exactly dd/MM/yyyy HH:mm:ss form. For example, install "123",
    ''' app "App" and 5 users give "*" &amp; S &amp; "123" &amp; S &amp; "App" &amp; S &amp; "5"
    ''' &amp; S &amp; date &amp; S &amp; options.
    ''' </summary>
    Private Shared Function IsSignatureValid(Optional ByVal CompanyName As String = Nothing) As Boolean
        Dim Donnee As String = S & _InstallNr & S & _AppName & S & NbUsers.ToString & S & Format(ExpirationDate, "dd/MM/yyyy HH:mm:ss") & S & Options

        If RSAVerifySignature("*" & Donnee, _Signature) Then Return True
        If CompanyName IsNot Nothing Then If RSAVerifySignature(CompanyName & Donnee, _Signature) Then Return True
        Return False
    End Function

    '''<summary>
    ''' Vérification de la présence et de la validité de la licence. Chargement de la licence en mémoire si valide.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function CheckLicense(Optional ByVal pReadFrom As en_StorageType = en_StorageType.Database) As enLicenseStatut

        ' Rec stays Nothing without a company connection. Each later use sits under a check for
        ' that connection or on the Database path, and ExitFn releases it.
        Dim Rec As SAPbobsCOM.Recordset = Nothing
        If SBOcomp IsNot Nothing Then
            Rec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        End If

        Select Case pReadFrom
            Case en_StorageType.Database
                LoadFromDB()
            Case en_StorageType.Registre
                LoadFromReg()
        End Select
        ' An Empty load ends the check at once with Empty.
        If _Statut = enLicenseStatut.Empty Then GoTo ExitFn

        ' Reset so that ForValidate never leaks out; each failing check overwrites it with its own
        ' status before jumping to ExitFn.
        _Statut = enLicenseStatut.Empty

        'Verif de la signature
        If pReadFrom = en_StorageType.Database Then
            ' A signature failing for both "*" and the company name is still tolerated when the
            ' company name contains TEST in any case. A warning is then shown and checking
            ' continues.
            If Not IsSignatureValid(SBOcomp.CompanyName) Then
                If SBOcomp.CompanyName.ToUpper.IndexOf("TEST") >= 0 Then
                    If SBOapp IsNot Nothing Then
                        SBOapp.MessageBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.")
                    Else
                        MsgBox(AppName & " : Base de TEST détectée. Votre licence permet l'utilisation d'une base de test. Cette base de données ne doit pas être utilisée en production.")
                    End If
                Else
                    _Statut = enLicenseStatut.Corrupted
                    GoTo ExitFn
                End If
            End If
        Else
            ' Registry path: the company name is tried only when connected; without a connection
            ' only a "*" licence can verify.
            Dim tmpBool As Boolean = False
            If SBOcomp IsNot Nothing Then
                tmpBool = IsSignatureValid(SBOcomp.CompanyName)
            Else
                tmpBool = IsSignatureValid()
            End If
            If Not tmpBool Then
                _Statut = enLicenseStatut.Corrupted
                GoTo ExitFn
            End If
        End If

        'Verif numero installation
        If SBOcomp IsNot Nothing Then
            ' Test companies skip this check. The id comes from the UI application when present,
            ' otherwise from CINF through the recordset. If CINF returns no row the id stays empty
            ' and the check fails.
            If Not SBOcomp.CompanyName.ToUpper.Contains("TEST") Then
                Dim InstallationId As String = ""
                If (SBOapp IsNot Nothing) Then
                    InstallationId = SBOapp.Company.InstallationId
                Else
                    Rec.DoQuery("select  ""InstallNo""  from CINF ")
                    If Not Rec.EoF Then InstallationId = Rec.Fields.Item(0).Value
                End If
                If InstallationId <> _InstallNr Then
                    _Statut = enLicenseStatut.InvalidInstallNr
                    GoTo ExitFn
                End If
            End If
        End If

        'Verif date expiration
        If ExpirationDate <= Now.AddDays(-1) Then
            _Statut = enLicenseStatut.Expired
            GoTo ExitFn
        End If
        ' Warning on the database path only, when fewer than 15 days remain. CInt rounds the day
        ' count, so it can show 0 or -1 during the last day of grace.
        If (ExpirationDate - Now).TotalDays < 15 AndAlso pReadFrom = en_StorageType.Database Then   'license is valid for less than 15 days
            If SBOapp IsNot Nothing Then
                SBOapp.MessageBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours")
            Else
                MsgBox("Attention la licence de " & AppName & " va expirer dans " & CInt((ExpirationDate - Now).TotalDays).ToString & " jours")
            End If
        End If

        'Verif licence affectée aux utilisateurs
        If pReadFrom = en_StorageType.Database Then
            ' A count of flagged users above NbUsers gives TooManyUsers even if the current user
            ' is flagged. After that, the current user must be among the flagged ones.
            Rec.DoQuery("SELECT Count(*) FROM OUSR WHERE """ & _ZUName_avec_U & """='Y'")
            If Rec.Fields.Item(0).Value > NbUsers Then
                _Statut = enLicenseStatut.TooManyUsers
                GoTo ExitFn
            End If
            Rec.DoQuery("SELECT 1 FROM OUSR WHERE """ & _ZUName_avec_U & """='Y' AND ""USER_CODE""='" & StrClean(SBOcomp.UserName) & "'")
            If Rec.EoF Then
                _Statut = enLicenseStatut.InvalidUser
                GoTo ExitFn
            End If
        End If

        ' Reached only when every check that applies to this store and connection has passed.
        _Statut = enLicenseStatut.Valid

ExitFn:
        ' The recordset is a COM object, so it is released explicitly on every exit path.
        If Not Rec Is Nothing Then Marshal.ReleaseComObject(Rec)

        Return _Statut

    End Function
#End Region

#Region "Frm License"
    ''' <summary>
    ''' Builds the SAP form from the embedded frmLicence.srf. It replaces a fixed image folder path
    ''' with the application path, sets a fresh form uid, applies saved settings, loads the form
    ''' into the client and fills it. Errors go to the status bar and are not rethrown.
    ''' </summary>
    Public Shared Sub ShowFrmLicense()
        ' Static counter gives each opened form its own uid (…Licence1, …Licence2), so several
        ' licence forms can be loaded in one session.
        Static NumFormLic As Int32 = 1
        Dim Xdoc As New XmlDocument
        Dim FormsUID As String

        Try
            FormsUID = "IXVINOR_Licence" & NumFormLic.ToString
            NumFormLic += 1

            Xdoc.Load(SBOTools.GetEmbeddedFile("frmLicence.srf"))
            Xdoc.InnerXml = Xdoc.InnerXml.Replace("E:\Dev\Common_Library\trunk\Images\", AppPath(True))
            Xdoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormsUID
            SBOTools.FormXMLLoadSettings(AppName, Xdoc, True, False)
            SBOTools.SBOapp.LoadBatchActions(Xdoc.InnerXml)
            FrmLicense_Refresh(FormsUID)
        Catch Ex As Exception
            SBOTools.SetStatusBarMessage(AppName & " : ShowFrmLicense : " & Ex.Message & " (Stacktrace=" & Ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes FrmLicServ, then shows it modally.
    ''' </summary>
    Public Shared Sub ShowWindowsFrmLicense()
        Dim frm As New FrmLicServ
        frm.FrmLicServ_Refresh()
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Fills the labels from the company, the client's installation id and the in-memory licence
    ''' state, so call it after loading or importing. Statut is mapped to a French status text.
    ''' </summary>
    Public Shared Sub FrmLicense_Refresh(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items

        CType(oItems.Item("lSociete").Specific, SAPbouiCOM.StaticText).Caption = SBOcomp.CompanyName
        CType(oItems.Item("lInstallNr").Specific, SAPbouiCOM.StaticText).Caption = SBOapp.Company.InstallationId
        CType(oItems.Item("lNbUsers").Specific, SAPbouiCOM.StaticText).Caption = NbUsers.ToString
        CType(oItems.Item("lDateExpir").Specific, SAPbouiCOM.StaticText).Caption = Format(ExpirationDate, "dd/MM/yyyy")
        ' Dark red by default; only Valid switches the colour to green.
        oItems.Item("lStatus").ForeColor = RGB(128, 0, 0)

        Select Case Statut
            Case enLicenseStatut.Valid
                oItems.Item("lStatus").ForeColor = RGB(0, 128, 0)
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Valide"
            Case enLicenseStatut.Empty
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence absente"
            Case enLicenseStatut.Corrupted
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence corrompue"
            Case enLicenseStatut.Expired
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence expirée"
            Case enLicenseStatut.InvalidInstallNr
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Numéro d'installation incorrect"
            Case enLicenseStatut.InvalidUser
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "L'utilisateur n'a pas de licence"
            Case enLicenseStatut.TooManyUsers
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "Licence affectée à trop d'utilisateurs"
            ' ForValidate, meaning loaded but not yet checked, falls here and shows a dash.
            Case Else
                CType(oItems.Item("lStatus").Specific, SAPbouiCOM.StaticText).Caption = "-"
        End Select
        oForm.Title = "Licence " & AppName

    End Sub

    ''' <summary>
    ''' Creates, when absent, the licence user table, its five fields and the per-application flag
    ''' field on OUSR. A failed creation throws with the DI error text. Modif is only ever set to
    ''' True, so a caller can accumulate it across several checks. Each metadata object is released
    ''' after its Add, before the next one is created.
    ''' </summary>
    Public Shared Sub CheckInstall(ByRef Modif As Boolean)
        Dim Err As Int32
        Dim oCompany As SAPbobsCOM.Company = SBOcomp

        If Not SBOTools.UDTExists("IXVINOR_Lic") Then
            Dim UDT As SAPbobsCOM.UserTablesMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            UDT.TableName = "IXVINOR_Lic"
            UDT.TableDescription = "Licences add-ons ZalteRen"
            UDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            Err = UDT.Add : If Err <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_Lic : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDT)
            Modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Lic", "InstallNr") Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Lic"
            UDF.Name = "InstallNr"
            UDF.Description = "Numéro d'installation"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 30
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ 'InstallNr' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Lic", "NbUsers") Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Lic"
            UDF.Name = "NbUsers"
            UDF.Description = "Nombre d'utilisateurs"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' Numeric quantity field; LoadFromDB reads it back into _NbUsers.
            UDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ 'NbUsers' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Lic", "Expire") Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Lic"
            UDF.Name = "Expire"
            UDF.Description = "Date d'expiration"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ 'Expire' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Lic", "Options") Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Lic"
            UDF.Name = "Options"
            UDF.Description = "Options"
            ' Memo type, so the options text is not bound to an alpha field size; Signature uses
            ' the same type.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ 'Options' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If

        If Not SBOTools.UDFExists("IXVINOR_Lic", "Signature") Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Lic"
            UDF.Name = "Signature"
            UDF.Description = "Signature"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ 'Signature' pour la table 'IXVINOR_Lic' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If

        ' Created without "U_"; the column CheckLicense queries is _ZUName_avec_U. Only the value
        ' 'Y' counts as licensed in those queries.
        If Not SBOTools.UDFExists("OUSR", _ZUName_sans_U) Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "OUSR"
            UDF.Name = _ZUName_sans_U
            UDF.Description = "Licence " & AppName
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.Size = 1
            UDF.ValidValues.Value = "Y"
            UDF.ValidValues.Description = "Activée"
            UDF.ValidValues.Add()
            UDF.ValidValues.Value = "N"
            UDF.ValidValues.Description = "Non activée"
            Err = UDF.Add : If Err <> 0 Then Throw New Exception("Impossible de créer le champ '" & _ZUName_sans_U & "' pour la table 'OUSR' : " & oCompany.GetLastErrorDescription)
            Marshal.ReleaseComObject(UDF)
            Modif = True
        End If
    End Sub
#End Region

#Region "WebServices"

    ''' <summary>
    ''' Downloads the licence text for a number and passes it to ImporteLicence. The number is
    ''' lower-cased, stripped of dashes and spaces, and i, l and o become 1, 1 and 0. For example
    ''' "AB-io L" becomes "ab101".
    ''' </summary>
    Public Shared Sub HttpGetLicense(ByVal pNumber As String, Optional ByVal pSaveIn As en_StorageType = en_StorageType.Database)
        Try
            Dim FormatedLicNumber As String = pNumber.ToLower.Replace("-", "").Replace(" ", "").Replace("i", "1").Replace("l", "1").Replace("o", "0")

            '+ http url
            Dim Req As HttpWebRequest = WebRequest.Create(BaseURL & "data/" & FormatedLicNumber)
            Req.Timeout = 10000
            Dim Rep As HttpWebResponse = Req.GetResponse
            ' Decoded as ISO-8859-1 and trimmed; any character that changes on the way breaks
            ' signature verification.
            Dim datareceipt As New StreamReader(Rep.GetResponseStream, Encoding.GetEncoding("iso-8859-1"))
            Dim Licensedata As String = datareceipt.ReadToEnd().Trim()

            ImporteLicence(Licensedata, pSaveIn)
        Catch E As Exception
            ' A 404 from GetResponse raises an exception whose message contains "404", which is
            ' reported as an invalid number. Any other error is rethrown with the same message.
            If E.Message.Contains("404") Then
                Throw New Exception("Numéro de licence invalide")
            Else
                Throw New Exception(E.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends a licence or demo request by GET, with the values concatenated into the URL as given.
    ''' It returns True only when the trimmed reply is exactly "Ok".
    ''' </summary>
    Public Shared Function SndDemande(ByVal EMail As String, Optional ByVal Demo As Boolean = False) As Boolean
        Dim SearchString As String = BaseURL & "reqlic.php?e=" & EMail & "&a=" & AppName & "&c=" & SBOcomp.CompanyName & "&i=" & SBOapp.Company.InstallationId & "&d="
        Dim DemoStr = ""
        If Demo Then DemoStr = "Y" Else DemoStr = "N"
        Dim Req As HttpWebRequest = WebRequest.Create(SearchString & DemoStr)
        Req.Timeout = 10000
        Dim Rep As HttpWebResponse = Req.GetResponse
        Dim datareceipt As New StreamReader(Rep.GetResponseStream)
        Dim RetString As String = datareceipt.ReadToEnd().Trim()
        Return (RetString = "Ok")
    End Function

    ''' <summary>
    ''' Same request without a company connection: the company is sent as "*", the wildcard company
    ''' line IsSignatureValid accepts, and the caller supplies the installation id.
    ''' </summary>
    Public Shared Function SndServiceDemande(ByVal EMail As String, ByVal installationId As String, Optional ByVal Demo As Boolean = False) As Boolean
        Dim SearchString As String = BaseURL & "reqlic.php?e=" & EMail & "&a=" & AppName & "&c=*&i=" & installationId & "&d="
        Dim DemoStr = ""
        If Demo Then DemoStr = "Y" Else DemoStr = "N"
        Dim Req As HttpWebRequest = WebRequest.Create(SearchString & DemoStr)
        Req.Timeout = 10000
        Dim Rep As HttpWebResponse = Req.GetResponse
        Dim datareceipt As New StreamReader(Rep.GetResponseStream)
        Dim RetString As String = datareceipt.ReadToEnd().Trim()
        Return (RetString = "Ok")
    End Function
#End Region

#Region "Button click"


#Region "Frm License"
    ''' <summary>
    ''' Handles clicks only after the action (BeforeAction False), by item uid; item "2" ends the
    ''' whole application.
    ''' </summary>
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction = False AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
            If pEvent.ItemUID = "bActiver" Then bValider_Click(pFormUID)
            If pEvent.ItemUID = "bParcourir" Then bParcourir_Click(pFormUID)
            If pEvent.ItemUID = "bImporter" Then bImporter_Click(pFormUID)
            If pEvent.ItemUID = "bDemande" Then bDemande_Click(pFormUID)
            If pEvent.ItemUID = "bDemo" Then bDemo_Click(pFormUID)
            If pEvent.ItemUID = "2" Then Application.Exit()
        End If

    End Sub
    ''' <summary>
    ''' The 32-character minimum is checked before normalisation, so dashes and spaces count toward
    ''' it. The licence is then imported into the database, the form refreshed and a fresh check
    ''' reported.
    ''' </summary>
    Private Shared Sub bValider_Click(ByVal pFormUID As String)
        Try
            Dim NumLicence As String = CType(SBOforms.Item(pFormUID).Items.Item("tLicNumber").Specific, SAPbouiCOM.EditText).Value
            If NumLicence.Length < 32 Then
                SBOapp.MessageBox("Numéro de licence invalide")
                Exit Sub
            End If
            LicenseLib.HttpGetLicense(NumLicence)
            FrmLicense_Refresh(pFormUID)
            LicenseLib.VerifieImport()
        Catch Ex As Exception
            SBOapp.MessageBox(Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows an animated hint bubble, then opens a file dialog and writes the chosen path into
    ''' tLicFile for bImporter_Click.
    ''' </summary>
    Private Shared Sub bParcourir_Click(ByVal pFormUID As String)
        Dim ofd As Windows.Forms.OpenFileDialog
        Dim f As New frmMessageBulle
        f.frmMessageBulle_Load(Nothing, Nothing)
        f.OpaciteNominale = 128
        f.SetOpacite(0)
        f.Top = Screen.PrimaryScreen.WorkingArea.Height - f.Height - 100
        f.Left = (((Screen.PrimaryScreen.WorkingArea.Width - f.Width) / 2) - 200)
        f.SetInfos("Veuillez sélectionner le fichier de licence")
        f.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - f.Width) / 2, Screen.PrimaryScreen.WorkingArea.Height - f.Height - 100, 3)
        f.GoUp()
        f.TopMost = True
        f.Show()
        ' 91 passes of 10 ms, about 0.9 s of message pumping, so the bubble can animate before the
        ' modal dialog blocks.
        For i As Int32 = 0 To 90
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
        ofd = New Windows.Forms.OpenFileDialog
        ofd.Title = "Sélection le fichier de licence"
        ofd.Filter = "Tous les fichiers (*.*)|*.*"
        ofd.AutoUpgradeEnabled = False
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            CType(SBOforms.Item(pFormUID).Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value = ofd.FileName
            ofd.Dispose()
            f.GoAway()
        End If
    End Sub
    ''' <summary>
    ''' Reads the file named in tLicFile and imports it into the database. Any error, signature
    ''' failures included, is shown in a message box.
    ''' </summary>
    Private Shared Sub bImporter_Click(ByVal pFormUID As String)
        Try
            Dim LicData As String = FileRead(CType(SBOforms.Item(pFormUID).Items.Item("tLicFile").Specific, SAPbouiCOM.EditText).Value, False, True, Nothing, True)
            ImporteLicence(LicData)
            FrmLicense_Refresh(pFormUID)
            LicenseLib.VerifieImport()
        Catch Ex As Exception
            SBOapp.MessageBox(Ex.Message)
        End Try
    End Sub
    Private Shared Sub bDemande_Click(ByVal pFormUID As String)
        Try
            Dim EMail As String = CType(SBOforms.Item(pFormUID).Items.Item("tEmailDmd").Specific, SAPbouiCOM.EditText).Value
            ' The address only has to contain both "@" and "." somewhere. bDemo_Click applies the
            ' same test to its own field and sends the request with the demo flag.
            If EMail.Contains("@") And EMail.Contains(".") Then
                If SndDemande(EMail) Then
                    SBOapp.MessageBox("Demande envoyée.")
                Else
                    SBOapp.MessageBox("Une erreur s'est produite lors de la demande.")
                End If
            Else
                SBOapp.MessageBox("Adresse email incorrecte.")
            End If
        Catch Ex As Exception
            SBOapp.MessageBox("Un exception s'est produite lors de la demande : " & Ex.Message)
        End Try
    End Sub
    Private Shared Sub bDemo_Click(ByVal pFormUID As String)
        Try
            Dim EMail As String = CType(SBOforms.Item(pFormUID).Items.Item("tEMailDemo").Specific, SAPbouiCOM.EditText).Value
            If EMail.Contains("@") And EMail.Contains(".") Then
                If SndDemande(EMail, True) Then
                    SBOapp.MessageBox("Demande envoyée.")
                Else
                    SBOapp.MessageBox("Une erreur s'est produite lors de la demande.")
                End If
            Else
                SBOapp.MessageBox("Adresse email incorrecte.")
            End If
        Catch Ex As Exception
            SBOapp.MessageBox("Un exception s'est produite lors de la demande : " & Ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class
