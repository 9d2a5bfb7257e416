' Copies SAP Business One business objects and finds duplicate lines, all through the DI API. The
' XML copy functions export a source object with GetAsXML and strip elements the target cannot
' take. They then load the result into a new object from a company connection and return it
' unsaved, for the caller to add. checkAllLines uses reflection over the interop interface to find
' a destination line whose values match the source. UnLinkServiceContract stores a contract's
' lines in colBackupLinkServiceContract before its Update and SQL cleanup erase them. Errors are
' reported through the shared LastErrorNum, LastErrorString and LastErrorSource fields.
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports System.Reflection

Partial Public Class SBOTools


#Region "Domaine Technique"

    ''' <summary>
    ''' V4.0 : Fonction générique permettant de controler le doublon sur une ligne
    ''' </summary>
    ''' <param name="pObjectSource"></param>
    ''' <param name="pObjectDest"></param>
    ''' <param name="pTypeObjSBO"></param>
    ''' <returns>Numéro de ligne en doublon</returns>
    ''' <remarks></remarks>
    Public Shared Function checkAllLines(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, ByVal exlusions As ArrayList) As Integer

        Dim tmp As New Object
        Dim isEquals As Boolean
        Dim j As Integer
        Dim oPropInfo As PropertyInfo
        Dim objType As Type

        ' tmp is a late-bound Object that ReDim turns into a one-element array, so it can serve as
        ' the argument list for the reflected SetCurrentLine call.
        ReDim tmp(0)
        ' The lookup ignores case and returns Nothing instead of throwing, so pTypeObjSBO must
        ' name a class X of Interop.SAPbobsCOM that is read through an interface named IX.
        objType = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)

        ' An object with no Count property has no lines to scan, and this is reported as -1, the
        ' same as no match.
        If objType.GetInterface("I" & pTypeObjSBO).GetProperty("Count") Is Nothing Then
            Return -1
        End If

        ' Lines are walked in order and the first full match wins. The loop counts from 1 but
        ' positions count from 0, so a match on the third line returns 2. Only the destination is
        ' moved; the source is compared at whatever line it is currently on.
        For j = 1 To CInt(objType.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing))
            tmp(0) = j - 1
            isEquals = True
            objType.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, tmp)
            For Each oPropInfo In objType.GetInterface("I" & pTypeObjSBO).GetProperties
                ' A property is compared only if it is writable and not in exlusions. Its type
                ' must also be outside SAPbobsCOM or a SAPbobsCOM.Bo enum, so sub-object
                ' properties such as nested collections are skipped. With And, every part is
                ' evaluated even after one is False.
                If Not (oPropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not oPropInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo")) And oPropInfo.CanWrite And Not exlusions.Contains(oPropInfo.Name) Then
                    ' A property whose read or comparison throws is ignored, so it cannot rule a
                    ' line out.
                    Try
                        If objType.GetInterface("I" & pTypeObjSBO).GetProperty(oPropInfo.Name).GetValue(pObjectDest, Nothing) <> objType.GetInterface("I" & pTypeObjSBO).GetProperty(oPropInfo.Name).GetValue(pObjectSource, Nothing) Then
                            isEquals = False
                        End If
                    Catch
                    End Try
                End If
            Next
            ' isEquals is reset for each line, so a differing property rules out only the current
            ' line.
            If isEquals Then
                Return j - 1
            End If
        Next
        Return -1
    End Function

#End Region

    Public Shared Function CopyBusinessPartner(ByVal pBusinessPartner As SAPbobsCOM.BusinessPartners, Optional ByRef pSBOCompSource As SAPbobsCOM.Company = Nothing, Optional ByRef pSBOCompDestination As SAPbobsCOM.Company = Nothing) As SAPbobsCOM.BusinessPartners
        Dim oBusinessPartnerTo As SAPbobsCOM.BusinessPartners
        Dim oXML As New XmlDocument

        Try
            ' A missing source defaults to SBOcomp and a missing destination to the source, so a
            ' call with no companies copies within the same company.
            If pSBOCompSource Is Nothing Then
                pSBOCompSource = SBOcomp
            End If
            If pSBOCompDestination Is Nothing Then
                pSBOCompDestination = pSBOCompSource
            End If
            oBusinessPartnerTo = pSBOCompDestination.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            ' ExportImportMode and string output are set before GetAsXML so the XML comes back as
            ' a string in import form.
            pSBOCompSource.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            pSBOCompSource.XMLAsString = True
            oXML.InnerXml = pBusinessPartner.GetAsXML
            XMLRemoveReadOnly(oXML, "BusinessPartners", "/BOM/BO", Nothing)
            If pSBOCompDestination.Version > 882000 Then
                '8.81 reject when importing series -21
                oXML.SelectSingleNode("//BOM/BO/BusinessPartners/row").RemoveChild(oXML.SelectSingleNode("//BOM/BO/BusinessPartners/row/Series"))
            End If
            ' When LastErrorNum is nonzero the import is skipped and the empty destination object
            ' from GetBusinessObject is returned as it is.
            If LastErrorNum = 0 Then
                ' The file is written on every path, but only the branch for older versions reads
                ' it back.
                oXML.Save("c:\tmp_import.xml")
                ' Newer destinations load the XML string into the existing object's Browser. Older
                ' ones build a new object from the saved file, which replaces the one created
                ' above.
                If pSBOCompDestination.Version > 881000 Then 'setXML failed in 8.81 ???
                    pSBOCompDestination.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
                    pSBOCompDestination.XMLAsString = True
                    oBusinessPartnerTo.Browser.ReadXml(oXML.OuterXml, 0)
                Else
                    oBusinessPartnerTo = pSBOCompDestination.GetBusinessObjectFromXML("c:\tmp_import.xml", 0)
                End If

            End If
            Return oBusinessPartnerTo
        Catch ex As Exception
            Try
                If oXML.DocumentElement IsNot Nothing Then oXML.Save("C:\CopyFailed.xml") 'DEBUG
            Catch
            End Try
            ' Failure is reported as Nothing with LastErrorNum -1. A loaded XML is saved to disk,
            ' where it can be written, as it was when the error happened.
            LastErrorNum = -1
            LastErrorString = ex.Message
            Return Nothing
        End Try

    End Function

    Public Shared Function CopyCustomerEquipmentCards(ByVal pCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards) As SAPbobsCOM.CustomerEquipmentCards

        Dim oPCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
        Dim oPropInfo As PropertyInfo
        Dim objType As Type
        Dim oXML As XmlDocument

        Try
            oXML = New XmlDocument
            ' Both the new object and the export settings always come from SBOcomp; there is no
            ' choice of company here.
            oPCustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            oXML.InnerXml = pCustomerEquipmentCards.GetAsXML

            objType = Type.GetType("SAPbobsCOM.CustomerEquipmentCards,Interop.SAPbobsCOM", False, True)
            ' Each read-only interface property names an element of the row; removing those
            ' elements leaves only settable fields for ReadXml to load.
            For Each oPropInfo In objType.GetInterface("ICustomerEquipmentCards").GetProperties
                If Not oPropInfo.CanWrite Then
                    ' Only the first row node is pruned, and a property with no matching element
                    ' is skipped.
                    If Not oXML.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").SelectSingleNode(oPropInfo.Name) Is Nothing Then
                        oXML.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").RemoveChild(oXML.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row/" & oPropInfo.Name))
                    End If
                End If
            Next

            oPCustomerEquipmentCards.Browser.ReadXml(oXML.OuterXml, 0)
            Return oPCustomerEquipmentCards
        Catch ex As Exception
            ' On failure only LastErrorString is set; LastErrorNum keeps its previous value.
            LastErrorString = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses the same read-only pruning and ReadXml load as CopyCustomerEquipmentCards, here on the
    ''' ServiceContracts row and always against SBOcomp.
    ''' </summary>
    Public Shared Function CopyServiceContracts(ByVal pServiceContracts As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts

        Dim oPServiceContracts As SAPbobsCOM.ServiceContracts
        Dim oPropInfo As PropertyInfo
        Dim objType As Type
        Dim oXML As XmlDocument

        Try
            oXML = New XmlDocument
            oPServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            oXML.InnerXml = pServiceContracts.GetAsXML

            objType = Type.GetType("SAPbobsCOM.ServiceContracts,Interop.SAPbobsCOM", False, True)
            For Each oPropInfo In objType.GetInterface("IServiceContracts").GetProperties
                If Not oPropInfo.CanWrite Then
                    If Not oXML.SelectSingleNode("/BOM/BO/ServiceContracts/row").SelectSingleNode(oPropInfo.Name) Is Nothing Then
                        oXML.SelectSingleNode("/BOM/BO/ServiceContracts/row").RemoveChild(oXML.SelectSingleNode("/BOM/BO/ServiceContracts/row/" & oPropInfo.Name))
                    End If
                End If
            Next

            oPServiceContracts.Browser.ReadXml(oXML.OuterXml, 0)
            Return oPServiceContracts
        Catch ex As Exception
            LastErrorString = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies header terms field by field: dates, type, status, coverage flags, reminder, response
    ''' and resolution times, and the hours for each weekday. The customer, lines and user fields
    ''' are left unchanged.
    ''' </summary>
    Public Shared Sub CopyInfosOfCS(ByRef CSSource As SAPbobsCOM.ServiceContracts, ByRef CSDestination As SAPbobsCOM.ServiceContracts)
        CSDestination.Description = CSSource.Description
        CSDestination.ContractType = CSSource.ContractType
        CSDestination.EndDate = CSSource.EndDate
        CSDestination.FridayEnabled = CSSource.FridayEnabled
        CSDestination.FridayEnd = CSSource.FridayEnd
        CSDestination.FridayStart = CSSource.FridayStart
        CSDestination.IncludeHolidays = CSSource.IncludeHolidays
        CSDestination.IncludeLabor = CSSource.IncludeLabor
        CSDestination.IncludeParts = CSSource.IncludeParts
        CSDestination.IncludeTravel = CSSource.IncludeTravel
        CSDestination.MondayEnabled = CSSource.MondayEnabled
        CSDestination.MondayEnd = CSSource.MondayEnd
        CSDestination.MondayStart = CSSource.MondayStart
        CSDestination.ReminderTime = CSSource.ReminderTime
        CSDestination.RemindUnit = CSSource.RemindUnit
        CSDestination.Renewal = CSSource.Renewal
        CSDestination.ResolutionTime = CSSource.ResolutionTime
        CSDestination.ResolutionUnit = CSSource.ResolutionUnit
        CSDestination.ResponseTime = CSSource.ResponseTime
        CSDestination.ResponseUnit = CSSource.ResponseUnit
        CSDestination.SaturdayEnabled = CSSource.SaturdayEnabled
        CSDestination.SaturdayEnd = CSSource.SaturdayEnd
        CSDestination.SaturdayStart = CSSource.SaturdayStart
        CSDestination.ServiceType = CSSource.ServiceType
        CSDestination.Status = CSSource.Status
        CSDestination.StartDate = CSSource.StartDate
        CSDestination.SundayEnabled = CSSource.SundayEnabled
        CSDestination.SundayEnd = CSSource.SundayEnd
        CSDestination.SundayStart = CSSource.SundayStart
        CSDestination.TerminationDate = CSSource.TerminationDate
        CSDestination.ThursdayEnabled = CSSource.ThursdayEnabled
        CSDestination.ThursdayEnd = CSSource.ThursdayEnd
        CSDestination.ThursdayStart = CSSource.ThursdayStart
        CSDestination.TuesdayEnabled = CSSource.TuesdayEnabled
        CSDestination.TuesdayEnd = CSSource.TuesdayEnd
        CSDestination.TuesdayStart = CSSource.TuesdayStart
        CSDestination.WednesdayEnabled = CSSource.WednesdayEnabled
        CSDestination.WednesdayEnd = CSSource.WednesdayEnd
        CSDestination.WednesdayStart = CSSource.WednesdayStart

    End Sub

    Public Shared Function UnLinkServiceContract(ByVal pContractID As String) As Boolean

        ' Deja integré dans le Delink Optimisé
        Dim oRS As SAPbobsCOM.Recordset
        Dim oSC As SAPbobsCOM.ServiceContracts
        Dim oTmpCSBackup As SBOTools.structBackupLinkServiceContract
        Dim oTmpCSLineBackup As SBOTools.structBackupLinkServiceContract_Line
        Dim iLine As Integer
        Dim oField As SAPbobsCOM.Field

        ' pContractID must be numeric text, because CInt converts it and throws on anything else.
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ")", BoLogsSeverity.logMidinf)
        oSC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        ' When the contract is not found, the error fields are set and both COM objects are
        ' released before returning False.
        If Not oSC.GetByKey(CInt(pContractID)) Then
            LastErrorNum = -1
            LastErrorString = "Contrat N°" & pContractID.ToString & " introuvable ou inaccessible"
            LastErrorSource = "UnLinkServiceContract"
            ReleaseComObject(oRS)
            ReleaseComObject(oSC)
            Return False
        End If

        ' Item-group and customer contracts have no equipment link to remove, so the call succeeds
        ' without changing anything.
        If oSC.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup Or oSC.ContractType = SAPbobsCOM.BoContractTypes.ct_Customer Then
            AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Contrat déjà de type groupe d'article ou client ; délinkage inutile", BoLogsSeverity.logMidinf)
            ReleaseComObject(oRS)
            ReleaseComObject(oSC)
            Return True
        Else
            'Sauvegarde équipement
            oTmpCSBackup.ContractID = CInt(pContractID)
            oTmpCSBackup.ContractType = oSC.ContractType
            oTmpCSBackup.ContractLines = New Collection
            If oSC.Lines.Count > 0 Then
                For iLine = 0 To oSC.Lines.Count - 1
                    ' A new structure for each line stops the previous line's Userfields from
                    ' carrying over.
                    oTmpCSLineBackup = New structBackupLinkServiceContract_Line 'réinitialiser la structure
                    oSC.Lines.SetCurrentLine(iLine)
                    oTmpCSLineBackup.InternalSerialNum = oSC.Lines.InternalSerialNum
                    oTmpCSLineBackup.ManufacturerSerialNum = oSC.Lines.ManufacturerSerialNum
                    oTmpCSLineBackup.ItemCode = oSC.Lines.ItemCode
                    oTmpCSLineBackup.StartDate = oSC.Lines.StartDate
                    oTmpCSLineBackup.TerminationDate = oSC.Lines.TerminationDate
                    oTmpCSLineBackup.EndDate = oSC.Lines.EndDate
                    For Each oField In oSC.Lines.UserFields.Fields()
                        ' Userfields is created on the first field, so it stays Nothing for lines
                        ' with no user fields.
                        If oTmpCSLineBackup.Userfields Is Nothing Then
                            oTmpCSLineBackup.Userfields = New Collections.Hashtable
                        End If
                        oTmpCSLineBackup.Userfields.Add(oField.Name, oField.Value)
                    Next
                    oTmpCSBackup.ContractLines.Add(oTmpCSLineBackup)
                Next
            Else
                AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Infos : Aucune FE à délinker, le contrat sera simplement passé en type ""groupe d'articles""", BoLogsSeverity.logMidinf)
            End If
            ' The backup is keyed by contract ID. If an entry with that key already exists,
            ' Collection.Add throws before the contract is changed.
            colBackupLinkServiceContract.Add(oTmpCSBackup, pContractID.ToString)

            ' Switching the type and pointing every line at oItemGroupsDeLink removes the
            ' equipment link through the SDK.
            oSC.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
            For iLine = 0 To oSC.Lines.Count - 1
                oSC.Lines.SetCurrentLine(iLine)
                oSC.Lines.ItemGroup = oItemGroupsDeLink
            Next
            ' The return value of Update is not used; success is read from GetLastErrorCode
            ' instead.
            oSC.Update()
            If SBOcomp.GetLastErrorCode = 0 Then
                ' The SQL runs only after a successful Update. It clears the equipment columns on
                ' every row, then deletes rows whose Line is above 1; for example, Line values 0,
                ' 1 and 2 leave rows 0 and 1.
                oRS.DoQuery("Update ""CTR1"" set ""ManufSN""=null, ""InternalSN""=null, ""ItemCode""=Null,""ItemName""=null,""InsID""=null WHERE ""ContractID""=" & CInt(pContractID).ToString) 'Pour finir de nettoyer ce que le SDK n'aurait peut-être pas fait
                oRS.DoQuery("DELETE FROM ""CTR1"" WHERE ""ContractID""=" & CInt(pContractID).ToString & " and Line>1") 'Supprime les lignes 2+

                AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") Ok", BoLogsSeverity.logMidinf)
                ReleaseComObject(oRS)
                ReleaseComObject(oSC)
                Return True
            Else
                ' GetLastError fills LastErrorNum and LastErrorString from the company, and the
                ' message is logged as critical.
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "UnLinkServiceContract"
                AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") FAILED : " & LastErrorString, BoLogsSeverity.logCritic)
                ReleaseComObject(oRS)
                ReleaseComObject(oSC)
                Return False
            End If
        End If

    End Function

End Class
