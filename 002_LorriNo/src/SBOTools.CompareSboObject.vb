' Compares two SAPbobsCOM objects of the same named type by reflection and reports whether the
' destination matches the source. The type name selects the SAPbobsCOM interface whose properties
' are read. A single object is compared property by property, recursing into sub-objects. A
' collection with a Count property is walked line by line through SetCurrentLine, and a Fields
' collection is matched field by field by name. Three concordance tables let values that differ
' between the two sides be compared through a shared key. With a log writer every difference
' becomes a semicolon-separated record and the walk goes on; without one, the first difference
' returns False.
Imports System.Windows.Forms
Imports System.Xml.Serialization

Partial Public Class SBOTools

#Region "Compare Sbo Object"
    ''' <summary>
    ''' Returns True when no difference is found. pTypeObjSBO is the SAPbobsCOM type name without
    ''' the interface's "I" prefix, and exclusions holds property or field names to skip. Each
    ''' concordance table is keyed by property name and holds a Hashtable. pConcordanceSrc maps a
    ''' source value's string to a key, and pConcordanceDst maps that key to the expected
    ''' destination value. pConcordanceDstReverse maps a destination value's string back to a key
    ''' for the log. Missing optional arguments become empty collections, and recursive calls pass
    ''' them down unchanged.
    ''' </summary>
    Public Shared Function CompareSboObjectFromAnother(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, Optional ByVal exclusions As ArrayList = Nothing, Optional ByRef ofileLog As System.IO.StreamWriter = Nothing, Optional ByVal pConcordanceSrc As Hashtable = Nothing, Optional ByVal pConcordanceDst As Hashtable = Nothing, Optional ByVal pConcordanceDstReverse As Hashtable = Nothing) As Boolean

        Try

            ' ArgList carries the single index argument for indexed getters, SetCurrentLine and
            ' Item, and is rebuilt as a one-element array before each use.
            Dim ArgList As New Object
            If exclusions Is Nothing Then
                exclusions = New ArrayList
            End If

            ' vFrom and vTransverseTo keep the latest concordance keys; they feed the log records
            ' and, for price lines, the not-found record at the end of a line.
            Dim vFrom As String = ""
            Dim vTransverseTo As String = ""

            ' In logged mode failures accumulate here, so every difference is written before the
            ' result is returned.
            Dim vResultatOk As Boolean = True

            If pConcordanceSrc Is Nothing Then
                pConcordanceSrc = New Hashtable
            End If

            If pConcordanceDst Is Nothing Then
                pConcordanceDst = New Hashtable
            End If

            If pConcordanceDstReverse Is Nothing Then
                pConcordanceDstReverse = New Hashtable
            End If

            ' The type lookup ignores case and doesn't throw; an unknown name leaves vTypeObj
            ' Nothing, the next line then throws, and the outer handler logs it and returns False.
            Dim vTypeObj As Type = Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True)
            ' A Count property on the interface marks a collection; without one the object's own
            ' properties are compared.
            If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count") Is Nothing Then
                For Each vPropertyInfo As System.Reflection.PropertyInfo In vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperties
                    ' Each property takes one of three paths. The first is the indexed
                    ' "Properties" member. The second is a sub-object whose type is in the
                    ' SAPbobsCOM namespace but isn't one of the filtered enumerations
                    ' (Bo-prefixed, ItemTypeEnum and five named ones). Anything else is a plain
                    ' value compared as a scalar.
                    If vPropertyInfo.Name = "Properties" AndAlso Not exclusions.Contains(vPropertyInfo.Name) Then

                        ' Indexes 1 through 64 are read from both objects with the same argument;
                        ' a mismatch at index 5 is logged as "Properties(5);'src';'dst'".
                        For vCnt As Integer = 1 To 64
                            ArgList = New Object(0) {}
                            ArgList(0) = vCnt
                            If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, ArgList) <> vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, ArgList) Then
                                If ofileLog IsNot Nothing Then
                                    ' Carriage returns become spaces so a multi-line value stays
                                    ' on one log record.
                                    ofileLog.WriteLine(vPropertyInfo.Name & "(" & vCnt.ToString & ");'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, ArgList).ToString.Replace(vbCr, " ") & "';'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, ArgList).ToString.Replace(vbCr, " ") & "'")
                                    vResultatOk = False
                                Else
                                    Return False
                                End If

                            End If

                        Next

                    ElseIf vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso _
                     Not vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso _
                     Not vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") AndAlso _
                     vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" AndAlso _
                     vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" AndAlso _
                     vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" AndAlso _
                     vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" AndAlso _
                     vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then

                        ' "Browser" is never recursed into. Other sub-objects are compared by a
                        ' recursive call whose type name comes from stripping "SAPbobsCOM." off
                        ' the property type.
                        If vPropertyInfo.Name <> "Browser" AndAlso Not exclusions.Contains(vPropertyInfo.Name) Then
                            ' An exception while reading or comparing a sub-object is swallowed,
                            ' so that sub-object neither fails the result nor stops the walk.
                            Try
                                Dim vObjSrc As Object = vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing)
                                Dim vObjDst As Object = vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing)
                                ' All three tables are passed down, so nested properties are
                                ' mapped as they are here.
                                If Not CompareSboObjectFromAnother(vObjSrc, vObjDst, vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                    ' In quick mode a nested failure propagates at once; in logged
                                    ' mode the nested call has already written its own records.
                                    If ofileLog Is Nothing Then
                                        Return False
                                    Else
                                        vResultatOk = False
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                    Else

                        ' Only writable scalar properties are compared; read-only ones are
                        ' skipped.
                        If vPropertyInfo.CanWrite AndAlso Not exclusions.Contains(vPropertyInfo.Name) Then
                            Try

                                ' Mapping applies only when all three tables hold an entry for
                                ' this property name. A Hashtable returns Nothing for a missing
                                ' key, which sends the property to the direct comparison below.
                                If pConcordanceSrc(vPropertyInfo.Name) IsNot Nothing AndAlso pConcordanceDst(vPropertyInfo.Name) IsNot Nothing AndAlso pConcordanceDstReverse(vPropertyInfo.Name) IsNot Nothing Then
                                    Dim vTableFromDst As Hashtable = pConcordanceSrc(vPropertyInfo.Name)
                                    Dim vTableToDst As Hashtable = pConcordanceDst(vPropertyInfo.Name)
                                    Dim vTableToDstReverse As Hashtable = pConcordanceDstReverse(vPropertyInfo.Name)
                                    ' Example: the source value is 3, pConcordanceSrc(P) =
                                    ' {"3"→"K"}, pConcordanceDst(P) = {"K"→7} and
                                    ' pConcordanceDstReverse(P) = {"7"→"K"}. Then vFrom is "K" and
                                    ' the expected destination value is 7. A destination of 7
                                    ' matches, while 9 is logged with the reverse key of "9".
                                    ' Lookups use ToString, so the tables must be keyed by the
                                    ' values' string forms.
                                    vFrom = vTableFromDst(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString)
                                    vTransverseTo = vTableToDstReverse(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString)
                                    Dim vObjectValue As Object = If(vFrom Is Nothing, Nothing, vTableToDst(vFrom))
                                    If vObjectValue IsNot Nothing Then
                                        ' Both sides are compared as strings, so an Integer 7 and
                                        ' a String "7" count as equal.
                                        If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString <> vObjectValue.ToString Then
                                            If ofileLog IsNot Nothing Then
                                                ofileLog.WriteLine(vPropertyInfo.Name & ";'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "' (" & vFrom & ");'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "' (" & vTransverseTo & ");'")
                                                vResultatOk = False
                                            Else
                                                Return False
                                            End If
                                        End If
                                    Else
                                        ' The source value has no entry in pConcordanceSrc, or its
                                        ' key none in pConcordanceDst; the record shows the key and
                                        ' the destination value's key from the reverse table.
                                        If ofileLog IsNot Nothing Then
                                            ' A Nothing key concatenates as empty text in this
                                            ' record.
                                            ofileLog.WriteLine(vPropertyInfo.Name & ";" & vFrom & ";Index introuvable (Valeur Actuelle : " & vTransverseTo & ");'")
                                            vResultatOk = False
                                        Else
                                            Return False
                                        End If

                                    End If
                                Else
                                    ' Without mapping, the values are compared with late-bound <>,
                                    ' which follows the VB runtime's operator rules for the two
                                    ' runtime types.
                                    If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing) <> vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing) Then
                                        If ofileLog IsNot Nothing Then
                                            ofileLog.WriteLine(vPropertyInfo.Name & ";'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                            vResultatOk = False
                                        Else
                                            Return False
                                        End If

                                    End If
                                End If

                            Catch ex As Exception
                            End Try
                        End If

                    End If

                Next
            Else
                ' Fields collections take the last branch, which matches fields by name instead of
                ' by line.
                If Not pTypeObjSBO.EndsWith("Fields") Then

                    ' Line counts must match. A mismatch is logged once and returns False in both
                    ' modes, and then no line of that collection is compared.
                    If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing) <> vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing) Then
                        If ofileLog IsNot Nothing Then
                            ofileLog.WriteLine(pTypeObjSBO & ";nombre d'éléments différents;nombre d'éléments différents")
                            vResultatOk = False
                        End If
                        Return False
                    End If

                    ' Lines are walked in source order; SetCurrentLine takes a 0-based index, so
                    ' line n is position n-1.
                    For vOrdAtReturn As Integer = 1 To CInt(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing))
                        ArgList = New Object()
                        ArgList = New Object(0) {}
                        ArgList(0) = vOrdAtReturn - 1
                        vTypeObj.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectSource, ArgList)

                        Dim lLineOnlyOne As Integer
                        ' Price lines are paired by price list rather than by position. The source
                        ' line's PriceList is mapped through pConcordanceSrc to a key, and
                        ' pConcordanceDst gives a 1-based destination line, hence the minus one. A
                        ' key mapped to 4 selects position 3, and an unmapped price list gives -1.
                        ' The reverse table isn't used here.
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso pConcordanceSrc("PriceList") IsNot Nothing AndAlso pConcordanceDst("PriceList") IsNot Nothing Then
                            Dim vTableFromDst As Hashtable = pConcordanceSrc("PriceList")
                            Dim vTableToDst As Hashtable = pConcordanceDst("PriceList")
                            ' This lookup uses the raw PriceList value as the key rather than its
                            ' ToString, so the table needs keys of that value's own type.
                            vFrom = vTableFromDst(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("PriceList").GetValue(pObjectSource, Nothing))
                            ArgList(0) = If(vFrom Is Nothing, -1, vTableToDst(vFrom) - 1)
                        Else

                            ' For other collections the destination position defaults to the
                            ' source position; a checkAllLines result other than -1 replaces it.
                            lLineOnlyOne = checkAllLines(pObjectSource, pObjectDest, pTypeObjSBO, exclusions)
                            If lLineOnlyOne <> -1 And lLineOnlyOne <> ArgList(0) Then
                                ArgList(0) = lLineOnlyOne
                            End If
                        End If

                        ' A negative position means no destination line was chosen; the line is
                        ' then reported below as a missing price list.
                        If ArgList(0) >= 0 Then
                            vTypeObj.GetInterface("I" & pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, ArgList)
                            ' Line properties are dispatched as for a single object, except that
                            ' there is no "Properties" or "Browser" special case.
                            For Each vPropertyInfo As System.Reflection.PropertyInfo In vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperties
                                If vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso _
                                 Not vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso _
                                 Not vPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") AndAlso _
                                 vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" AndAlso _
                                 vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" AndAlso _
                                 vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" AndAlso _
                                 vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" AndAlso _
                                 vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then

                                    ' Exceptions on a line's sub-object are swallowed in the same
                                    ' way.
                                    Try
                                        If Not exclusions.Contains(vPropertyInfo.Name) Then
                                            Dim vObjSrc As Object = vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing)
                                            Dim vObjDst As Object = vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing)
                                            ' As for single objects, all three tables are passed
                                            ' on, so nested properties of a line are mapped too.
                                            If Not CompareSboObjectFromAnother(vObjSrc, vObjDst, vPropertyInfo.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                                If ofileLog Is Nothing Then
                                                    Return False
                                                Else
                                                    vResultatOk = False
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try

                                Else

                                    If vPropertyInfo.CanWrite AndAlso Not exclusions.Contains(vPropertyInfo.Name) Then
                                        Try
                                            ' This is the same concordance mapping as for single
                                            ' objects; the records add " (Ligne n)" with the
                                            ' 1-based source line number.
                                            If pConcordanceSrc(vPropertyInfo.Name) IsNot Nothing AndAlso pConcordanceDst(vPropertyInfo.Name) IsNot Nothing AndAlso pConcordanceDstReverse(vPropertyInfo.Name) IsNot Nothing Then
                                                Dim vTableFromDst As Hashtable = pConcordanceSrc(vPropertyInfo.Name)
                                                Dim vTableToDst As Hashtable = pConcordanceDst(vPropertyInfo.Name)
                                                Dim vTableToDstReverse As Hashtable = pConcordanceDstReverse(vPropertyInfo.Name)
                                                vFrom = vTableFromDst(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString)
                                                vTransverseTo = vTableToDstReverse(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString)

                                                Dim vObjectValue As Object = If(vFrom Is Nothing, Nothing, vTableToDst(vFrom))
                                                If vObjectValue IsNot Nothing Then

                                                    ' The destination string is compared with the mapped
                                                    ' value itself, not its ToString, in a late-bound
                                                    ' comparison with whatever type the table stores.
                                                    If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString <> vObjectValue Then
                                                        If ofileLog IsNot Nothing Then
                                                            ofileLog.WriteLine(vPropertyInfo.Name & " (Ligne " & vOrdAtReturn.ToString & ");'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString & "'(" & vFrom & ");'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'(" & vTransverseTo & ")")
                                                            vResultatOk = False
                                                        Else
                                                            Return False
                                                        End If
                                                    End If
                                                Else
                                                    If ofileLog IsNot Nothing Then
                                                        ofileLog.WriteLine(vPropertyInfo.Name & " (Ligne " & vOrdAtReturn.ToString & ");" & vFrom & ";Index introuvable (Valeur Actuelle : " & vTransverseTo & ");'")
                                                        vResultatOk = False
                                                    Else
                                                        Return False
                                                    End If
                                                End If
                                            Else

                                                ' Unmapped line values are compared late-bound, as
                                                ' for single objects.
                                                If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing) <> vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing) Then
                                                    If ofileLog IsNot Nothing Then
                                                        ofileLog.WriteLine(vPropertyInfo.Name & " (Ligne " & vOrdAtReturn.ToString & ");'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';'" & vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty(vPropertyInfo.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                                        vResultatOk = False
                                                    Else
                                                        Return False
                                                    End If

                                                End If
                                            End If

                                        Catch ex As Exception
                                        End Try
                                    End If

                                End If

                            Next
                        Else

                            ' vFrom holds the price list key mapped for this line, or Nothing when
                            ' the price list had no source entry; IIf writes Nothing as empty.
                            If ofileLog IsNot Nothing Then
                                ofileLog.WriteLine(pTypeObjSBO & " (Ligne " & vOrdAtReturn.ToString & ")" & ";" & IIf(vFrom Is Nothing, "", vFrom) & ";Liste de prix introuvable")
                                vResultatOk = False
                            Else
                                Return False
                            End If
                        End If
                    Next


                Else
                    ' Fields are walked by source position, but only while the destination has at
                    ' least that many fields. Source fields beyond the destination count are
                    ' skipped silently, and the two counts are never compared.
                    For vOrdAtReturn As Integer = 1 To CInt(vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing))
                        ArgList = New Object()
                        ArgList = New Object(0) {}
                        ArgList(0) = vOrdAtReturn - 1
                        If vTypeObj.GetInterface("I" & pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing) >= vOrdAtReturn Then

                            ' The source field is taken by 0-based position and its counterpart by
                            ' name, so field order may differ between the two sides.
                            Dim vFieldSrc As SAPbobsCOM.Field = vTypeObj.GetInterface("I" & pTypeObjSBO).GetMethod("Item").Invoke(pObjectSource, ArgList)

                            ArgList = New Object()
                            ArgList = New Object(0) {}
                            ArgList(0) = vFieldSrc.Name
                            Try
                                Dim vFieldDst As SAPbobsCOM.Field = vTypeObj.GetInterface("I" & pTypeObjSBO).GetMethod("Item").Invoke(pObjectDest, ArgList)
                                ' Values are compared late-bound before the field name is checked
                                ' against the exclusions.
                                If vFieldDst.Value <> vFieldSrc.Value AndAlso Not exclusions.Contains(vFieldSrc.Name) Then
                                    If ofileLog IsNot Nothing Then
                                        vResultatOk = False
                                        ofileLog.WriteLine(vFieldSrc.Name & ";'" & vFieldSrc.Value.ToString.Replace(vbCr, " ") & "';'" & vFieldDst.Value.ToString.Replace(vbCr, " ") & "'")
                                    Else
                                        Return False
                                    End If

                                End If
                            Catch ex As Exception
                                ' Item throws when the destination has no field of that name. The
                                ' record says the field doesn't exist, but vResultatOk is left as
                                ' it is and quick mode carries on.
                                If ofileLog IsNot Nothing Then
                                    ofileLog.WriteLine(vFieldSrc.Name & ";'" & vFieldSrc.Value.ToString.Replace(vbCr, " ") & "';Le Champ n'existe pas")
                                End If

                            End Try

                        End If


                    Next
                End If
            End If

            ' True only if neither this call nor any nested call found a difference; swallowed
            ' exceptions don't count.
            Return vResultatOk

        Catch ex As Exception
            ' After these steps the function reaches its end without a Return, so it yields
            ' Boolean's default, False.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la vérification de l'objet " & pTypeObjSBO & " : " & ex.Message
            If ofileLog IsNot Nothing Then
                ofileLog.WriteLine(pTypeObjSBO & ";;" & "Une exception s'est produite lors de la vérification de l'objet " & pTypeObjSBO & " : " & ex.Message)
            End If

        End Try
    End Function
#End Region

End Class
