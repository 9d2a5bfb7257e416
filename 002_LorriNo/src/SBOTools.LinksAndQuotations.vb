' Saves and restores the links between service contracts and customer equipment cards, and
' re-issues sales quotations, through the SAP Business One DI API. ReLinkServiceContract rebuilds
' a contract's lines from a backup entry keyed by contract ID in colBackupLinkServiceContract, and
' does nothing while no such entry exists. UnLinkCustomerEquipmentCard finds the contracts that
' reference an equipment card, stores their IDs in colBackupLinkCustomerEquipmentCard and passes
' each to UnLinkServiceContract; ReLinkCustomerEquipmentCard later replays that stored list
' through ReLinkServiceContract. QuotationSuperUpdate either edits a quotation in place or clones
' it through its XML export into a new quotation, and its DocNum overload converts keys around the
' DocEntry overload. Failures are reported through the shared LastErrorNum, LastErrorString and
' LastErrorSource fields.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports SAPbobsCOM
Imports ObsaTix

Partial Public Class SBOTools


    ''' <summary>
    ''' Returns True both when the contract was relinked and when there was nothing to do: no backup
    ''' entry, or a contract that is not of item-group type. False means the contract could not be
    ''' loaded or updated, or an exception occurred.
    ''' </summary>
    Public Shared Function ReLinkServiceContract(ByVal pContractID As String) As Boolean
        Dim oBackupLinkServiceContract As New structBackupLinkServiceContract
        Dim oBackupLinkServiceContract_Line As New structBackupLinkServiceContract_Line

        Dim oDIRset As SAPbobsCOM.Recordset = Nothing
        Dim oDocument As SAPbobsCOM.ServiceContracts = Nothing

        Try
            ' The backup collection is keyed by the contract ID as a string, so the same text form
            ' is used here, in the Item lookup and in the Remove call after a successful update.
            If colBackupLinkServiceContract.Contains(pContractID.ToString) = False Then
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Ce contrat n'a pas été précédemment délinké, ou les information de délinkage ne sont plus disponibles", 5)
                Return True
            End If

            oDIRset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ")", 5)
            oDocument = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            ' The recordset is released on this exit path along with the contract, although the
            ' method never queries it.
            If oDocument.GetByKey(pContractID) = False Then
                LastErrorNum = -1
                LastErrorString = "Contrat N°" & pContractID.ToString & " introuvable ou inaccessible"
                LastErrorSource = "ReLinkServiceContract"
                Marshal.ReleaseComObject(oDIRset)
                Marshal.ReleaseComObject(oDocument)
                Return False
            End If
            ' Only an item-group contract is restored. Any other type is left untouched and its
            ' backup entry stays in the collection.
            If oDocument.ContractType <> BoContractTypes.ct_ItemGroup Then
                Marshal.ReleaseComObject(oDIRset)
                Marshal.ReleaseComObject(oDocument)
                Return True
            End If
            oBackupLinkServiceContract = colBackupLinkServiceContract.Item(pContractID.ToString)
            ' Restores the contract type saved in the backup before the serial-number lines are
            ' written back, so the contract leaves item-group mode.
            oDocument.ContractType = oBackupLinkServiceContract.ContractType
            For Each oBackupLinkServiceContract_Line In oBackupLinkServiceContract.ContractLines
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : ItemCode=" & oBackupLinkServiceContract_Line.ItemCode & ", Serial=" & oBackupLinkServiceContract_Line.InternalSerialNum, 5)
                ' The Lines cursor sits on the current row, and that row is reused while it has no
                ' serial number. Worked case with three saved lines A, B and C, where B has no
                ' serials: A fills the empty first row; C sees A's serial and calls Add; B writes
                ' nothing and is skipped. Rows A and C result.
                If oDocument.Lines.InternalSerialNum <> "" OrElse oDocument.Lines.ManufacturerSerialNum <> "" Then
                    oDocument.Lines.Add()
                End If
                ' A saved line with neither an internal nor a manufacturer serial number is
                ' skipped entirely. This leaves the current row empty for the next saved line to
                ' reuse.
                If oBackupLinkServiceContract_Line.InternalSerialNum <> "" OrElse oBackupLinkServiceContract_Line.ManufacturerSerialNum <> "" Then
                    oDocument.Lines.InternalSerialNum = oBackupLinkServiceContract_Line.InternalSerialNum
                    oDocument.Lines.ManufacturerSerialNum = oBackupLinkServiceContract_Line.ManufacturerSerialNum
                    oDocument.Lines.ItemCode = oBackupLinkServiceContract_Line.ItemCode
                    oDocument.Lines.StartDate = oBackupLinkServiceContract_Line.StartDate
                    ' The line's dates are clamped to the header. Each line gets the earlier of
                    ' its saved date and the contract's own termination date, and likewise for the
                    ' end date, so no line can outlast the contract.
                    If oBackupLinkServiceContract_Line.TerminationDate <= oDocument.TerminationDate Then
                        oDocument.Lines.TerminationDate = oBackupLinkServiceContract_Line.TerminationDate
                    Else
                        oDocument.Lines.TerminationDate = oDocument.TerminationDate
                    End If
                    If oBackupLinkServiceContract_Line.EndDate <= oDocument.EndDate Then
                        oDocument.Lines.EndDate = oBackupLinkServiceContract_Line.EndDate
                    Else
                        oDocument.Lines.EndDate = oDocument.EndDate
                    End If
                    ' Setting the item group to zero detaches the line from any group, so it is
                    ' tied to the individual serial-numbered item instead.
                    oDocument.Lines.ItemGroup = 0
                    If oBackupLinkServiceContract_Line.Userfields IsNot Nothing Then
                        ' Only user fields that exist on the line and have a non-Nothing saved
                        ' value are copied. Fields that are absent from the backup keep whatever
                        ' value the line already has.
                        For Each oField As Field In oDocument.Lines.UserFields.Fields
                            'Impossible d'utiliser la méthode avec dictionnary(Of Object, Object) qui prévoit un dico typé string
                            If oBackupLinkServiceContract_Line.Userfields.ContainsKey(oField.Name) AndAlso oBackupLinkServiceContract_Line.Userfields(oField.Name) IsNot Nothing Then
                                oDocument.Lines.UserFields.Fields.Item(oField.Name).Value = oBackupLinkServiceContract_Line.Userfields(oField.Name)
                            End If
                        Next
                    End If
                End If
            Next

            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Updating", 5)
            ' Success is judged by GetLastErrorCode after Update rather than by Update's own
            ' return value.
            oDocument.Update()
            If SBOcomp.GetLastErrorCode() = 0 Then
                ' The backup entry is dropped only after a successful update. A failed relink
                ' keeps it, so the call can be retried.
                colBackupLinkServiceContract.Remove(pContractID)
                AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") Ok", 4)
                Marshal.ReleaseComObject(oDIRset)
                Marshal.ReleaseComObject(oDocument)
                Return True
            Else
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "ReLinkServiceContract"
                Marshal.ReleaseComObject(oDIRset)
                Marshal.ReleaseComObject(oDocument)
                Return False
            End If
        Catch ez As Exception
            ' Err.Number is the legacy VB error number that matches the caught exception.
            LastErrorNum = Err.Number
            LastErrorString = ez.Message
            LastErrorSource = "ReLinkServiceContract"
            AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") FAILED : " & ez.Message, 0)
            If oDIRset IsNot Nothing Then Marshal.ReleaseComObject(oDIRset)
            If oDocument IsNot Nothing Then Marshal.ReleaseComObject(oDocument)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Unlinks every service contract whose lines reference the equipment card pInsID. It records
    ''' their IDs so that ReLinkCustomerEquipmentCard can restore them later, and it stops at the
    ''' first contract that fails to unlink.
    ''' </summary>
    Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim oBackupLinkCustomerEquipmentCard As structBackupLinkCustomerEquipmentCard

        Dim oDIRset As SAPbobsCOM.Recordset = Nothing
        Dim oDocument As SAPbobsCOM.ServiceContracts = Nothing

        Try
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)
            oDIRset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oDocument = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

            ' The card backup is built locally and only added to the shared collection once every
            ' contract has been processed.
            oBackupLinkCustomerEquipmentCard.InsID = pInsID
            oBackupLinkCustomerEquipmentCard.colContractID = New Collection

            ' pInsID is an Integer, so concatenating it into the SQL text yields a plain number.
            ' The query returns one row per contract line that carries the card.
            oDIRset.DoQuery("SELECT ""ContractID"" FROM ""CTR1"" WHERE ""InsID""=" & pInsID.ToString)
            While oDIRset.EoF = False
                ' A contract that cannot be loaded sets the last-error fields but does not stop
                ' the loop. It is simply left out of the backup.
                If oDocument.GetByKey(oDIRset.Fields.Item(0).Value) = False Then
                    LastErrorNum = -1
                    LastErrorString = "Contrat N°" & oDIRset.Fields.Item(0).Value.ToString & " introuvable ou inaccessible"
                    LastErrorSource = "UnLinkCustomerEquipmentCard"
                Else
                    ' The contract ID doubles as the Collection key. If a contract has two lines
                    ' for this card, the same ID comes back twice, and adding a duplicate key
                    ' raises an error that the Catch turns into False.
                    oBackupLinkCustomerEquipmentCard.colContractID.Add(oDIRset.Fields.Item(0).Value, oDIRset.Fields.Item(0).Value.ToString)
                    ' On failure, the method returns before the card backup is stored. Contracts
                    ' already unlinked earlier in the loop stay in their own contract backups.
                    If UnLinkServiceContract(CStr(oDIRset.Fields.Item(0).Value)) = False Then
                        Marshal.ReleaseComObject(oDIRset)
                        Marshal.ReleaseComObject(oDocument)
                        Return False
                    End If
                End If
                oDIRset.MoveNext()
            End While

            ' The card's ID string is the key here, so backing up the same card a second time
            ' without relinking it first raises an error, and the method returns False.
            colBackupLinkCustomerEquipmentCard.Add(oBackupLinkCustomerEquipmentCard, pInsID.ToString)

            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
            Marshal.ReleaseComObject(oDIRset)
            Marshal.ReleaseComObject(oDocument)
            Return True
        Catch ez As Exception
            LastErrorNum = Err.Number
            LastErrorString = ez.Message
            LastErrorSource = "UnLinkServiceContract"
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & ez.Message, 0)
            If oDIRset IsNot Nothing Then Marshal.ReleaseComObject(oDIRset)
            If oDocument IsNot Nothing Then Marshal.ReleaseComObject(oDocument)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replays ReLinkServiceContract for each contract saved for pInsID. It keeps going after a
    ''' failure, shows each error in the status bar, and returns False if any contract could not be
    ''' relinked. A card with no stored backup returns True.
    ''' </summary>
    Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim oBackupLinkCustomerEquipmentCard As structBackupLinkCustomerEquipmentCard
        Dim vContractID As Integer
        Dim vIndexCollection As Integer

        Dim allContractRelinked As Boolean = True
        Try
            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)

            ' Walks the collection from the last index down to 1. Removing an item shifts the
            ' indices of the items after it, so going backwards keeps the indices still to be
            ' visited valid.
            For vIndexCollection = colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
                oBackupLinkCustomerEquipmentCard = colBackupLinkCustomerEquipmentCard(vIndexCollection)
                If oBackupLinkCustomerEquipmentCard.InsID = pInsID Then
                    ' The loop variable is an Integer, so each stored ContractID value is
                    ' converted to Integer, then back to a string for ReLinkServiceContract's key
                    ' lookup.
                    For Each vContractID In oBackupLinkCustomerEquipmentCard.colContractID
                        If ReLinkServiceContract(CStr(vContractID)) = False Then
                            SetStatusBarMessage("IXVINOR_SBOTools : " & LastErrorSource & " : " & LastErrorString, CType(20, SAPbouiCOM.BoMessageTime), True)
                            allContractRelinked = False
                        End If

                    Next
                    ' The card entry is removed even when some of its contracts failed to relink.
                    ' Those contracts keep their own backup entries in
                    ' colBackupLinkServiceContract.
                    colBackupLinkCustomerEquipmentCard.Remove(vIndexCollection)
                End If
            Next vIndexCollection

            If allContractRelinked Then
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
                Return True
            Else
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") : au moins un contrat n'a pas pu être relinké", 5)
                Return False
            End If
        Catch ez As Exception
            LastErrorNum = Err.Number
            LastErrorString = ez.Message
            LastErrorSource = "ReLinkCustomerEquipmentCard"
            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & LastErrorString, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the DocEntry of the resulting quotation, or an empty string on failure. If the
    ''' customer stays the same, the series is unchanged or -1, and no new quotation is forced, the
    ''' existing quotation is kept. Otherwise a new quotation is added from an edited XML copy of
    ''' the source, which is left as it was.
    ''' </summary>
    Public Shared Function QuotationSuperUpdate(ByVal pDocEntry As String, _
                                            ByVal pNewCardCode As String, _
                                            ByVal pKeepSalesPerson As Boolean, _
                                            ByVal pKeepPaymentMethod As Boolean, _
                                            Optional ByVal pShipTo As String = "<N/A>", _
                                            Optional ByVal pUDFname As String = "", _
                                            Optional ByVal pUDFvalue As String = "", _
                                            Optional ByVal pNewSouche As Integer = -1, _
                                            Optional ByVal pInitDate As Boolean = False, _
                                            Optional ByVal pForceNouveauDevis As Boolean = False, _
                                            Optional ByVal pUDF2name As String = "", _
                                            Optional ByVal pUDF2value As String = "") As String
        Dim SameCustomer As Boolean
        Dim oDIobject, oDIdocument As SAPbobsCOM.Documents
        Dim oXDoc As New Xml.XmlDocument
        Dim oXNode1, oXNode2, oXNode3 As XmlNode

        ' LastErrorSource is set before any work starts, so every failure path in this overload
        ' reports the same call signature.
        LastErrorSource = "QuotationSuperUpdate(" & pDocEntry & "," & pNewCardCode & "," & pShipTo & "," & pUDFname & "," & pUDFvalue & "," & pNewSouche.ToString & ")"

        oDIobject = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
        oDIdocument = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
        If Not oDIobject.GetByKey(pDocEntry) Then
            LastErrorNum = 0
            LastErrorString = "Devis " & pDocEntry & " inaccessible."
            Marshal.ReleaseComObject(oDIobject)
            Marshal.ReleaseComObject(oDIdocument)
            Return ""
        Else
            ' SameCustomer decides both whether the in-place path is possible and which
            ' customer-specific XML nodes are stripped later.
            SameCustomer = (oDIobject.CardCode = pNewCardCode)
        End If

        If pForceNouveauDevis = False AndAlso _
            (SameCustomer = True AndAlso _
            (pNewSouche = -1 OrElse _
            pNewSouche = oDIobject.Series)) Then
            If pInitDate = True Then
                oDIobject.DocDate = Now
                oDIobject.DocDueDate = Now
                oDIobject.TaxDate = Now
            End If
            ' On the in-place path, Update is only called when a ship-to code is supplied. The
            ' date reset and the UDF assignment are only persisted in that case.
            If pShipTo <> "<N/A>" Then
                oDIobject.ShipToCode = pShipTo
                If pUDFname <> "" Then
                    oDIobject.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
                End If
                If oDIobject.Update <> 0 Then
                    SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                    Marshal.ReleaseComObject(oDIobject)
                    Marshal.ReleaseComObject(oDIdocument)
                    Return ""
                End If
            End If
            Marshal.ReleaseComObject(oDIobject)
            Marshal.ReleaseComObject(oDIdocument)
            Return pDocEntry
        End If

        ' Export/import mode produces XML that ReadXml can load back into a new object.
        ' XMLAsString makes GetAsXML return a string rather than writing a file.
        SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        oXDoc.InnerXml = oDIobject.GetAsXML

        ' XMLRemoveReadOnly runs first. The three nodes removed next are taken out explicitly, and
        ' RemoveChild expects each of them to exist in the export.
        XMLRemoveReadOnly(oXDoc, "Documents", "/BOM/BO", Nothing)
        oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//DocumentSubType"))
        oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//WareHouseUpdateType"))
        oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//NumberOfInstallments"))

        If pNewSouche <> -1 Then
            ' A path starting with // searches the whole document from its root, so this sets the
            ' first Series node in document order, which is the header's.
            oXDoc.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString
        End If
        If SameCustomer = False Then
            ' CardName, addresses, pay-to code and contact person belong to the old customer and
            ' are removed so the new quotation does not keep them. The salesperson and payment
            ' method are removed only when the caller does not ask to keep them.
            oXDoc.SelectSingleNode("//row").SelectSingleNode("//CardCode").InnerText = pNewCardCode
            If oXDoc.SelectSingleNode("//CardName") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//CardName"))
            If oXDoc.SelectSingleNode("//Address") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//Address"))
            If oXDoc.SelectSingleNode("//Address2") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//Address2"))
            If oXDoc.SelectSingleNode("//PayToCode") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//PayToCode"))
            If oXDoc.SelectSingleNode("//ContactPersonCode") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//ContactPersonCode"))
            If pKeepSalesPerson = False AndAlso oXDoc.SelectSingleNode("//SalesPersonCode") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//SalesPersonCode"))
            If pKeepPaymentMethod = False AndAlso oXDoc.SelectSingleNode("//PaymentMethod") IsNot Nothing Then _
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//PaymentMethod"))
        End If
        ' When HandWritten is tNO, the DocNum is dropped so the new document takes the next number
        ' from its series instead of reusing the source's number.
        If oXDoc.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then 'Auto Numerotation
            oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//DocNum"))
        End If
        ' With no ship-to given, a different customer gets an empty ship-to on the header and on
        ' the lines. The same customer keeps the exported values.
        If pShipTo = "<N/A>" Then 'Pas de destination definie
            If SameCustomer = False Then
                oXDoc.SelectSingleNode("//row").RemoveChild(oXDoc.SelectSingleNode("//ShipToCode"))
                ' Because of the leading //, SelectNodes searches the whole document, not just the
                ' first line row, so every ShipToCode still present is cleared.
                For Each oXNode1 In oXDoc.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                    oXNode1.InnerText = ""
                Next
            End If
        Else
            ' The ship-to code is written to the header and then, through the document-wide //
            ' search, to every ShipToCode node.
            oXDoc.SelectSingleNode("//row").SelectSingleNode("//ShipToCode").InnerText = pShipTo
            For Each oXNode2 In oXDoc.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                oXNode2.InnerText = pShipTo
            Next
            If oXDoc.SelectSingleNode("//Address2") IsNot Nothing Then 'Adresse de livraison
                With oXDoc.SelectSingleNode("//Address2")
                    ' The shipping address text is rebuilt from the new customer's ship-to address
                    ' record: street, then block, then zip code and city, separated by CR LF, with
                    ' any NULL part treated as empty.
                    .InnerText = GetSelect("select isnull(Street,'')+char(13)+char(10)+isnull(Block,'')+char(13)+char(10)+isnull(ZipCode,'')+' '+isnull(city,'')" & _
                               "from crd1 where cardcode='" & Objets.StrClean(pNewCardCode) & "' and AdresType='S' and Address='" & Objets.StrClean(pShipTo) & "'")
                End With
            End If
        End If

        'Ne pas prendre taxes/adresses spécifique du client d'origine 
        If oXDoc.SelectSingleNode("//TaxExtension") IsNot Nothing Then _
        oXDoc.SelectSingleNode("/BOM/BO").RemoveChild(oXDoc.SelectSingleNode("//TaxExtension"))
        ' Tax and address extension blocks describe the source customer, so they are removed and
        ' the DI API fills them from the new customer when the quotation is added.
        If oXDoc.SelectSingleNode("//AddressExtension") IsNot Nothing Then _
        oXDoc.SelectSingleNode("/BOM/BO").RemoveChild(oXDoc.SelectSingleNode("//AddressExtension"))

        ' LineNum and LineStatus are removed from each line so that the new document assigns its
        ' own line numbers and statuses.
        For Each oXNode3 In oXDoc.SelectNodes("/BOM/BO/Document_Lines/row")
            If oXNode3.SelectSingleNode("LineNum") IsNot Nothing Then oXNode3.RemoveChild(oXNode3.SelectSingleNode("LineNum"))
            If oXNode3.SelectSingleNode("LineStatus") IsNot Nothing Then oXNode3.RemoveChild(oXNode3.SelectSingleNode("LineStatus"))
        Next

        SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
        SBOcomp.XMLAsString = True
        ' The export mode is set again before ReadXml. The second argument selects the first
        ' business object in the XML.
        oDIdocument.Browser.ReadXml(oXDoc.OuterXml, 0)
        ' UDF values are applied after ReadXml, so they override anything copied from the source
        ' quotation.
        If pUDFname <> "" Then _
           oDIdocument.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
        If pUDF2name <> "" Then _
          oDIdocument.UserFields.Fields.Item(pUDF2name).Value = pUDF2value
        If pInitDate = True Then
            oDIdocument.DocDate = Now
            oDIdocument.DocDueDate = Now
            oDIdocument.TaxDate = Now
        End If
        ' Add returns 0 on success. GetNewObjectKey then yields the new quotation's DocEntry as a
        ' string.
        If oDIdocument.Add = 0 Then
            Marshal.ReleaseComObject(oDIobject)
            Marshal.ReleaseComObject(oDIdocument)
            Return SBOcomp.GetNewObjectKey()
        Else
            SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            ' On failure, the XML that was submitted is written to a fixed file in the temp
            ' folder, so each failure overwrites the previous one.
            oXDoc.Save(IO.Path.GetTempPath() & "dbg_qut_xml.xml")
        End If
        Marshal.ReleaseComObject(oDIobject)
        Marshal.ReleaseComObject(oDIdocument)
        Return ""
    End Function

    ''' <summary>
    ''' Works with the DocNum the user sees. It looks up the DocEntry, calls the DocEntry overload,
    ''' and converts the result back to a DocNum, returning an empty string on any failure.
    ''' </summary>
    Public Shared Function QuotationSuperUpdate(ByVal pDocNum As Integer, _
                                           ByVal pNewCardCode As String, _
                                           ByVal pKeepSalesPerson As Boolean, _
                                           ByVal pKeepPaymentMethod As Boolean, _
                                           Optional ByVal pShipTo As String = "<N/A>", _
                                           Optional ByVal pUDFname As String = "", _
                                           Optional ByVal pUDFvalue As String = "", _
                                           Optional ByVal pNewSouche As Integer = -1, _
                                           Optional ByVal pInitDate As Boolean = False, _
                                           Optional ByVal pForceNouveauDevis As Boolean = False, _
                                           Optional ByVal pUDF2name As String = "", _
                                           Optional ByVal pUDF2value As String = "") As String
        Dim sQuery As String
        Dim DocNum, DocEntry As String

        Dim oDIobject As SAPbobsCOM.Recordset
        oDIobject = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        ' The source quotation is located by DocNum only. If several quotations share a DocNum,
        ' the first row returned is used.
        sQuery = "SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & Objets.StrClean(CStr(pDocNum))
        oDIobject.DoQuery(sQuery)
        If oDIobject.EoF Then
            LastErrorSource = "QuotationSuperUpdate(pDocNum=" & pDocNum & ", " & pNewCardCode & ", " & pShipTo & ")"
            LastErrorString = "Devis N°" & pDocNum & " introuvable."
            LastErrorNum = -1
            Marshal.ReleaseComObject(oDIobject)
            Return ""
        Else
            ' This overload passes True for both keep flags, not its own pKeepSalesPerson and
            ' pKeepPaymentMethod.
            DocEntry = QuotationSuperUpdate(oDIobject.Fields.Item("DocEntry").Value.ToString, pNewCardCode, True, True, pShipTo, pUDFname, pUDFvalue, pNewSouche, pInitDate, pForceNouveauDevis, pUDF2name, pUDF2value)
            If DocEntry = "" Then
                Marshal.ReleaseComObject(oDIobject)
                Return ""
            End If
        End If
        'Recherche du nouveau DocNum
        sQuery = "SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & DocEntry
        ' On the in-place path, DocEntry is the original one, so this returns the unchanged
        ' DocNum. After a copy, it returns the DocNum that numbering gave the new quotation.
        oDIobject.DoQuery(sQuery)
        If oDIobject.EoF Then
            LastErrorSource = "QuotationSuperUpdate(pDocNum=" & pDocNum & ", " & pNewCardCode & ", " & pShipTo & ")"
            LastErrorString = "Nouvau devis DocEntry=" & DocEntry & " introuvable."
            LastErrorNum = -1
            Marshal.ReleaseComObject(oDIobject)
            Return ""
        Else
            DocNum = CStr(oDIobject.Fields.Item("DocNum").Value)
            Marshal.ReleaseComObject(oDIobject)
            Return DocNum
        End If
    End Function
End Class
