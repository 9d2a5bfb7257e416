' Copies the values of one SAP Business One DI API object onto another object of the same type by
' walking, through reflection, the COM interface named after the type. A plain object has each
' writable member copied, each nested object is copied by a recursive call, and the indexed
' Properties member is copied slot by slot. A collection, which exposes Count, is walked line by
' line: each destination line is matched to its source line by position, or for price lines by
' mapped price list, and lines are added when missing. Optional lookup tables translate coded
' values between the two sides. Failures are logged and left in the shared LastErrorNum and
' LastErrorString rather than thrown.
Imports SAPbobsCOM
Imports System.Runtime.InteropServices
Partial Public Class SBOTools
    ''' <summary>
    ''' Exclusions hold member or user-field names to skip at every depth. pConcordanceSrc and
    ''' pConcordanceDst are keyed by member name, and each entry is a Hashtable. The source table
    ''' maps a source value's text to a common key, and the destination table maps that key to the
    ''' value to write. ModifOnlyOne applies only at this level, because nested calls always pass
    ''' False.
    ''' </summary>
    Overloads Shared Sub UpdateSboObjectFromAnother(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, Optional ByVal exclusions As ArrayList = Nothing, Optional ByRef ofileLog As System.IO.StreamWriter = Nothing, Optional ByVal ModifOnlyOne As Boolean = False, Optional ByVal pConcordanceSrc As Hashtable = Nothing, Optional ByVal pConcordanceDst As Hashtable = Nothing)
        Try
            Dim ModifFound As Boolean
            ' Single-slot argument array reused for indexed property reads and for the
            ' SetCurrentLine and Item invocations.
            Dim FourreTout As New Object
            Dim valueConverted As String
            Dim v_TypeObject_Interface As Type
            Dim v_TypeObj As Type
            Dim vHash As Hashtable
            Dim vHashDst As Hashtable
            Dim vInfoProperty As System.Reflection.PropertyInfo
            Dim i As Integer
            Dim ie As Integer
            Dim ie2 As Integer
            Dim vValueReturn As Object
            Dim idx As Integer
            Dim ValueToSet As Object
            ModifFound = False
            ' Empty defaults let later lookups skip null checks, and the same instances are handed
            ' down to every recursive call.
            If exclusions Is Nothing Then exclusions = New ArrayList
            If pConcordanceSrc Is Nothing Then pConcordanceSrc = New Hashtable
            If pConcordanceDst Is Nothing Then pConcordanceDst = New Hashtable
            ' The type is resolved by name, ignoring case and without throwing. An unknown name
            ' gives Nothing, and the GetInterface call then fails into the outer handler.
            v_TypeObj = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)
            v_TypeObject_Interface = v_TypeObj.GetInterface("I" & pTypeObjSBO)
            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Début de la copie de l'objet de type " + pTypeObjSBO)
            ' Having no Count property is what marks a single object rather than a line
            ' collection.
            If v_TypeObject_Interface.GetProperty("Count") Is Nothing Then
                For Each vInfoProperty In v_TypeObject_Interface.GetProperties
                    ' Properties is read and written as an indexed member, with every index from 1
                    ' to 64 copied unconditionally.
                    If vInfoProperty.Name = "Properties" AndAlso Not exclusions.Contains(vInfoProperty.Name) Then
                        For ie = 1 To 64
                            FourreTout = New Object(0) {}
                            FourreTout(0) = ie
                            vInfoProperty.SetValue(pObjectDest, vInfoProperty.GetValue(pObjectSource, FourreTout), FourreTout)
                            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie de " & vInfoProperty.Name & "(" & ie.ToString & ")")
                        Next
                    ElseIf vInfoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not vInfoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not vInfoProperty.PropertyType.ToString.EndsWith("Enum") Then
                        ' Members typed as other DI API objects, excluding Bo* types and enums,
                        ' are copied recursively. Browser is never descended into.
                        If vInfoProperty.Name <> "Browser" AndAlso Not exclusions.Contains(vInfoProperty.Name) Then
                            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet " & vInfoProperty.Name & " de l'objet " + pTypeObjSBO)
                            Try
                                Dim SousPropSource As Object = vInfoProperty.GetValue(pObjectSource, Nothing)
                                Dim SousPropDest As Object = vInfoProperty.GetValue(pObjectDest, Nothing)
                                ' The nested type name is the property type with its namespace
                                ' removed, for example "SAPbobsCOM.Items_Prices" becomes
                                ' "Items_Prices". A failure inside the nested call is handled by
                                ' that call's own outer handler, so this Catch only sees failures
                                ' while reading the two sub-objects.
                                UpdateSboObjectFromAnother(SousPropSource, SousPropDest, vInfoProperty.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, pConcordanceSrc, pConcordanceDst)
                            Catch ex1 As Exception
                                If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet " & vInfoProperty.Name & " de l'objet " + pTypeObjSBO & " : : L'objet est inaccessible.")
                            End Try
                        End If
                    ElseIf vInfoProperty.CanWrite AndAlso Not exclusions.Contains(vInfoProperty.Name) Then
                        Try

                            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du membre " & vInfoProperty.Name & " de l'objet " + pTypeObjSBO)

                            ' Without a mapping on both sides, the source value is written only
                            ' when it differs from the destination.
                            If pConcordanceSrc(vInfoProperty.Name) Is Nothing OrElse pConcordanceDst(vInfoProperty.Name) Is Nothing Then
                                If vInfoProperty.GetValue(pObjectDest, Nothing) <> vInfoProperty.GetValue(pObjectSource, Nothing) Then vInfoProperty.SetValue(pObjectDest, vInfoProperty.GetValue(pObjectSource, Nothing), Nothing)
                            Else
                                vHash = DirectCast(pConcordanceSrc.Item(vInfoProperty.Name), Hashtable)
                                vHashDst = DirectCast(pConcordanceDst.Item(vInfoProperty.Name), Hashtable)
                                ' Example: a source value of 3, with the source table mapping "3"
                                ' to "A" and the destination table mapping "A" to "7", writes
                                ' Integer.Parse("7") = 7 into an Int32 member.
                                If vInfoProperty.GetValue(pObjectSource, Nothing).ToString <> "" Then
                                    valueConverted = vHash(vInfoProperty.GetValue(pObjectSource, Nothing).ToString)
                                    vValueReturn = vHashDst(valueConverted.ToString)
                                    ' The "Index" message is a sentinel that the handler below
                                    ' turns into a named error. It marks a value with no
                                    ' counterpart in the destination.
                                    If vValueReturn Is Nothing Then Throw New Exception("Index")
                                    If vInfoProperty.GetValue(pObjectDest, Nothing) <> vValueReturn Then
                                        Select Case vInfoProperty.PropertyType.Name.ToUpper
                                            Case "INT32" : vInfoProperty.SetValue(pObjectDest, Integer.Parse(vValueReturn), Nothing)
                                            Case Else : vInfoProperty.SetValue(pObjectDest, vValueReturn, Nothing)
                                        End Select
                                    End If
                                Else
                                    ' An empty source value leaves Int32 members untouched and
                                    ' clears every other type to an empty string.
                                    Select Case vInfoProperty.PropertyType.Name.ToUpper
                                        Case "INT32"
                                        Case Else : vInfoProperty.SetValue(pObjectDest, "", Nothing)
                                    End Select
                                End If
                            End If

                        Catch ex As Exception
                            ' Only the unmapped-value sentinel escapes the member, and it ends the
                            ' whole copy through the outer handler. Any other failure on a single
                            ' member is ignored, so one read-only or rejected field does not stop
                            ' the rest.
                            If ex.Message = "Index" Then Throw New Exception("La valeur n'existe pas (" & vInfoProperty.Name & ")")
                        End Try
                    End If

                Next
            Else
                ' Count is 1-based here, while SetCurrentLine and Item take zero-based positions,
                ' hence i - 1.
                For i = 1 To v_TypeObject_Interface.GetProperty("Count").GetValue(pObjectSource, Nothing)
                    ' User field collections are matched by field name in the Else branch rather
                    ' than by cursor position.
                    If Not pTypeObjSBO.EndsWith("Fields") Then
                        ' With ModifOnlyOne set, the sub returns at the start of the line after
                        ' the first one that changed anything. Because it returns here, the
                        ' closing log line is not written.
                        If ModifFound And ModifOnlyOne Then Exit Sub
                        If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ")")
                        FourreTout = New Object
                        FourreTout = New Object(0) {}
                        FourreTout(0) = i - 1
                        v_TypeObject_Interface.GetMethod("SetCurrentLine").Invoke(pObjectSource, FourreTout)
                        ' For price lines with a price list mapping, the destination line is the
                        ' one whose PriceList equals the mapped value, not the one at the same
                        ' position.
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso Not pConcordanceSrc("PriceList") Is Nothing AndAlso Not pConcordanceDst("PriceList") Is Nothing Then
                            vHash = DirectCast(pConcordanceSrc.Item("PriceList"), Hashtable)
                            vHashDst = DirectCast(pConcordanceDst.Item("PriceList"), Hashtable)
                            valueConverted = vHash(v_TypeObject_Interface.GetProperty("PriceList").GetValue(pObjectSource, Nothing).ToString)
                            idx = vHashDst(valueConverted.ToString)
                            ValueToSet = New Object()
                            ValueToSet = New Object(0) {}
                            For ie2 = 1 To v_TypeObject_Interface.GetProperty("Count").GetValue(pObjectDest, Nothing)
                                ValueToSet(0) = ie2 - 1
                                v_TypeObject_Interface.GetMethod("SetCurrentLine").Invoke(pObjectDest, ValueToSet)
                                ' Stopping here leaves the matching line current in the
                                ' destination. Reaching the last line without a match jumps past
                                ' the member copy, so that source price line is dropped.
                                If idx = v_TypeObject_Interface.GetProperty("PriceList").GetValue(pObjectDest, Nothing) Then Exit For
                                If ie2 = v_TypeObject_Interface.GetProperty("Count").GetValue(pObjectDest, Nothing) Then GoTo SkipSubObject
                            Next
                        ElseIf v_TypeObject_Interface.GetProperty("Count").GetValue(pObjectDest, Nothing) >= i Then
                            v_TypeObject_Interface.GetMethod("SetCurrentLine").Invoke(pObjectDest, FourreTout)
                        Else
                            v_TypeObject_Interface.GetMethod("Add").Invoke(pObjectDest, Nothing)
                            ModifFound = True
                        End If
                        ' Members of the current line are copied with the same rules as a single
                        ' object. In addition, every actual change sets ModifFound, which
                        ' ModifOnlyOne relies on.
                        For Each vInfoProperty In v_TypeObject_Interface.GetProperties
                            If vInfoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not vInfoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not vInfoProperty.PropertyType.ToString.EndsWith("Enum") Then
                                If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : Copie du Sous Objet " & vInfoProperty.Name)
                                If Not exclusions.Contains(vInfoProperty.Name) Then
                                    Try
                                        Dim SousPropSource As Object = vInfoProperty.GetValue(pObjectSource, Nothing)
                                        Dim SousPropDest As Object = vInfoProperty.GetValue(pObjectDest, Nothing)
                                        UpdateSboObjectFromAnother(SousPropSource, SousPropDest, vInfoProperty.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, pConcordanceSrc, pConcordanceDst)
                                    Catch ex1 As Exception
                                        If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : Copie du Sous Objet " & vInfoProperty.Name & "  : L'objet est inaccessible.")
                                    End Try
                                End If
                            Else
                                If vInfoProperty.CanWrite AndAlso Not exclusions.Contains(vInfoProperty.Name) Then
                                    Try
                                        If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : membre " & vInfoProperty.Name)
                                        If pConcordanceSrc(vInfoProperty.Name) Is Nothing OrElse pConcordanceDst(vInfoProperty.Name) Is Nothing Then
                                            If vInfoProperty.GetValue(pObjectDest, Nothing) <> vInfoProperty.GetValue(pObjectSource, Nothing) Then
                                                vInfoProperty.SetValue(pObjectDest, vInfoProperty.GetValue(pObjectSource, Nothing), Nothing)
                                                ModifFound = True
                                            End If
                                        Else
                                            vHash = DirectCast(pConcordanceSrc.Item(vInfoProperty.Name), Hashtable)
                                            vHashDst = DirectCast(pConcordanceDst.Item(vInfoProperty.Name), Hashtable)
                                            If vInfoProperty.GetValue(pObjectSource, Nothing).ToString <> "" Then
                                                valueConverted = vHash(vInfoProperty.GetValue(pObjectSource, Nothing).ToString)

                                                vValueReturn = vHashDst(valueConverted.ToString)

                                                If vValueReturn Is Nothing Then Throw New Exception("Index")

                                                If vInfoProperty.GetValue(pObjectDest, Nothing) <> vValueReturn Then
                                                    Select Case vInfoProperty.PropertyType.Name.ToUpper
                                                        Case "INT32" : vInfoProperty.SetValue(pObjectDest, Integer.Parse(vValueReturn), Nothing)
                                                        Case Else : vInfoProperty.SetValue(pObjectDest, vValueReturn, Nothing)
                                                    End Select
                                                    ModifFound = True
                                                End If
                                            Else
                                                ' An empty source value counts as a modification
                                                ' even when an Int32 member is left as it was.
                                                Select Case vInfoProperty.PropertyType.Name.ToUpper
                                                    Case "INT32"
                                                    Case Else : vInfoProperty.SetValue(pObjectDest, "", Nothing)
                                                End Select
                                                ModifFound = True
                                            End If
                                        End If
                                    Catch ex As Exception
                                        If ex.Message = "Index" Then Throw New Exception("La valeur n'existe pas (" & vInfoProperty.Name & ")")
                                    End Try
                                End If
                            End If
                        Next
                    Else
                        FourreTout = New Object()
                        FourreTout = New Object(0) {}
                        FourreTout(0) = i - 1
                        Dim oSrcUserField As SAPbobsCOM.Field = Nothing
                        Dim oDstUserField As SAPbobsCOM.Field = Nothing

                        ' The source field is taken by position, and its Name then serves as the
                        ' key into the destination collection, so the two field orders need not
                        ' match.
                        oSrcUserField = DirectCast(v_TypeObject_Interface.GetMethod("Item").Invoke(pObjectSource, FourreTout), SAPbobsCOM.Field)

                        FourreTout = New Object()
                        FourreTout = New Object(0) {}
                        FourreTout(0) = oSrcUserField.Name

                        If ofileLog IsNot Nothing Then ofileLog.WriteLine("Copie du UserFields " + oSrcUserField.Name)
                        ' Any failure to find or set the destination field, for example a field
                        ' that exists only in the source, is silently skipped.
                        Try
                            oDstUserField = DirectCast(v_TypeObject_Interface.GetMethod("Item").Invoke(pObjectDest, FourreTout), SAPbobsCOM.Field)
                            ' Exclusions are checked against the user field name, so the same list
                            ' can name both members and user fields.
                            If oDstUserField.Value <> oSrcUserField.Value AndAlso Not exclusions.Contains(oSrcUserField.Name) Then
                                oDstUserField.Value = oSrcUserField.Value
                            End If
                        Catch sqlex As Exception
                        End Try
                        ' Both Field wrappers are released on every iteration instead of waiting
                        ' for garbage collection.
                        If oSrcUserField IsNot Nothing Then Marshal.ReleaseComObject(oSrcUserField)
                        If oDstUserField IsNot Nothing Then Marshal.ReleaseComObject(oDstUserField)
                    End If
' Target for source price lines that have no matching destination line; execution continues with
' the next source line.
SkipSubObject:
                Next
            End If
            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Fin de la copie de l'objet de type " + pTypeObjSBO)
        Catch ex As Exception
            ' Errors are not rethrown, so callers must inspect LastErrorNum and LastErrorString
            ' after the call. Any values already written to the destination stay in place.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie de l'objet " + pTypeObjSBO + " : " + ex.Message
            If ofileLog IsNot Nothing Then ofileLog.WriteLine("Une exception s'est produite lors de la copie de l'objet " + pTypeObjSBO + " : " + ex.Message)
        End Try
    End Sub


End Class
