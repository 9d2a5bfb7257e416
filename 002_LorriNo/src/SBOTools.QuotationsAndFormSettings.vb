' Duplicates sales quotations through the SAPbobsCOM XML round trip, persists and restores
' SAPbouiCOM form state, position and size, and provides a few system helpers. A quotation is
' exported as XML, stripped of fields the target must assign itself, read into a new document and
' added. Form layout is kept per form type under "FormsStates" and "FormsSettings" keys, in either
' global or local storage. FormSaveSettings writes the keys, and FormLoadSettings or
' FormXMLLoadSettings read them back, so the save and load calls for a form must use the same
' pAppName and the same global/local choice.
Imports ObsaTix.Objets

Partial Public Class SBOTools

#Region "Documents"

  ''' <summary>
  ''' Copies the quotation with this DocEntry into a new quotation and returns the new DocEntry, or
  ''' "" on failure with LastErrorNum and LastErrorString set. Because VB picks the overload by
  ''' argument type, a String argument lands here and an Integer goes to the DocNum overload below.
  ''' </summary>
  Public Shared Function DuplicateClosedQuotations(ByVal pDocEntry As String, _
                                         Optional ByVal pNewSouche As Integer = -1, _
                                         Optional ByVal pInitDate As Boolean = False) As String

    Dim oTargetDoc As SAPbobsCOM.Documents
    Dim oSourceDoc As SAPbobsCOM.Documents
    Dim oDocXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode
    Dim vNewKey As String

    ' Set before any work, so every error path below reports against this call.
    LastErrorSource = "DuplicateClosedQuotations(" & pDocEntry & ", " & pNewSouche.ToString & ")"

    oSourceDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
    oTargetDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)

    ' On a missing source, LastErrorNum is 0 here, while the DocNum overload uses -1. Both COM
    ' objects are released before the early return.
    If Not oSourceDoc.GetByKey(CInt(pDocEntry)) Then
      LastErrorNum = 0
      LastErrorString = "Devis " & pDocEntry & " inaccessible."
      Marshal.ReleaseComObject(oSourceDoc)
      Marshal.ReleaseComObject(oTargetDoc)
      Return ""
    End If

    ' Import mode and string output must be set before GetAsXML so the exported XML can later be
    ' fed back through Browser.ReadXml.
    SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
    SBOcomp.XMLAsString = True

    oDocXML.InnerXml = oSourceDoc.GetAsXML

    ' The remaining removals target single header fields that Add must derive itself rather than
    ' copy from the source.
    XMLRemoveReadOnly(oDocXML, "Documents", "/BOM/BO", Nothing)

    oDocXML.SelectSingleNode("//row").RemoveChild(oDocXML.SelectSingleNode("//DocumentSubType"))
    oDocXML.SelectSingleNode("//row").RemoveChild(oDocXML.SelectSingleNode("//WareHouseUpdateType"))
    oDocXML.SelectSingleNode("//row").RemoveChild(oDocXML.SelectSingleNode("//NumberOfInstallments"))

    ' -1 is the "keep the source series" sentinel; any other value overwrites the Series text.
    If pNewSouche <> -1 Then
      oDocXML.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString
    End If

    oDocXML.SelectSingleNode("//row").RemoveChild(oDocXML.SelectSingleNode("//SalesPersonCode"))

    ' When the source was numbered automatically ("tNO"), DocNum is dropped so the target gets a
    ' fresh number. A handwritten number is kept as is.
    If oDocXML.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then
      oDocXML.SelectSingleNode("//row").RemoveChild(oDocXML.SelectSingleNode("//DocNum"))
    End If

    ' Each line loses LineNum and LineStatus, so the copy gets its own line numbering and does not
    ' carry the source line status. These nodes are checked for presence first because not every
    ' row has to contain them.
    For Each oNode In oDocXML.SelectNodes("/BOM/BO/Document_Lines/row")
      If Not oNode.SelectSingleNode("LineNum") Is Nothing Then oNode.RemoveChild(oNode.SelectSingleNode("LineNum"))
      If Not oNode.SelectSingleNode("LineStatus") Is Nothing Then oNode.RemoveChild(oNode.SelectSingleNode("LineStatus"))
    Next

    ' The export settings are set again before ReadXml so the import reads the same format that
    ' was exported.
    SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
    SBOcomp.XMLAsString = True

    oTargetDoc.Browser.ReadXml(oDocXML.OuterXml, 0)

    ' When pInitDate is set, all three dates are reset to the current time, overriding the copied
    ' values.
    If pInitDate Then
      oTargetDoc.DocDate = Now
      oTargetDoc.DocDueDate = Now
      oTargetDoc.TaxDate = Now
    End If

    ' Add returns 0 on success, and GetNewObjectKey then yields the new DocEntry. On failure the
    ' company's last error is copied into the shared error fields.
    If oTargetDoc.Add = 0 Then
      vNewKey = SBOcomp.GetNewObjectKey()
    Else
      SBOcomp.GetLastError(LastErrorNum, LastErrorString)
      ' The rejected XML is written to dbg_qut_xml.xml in the temp folder so the failing payload
      ' can be inspected; each failure overwrites it.
      oDocXML.Save(IO.Path.GetTempPath() & "dbg_qut_xml.xml")

      vNewKey = ""
    End If

    Marshal.ReleaseComObject(oSourceDoc)
    Marshal.ReleaseComObject(oTargetDoc)

    Return vNewKey

  End Function

  ''' <summary>
  ''' Same duplication, keyed by DocNum instead of DocEntry: DocNum is resolved to DocEntry, the
  ''' String overload does the copy, and the new document's DocNum is read back and returned. The
  ''' result is "" when any step fails.
  ''' </summary>
  Public Shared Function DuplicateClosedQuotations(ByVal pDocNum As Integer, _
                                         Optional ByVal pNewSouche As Integer = -1, _
                                         Optional ByVal pInitDate As Boolean = False) As String

    Dim oRS As SAPbobsCOM.Recordset
    Dim vDocEntry As String
    Dim vDocNum As String

    oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

    ' This runs as a single recordset query; if several quotations shared this DocNum, the first
    ' row returned would be used.
    oRS.DoQuery("SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & ObsaTix.Objets.StrClean(pDocNum))

    If oRS.EoF Then
      LastErrorSource = "DuplicateClosedQuotations(pDocNum=" & pDocNum & ")"
      LastErrorString = "Devis N°" & pDocNum & " introuvable."
      LastErrorNum = -1
      Marshal.ReleaseComObject(oRS)
      Return ""
    End If

    vDocEntry = oRS.Fields.Item("DocEntry").Value.ToString()

    ' vDocEntry is a String, so this calls the DocEntry overload rather than recursing. That
    ' overload has already set the error fields when it returns "".
    vDocEntry = DuplicateClosedQuotations(vDocEntry, pNewSouche, pInitDate)

    If vDocEntry = "" Then
      Marshal.ReleaseComObject(oRS)
      Return ""
    End If

    ' vDocEntry here is the key returned by Add, so it is concatenated directly into the query.
    oRS.DoQuery("SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & vDocEntry)

    If oRS.EoF Then
      LastErrorSource = "DuplicateClosedQuotations(pDocNum=" & pDocNum & ")"
      LastErrorString = "Nouvau devis DocEntry=" & vDocEntry & " introuvable."
      LastErrorNum = -1
      Marshal.ReleaseComObject(oRS)
      Return ""
    End If

    vDocNum = oRS.Fields.Item("DocNum").Value

    Marshal.ReleaseComObject(oRS)

    Return vDocNum

  End Function

#End Region

#Region "Contact & realations"

  ''' <summary>
  ''' Sets the ONNM AutoKey for ObjectCode '190' to one more than the highest OCTR ContractID. For
  ''' example, if the maximum ContractID is 57, AutoKey becomes 58. It returns False with the error
  ''' fields filled if the query throws.
  ''' </summary>
  Public Shared Function CorrectServiceContractNextKey() As Boolean

    Dim oRS As SAPbobsCOM.Recordset = Nothing

    Try

      oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

      oRS.DoQuery("UPDATE ""ONNM"" SET ""AutoKey""=(SELECT MAX(""ContractID"")+1 FROM ""OCTR"") WHERE ""ObjectCode""='190'")

      Marshal.ReleaseComObject(oRS)

      Return True

    Catch ex As Exception
      LastErrorNum = -1
      LastErrorSource = "CorrectServiceContractNextKey()"
      LastErrorString = "Echec à la correction du prochain numéro de contrat : " & ex.Message

      ' oRS starts as Nothing, so this check only releases a recordset that was actually created
      ' before the failure.
      If Not oRS Is Nothing Then Marshal.ReleaseComObject(oRS)

      Return False
    End Try

  End Function

#End Region

#Region "Forms configuration"

  ''' <summary>
  ''' Saves the state of the form pFormUID and, when relevant, its X/Y/W/H under keys such as
  ''' "&lt;TypeEx&gt;.X". This makes all forms of one type share a single layout.
  ''' </summary>
  Public Shared Sub FormSaveSettings(ByVal pAppName As String, ByVal pFormUID As String, _
                                     Optional ByVal pOnlyIfNotCentered As Boolean = True, _
                                     Optional ByVal pSaveInGlobal As Boolean = False)

    Dim vScrW As Integer = SBOapp.Desktop.Width
    Dim vScrH As Integer = SBOapp.Desktop.Height

    Dim vForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)

    Dim vFormType As String = vForm.TypeEx
    Dim vFormW As Integer = vForm.Width
    Dim vFormH As Integer = vForm.Height
    Dim vFormX As Integer = vForm.Left
    Dim vFormY As Integer = vForm.Top

    ' Centered position is half the free space. For example, a 1920-wide desktop and an 800-wide
    ' form give (1920-800)/2 = 560. With 1921, CInt rounds 560.5 to the even value 560.
    Dim vDefaultX As Integer = CInt((vScrW - vFormW) / 2)
    Dim vDefaultY As Integer = CInt((vScrH - vFormH) / 2)

    Dim vCentered As Boolean = vFormX = vDefaultX And vFormY = vDefaultY

    ' Nothing is written for a minimized form, so the previously stored state and geometry
    ' survive.
    If vForm.State = SAPbouiCOM.BoFormStateEnum.fs_Minimized Then Exit Sub

    If pSaveInGlobal Then

      GlobalSaveSetting(pAppName, "FormsStates", vFormType, CInt(vForm.State), Nothing)

      ' A maximized form records only its state. The old coordinates stay stored for the next
      ' restore.
      If vForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized Then Exit Sub

      ' By default a form sitting exactly at the centered position writes no coordinates.
      ' FormLoadSettings with pCenterByDefault then recenters it from whatever screen size it
      ' finds next time.
      If pOnlyIfNotCentered = False Or vCentered = False Then
        GlobalSaveSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX, Nothing)
        GlobalSaveSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY, Nothing)
        GlobalSaveSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW, Nothing)
        GlobalSaveSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH, Nothing)
      End If

    Else

      LocalSaveSetting(pAppName, "FormsStates", vFormType, CInt(vForm.State))

      If vForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized Then Exit Sub

      If pOnlyIfNotCentered = False Or vCentered = False Then
        LocalSaveSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX)
        LocalSaveSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY)
        LocalSaveSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW)
        LocalSaveSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Applies stored settings to an already open form. A stored state other than fs_Restore
  ''' maximizes the form and skips geometry. Otherwise the stored X/Y are applied, falling back to
  ''' the centered position or to vFormX/vFormY depending on pCenterByDefault.
  ''' </summary>
  Public Shared Sub FormLoadSettings(ByVal pAppName As String, ByVal pFormUID As String, _
                                     Optional ByVal pCenterByDefault As Boolean = True, _
                                     Optional ByVal pLoadFromGlobal As Boolean = False)

    Dim vScrW As Integer = SBOapp.Desktop.Width
    Dim vScrH As Integer = SBOapp.Desktop.Height

    Dim vForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)

    Dim vFormType As String = vForm.TypeEx
    Dim vFormW As Integer = vForm.Width
    Dim vFormH As Integer = vForm.Height
    Dim vFormX As Integer
    Dim vFormY As Integer

    Dim vDefaultX As Integer = CInt((vScrW - vFormW) / 2)
    Dim vDefaultY As Integer = CInt((vScrH - vFormH) / 2)

    If pLoadFromGlobal Then

      If GlobalGetSetting(pAppName, "FormsStates", vFormType, SAPbouiCOM.BoFormStateEnum.fs_Restore, Nothing) <> SAPbouiCOM.BoFormStateEnum.fs_Restore Then
        vForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
        Exit Sub
      End If

      If pCenterByDefault Then
        vForm.Left = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vDefaultX, Nothing)
        vForm.Top = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vDefaultY, Nothing)
      Else
        vForm.Left = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX, Nothing)
        vForm.Top = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY, Nothing)
      End If

      ' Width and height are only applied to sizable forms, so fixed-border forms keep their
      ' designed size.
      If vForm.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
        vForm.Resize(GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW, Nothing), GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH, Nothing))
      End If

    Else

      If LocalGetSetting(pAppName, "FormsStates", vFormType, SAPbouiCOM.BoFormStateEnum.fs_Restore) <> SAPbouiCOM.BoFormStateEnum.fs_Restore Then
        vForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
        Exit Sub
      End If

      If pCenterByDefault Then
        vForm.Left = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vDefaultX)
        vForm.Top = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vDefaultY)
      Else
        vForm.Left = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX)
        vForm.Top = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY)
      End If

      If vForm.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
        vForm.Resize(LocalGetSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW), LocalGetSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH))
      End If

    End If

  End Sub

  ''' <summary>
  ''' XML counterpart of FormLoadSettings, editing the form definition before the form is created,
  ''' so pFormXML is modified in place. The FormType, width and height attributes must be present in
  ''' the document. Unlike FormLoadSettings, it does not read the stored state, so a form saved as
  ''' maximized still opens at its stored or default geometry.
  ''' </summary>
  Public Shared Sub FormXMLLoadSettings(ByVal pAppName As String, ByRef pFormXML As Xml.XmlDocument, _
                                        Optional ByVal pCenterByDefault As Boolean = True, _
                                        Optional ByVal pLoadFromGlobal As Boolean = False)

    Dim vScrW As Integer = SBOapp.Desktop.Width
    Dim vScrH As Integer = SBOapp.Desktop.Height

    Dim vFormType As String = pFormXML.SelectSingleNode("/Application/forms/action/form/@FormType").Value
    Dim vFormW As Integer = pFormXML.SelectSingleNode("/Application/forms/action/form/@width").Value
    Dim vFormH As Integer = pFormXML.SelectSingleNode("/Application/forms/action/form/@height").Value
    Dim vFormX As Integer
    Dim vFormY As Integer

    Dim vDefaultX As Integer = CInt((vScrW - vFormW) / 2)
    Dim vDefaultY As Integer = CInt((vScrH - vFormH) / 2)

    If pLoadFromGlobal Then

      If pCenterByDefault Then
        pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vDefaultX, Nothing)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vDefaultY, Nothing)
      Else
        pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX, Nothing)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY, Nothing)
      End If

      ' The attribute string is compared with the enum value, so the stored BorderStyle must be
      ' the numeric value of fbs_Sizable for the size to be applied.
      If pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
        pFormXML.SelectSingleNode("/Application/forms/action/form/@width").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW, Nothing)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@height").Value = GlobalGetSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH, Nothing)
      End If

    Else

      If pCenterByDefault Then
        pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vDefaultX)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vDefaultY)
      Else
        pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".X", vFormX)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".Y", vFormY)
      End If

      If pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
        pFormXML.SelectSingleNode("/Application/forms/action/form/@width").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".W", vFormW)
        pFormXML.SelectSingleNode("/Application/forms/action/form/@height").Value = LocalGetSetting(pAppName, "FormsSettings", vFormType & ".H", vFormH)
      End If

    End If

  End Sub

  ''' <summary>
  ''' Writes the form's visible attribute as "1" or "0".
  ''' </summary>
  Public Shared Sub FormXMLSetVisible(ByRef pFormXML As Xml.XmlDocument, ByVal Visible As Boolean)

    If Visible Then
      pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "1"
    Else
      pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "0"
    End If

  End Sub

  ''' <summary>
  ''' Runs FormLoader.Load on a separate thread and polls every 200 ms, 50 times, which gives at
  ''' most 10 seconds. It then returns whatever Loader.Form holds at that moment, whether or not the
  ''' thread has finished.
  ''' </summary>
  Public Shared Function LoadFormWithSettings(ByVal pAppName As String, ByRef pFormXML As Xml.XmlDocument) As SAPbouiCOM.Form

    Dim Loader As New FormLoader
    Dim i As Integer = 50 '10 sec max

    Loader.AppName = pAppName
    Loader.XML = pFormXML

    Dim LoadFormThread As New Threading.Thread(AddressOf Loader.Load)

    LoadFormThread.Start()

    While LoadFormThread.IsAlive AndAlso i > 0
      Threading.Thread.Sleep(200)
      i -= 1
    End While

    Return Loader.Form

  End Function

#End Region

#Region "Business Partners"

  ''' <summary>
  ''' Removes from the business partner the discount group lines whose item group, item property or
  ''' manufacturer no longer exists. It also clears a DefaultBankCode of "-1" before the object is
  ''' saved elsewhere.
  ''' </summary>
  Public Shared Sub CleanBP(ByRef oBP As SAPbobsCOM.BusinessPartners)

    Dim i As Integer
    Dim vSQL As String = ""
    Dim oRS As SAPbobsCOM.Recordset

    oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

    ' Lines are walked from last to first so that Delete does not shift the index of lines not yet
    ' visited.
    For i = oBP.DiscountGroups.Count - 1 To 0 Step -1
      oBP.DiscountGroups.SetCurrentLine(i)
      Select Case oBP.DiscountGroups.BaseObjectType
        Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboItemGroups
          vSQL = "SELECT 1 FROM ""OITB"" WHERE ""ItmsGrpCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
        Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboItemProperties
          vSQL = "SELECT 1 FROM ""OITG"" WHERE ""ItmsTypCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
        Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboManufacturer
          vSQL = "SELECT 1 FROM ""OMRC"" WHERE ""FirmCode""=" & oBP.DiscountGroups.ObjectEntry.ToString
        Case Else
          ' For other base types the query always returns a row, so those lines are never deleted.
          vSQL = "SELECT 1"
      End Select

      oRS.DoQuery(vSQL)
      If oRS.EoF Then oBP.DiscountGroups.Delete()

    Next

    If oBP.DefaultBankCode.Trim = "-1" Then oBP.DefaultBankCode = Nothing

    Marshal.ReleaseComObject(oRS)

  End Sub

#End Region

#Region "System"

  ''' <summary>
  ''' Returns True only when the current company user's OUSR row has SUPERUSER = "Y". A missing user
  ''' or any exception gives False.
  ''' </summary>
  Public Shared Function IsSuperUser() As Boolean

    Try
      Dim oRS As SAPbobsCOM.Recordset
      Dim vIsSuperUser As Boolean = False
      oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

      oRS.DoQuery("SELECT ""SUPERUSER""  from ""OUSR"" where ""USER_CODE""='" & ObsaTix.Objets.StrClean(SBOcomp.UserName) & "'")

      If Not oRS.EoF Then
        If oRS.Fields(0).Value.ToString() = "Y" Then vIsSuperUser = True
      End If

      Marshal.ReleaseComObject(oRS)

      Return vIsSuperUser

    Catch ex As Exception
      Return False
    End Try

  End Function

#End Region

#Region "Interface customization"

  ''' <summary>
  ''' Logs the whole menu tree starting from each top-level menu. Each entry is wrapped separately,
  ''' so one failing menu does not stop the rest.
  ''' </summary>
  Public Shared Sub ShowMenus()

    Dim i As Integer

    For i = 0 To SBOapp.Menus.Count - 1
      Try
        ShowMenuItem(SBOapp.Menus.Item(i).UID)
      Catch ex As Exception
      End Try
    Next

  End Sub

  ''' <summary>
  ''' Logs one menu and then its submenus recursively. The static MenuAsJournal acts as the indent:
  ''' it grows by two spaces on entry and shrinks on exit, so a top-level menu is logged with 2
  ''' spaces and its submenu with 4.
  ''' </summary>
  Public Shared Sub ShowMenuItem(ByVal pUID As String)

    Static MenuAsJournal As String
    Dim i As Integer

    MenuAsJournal &= "  "

    Try
      AddLog(MenuAsJournal & pUID & " : " & SBOapp.Menus.Item(pUID).String)
      If Not SBOapp.Menus.Item(pUID).SubMenus Is Nothing Then
        For i = 0 To SBOapp.Menus.Item(pUID).SubMenus.Count - 1
          ShowMenuItem(SBOapp.Menus.Item(pUID).SubMenus.Item(i).UID)
        Next
      End If
    Catch ex As Exception
    End Try

    ' This trim runs even when the Try failed, so the indent stays balanced across the recursion.
    MenuAsJournal = MenuAsJournal.Substring(0, MenuAsJournal.Length - "  ".Length)

  End Sub


  ''' <summary>
  ''' Validates the SQL connection settings by opening an ADO.NET connection. On failure it only
  ''' shows a warning with the exception message and does not rethrow.
  ''' </summary>
  Public Shared Sub CheckSQLInfo()

    Try
      GetADONETcnx()
    Catch ex As Exception
      MsgBox("Attention, informations de connexions SQL ne sont pas valides : " & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
    End Try

  End Sub

#End Region

End Class
