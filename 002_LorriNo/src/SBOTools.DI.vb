Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports System.Reflection
Imports ObsaTix
Imports System.Runtime.InteropServices.Marshal
Imports SAPbobsCOM

Partial Public Class SBOTools

    Partial Public Class DI

        ''' <summary>
        ''' Insere les données dans le fichier passé en argument depuis un requete
        ''' </summary>
        ''' <param name="pReqSQL">La requete SQL</param>
        ''' <param name="pFileName">Nom du fichier où les données doivent être inserées</param>
        ''' <param name="pAppend">Mode ajout (False par défault)</param>
        ''' <param name="pSeparator">Séparateur (http://fr.wikipedia.org/wiki/Comma-separated_values)</param>
        ''' <param name="pEncoding">Encodage du terminal (par défaut System.Text.Encodage.Default)</param>
        ''' <param name="pIncludeFieldName">Etat de la première ligne : réservée pour l'écriture des développeur des entêtes de champs si vrai</param>
        Public Shared Sub ReqToCSVfile(pReqSQL As String, pFileName As String, Optional pAppend As Boolean = False, Optional pSeparator As String = ";", Optional pEncoding As Encoding = Nothing, Optional pIncludeFieldName As Boolean = False)
            ' The recordset is released once its rows are in the DataTable. The file is written
            ' from the DataTable only.
            Dim oRS As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            oRS.DoQuery(pReqSQL)
            Dim dt As DataTable = RecordsetToDatatable(oRS)
            ReleaseComObject(oRS)
            Objets.WriteDataTableInFile(dt, pFileName, pSeparator, pIncludeFieldName, pEncoding, pAppend)
        End Sub

#Region "Classe Documents"
        Public Class Documents

            Public Shared Function Add(pDoc As SAPbobsCOM.Documents) As Integer
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Add)
            End Function

            Public Shared Function Update(pDoc As SAPbobsCOM.Documents) As Integer
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Update)
            End Function

            Private Enum enumAddOrUpdateMethode
                Add
                Update
            End Enum
            ''' <summary>
            ''' Ajoute ou modifier un document
            ''' </summary>
            ''' <param name="pDoc">Doc à ajouter / modifier</param>
            ''' <param name="pAddOrUpdate">Ajout / modification du document</param>
            ''' <returns>0 si ok, sinon le code d'erreur SBO</returns>
            ''' <remarks>utilisation d'un fichier xml temporaire dans le répertoire TEMP pour contourner le problème d'empty date du BO</remarks>
            Private Shared Function AddOrUpdate(pDoc As SAPbobsCOM.Documents, pAddOrUpdate As enumAddOrUpdateMethode) As Integer
                Dim DocEntry As Integer
                Dim Ret As Integer
                Dim TransStarted As Boolean = False
                Dim oDoc As SAPbobsCOM.Documents = Nothing
                Dim oDoc_ini As SAPbobsCOM.Documents = Nothing
                ' The file name is fixed per assembly in TEMP, so every call reuses the same path.
                Dim f As String = System.Environment.GetEnvironmentVariable("TEMP") & "\" & My.Application.Info.AssemblyName & "_doctmp.xml"

                Try
                    ' The old file is deleted so a copy left by an earlier call is never read
                    ' back.
                    If My.Computer.FileSystem.FileExists(f) Then
                        My.Computer.FileSystem.DeleteFile(f)
                    End If
                    ' Export/import mode writes XML that GetBusinessObjectFromXML can load into a
                    ' new object.
                    SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
                    pDoc.SaveXML(f)
                    ' Two objects are read from the same XML. oDoc_ini keeps the values as the
                    ' caller gave them and is never saved. oDoc is reloaded below with the saved
                    ' document and becomes the one that is corrected and updated.
                    oDoc_ini = CType(SBOcomp.GetBusinessObjectFromXML(f, 0), SAPbobsCOM.Documents)
                    oDoc = CType(SBOcomp.GetBusinessObjectFromXML(f, 0), SAPbobsCOM.Documents)
                    ' A transaction is only started, and later committed, when none is open. If
                    ' the caller already holds one, the caller decides whether to commit.
                    If Not SBOcomp.InTransaction Then
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Start Transaction", BoLogsSeverity.logMidinf)
                        SBOcomp.StartTransaction()
                        TransStarted = True
                    Else
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Already in transaction", BoLogsSeverity.logMidinf)
                    End If
                    If pAddOrUpdate = enumAddOrUpdateMethode.Add Then
                        Ret = pDoc.Add
                        If Ret = 0 Then
                            ' GetNewObjectKey gives the key of the document just added. It is
                            ' needed to reload the document with GetByKey. For Update, the
                            ' DocEntry of the passed document is used instead.
                            DocEntry = CInt(SBOcomp.GetNewObjectKey)
                        End If
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Add : ret=" & Ret.ToString & ", DocEntry=" & DocEntry.ToString, BoLogsSeverity.logMidinf)
                    Else
                        DocEntry = pDoc.DocEntry
                        Ret = pDoc.Update
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Update : ret=" & Ret.ToString, BoLogsSeverity.logMidinf)
                    End If
                    ' A non-zero result is the DI API error code, returned as is. The correction
                    ' step is skipped, and a transaction this method started is rolled back below.
                    If Ret <> 0 Then
                        Return Ret
                    End If

                    Dim NeedsCorrection As Boolean
                    oDoc.GetByKey(DocEntry)
                    ' The saved document needs correcting when its line count differs from the
                    ' copy taken before saving. Otherwise each line is compared below, and the
                    ' first difference stops the loop.
                    NeedsCorrection = (oDoc.Lines.Count <> oDoc_ini.Lines.Count)
                    Dim i As Integer = 0
                    While Not NeedsCorrection AndAlso i < oDoc_ini.Lines.Count
                        oDoc_ini.Lines.SetCurrentLine(i)
                        oDoc.Lines.SetCurrentLine(i)
                        ' Only values set in the submitted copy are compared. A zero there means
                        ' the caller left it to the ERP, so whatever the ERP computed is kept.
                        If (oDoc_ini.Lines.UnitPrice <> 0) Then
                            If (oDoc_ini.Lines.UnitPrice <> oDoc.Lines.UnitPrice) Then
                                NeedsCorrection = True
                                Exit While
                            End If
                        End If
                        If (oDoc_ini.Lines.LineTotal <> 0) AndAlso (oDoc_ini.Lines.LineTotal <> oDoc.Lines.LineTotal) Then
                            NeedsCorrection = True
                            Exit While
                        End If
                        If (oDoc_ini.Lines.Price <> 0) AndAlso (oDoc_ini.Lines.Price <> oDoc.Lines.Price) Then
                            NeedsCorrection = True
                            Exit While
                        End If
                        If (oDoc_ini.Lines.DiscountPercent <> 0) AndAlso (oDoc_ini.Lines.DiscountPercent <> oDoc.Lines.DiscountPercent) Then
                            NeedsCorrection = True
                            Exit While
                        End If
                        i = i + 1
                    End While
                    ' The saved document is updated a second time only if the correction actually
                    ' changed something.
                    If NeedsCorrection AndAlso CorrigeDocFromSource(oDoc_ini, oDoc) Then
                        Ret = oDoc.Update()
                        If Ret <> 0 Then
                            oDoc.SaveXML(System.Environment.GetEnvironmentVariable("TEMP") & "\errdoc.xml")
                            Return Ret
                        End If
                    End If
                    If TransStarted Then
                        SBOcomp.EndTransaction(BoWfTransOpt.wf_Commit)
                    End If
                    Return Ret
                Finally
                    ' A refused Add or Update, or any exception (which goes on to the caller), rolls
                    ' back the transaction this method started and that is still open.
                    If TransStarted AndAlso SBOcomp.InTransaction Then SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                    If Not oDoc_ini Is Nothing Then ReleaseComObject(oDoc_ini)
                    If Not oDoc Is Nothing Then ReleaseComObject(oDoc)
                End Try
            End Function

            ''' <summary>
            ''' Cette procédure est un contournement de con de SAP.
            ''' Corrige un document (qui sera enregistré ensuite) depuis un autre document (qui ne sera jamais enregistré). Les quantités sont préservées et ajuste le document de destination par rapport au document Source. Pour cela suppression des lignes en trop et ajout dans le doc de destination de ligne de la source. En cas de suppresion sur du composant de nomenclature, l'info sera lue dans les log SBO
            ''' </summary>
            ''' <param name="pDocSource"></param>
            ''' <param name="pDocDest"></param>
            ''' <returns>Retourne TRUE si quelque chose a été changé</returns>
            Public Shared Function CorrigeDocFromSource(pDocSource As SAPbobsCOM.Documents, ByRef pDocDest As SAPbobsCOM.Documents) As Boolean
                Dim DocS As SAPbobsCOM.Document_Lines = pDocSource.Lines
                Dim Doc As SAPbobsCOM.Document_Lines = pDocDest.Lines
                Dim iCompt As Integer = 0
                Dim iCountS As Integer = DocS.Count
                Dim bChanged As Boolean = False
                Dim FieldIgnored As String = "LineVendor;" & _
                                            "ReturnCost;" & _
                                             "EnableReturnCost"

                Dim itemprop As System.Reflection.PropertyInfo
                ' The type is resolved by name from the interop assembly, ignoring case, and
                ' without throwing. Nothing is returned if it is not found.
                Dim docType As Type = Type.GetType("SAPbobsCOM.Document_Lines,Interop.SAPbobsCOM", False, True)

                Dim i_Iglobales As Integer
                Dim FieldName As String
                AddLog("CorrigeDoc : DocSource.Lines.Count=" & DocS.Count.ToString & ", DocDest.Lines.Count=" & Doc.Count.ToString, BoLogsSeverity.logHighDev)
                Dim excludeCorrigeDoc() As String = {}
                Try
                    ' The exclusion list is read from the parameter table as a semicolon-separated
                    ' list. Entries are trimmed and upper-cased before lookup. If the query
                    ' throws, FieldIgnored is used instead.
                    excludeCorrigeDoc = GetSelect("Select U_CorrDoc_Excl from [@IXVINOR_SBOTPARAMS]").Split(";"c)
                Catch ex As Exception
                    AddLog("Impossible de récupérer les champs à exclure du CorrigeDocFromSource ([@IXVINOR_SBOTPARAMS].U_CorrDoc_Excl). Exclusion automatique de " & FieldIgnored & ". : " & ex.Message, BoLogsSeverity.logCritic)
                    excludeCorrigeDoc = FieldIgnored.Split(";"c)
                End Try
                Dim excludeCorrigeList As New ArrayList
                For Each itm As String In excludeCorrigeDoc
                    excludeCorrigeList.Add(itm.Trim.ToUpper)
                Next
                Dim ParentTreeFound As Boolean = False
                For i_Iglobales = 0 To iCountS - 1
                    Dim chrono As New clsChrono(True, True)
                    Dim chrono2 As New clsChrono(True, True)
                    AddLog("CorrigeDoc : Ligne #" & i_Iglobales.ToString & " : DocSource.SetCurrentLine", BoLogsSeverity.logHighDev)
                    DocS.SetCurrentLine(i_Iglobales)
                    AddLog("CorrigeDoc : Ligne #" & i_Iglobales.ToString & " : DocDest.SetCurrentLine", BoLogsSeverity.logHighDev)
                    Doc.SetCurrentLine(iCompt)
                    ' Lines are matched in order by ItemCode, ignoring case. Destination lines
                    ' before the next matching code are removed. For example, source A,B and
                    ' destination A,X,B leave A,B.
                    While Doc.ItemCode.ToUpper <> DocS.ItemCode.ToUpper AndAlso iCompt < Doc.Count
                        AddLog("Suppr ligne " & Doc.LineNum.ToString & " (VisOrder=" & Doc.VisualOrder.ToString & ") ItemCodeSource=" & DocS.ItemCode & ", ItemCodeDest=" & Doc.ItemCode & ", Qte=" & Doc.Quantity.ToString & ", TreeType=" & Doc.TreeType.ToString, BoLogsSeverity.logHighDev)

                        If Doc.TreeType = BoItemTreeTypes.iIngredient Then
                            AddLog("Impossible de supprimer une ligne avec un TreeType=iIngredient ; on saute la ligne (#" & Doc.LineNum.ToString & ", ItemCode=" & Doc.ItemCode & ")", BoLogsSeverity.logCritic)
                            ' After Delete the following line moves into index iCompt, so the
                            ' index only advances when nothing was deleted.
                            iCompt += 1 'La ligne n'a pas été effacée ; il faut donc incrémenter
                        Else
                            Doc.Delete()
                        End If
                        If iCompt < Doc.Count Then
                            Doc.SetCurrentLine(iCompt)
                        End If

                        bChanged = True
                    End While
                    ' ParentTreeFound is set on a sales-tree parent when the company setting
                    ' treepricon is 'N' and the tree's components are not hidden. It stays set for
                    ' the ingredient lines that follow. Any other non-ingredient line clears it.
                    If Doc.TreeType = BoItemTreeTypes.iSalesTree AndAlso GetSelect("Select 1 from oadm where treepricon= 'N' and Not exists(Select 1 from OITT where HideComp='Y' and Code= '" & Objets.StrClean(Doc.ItemCode) & "')") = "1" Then 'COA268 : La nomenclature doit être affichée dans les documents commerciaux
                        ParentTreeFound = True
                    ElseIf Doc.TreeType <> BoItemTreeTypes.iIngredient Then
                        ParentTreeFound = False
                    End If
                    Dim ValD As Double = 0
                    Dim ValS As Double = 0
                    For Each itemprop In docType.GetInterface("IDocument_Lines").GetProperties
                        FieldName = itemprop.Name
                        ' Properties whose names start with "Base" are never copied.
                        If Not FieldName.StartsWith("Base") Then
                            Dim change As Boolean = True
                            ' This is a substring test on the joined list, so any property whose
                            ' name appears inside it is skipped.
                            If FieldIgnored.ToUpper.Contains(FieldName.ToUpper) Then
                                change = False
                            Else
                                'COA268 : en SBO7 pour les colonnes prix :si coldet = Y et coldeb = N et TreePricOn= N, lorsqu'on créer le document commercial depuis un devis, SBO affecte bien le prix de la racine à la ligne principale, mais il n'affecte pas le prix du composant dans la ligne enfant . mais quand on débute par le devis ou la commande . le prix du composant est bien dans la ligne enfant
                                '      => On exclue le champ du traitement

                                If Doc.TreeType = BoItemTreeTypes.iSalesTree Then
                                    ' On a sales-tree parent, excluded fields are kept only while
                                    ' ParentTreeFound is set.
                                    If ParentTreeFound AndAlso excludeCorrigeList.Contains(FieldName.ToUpper) Then change = False
                                End If
                                ' On an ingredient line, excluded fields are kept only when no
                                ' qualifying parent precedes it.
                                If Doc.TreeType = BoItemTreeTypes.iIngredient AndAlso Not ParentTreeFound Then
                                    If excludeCorrigeList.Contains(FieldName.ToUpper) Then change = False
                                End If
                            End If
                            If change AndAlso itemprop.CanRead AndAlso itemprop.CanWrite Then
                                ' Properties typed as other SAPbobsCOM objects are not copied. Bo*
                                ' types and types ending in "Enum" are copied like plain values.
                                If itemprop.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso _
                                    Not itemprop.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso _
                                    Not itemprop.PropertyType.ToString.EndsWith("Enum") Then
                                    Continue For
                                End If

                                Try
                                    Dim chrono3 As New clsChrono(True, True)
                                    Dim prop As Object = docType.GetInterface("IDocument_Lines").GetProperty(itemprop.Name)
                                    Dim value As Object = prop.GetValue(DocS, Nothing)
                                    ValS += chrono3.ValueSeconds
                                    Dim SValue As String = CStr(value)
                                    Try
                                        chrono3.ToString()
                                        Dim SValue2 As String = CStr(prop.GetValue(Doc, Nothing))
                                        ValS += chrono3.ValueSeconds
                                        ' Values are compared as strings. A difference counts as a
                                        ' change even when the copy below is skipped.
                                        bChanged = (bChanged OrElse SValue2 <> SValue)
                                        Try
                                            ' Nothing, empty and "0" source values are not copied,
                                            ' so the destination keeps its own value.
                                            If Not value Is Nothing AndAlso value.ToString <> "" AndAlso value.ToString <> "0" Then
                                                prop.SetValue(Doc, value, Nothing)
                                                ValD += chrono3.ValueSeconds
                                            End If
                                        Catch ex As Exception
                                            Dim m As String
                                            m = "CorrigeDocFromSource : Impossible d'affecter la valeur " & value.ToString & " à la propriété " & FieldName & " : " & ex.Message
                                            AddLog(m, BoLogsSeverity.logMidinf)
                                        End Try
                                    Catch ex As Exception
                                        Dim m As String
                                        m = "CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & FieldName & " du document destination : " & ex.Message
                                        AddLog(m, BoLogsSeverity.logMidinf)
                                    End Try
                                Catch ex As Exception
                                    Dim m As String
                                    m = "CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & FieldName & " du document source : " & ex.Message
                                    AddLog(m, BoLogsSeverity.logMidinf)
                                End Try
                            End If
                        End If
                    Next
                    Dim ufiS As SAPbobsCOM.Fields = DocS.UserFields.Fields
                    Dim ufi As SAPbobsCOM.Fields = Doc.UserFields.Fields

                    For iu As Integer = 0 To ufiS.Count - 1
                        ' User fields are copied by position. The destination must expose at least
                        ' as many fields as the source.
                        ufi.Item(iu).Value = ufiS.Item(iu).Value
                    Next
                    ' The matched line is done, so the next source line is compared against the
                    ' next destination line.
                    iCompt += 1 'la ligne est OK : il faut la sauter
                    If iCompt < Doc.Count Then Doc.SetCurrentLine(iCompt)
                Next
                ' Destination lines after the last matched one are removed. Ingredient lines
                ' cannot be deleted and are stepped over.
                While iCompt < Doc.Count
                    AddLog("CorrigeDoc : Suppr ligne en trop #" & iCompt.ToString, BoLogsSeverity.logHighDev)
                    Doc.SetCurrentLine(iCompt)
                    If Doc.TreeType = BoItemTreeTypes.iIngredient Then
                        AddLog("CorrigeDoc : Suppr ligne en trop #" & iCompt.ToString & ", ItemCode=" & Doc.ItemCode & " : Impossible ; composant de nomenclature", BoLogsSeverity.logCritic)
                        iCompt += 1 'la ligne n'a pas été effacée : il faut la sauter
                    Else
                        AddLog("CorrigeDoc : Suppr ligne en trop #" & iCompt.ToString & ", ItemCode=" & Doc.ItemCode, BoLogsSeverity.logHighDev)
                        Doc.Delete()
                        bChanged = True
                    End If
                End While
                Return bChanged 'Quelque chose a été changé !
            End Function

            Public Shared Sub ClearLines(ByRef pDoc As SAPbobsCOM.Documents)
                ' Lines are always removed from index 0. A document with no lines is left
                ' untouched.
                While pDoc.Lines.Count > 1
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End While

                If pDoc.Lines.Count > 0 Then
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End If
            End Sub
        End Class
#End Region

#Region "Classe BusinessObjectManager"
        ''' <summary>
        ''' Collection SBO
        ''' </summary>
        Public Class BusinessObjectManager
            Implements IDisposable

            Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

            ' IDisposable

            ''' <summary>
            ''' Nettoyage : libération des enregistrements différés
            ''' </summary>
            ''' <param name="disposing"></param>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                ' disposedValue makes later Dispose calls do nothing, so objects are never
                ' released twice.
                If Not Me.disposedValue Then
                    ' Every object handed out by GetBusinessObject is released here. A failed
                    ' release is ignored so the remaining objects are still released.
                    For Each item As Object In ColObject
                        Try
                            ReleaseComObject(item)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                Me.disposedValue = True
            End Sub

            Private ColObject As New Collection
            Private oCompany As SAPbobsCOM.Company

            ''' <summary>
            ''' Renvoit l'objet demandé
            ''' </summary>
            ''' <param name="Obj">Objet SBO</param>
            ''' <returns>Objet demandé</returns>
            Public Function GetBusinessObject(ByVal Obj As BoObjectTypes) As Object
                GetBusinessObject = oCompany.GetBusinessObject(Obj)
                ' The object is tracked until Dispose, so the manager is responsible for releasing
                ' it.
                ColObject.Add(GetBusinessObject)
            End Function

            ''' <summary>
            ''' Consrtucteur
            ''' </summary>
            ''' <param name="pSbocomp">Connexion SBO</param>
            ''' <remarks>utilise Sbo_co par défaut</remarks>
            Public Sub New(Optional ByRef pSbocomp As SAPbobsCOM.Company = Nothing)
                ' Nothing falls back to the shared SBOcomp connection.
                If pSbocomp Is Nothing Then
                    oCompany = SBOcomp
                Else
                    oCompany = pSbocomp
                End If
            End Sub

            ' Ce code a été ajouté par Visual Basic pour permettre une implémentation correcte du modèle pouvant être supprimé.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Ne modifiez pas ce code. Insérez le code de nettoyage dans Dispose(ByVal Disposing As Boolean).
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

        End Class
#End Region

#Region "Classe UserMetaDataDefinitionsManager"
        ''' <summary>
        ''' Manager de la meta definitions utilisateurs depuis un dataset
        ''' </summary>
        Partial Public Class UserMetaDataDefinitionsManager

            Public ds As DataSet = Nothing
            Public ColTablesToCreate As New Collection
            Public ColFieldsToCreate As New Collection
            Public ColIndexsToCreate As New Collection

            Private Sub Init_ds()
                Dim dt As DataTable
                Dim oRS As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                ds = New DataSet
                ' WHERE 1=2 returns no rows, only the columns. Each DataTable therefore starts
                ' empty, with the same columns as the table it is named after.
                oRS.DoQuery("SELECT * FROM OUTB WHERE 1=2")
                dt = RecordsetToDatatable(oRS)
                dt.TableName = "OUTB"
                ds.Tables.Add(dt)

                oRS.DoQuery("SELECT * FROM CUFD WHERE 1=2")
                dt = RecordsetToDatatable(oRS)
                dt.TableName = "CUFD"
                ds.Tables.Add(dt)

                oRS.DoQuery("SELECT * FROM UFD1 WHERE 1=2")
                dt = RecordsetToDatatable(oRS)
                dt.TableName = "UFD1"
                ds.Tables.Add(dt)

                oRS.DoQuery("SELECT * FROM OUKD WHERE 1=2")
                dt = RecordsetToDatatable(oRS)
                dt.TableName = "OUKD"
                ds.Tables.Add(dt)

                oRS.DoQuery("SELECT * FROM UKD1 WHERE 1=2")
                dt = RecordsetToDatatable(oRS)
                dt.TableName = "UKD1"
                ds.Tables.Add(dt)

                ' A single recordset serves all five queries and is released once at the end.
                ReleaseComObject(oRS)
            End Sub

        End Class
#End Region

    End Class

End Class
