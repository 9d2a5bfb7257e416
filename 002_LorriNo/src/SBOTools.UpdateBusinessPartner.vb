Imports System.IO
Imports SAPbobsCOM

Partial Public Class SBOTools
#Region "Attributes"
#End Region


#Region "Objects Copy Methods"
#Region "Business Partners"
    ''' <summary>
    ''' Copies pBP1 into pBP2 in steps and saves pBP2 after each step. On failure it sets
    ''' LastErrorNum to -1 and a French LastErrorString, then returns without throwing. pBP2 must
    ''' already be loaded, because its CardCode is used to reload it.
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

            ObjN2 = DirectCast(pBP2, BusinessPartners).CardCode
            ObjN1 = DirectCast(pBP1, BusinessPartners).CardCode
            dFirst = Now
            dLast = Now
            exc = New ArrayList()
            If Not exclusions Is Nothing Then
                ' The list is copied so that adding handled names does not change the caller's
                ' list.
                exc = New ArrayList(exclusions)
            End If

            'mise à jour du type de partenaire
            If DirectCast(pBP1, BusinessPartners).CardType <> DirectCast(pBP2, BusinessPartners).CardType Then
                DirectCast(pBP2, BusinessPartners).CardType = DirectCast(pBP1, BusinessPartners).CardType

                ' The partner type is saved on its own before any sub-object is copied.
                If DirectCast(pBP2, BusinessPartners).Update() <> 0 Then
                    LastErrorNum = -1
                    LastErrorString = "Echec de la mise à jour du type du partenaire"
                    Exit Sub

                Else
                    ' Reloading after each save makes the next step start from the stored record.
                    If Not pBP2.GetByKey(ObjN2) Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la recherche du partenaire " + ObjN2
                        Exit Sub
                    End If

                End If

            End If


            dFirst = Now
            ' The type lookup is case-insensitive and does not throw. If it fails, obj is Nothing,
            ' the next line throws, and the outer Catch handles it.
            obj = Type.[GetType]("SAPbobsCOM." & ObjN & ",Interop.SAPbobsCOM", False, True)

            'on recupere maintenant toutes les souspropriétés

            For Each p In obj.GetInterface("I" & ObjN).GetProperties()
                ' Only SAPbobsCOM sub-object properties are copied here, not Bo* types or enums.
                ' Browser and UserFields are never copied in this loop, and BPBankAccounts is
                ' handled after the loop.
                If p.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not p.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not p.PropertyType.ToString.EndsWith("Enum") AndAlso ((exclusions Is Nothing OrElse Not exclusions.Contains(p.Name)) And p.Name <> "Browser" And p.Name <> "BPBankAccounts" And p.Name <> "UserFields") Then
                    ' An exception from this step sets LastErrorNum below, and a nonzero
                    ' LastErrorNum set during the step stops the method here.
                    LastErrorNum = 0

                    'si tout ce passe bien on copie la sous proprietes
                    Try
                        ' Each handled sub-object name goes into exc, so the final whole-object
                        ' copy skips it. The name is added before the copy, so it is skipped even
                        ' if this copy throws.
                        exc.Add(p.Name)
                        SubObjt1 = obj.GetInterface("I" & ObjN).GetProperty(p.Name).GetValue(pBP1, Nothing)
                        SubObjt2 = obj.GetInterface("I" & ObjN).GetProperty(p.Name).GetValue(pBP2, Nothing)
                        UpdateSboObjectFromAnother(SubObjt1, SubObjt2, p.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, linkedObjectListSource, linkedObjectListDest)
                        Select Case p.Name
                            Case "ContactEmployees"
                                ' The main contact is copied together with the contact lines.
                                DirectCast(pBP2, BusinessPartners).ContactPerson = DirectCast(pBP1, BusinessPartners).ContactPerson
                                DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).SetCurrentLine(0)
                                ' When the source has fewer contacts than the destination, or its
                                ' first contact has an empty name, the destination list is cut
                                ' down. This only runs when SBOcomp.Version is above 800200.
                                ' Example: with 2 source contacts and 5 destination contacts, i is
                                ' 1, so the last line is deleted until the destination holds 2.
                                If (DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).Count < DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).Count Or DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).Name = "") And SBOcomp.Version > 800200 Then
                                    Dim i As Integer = DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).Count - 1
                                    While i <> DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).Count - 1

                                        DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).SetCurrentLine(DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).Count - 1)
                                        DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).Delete()

                                    End While
                                    DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).SetCurrentLine(0)
                                    ' An empty name on the first source line is treated as "no
                                    ' contacts", so the remaining first destination line is
                                    ' deleted too.
                                    If DirectCast(DirectCast(pBP1, BusinessPartners).ContactEmployees, ContactEmployees).Name = "" Then
                                        DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).SetCurrentLine(0)
                                        DirectCast(DirectCast(pBP2, BusinessPartners).ContactEmployees, ContactEmployees).Delete()
                                    End If
                                End If
                            Case "Addresses"
                                ' The default ship-to and bill-to names are copied together with
                                ' the addresses.
                                DirectCast(pBP2, BusinessPartners).ShipToDefault = DirectCast(pBP1, BusinessPartners).ShipToDefault
                                DirectCast(pBP2, BusinessPartners).BilltoDefault = DirectCast(pBP1, BusinessPartners).BilltoDefault
                                DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).SetCurrentLine(0)
                                ' The same trimming as for contacts, keyed on AddressName.
                                ' Example: with 1 source address and 3 destination addresses, two
                                ' are deleted.
                                If (DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).Count < DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).Count Or DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).AddressName = "") And SBOcomp.Version > 800200 Then
                                    Dim i As Integer = DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).Count - 1
                                    While i <> DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).Count - 1

                                        DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).SetCurrentLine(DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).Count - 1)
                                        DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).Delete()

                                    End While
                                    DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).SetCurrentLine(0)
                                    If DirectCast(DirectCast(pBP1, BusinessPartners).Addresses, BPAddresses).AddressName = "" Then
                                        DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).SetCurrentLine(0)
                                        DirectCast(DirectCast(pBP2, BusinessPartners).Addresses, BPAddresses).Delete()
                                    End If
                                End If

                            Case "BPPaymentMethods"
                                DirectCast(pBP2, BusinessPartners).PeymentMethodCode = DirectCast(pBP1, BusinessPartners).PeymentMethodCode
                                DirectCast(pBP2, BusinessPartners).PaymentBlock = DirectCast(pBP1, BusinessPartners).PaymentBlock
                                DirectCast(pBP2, BusinessPartners).PaymentBlockDescription = DirectCast(pBP1, BusinessPartners).PaymentBlockDescription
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
                    If DirectCast(pBP2, BusinessPartners).Update() <> 0 Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet " + p.PropertyType.ToString.Substring("SAPbobsCOM.".Length)
                        Exit Sub
                    Else
                        dLast = Now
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
                For i As Integer = 1 To DirectCast(pBP1, BusinessPartners).BPBankAccounts.Count
                    SubObjt1 = DirectCast(pBP1, BusinessPartners).BPBankAccounts
                    SubObjt2 = DirectCast(pBP2, BusinessPartners).BPBankAccounts
                    UpdateSboObjectFromAnother(SubObjt1, SubObjt2, "BPBankAccounts", New ArrayList(exc) From {"BPCode"}, ofileLog, True, linkedObjectListSource, linkedObjectListDest)
                    ' The default bank fields come from the destination's current bank account
                    ' line after the copy.
                    DirectCast(pBP2, BusinessPartners).DefaultBankCode = DirectCast(DirectCast(pBP2, BusinessPartners).BPBankAccounts, BPBankAccounts).BankCode

                    DirectCast(DirectCast(pBP2, BusinessPartners).BPBankAccounts, BPBankAccounts).BPCode = DirectCast(pBP2, BusinessPartners).CardCode
                    DirectCast(pBP2, BusinessPartners).DefaultBranch = DirectCast(DirectCast(pBP2, BusinessPartners).BPBankAccounts, BPBankAccounts).Branch
                    DirectCast(pBP2, BusinessPartners).BankCountry = DirectCast(DirectCast(pBP2, BusinessPartners).BPBankAccounts, BPBankAccounts).Country
                    DirectCast(pBP2, BusinessPartners).DefaultAccount = DirectCast(DirectCast(pBP2, BusinessPartners).BPBankAccounts, BPBankAccounts).AccountNo
                    CleanBP(pBP2)
                    If DirectCast(pBP2, BusinessPartners).Update() <> 0 Then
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
            ' Bank accounts are excluded from the final copy because they were handled above.
            exc.Insert(0, "BPBankAccounts")
            UpdateSboObjectFromAnother(pBP1, pBP2, ObjN, exc, ofileLog, False, linkedObjectListSource, linkedObjectListDest)
            CleanBP(pBP2)
            ' There is no reload after this last save.
            If DirectCast(pBP2, BusinessPartners).Update() <> 0 Then
                LastErrorNum = -1
                LastErrorString = "Echec de la mise à jour des membres de " + DirectCast(pBP2, BusinessPartners).CardCode
                Exit Sub
            End If

        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie : " & ex.Message
        End Try
    End Sub

#End Region
#End Region

End Class
