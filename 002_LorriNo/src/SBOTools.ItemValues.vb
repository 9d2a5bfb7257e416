Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices

Imports System.Windows.Forms
Imports System.Xml.XPath
Imports System.Threading

Imports ADODB

Partial Public Class SBOTools

#Region "Declaration des variables"


#End Region

#Region "Application de le valeur"
#Region "Getters Values"
    ''' <summary>
    ''' Recupere la valeur de l'objet indiqué.
    ''' </summary>
    Public Shared Function GetValItem(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Dim oItem As SAPbouiCOM.Item = Nothing

        Try
            oItem = SBOforms.Item(pFormUID).Items.Item(pItemUID)
            ' Item types not listed here return "". A failure also returns "", so an empty result
            ' does not show whether the field was empty, unsupported or missing.
            Select Case oItem.Type
                Case SAPbouiCOM.BoFormItemTypes.it_STATIC
                    Return GetValStaticText(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_EDIT
                    Return GetValEditText(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_BUTTON
                    Return GetValButton(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_CHECK_BOX
                    ' The Boolean result is converted implicitly, so the caller gets "True" or
                    ' "False".
                    Return GetValCheckBox(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX
                    Return GetValComboBox(pFormUID, pItemUID)
                Case SAPbouiCOM.BoFormItemTypes.it_OPTION_BUTTON
                    Return GetValOption(pFormUID, pItemUID)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Renvoie la valeur de la zone de saisie
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID de l'object de saisie concerné</param>
    Public Shared Function GetValEditText(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Try
            Dim lText As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return lText.Value.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Renvoie le texte du statictext
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID de l'object concerné</param>
    Public Shared Function GetValStaticText(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Try
            Dim lText As SAPbouiCOM.StaticText = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return lText.Caption.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Renvoi la légende du bouton
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID du bouton cocnerné</param>
    Public Shared Function GetValButton(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Try
            Dim lBtn As SAPbouiCOM.Button = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return lBtn.Caption.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Renvoie la valeur selectionnée dans la liste
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire contenant le composant</param>
    ''' <param name="pItemUID">UID du composant à traiter</param>
    ''' <returns>Retourne la valeur selectionnée dans la liste</returns>
    Public Shared Function GetValComboBox(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Try
            Dim lCB As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' Selected is Nothing when no entry is chosen. That case returns "" instead of failing
            ' on .Value.
            If lCB.Selected Is Nothing Then
                Return ""
            Else
                Return lCB.Selected.Value
            End If
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Renvoie la valeur de la case à cocher
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire cocnerné</param>
    ''' <param name="pItemUID">UID du composant concerné</param>
    ''' <returns>Retourne True si la case est cochée ou False si elle est non cochée ou une erreur est générée</returns>
    Public Shared Function GetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String) As Boolean

        Try
            Dim lCB As SAPbouiCOM.CheckBox = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            Return lCB.Checked
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' False is also the result when the item cannot be read, so an error looks the same as
            ' an unchecked box.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Renvoie le contenu de la source de donnée associée au bouton radio sélectionné
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID du bouton radio concerné</param>
    ''' <returns>Renvoie la contenu de la source de données du bouton radio sélectionné</returns>
    Public Shared Function GetValOption(ByVal pFormUID As String, ByVal pItemUID As String) As String

        Try
            Dim lOptBut As SAPbouiCOM.OptionBtn = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' The value comes from the user data source bound to the button, which all buttons in
            ' the same group share. The result is therefore the value of the group's current
            ' choice, not of this button alone.
            Return SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(lOptBut.DataBind.Alias).Value.ToString
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Récupere la valeur dans la source de données indiquée
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pBindAlias">Alias de la source de données concernée</param>
    ''' <returns>Renvoie la valeur de la source de données au format String</returns>
    Public Shared Function GetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, Optional ByVal pShowError As Boolean = True) As String

        Try
            Return SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).Value.ToString
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = "SBOTools.GetValDataSource(" + pFormUID + "," + pBindAlias + ")"
            ' Passing pShowError False lets callers probe for a data source silently and check
            ' LastErrorString afterwards.
            If pShowError Then StatusBarSetText(LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return ""
        End Try

    End Function
#End Region

#Region "Setters Values"

    ''' <summary>
    ''' Applique une valeur dans une zone de saisie 
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID de l'object de saisie concerné</param>
    ''' <param name="pStr">Valeur à appliquer dans la zone de saisie</param>
    ''' <param name="UseAsyncMethod">Variable indiquant s'il faut utiliser la procédure asynchrone. Option fortement recommandée pour éviter les bug liés à l'utilisation des focus sous SBO 9.2 et plus</param>
    Public Shared Overloads Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pStr As String, Optional ByVal UseAsyncMethod As Boolean = False)

        Try
            ' In the async path the value is written on a new thread after this method returns.
            ' The Try here covers only starting the thread, so a failure inside SetVal is not
            ' reported by this method.
            If UseAsyncMethod Then
                ' Utilisation de la methode asynchrone - VOIR Classe clsAsynchronous
                Dim Ct As clsAsynchronous = New clsAsynchronous
                Ct.FormUID = pFormUID
                Ct.ItemUID = pItemUID
                Ct.Val = pStr
                Dim t As New Threading.Thread(AddressOf Ct.SetVal)
                t.Start()
            Else
                Dim lText As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
                lText.Value = pStr
            End If

        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
    ''' <summary>
    ''' Applique une valeur dans une cellule matricielle (option de délai ajoutée en fin de procedure ; VOIR clsAsynchronous DelayBeforeSet)
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID de l'object de saisie concerné</param>
    ''' <param name="pColUID">UID de la colonne concernée</param>
    ''' <param name="pRowUID">Index de la ligne</param>
    ''' <param name="pStr">VAleur a appliquer dans la cellule</param>
    ''' <param name="UseAsyncMethod">Variable indiquant s'il faut utiliser la procédure asynchrone. Option fortement recommandée pour éviter les bug liés à l'utilisation des focus sous SBO 9.2 et plus</param>
    ''' <param name="AsyncDelay">Temps d'attente en Millisecondes.</param>
    Public Shared Overloads Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pColUID As String, ByVal pRowUID As Integer, ByVal pStr As String, Optional ByVal UseAsyncMethod As Boolean = False, Optional ByVal AsyncDelay As Long = 0)

        Try
            ' The same async rule applies here. In addition, AsyncDelay is handed to
            ' DelayBeforeSet, which by the summary is a wait in milliseconds.
            If UseAsyncMethod Then
                ' Utilisation de la methode asynchrone - VOIR Classe clsAsynchronous
                Dim Ct As clsAsynchronous = New clsAsynchronous
                Ct.FormUID = pFormUID
                Ct.ItemUID = pItemUID
                Ct.ColUID = pColUID
                Ct.RowUID = pRowUID
                Ct.Val = pStr
                Ct.DelayBeforeSet = AsyncDelay
                Dim t As New Threading.Thread(AddressOf Ct.SetVal)
                t.Start()
            Else
                ' pRowUID is passed straight to Cells.Item as the row index of the matrix cell.
                Dim lText As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pColUID).Cells.Item(pRowUID).Specific
                lText.Value = pStr
            End If

        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
    ''' <summary>
    ''' Affecte une valeur à la case à cocher suivant le paramétrage
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire cocnerné</param>
    ''' <param name="pItemUID">UID du composant concerné</param>
    ''' <param name="pVal">Booleen indiquand si la case doit être cochée (True) ou non (False)</param>
    Public Shared Overloads Sub SetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As Boolean)

        Try
            Dim lCB As SAPbouiCOM.CheckBox = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            lCB.Checked = pVal
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
    ''' <summary>
    ''' Sélectionne le bouton radio dont la valeur associée est égale à la valeur passée en paramètre.
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID du bouton radio concerné</param>
    ''' <param name="pVal">Valeur à associer au bouton radio</param>
    Public Shared Overloads Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As String)

        Try
            Dim lBtnRad As SAPbouiCOM.OptionBtn = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            ' The button is selected only when pVal equals its ValOn. Any other value sets
            ' Selected to False.
            lBtnRad.Selected = (pVal = lBtnRad.ValOn)
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
    ''' <summary>
    ''' Sélectionne/Déséléctionne le bouton radio selon la valeur du booléen passé en paramètre
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pItemUID">UID du bouton radio concerné</param>
    ''' <param name="pVal">Boléen indiquant si le bouton radio doit être sélectionné ou non</param>
    Public Shared Overloads Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As Boolean)

        Try
            Dim lBtnRad As SAPbouiCOM.OptionBtn = SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific
            lBtnRad.Selected = pVal
        Catch ex As Exception
            StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
    ''' <summary>
    ''' Injecte une valeur dans la source de données spécifiée. La conversion du format de la valeur se fait en fonction du type de la source de données
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire concerné</param>
    ''' <param name="pBindAlias">Alias de la source de données concernée</param>
    ''' <param name="pValue">Valeur à insérer dans la source de données</param>
    Public Shared Sub SetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, ByVal pValue As Object, Optional ByVal pShowError As Boolean = True)
        Dim oobob As SAPbobsCOM.SBObob = Nothing
        Dim oRset As SAPbobsCOM.Recordset = Nothing
        Try
            ' The data type of the source decides how the value is written. Text, date and percent
            ' sources take pValue as it is through ValueEx.
            Select Case SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).DataType
                Case SAPbouiCOM.BoDataType.dt_DATE, SAPbouiCOM.BoDataType.dt_LONG_TEXT, SAPbouiCOM.BoDataType.dt_SHORT_TEXT, SAPbouiCOM.BoDataType.dt_PERCENT
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = pValue
                Case SAPbouiCOM.BoDataType.dt_SHORT_NUMBER
                    'Rien associer ???
                Case Else
                    ' The remaining numeric types are formatted with price precision by
                    ' Format_MoneyToString. The result comes back as a Recordset whose first field
                    ' holds the formatted text.
                    oobob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
                    oRset = oobob.Format_MoneyToString(pValue, SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Price)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = oRset.Fields.Item(0).Value.ToString
            End Select
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = "SBOTools.SetValDataSource(" & pFormUID & "," & pBindAlias & "," & pValue.ToString & ")"
            If pShowError Then StatusBarSetText(LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            If oobob IsNot Nothing Then Marshal.ReleaseComObject(oobob)
            If oRset IsNot Nothing Then Marshal.ReleaseComObject(oRset)
        End Try
    End Sub

#End Region
#End Region

#Region "Fonctions utiles"
    ''' <summary>
    ''' Transforme une chaine de caractére en Double selon les paramètres régionaux de SBO
    ''' </summary>
    ''' <param name="pStr">String à transformer</param>
    ''' <returns>Retourne un double de la valeur</returns>
    Public Shared Function SBOVal(ByVal pStr As String) As Double
        ' These cached values are read from OADM on the first call only and kept for the life of
        ' the process, so a later change to the company separators is not picked up until the
        ' add-on restarts.
        Static lInit As Boolean = False
        Static lThousSep As String = ""
        Static lDecSep As String = ""

        Static lHasExpectedSep As Boolean = False
        Static lHasThousSep As Boolean = False

        If Not lInit Then

            ' Récupération du séparateur décimal dans OADM 
            Dim lSRecordset As SAPbobsCOM.Recordset
            lSRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lSRecordset.DoQuery("SELECT ""ThousSep"", ""DecSep"" FROM ""OADM""")

            If Not lSRecordset.EoF Then

                lThousSep = lSRecordset.Fields.Item("ThousSep").Value
                lDecSep = lSRecordset.Fields.Item("DecSep").Value

            End If

            ' A space thousands separator needs no stripping, because Val already skips blanks, so
            ' "1 234" gives 1234.
            If lThousSep <> "" AndAlso lThousSep <> " " Then lHasThousSep = True
            If lDecSep <> "." Then lHasExpectedSep = True

            lInit = True

            Marshal.ReleaseComObject(lSRecordset)

        End If

        If lHasThousSep Then

            If lHasExpectedSep Then
                ' The thousands separator must be stripped before the decimal separator becomes
                ' ".". With ThousSep "." and DecSep ",", "1.234,56" becomes "1234,56" and then
                ' "1234.56", giving 1234.56. In the reverse order, the new "." would be stripped
                ' as a thousands separator.
                Return Val(pStr.Replace(lThousSep, "").Replace(lDecSep, "."))
            Else
                Return Val(pStr.Replace(lThousSep, ""))
            End If

        Else

            If lHasExpectedSep Then
                Return Val(pStr.Replace(lDecSep, "."))
            Else
                ' Val reads only "." as the decimal point and stops at the first character it
                ' cannot use. Non-numeric input therefore gives 0 rather than an error.
                Return Val(pStr)
            End If

        End If

    End Function
    ''' <summary>
    ''' Converts a Double to text using the company decimal separator, the reverse of SBOVal. The
    ''' separator is cached on the first call in the same way.
    ''' </summary>
    Public Shared Function SBOStr(ByVal pVal As Double) As String
        Static lInit As Boolean = False
        Static lDecSep As String = ""
        Static lHasExpectedSep As Boolean = False
        If Not lInit Then
            ' Récupération du séparateur décimal dans OADM 
            Dim lSRecordset As SAPbobsCOM.Recordset
            lSRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lSRecordset.DoQuery("SELECT ""DecSep"" FROM ""OADM""")

            If Not lSRecordset.EoF Then
                lDecSep = lSRecordset.Fields.Item("DecSep").Value
            End If

            If lDecSep <> "." Then lHasExpectedSep = True

            lInit = True
            Marshal.ReleaseComObject(lSRecordset)
        End If

        If lHasExpectedSep Then
            ' Str always writes "." as the decimal point and puts a leading space before
            ' non-negative numbers, which Trim removes. With DecSep ",", 1234.5 gives "1234,5". No
            ' thousands separator is ever inserted.
            Return (Str(pVal).Replace(".", lDecSep).Trim)
        Else
            Return (Str(pVal).Trim)
        End If
    End Function
    ''' <summary>
    ''' Efface le contenu d'une liste déroulante
    ''' </summary>
    Public Shared Sub ClearComboBox(ByVal pComboBox As SAPbouiCOM.ComboBox)
        _ClearCombo(pComboBox)
    End Sub
    ''' <summary>
    ''' Efface le contenu d'une cellule matricielle de liste déroulante
    ''' </summary>
    Public Shared Sub ClearComboBoxColumn(ByVal pComboBox As SAPbouiCOM.ComboBoxColumn)
        _ClearCombo(pComboBox)
    End Sub

    ''' <summary>
    ''' Efface le contenue d'une liste déroulante liée a une Grille Matricielle
    ''' </summary>
    ''' <param name="pButtonCombo">Liste cible</param>
    Public Shared Sub ClearButtonCombo(ByVal pButtonCombo As SAPbouiCOM.ButtonCombo)
        _ClearCombo(pButtonCombo)
    End Sub

    ''' <summary>
    ''' Takes Object and is late-bound, so it accepts ComboBox, ComboBoxColumn and ButtonCombo
    ''' alike. This needs Option Strict Off in this file.
    ''' </summary>
    Private Shared Sub _ClearCombo(ByVal pCombo As Object)
        Dim liIdx As Long
        Dim lValidValues As Object
        lValidValues = pCombo.ValidValues
        ' The count is read once, before the loop starts. Each pass removes index 0, so the index
        ' never goes past the shrinking list. An empty list runs no passes.
        For liIdx = lValidValues.Count - 1 To 0 Step -1
            lValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Next
        lValidValues = Nothing
    End Sub
    ''' <summary>
    ''' Récupérer la série par defaut de l'utilisateur pour un type de document
    ''' </summary>
    ''' <param name="TypeDoc">Type de document SAP</param>
    ''' <returns>Retourne l'index de la série par défault de l'utilisateur connecté pour le document concerné</returns>
    Public Shared Function GetDefaultSerie(ByVal TypeDoc As SAPbobsCOM.BoObjectTypes) As Integer
        Dim sCmp As SAPbobsCOM.Company = SBOcomp
        Dim serviceSeries As SAPbobsCOM.SeriesService
        Dim seriesParams As SAPbobsCOM.Series
        Dim docType As SAPbobsCOM.DocumentTypeParams

        serviceSeries = CType(sCmp.GetCompanyService().GetBusinessService(SAPbobsCOM.ServiceTypes.SeriesService), SAPbobsCOM.SeriesService)
        seriesParams = CType(serviceSeries.GetDataInterface(SAPbobsCOM.SeriesServiceDataInterfaces.ssdiSeries), SAPbobsCOM.Series)
        docType = CType(serviceSeries.GetDataInterface(SAPbobsCOM.SeriesServiceDataInterfaces.ssdiDocumentTypeParams), SAPbobsCOM.DocumentTypeParams)

        docType.Document = TypeDoc
        seriesParams = serviceSeries.GetDefaultSeries(docType)

        Return seriesParams.Series
    End Function
    '''--------------------------------------------------------------------------------------
    ''' <summary>Obtenir l'intitulé de série, utilisation laborieuse du SDK de SBO</summary>
    ''' <param name="pSerieNum">Paramètre réél de numéro de Série utilisateur</param>
    ''' <param name="pObjectType">Type de document SAP</param>
    ''' <returns>Return an intitulé de série </returns>
    Public Shared Function GetIntituleSerie(ByVal pSerieNum As Integer, Optional ByVal pObjectType As SAPbobsCOM.BoObjectTypes = -1) As String


        Dim vReturnSeriesName As String
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' An object type of -1 means the series number alone is matched, for any document type.
        If pObjectType = -1 Then
            oRS.DoQuery("SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""Series""=" & pSerieNum.ToString)
        Else
            oRS.DoQuery("SELECT ""SeriesName"" FROM ""NNM1"" WHERE ""ObjectCode""=" & CInt(pObjectType).ToString & " AND ""Series""=" & pSerieNum.ToString)
        End If

        ' If no series matches, the result is "N/A", not an empty string.
        If oRS.EoF Then
            vReturnSeriesName = "N/A"
        Else
            vReturnSeriesName = oRS.Fields.Item("SeriesName").Value
        End If

        Marshal.ReleaseComObject(oRS)
        Return vReturnSeriesName

    End Function
    ''' <summary>Retourne le numéro d'unité définie dans SAP</summary>
    ''' <param name="pStrUnite">Libellé de l'unité</param>
    ''' <param name="pLike">
    ''' Si présent mais non évaluation comme False, cela traduira l'expression LIKE, sinon equal.
    ''' </param>
    ''' <returns>Retourne la valeur numérique de l'unité ou -1 sinon</returns>
    Public Shared Function GetUnitCode(ByVal pStrUnite As String, Optional ByVal pLike As Boolean = False) As Integer

        Dim vReturnUnitCode As Integer
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike Then
            ' Doubling single quotes keeps the name inside the SQL string literal, so "d'eau" is
            ' sent as 'd''eau'. With pLike, the caller's % and _ act as wildcards.
            oRS.DoQuery("SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply"" LIKE '" & Replace(pStrUnite, "'", "''") & "'")
        Else
            oRS.DoQuery("SELECT ""UnitCode"" FROM ""OWGT"" WHERE ""UnitDisply""='" & Replace(pStrUnite, "'", "''") & "'")
        End If

        ' If no unit matches, the result is -1. If several match, the first row is used.
        If oRS.EoF Then
            vReturnUnitCode = -1
        Else
            vReturnUnitCode = oRS.Fields.Item("UnitCode").Value
        End If

        Marshal.ReleaseComObject(oRS)
        Return vReturnUnitCode
    End Function
    ''' <summary>
    ''' Récupérer l'identifiant d'une liste de prix
    ''' </summary>
    ''' <param name="pIntitule">Libelle de la liste de prix</param>
    ''' <returns>Index de base O de la liste de prix dans SBO 
    ''' <para>-1 : erreur d'index</para>
    ''' </returns>
    ''' <remarks>
    ''' Conversion de l'index de SBO
    ''' </remarks>
    Public Shared Function GetListNum(ByVal pIntitule As String, Optional ByVal pLike As Boolean = False) As Integer

        Dim rs As SAPbobsCOM.Recordset

        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pLike Then
            ' The name passes through StrClean before it goes into the SQL literal. With pLike,
            ' any % or _ left in the name acts as a wildcard.
            rs.DoQuery("SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" LIKE '" & ObsaTix.Objets.StrClean(pIntitule) & "'")
        Else
            rs.DoQuery("SELECT ""ListNum"" FROM ""OPLN"" WHERE ""ListName"" = '" & ObsaTix.Objets.StrClean(pIntitule) & "'")
        End If

        ' If no price list matches, the result is -1. If several match, the first row returned is
        ' used.
        If rs.EoF() Then
            GetListNum = -1
        Else
            ' ListNum is stored starting at 1 and is returned starting at 0, so ListNum 3 gives 2.
            GetListNum = rs.Fields.Item(0).Value - 1
        End If

        Marshal.ReleaseComObject(rs)

    End Function
 
#End Region

End Class
