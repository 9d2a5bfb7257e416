' Copies one SAPbobsCOM business partner onto another by using reflection over the
' IBusinessPartners interface to find its sub-object properties. Each sub-object is copied through
' UpdateSboObjectFromAnother, and after each one the destination is passed through CleanBP, saved
' with Update and reloaded with GetByKey, so every step starts from freshly stored data. Bank
' accounts are copied after that loop, one pass per source line. The remaining members are copied
' last, with the sub-objects already handled excluded. Failures are reported through LastErrorNum
' and LastErrorString, and the method then returns early.
Imports System.IO
Imports SAPbobsCOM

Partial Public Class SBOTools
#Region "Attributes"
#End Region


#Region "Objects Copy Methods"
#Region "Business Partners"
    ''' <summary>
    ''' pBP1 is the source and pBP2 the destination, which must already exist because it is saved
    ''' with Update and reloaded by its own CardCode. Names in exclusions are skipped, and that
    ''' original list, not the local copy, is what each sub-object copy receives.
    ''' </summary>
    Public Shared Sub UpdateBusinessPartner_Sequential(ByRef pBP1 As BusinessPartners, ByRef pBP2 As BusinessPartners, Optional ByRef exclusions As ArrayList = Nothing, Optional ByRef ofileLog As StreamWriter = Nothing, Optional ByVal linkedObjectListSource As Hashtable = Nothing, Optional ByVal linkedObjectListDest As Hashtable = Nothing)

        Try
            Dim retour As New Object
            Dim obj As Type
            Dim p As System.Reflection.PropertyInfo
            Dim ObjN, ObjN1, ObjN2 As String
            Dim exc As ArrayList
            Dim SubObjt1, SubObjt2 As Object
            Dim dFirst, dLast As DateTime

            ObjN = "BusinessPartners"

            ' The destination key is captured once, and every reload after a save uses it.
            ObjN2 = pBP2.CardCode
            ObjN1 = pBP1.CardCode
            dFirst = Now
            dLast = Now
            ' exc gathers the names of the sub-objects copied in the loop so the final member copy
            ' skips them. It starts as a copy, so the caller's list is never changed.
            exc = New ArrayList()
            If Not exclusions Is Nothing Then
                exc = New ArrayList(exclusions)
            End If

            'mise à jour du type de partenaire
            If pBP1.CardType <> pBP2.CardType Then
                ' The card type is saved and the partner reloaded before anything else is copied,
                ' so every later step works on a partner that already has the stored type.
                pBP2.CardType = pBP1.CardType

                If pBP2.Update() <> 0 Then
                    LastErrorNum = -1
                    LastErrorString = "Echec de la mise à jour du type du partenaire"
                    Exit Sub

                Else
                    If Not pBP2.GetByKey(ObjN2) Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la recherche du partenaire " + ObjN2
                        Exit Sub
                    End If

                End If

            End If


            dFirst = Now
            ' The type lookup is case-insensitive and returns Nothing instead of throwing when the
            ' type is missing. In that case the next line raises an exception that the outer Catch
            ' reports.
            obj = Type.[GetType]("SAPbobsCOM." & ObjN & ",Interop.SAPbobsCOM", False, True)

            'on recupere maintenant toutes les souspropriétés

            For Each p In obj.GetInterface("I" & ObjN).GetProperties()
                ' Only types from the SAPbobsCOM namespace that are neither Bo* types nor *Enum
                ' types qualify. For example, "SAPbobsCOM.ContactEmployees" passes and
                ' "SAPbobsCOM.BoCardTypes" does not. Browser, BPBankAccounts and UserFields are
                ' always skipped here.
                If p.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not p.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not p.PropertyType.ToString.EndsWith("Enum") AndAlso ((exclusions Is Nothing OrElse Not exclusions.Contains(p.Name)) And p.Name <> "Browser" And p.Name <> "BPBankAccounts" And p.Name <> "UserFields") Then
                    ' An exception from this step sets LastErrorNum below, and a nonzero
                    ' LastErrorNum set during the step stops the method here.
                    LastErrorNum = 0

                    'si tout ce passe bien on copie la sous proprietes
                    Try
                        exc.Add(p.Name)
                        SubObjt1 = obj.GetInterface("I" & ObjN).GetProperty(p.Name).GetValue(pBP1, Nothing)
                        SubObjt2 = obj.GetInterface("I" & ObjN).GetProperty(p.Name).GetValue(pBP2, Nothing)
                        ' The type name passed on is the property type without its namespace, so
                        ' "SAPbobsCOM.Addresses" becomes "Addresses".
                        UpdateSboObjectFromAnother(SubObjt1, SubObjt2, p.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, linkedObjectListSource, linkedObjectListDest)
                        Select Case p.Name
                            Case "ContactEmployees"
                                pBP2.ContactPerson = pBP1.ContactPerson
                                pBP1.ContactEmployees.SetCurrentLine(0)
                                ' Surplus destination contacts are trimmed only when
                                ' SBOcomp.Version exceeds 800200. i stays fixed at the source
                                ' count minus one, and the last destination line is deleted until
                                ' the two counts match. For example, with 2 source and 5
                                ' destination lines, 3 lines are deleted. If the source's first
                                ' line has an empty Name, the destination's first line is then
                                ' deleted as well.
                                If (pBP1.ContactEmployees.Count < pBP2.ContactEmployees.Count Or pBP1.ContactEmployees.Name = "") And SBOcomp.Version > 800200 Then
                                    Dim i As Integer = pBP1.ContactEmployees.Count - 1
                                    While i <> pBP2.ContactEmployees.Count - 1

                                        pBP2.ContactEmployees.SetCurrentLine(pBP2.ContactEmployees.Count - 1)
                                        pBP2.ContactEmployees.Delete()

                                    End While
                                    pBP1.ContactEmployees.SetCurrentLine(0)
                                    If pBP1.ContactEmployees.Name = "" Then
                                        pBP2.ContactEmployees.SetCurrentLine(0)
                                        pBP2.ContactEmployees.Delete()
                                    End If
                                End If
                            Case "Addresses"
                                pBP2.ShipToDefault = pBP1.ShipToDefault
                                pBP2.BilltoDefault = pBP1.BilltoDefault
                                pBP1.Addresses.SetCurrentLine(0)
                                ' This is the same trimming rule as for contacts, keyed on
                                ' AddressName. For example, one blank source address against three
                                ' destination addresses leaves two after the loop, and the first
                                ' of those is then deleted.
                                If (pBP1.Addresses.Count < pBP2.Addresses.Count Or pBP1.Addresses.AddressName = "") And SBOcomp.Version > 800200 Then
                                    Dim i As Integer = pBP1.Addresses.Count - 1
                                    While i <> pBP2.Addresses.Count - 1

                                        pBP2.Addresses.SetCurrentLine(pBP2.Addresses.Count - 1)
                                        pBP2.Addresses.Delete()

                                    End While
                                    pBP1.Addresses.SetCurrentLine(0)
                                    If pBP1.Addresses.AddressName = "" Then
                                        pBP2.Addresses.SetCurrentLine(0)
                                        pBP2.Addresses.Delete()
                                    End If
                                End If

                            Case "BPPaymentMethods"
                                ' These payment fields on the partner itself are copied together
                                ' with the payment method lines.
                                pBP2.PeymentMethodCode = pBP1.PeymentMethodCode
                                pBP2.PaymentBlock = pBP1.PaymentBlock
                                pBP2.PaymentBlockDescription = pBP1.PaymentBlockDescription
                        End Select

                    Catch ex As Exception
                        LastErrorNum = -1
                        LastErrorString = "Une exception s'est produite lors de la copie du sous objet " & p.Name & " : " & ex.Message
                    End Try
                    If LastErrorNum <> 0 Then
                        Exit Sub
                    End If
                    CleanBP(pBP2)
                    dLast = Now
                    If pBP2.Update() <> 0 Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet " + p.PropertyType.ToString.Substring("SAPbobsCOM.".Length)
                        Exit Sub
                    Else
                        dLast = Now
                        ' The partner is reloaded after each save so that the next property's
                        ' reflection reads what is stored.
                        If Not pBP2.GetByKey(ObjN2) Then
                            LastErrorNum = -1
                            LastErrorString = "Echec de la recherche du partenaire " + ObjN2
                            Exit Sub
                        End If

                    End If
                    dLast = Now
                End If

            Next

            If exclusions Is Nothing OrElse Not exclusions.Contains("BPBankAccounts") Then
                ' The loop runs once per source bank account and does nothing when there are none.
                ' Each pass copies the first line that differs (BPCode is the destination's own and
                ' is not copied), then saves and reloads pBP2.
                For i As Integer = 1 To pBP1.BPBankAccounts.Count
                    SubObjt1 = pBP1.BPBankAccounts
                    SubObjt2 = pBP2.BPBankAccounts
                    ' Each pass adds BPCode to the exclusions, so the destination's owner code is
                    ' kept.
                    UpdateSboObjectFromAnother(SubObjt1, SubObjt2, "BPBankAccounts", New ArrayList(exc) From {"BPCode"}, ofileLog, True, linkedObjectListSource, linkedObjectListDest)
                    ' The partner's default bank fields are read from whichever destination bank
                    ' line is current after the copy. After the final pass they therefore describe
                    ' the last line copied.
                    pBP2.DefaultBankCode = pBP2.BPBankAccounts.BankCode

                    pBP2.BPBankAccounts.BPCode = pBP2.CardCode
                    pBP2.DefaultBranch = pBP2.BPBankAccounts.Branch
                    pBP2.BankCountry = pBP2.BPBankAccounts.Country
                    pBP2.DefaultAccount = pBP2.BPBankAccounts.AccountNo
                    CleanBP(pBP2)
                    If pBP2.Update() <> 0 Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet BPBankAccounts"
                        Exit Sub
                    Else
                        If Not pBP2.GetByKey(ObjN2) Then
                            LastErrorNum = -1
                            LastErrorString = "Echec de la recherche du partenaire " + ObjN2
                            Exit Sub
                        End If

                    End If

                    dLast = Now

                Next
            End If
            ' BPBankAccounts is put at the front of the list so that the final member copy skips
            ' it. The loop never adds it to exc because of the property filter.
            exc.Insert(0, "BPBankAccounts")
            UpdateSboObjectFromAnother(pBP1, pBP2, ObjN, exc, ofileLog, False, linkedObjectListSource, linkedObjectListDest)
            CleanBP(pBP2)
            ' There is no reload after this last save, so pBP2 is left holding the values it was
            ' saved with.
            If pBP2.Update() <> 0 Then
                LastErrorNum = -1
                LastErrorString = "Echec de la mise à jour des membres de " + pBP2.CardCode
                Exit Sub
            End If

        Catch ex As Exception
            ' This catches anything the inner steps did not catch, including a failed type lookup,
            ' and reports it with a generic copy-failure message.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie : " & ex.Message
        End Try
    End Sub

#End Region
#End Region

End Class
