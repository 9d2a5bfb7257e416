' Creates user tables, user fields and user keys in the company database through SAPbobsCOM, from
' definitions held in the DataSet ds and from the lists ColTablesToCreate, ColFieldsToCreate and
' ColIndexsToCreate. DoCheckInstall is the entry point: it loads definitions when none are loaded,
' asks SearchWhatToDo whether anything is missing, optionally asks the user, then runs DoWhatToDo
' and optionally WaitForB1Notif. DoWhatToDo works through the three lists in that order, reporting
' progress to the SAPbouiCOM status and progress bars when SBOapp is set and to optional WinForms
' controls. WaitForB1Notif turns metadata auto refresh back on and blocks until a marker form
' disappears.
Imports ObsaTix

Partial Public Class SBOTools
    Partial Class DI
        Partial Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Creates every queued table, then every field, then every key, so a field's table and
            ''' a key's columns already exist when each is added; the first refused Add throws and
            ''' stops the whole run.
            ''' </summary>
            Public Sub DoWhatToDo( _
                        Optional ByVal pUseB1ProgressBar As Boolean = True, _
                        Optional ByVal pUseB1StatusBar As Boolean = True, _
                        Optional ByVal pWinFormProgressBar As Windows.Forms.ProgressBar = Nothing, _
                        Optional ByVal pWinFormLabel As Windows.Forms.Label = Nothing)
                Dim B1ProgressBar As SAPbouiCOM.ProgressBar = Nothing
                ' One progress step per object across the three lists, e.g. 2 tables, 5 fields and
                ' 1 key give a maximum of 8.
                Dim vMaxval As Integer = ColTablesToCreate.Count + _
                                         ColFieldsToCreate.Count + _
                                         ColIndexsToCreate.Count
                Dim vCurVal As Integer = 0
                Dim vMetaDataAutoRefresh As Boolean = False


                Dim vTableName As String
                Dim uFieldName As String
                Dim uKeyName As String
                Dim vStatusText As String
                ' Without SBOapp, for example when run outside the client, all status bar,
                ' progress bar and auto refresh handling is skipped and only the WinForms controls
                ' are updated.
                Dim DoSboUIActions As Boolean = (SBOapp IsNot Nothing)


                If DoSboUIActions Then
                    'Désactiver l'autorafraichissement 
                    'sinon B1 essaie de re-créer les type user et se vautre sur 
                    'le name des index...
                    vMetaDataAutoRefresh = SBOapp.MetadataAutoRefresh
                    ' Auto refresh is switched off only if it was on, and the Finally restores it
                    ' only in that case, so a setting that was already off stays off.
                    If vMetaDataAutoRefresh Then SBOapp.MetadataAutoRefresh = False
                End If
                If DoSboUIActions AndAlso pUseB1ProgressBar = True Then
                    B1ProgressBar = SBOapp.StatusBar.CreateProgressBar("Mise à jour de la structure de la base de données...", vMaxval, False)
                End If

                If pWinFormProgressBar IsNot Nothing Then
                    pWinFormProgressBar.Maximum = vMaxval
                End If

                Try
                    ' Whether the run ends or a refused Add throws, the progress bar is stopped and
                    ' auto refresh restored in the Finally.
                    Dim drs As DataRow
                    Dim drsLines() As DataRow
                    Dim tbl As System.Data.DataTable = ds.Tables("OUTB")


                    For Each vTableName In ColTablesToCreate
                        vStatusText = "Création de la table utilisateur " & vTableName

                        If DoSboUIActions AndAlso pUseB1StatusBar Then
                            SBOapp.StatusBar.SetText(vStatusText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        End If

                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vStatusText
                        End If

                        ' Each name in ColTablesToCreate must have a row in OUTB; if none matches,
                        ' indexing the empty result with (0) throws.
                        drs = tbl.Select("TableName='" & Objets.StrClean(vTableName) & "'")(0)

                        Dim newTable As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

                        newTable.TableName = CType(drs("TableName"), String)
                        newTable.TableDescription = CType(drs("Descr"), String)
                        newTable.TableType = CType(drs("ObjectType"), Integer)
                        ' Only an Archivable value of exactly "Y" makes the table archivable; any
                        ' other value gives tNO.
                        newTable.Archivable = IIf(drs("Archivable") = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                        Dim ret As Integer = newTable.Add()
                        Marshal.ReleaseComObject(newTable)
                        ' Add returns 0 on success, so any nonzero code is treated as failure and
                        ' reported with the company's last error text; the COM object is released
                        ' before this check so it is freed on both paths.
                        If ret Then
                            Throw New Exception("Impossible de créer la table " & vTableName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        ' The counter is shared by all three loops, so the bars advance
                        ' continuously from 0 to vMaxval.
                        vCurVal += 1
                        If DoSboUIActions AndAlso pUseB1ProgressBar Then
                            B1ProgressBar.Value = vCurVal
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = vCurVal
                        End If
                    Next



                    ' Field definitions come from CUFD, and their valid values from UFD1.
                    tbl = ds.Tables("CUFD")

                    Dim tbl1 As System.Data.DataTable = ds.Tables("UFD1")
                    tbl1.DefaultView.Sort = "TableID, FieldID, IndexID"

                    Dim val
                    Dim vEditType As String
                    For Each uFieldName In ColFieldsToCreate
                        vStatusText = "Création du champ utilisateur " & uFieldName

                        If DoSboUIActions AndAlso pUseB1StatusBar Then
                            StatusBarSetText(vStatusText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        End If
                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vStatusText
                        End If

                        ' Entries have the form "Table.Alias", split at the first dot, e.g.
                        ' "TBL.Color" gives table "TBL" and alias "Color".
                        vTableName = uFieldName.Substring(0, uFieldName.IndexOf("."))
                        uKeyName = uFieldName.Substring(uFieldName.IndexOf(".") + 1)

                        drs = tbl.Select("TableID='" & vTableName & "' AND AliasID='" & uKeyName & "'")(0)

                        Dim newUField As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

                        newUField.TableName = drs("TableID")
                        newUField.Name = drs("AliasID")
                        newUField.Description = drs("Descr")

                        ' Type codes A, D, B, M and N map to alpha, date, float, memo and numeric;
                        ' any other code leaves Type as the object's default.
                        val = drs("TypeID")
                        If val = "A" Then
                            newUField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                        ElseIf val = "D" Then
                            newUField.Type = SAPbobsCOM.BoFieldTypes.db_Date
                        ElseIf val = "B" Then
                            newUField.Type = SAPbobsCOM.BoFieldTypes.db_Float
                        ElseIf val = "M" Then
                            newUField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                        ElseIf val = "N" Then
                            newUField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                        End If

                        ' An empty EditType gives no subtype; an unlisted code leaves SubType
                        ' untouched.
                        vEditType = Objets.GetStr(drs("EditType"), False)
                        If vEditType = "" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                        ElseIf vEditType = "?" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Address
                        ElseIf vEditType = "Q" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
                        ElseIf vEditType = "%" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                        ElseIf vEditType = "I" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Image
                        ElseIf vEditType = "B" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
                        ElseIf vEditType = "M" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Measurement
                        ElseIf vEditType = "#" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Phone
                        ElseIf vEditType = "P" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                        ElseIf vEditType = "T" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
                        ElseIf vEditType = "R" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Rate
                        ElseIf vEditType = "S" Then
                            newUField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                        End If

                        ' Size and EditSize fall back to 0 when the column gives no value.
                        newUField.Size = Objets.GetVal(drs("SizeID"), 0)
                        newUField.EditSize = Objets.GetVal(drs("EditSize"), 0)

                        ' A default is set only when Dflt is non-empty, so an empty string never
                        ' becomes the default value.
                        If Objets.GetStr(drs("Dflt"), False) <> "" Then
                            newUField.DefaultValue = Objets.GetStr(drs("Dflt"), False)
                        End If


                        ' Any NotNull value other than "N" marks the field mandatory.
                        If Objets.GetStr(drs("NotNull"), False) <> "N" Then
                            newUField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
                        End If

                        If Objets.GetStr(drs("RTable"), False) <> "" Then
                            newUField.LinkedTable = Objets.GetStr(drs("RTable"), False)
                        End If

                        ' Valid values are matched to the field by table and numeric FieldID, not
                        ' by alias.
                        Dim vFilter As String = _
                            "TableID='" + drs("TableID") + "' AND FieldID=" + Objets.GetVal(drs("FieldID"), 0).ToString
                        drsLines = tbl1.Select(vFilter)


                        Dim z As Integer
                        ' The current valid value row is filled first and Add is called only
                        ' between entries, so no empty trailing row is left, e.g. 3 rows give two
                        ' Add calls, after the first and second; no rows leaves ValidValues
                        ' unchanged.
                        For z = 0 To drsLines.Length - 1
                            newUField.ValidValues.Value = drsLines(z)("FldValue")
                            newUField.ValidValues.Description = drsLines(z)("Descr")
                            If z < drsLines.Length - 1 Then
                                newUField.ValidValues.Add
                            End If
                        Next

                        Dim ret As Integer = newUField.Add()

                        Marshal.ReleaseComObject(newUField)
                        ' Same failure rule as for tables: a nonzero result from Add throws with
                        ' the last error description.
                        If ret Then
                            Throw New Exception("Impossible de créer le champ " & uFieldName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        vCurVal += 1
                        If DoSboUIActions AndAlso pUseB1ProgressBar Then
                            B1ProgressBar.Value = vCurVal
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = vCurVal
                        End If
                    Next
                    ' Key definitions come from OUKD, and their column lists from UKD1.
                    tbl = ds.Tables("OUKD")
                    tbl1 = ds.Tables("UKD1")
                    tbl1.DefaultView.Sort = "TableName, KeyID, SubKeyID"
                    ' Entries have the form "Table.KeyName", split at the first dot as for fields.
                    For Each uKeyName In ColIndexsToCreate
                        vStatusText = "Création de l'index utilisateur " & uKeyName
                        If DoSboUIActions AndAlso pUseB1StatusBar Then
                            StatusBarSetText(vStatusText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        End If
                        If Not pWinFormLabel Is Nothing Then
                            pWinFormLabel.Text = vStatusText
                        End If

                        ' Entries are "Table.KeyName". vStatusText is reused here to hold the key name.
                        vTableName = uKeyName.Substring(0, uKeyName.IndexOf("."))
                        vStatusText = uKeyName.Substring(uKeyName.IndexOf(".") + 1)

                        drs = tbl.Select("TableName='" & vTableName & "' AND KeyName='" & vStatusText & "'")(0)

                        Dim oUserKeysMD As SAPbobsCOM.UserKeysMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)

                        ' The table name is upper-cased for the key, while the lookup in OUKD
                        ' above used it as given.
                        oUserKeysMD.TableName = vTableName.ToUpper
                        oUserKeysMD.KeyName = vStatusText
                        ' As with Archivable, only "Y" gives a unique key.
                        oUserKeysMD.Unique = IIf(drs("UniqueKey") = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)

                        ' Columns are matched to the key by table name and numeric KeyID.
                        Dim vFilter As String = "TableName='" + drs("TableName") + "' AND KeyID=" + Objets.GetVal(drs("KeyID"), 0).ToString
                        drsLines = tbl1.Select(vFilter)
                        Dim z As Integer
                        ' ColumnAlias is set on the current element and Add is called only between
                        ' entries, so a key with 2 columns gets one Add call and no empty last
                        ' element.
                        For z = 0 To drsLines.Length - 1
                            oUserKeysMD.Elements.ColumnAlias = CType(drsLines(z)("ColAlias"), String)
                            If z < drsLines.Length - 1 Then
                                oUserKeysMD.Elements.Add()
                            End If
                        Next

                        Dim ret As Integer = oUserKeysMD.Add

                        Marshal.ReleaseComObject(oUserKeysMD)
                        If ret Then
                            Throw New Exception("Impossible de créer l'index " & uKeyName & " : " & SBOcomp.GetLastErrorDescription)
                        End If

                        vCurVal += 1
                        If DoSboUIActions AndAlso pUseB1ProgressBar Then
                            B1ProgressBar.Value = vCurVal
                        End If
                        If Not pWinFormProgressBar Is Nothing Then
                            pWinFormProgressBar.Value = vCurVal
                        End If

                    Next
                Finally
                    ' Runs on success and on any thrown exception, so the progress bar does not
                    ' stay on screen after a refused Add.
                    If DoSboUIActions AndAlso pUseB1ProgressBar Then
                        B1ProgressBar.Stop()
                        Marshal.ReleaseComObject(B1ProgressBar)
                    End If
                    If DoSboUIActions Then
                        If vMetaDataAutoRefresh Then
                            SBOapp.MetadataAutoRefresh = vMetaDataAutoRefresh
                        End If
                    End If
                End Try
            End Sub

            ''' <summary>
            ''' Sets MetadataAutoRefresh to True unconditionally, then blocks the calling thread
            ''' until the marker form "frmTemoin" no longer exists.
            ''' </summary>
            Public Sub WaitForB1Notif()
                ' on attend que l'utilisateur clique et la notification...
                Dim _temoin As SAPbouiCOM.Form

                ' Twelve spinner frames, shown one per pass so the status text visibly changes
                ' while the loop waits.
                Dim rotation() As String = _
                    {"[|" & " " & " ]", _
                     "[/" & " " & " ]", _
                     "[-" & " " & " ]", _
                     "[\" & " " & " ]", _
                     "[ |" & " " & "]", _
                     "[ /" & " " & "]", _
                     "[ -" & " " & "]", _
                     "[ \" & " " & "]", _
                     "[ " & " " & "|]", _
                     "[ " & " " & "/]", _
                     "[ " & " " & "-]", _
                     "[ " & " " & "\]"}

                Dim pos As Integer = 0

                AddLog("Attente de la notification par SAP de la prise en compte de ces modifications.", 4)

                ' The marker form is created and placed at 8000, 8000; the loop below ends only
                ' once it is gone, which the status text ties to the user accepting the closing of
                ' all windows.
                _temoin = SBOforms.Add("frmTemoin", 0, -1)
                _temoin.Top = 8000
                _temoin.Left = 8000
                ' Turning auto refresh on here, after DoWhatToDo ran with it off, is what makes
                ' the client take up the new structure.
                SBOapp.MetadataAutoRefresh = True

                Do While FormExists("frmTemoin")
                    pos += 1
                    ' pos is incremented before use, so the first frame shown is rotation(1);
                    ' after rotation(11) it wraps to 0, e.g. 12 > 11 resets it.
                    If pos > rotation.Length - 1 Then
                        pos = 0
                    End If
                    StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & rotation(pos), SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ' Each frame stays for about a third of a second, so a full spinner cycle
                    ' takes about four seconds.
                    System.Threading.Thread.Sleep(333)
                Loop


                StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base terminée.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End Sub

            ''' <summary>
            ''' Returns True only when an update was run and, if requested, the wait finished; no
            ''' work needed or a refused confirmation returns False, and an exception from
            ''' DoWhatToDo propagates to the caller.
            ''' </summary>
            Function DoCheckInstall( _
                    Optional ByVal pFileName As String = "", _
                    Optional ByVal pAskUserConfirmation As Boolean = True, _
                    Optional ByVal pWaitForB1Notif As Boolean = True, _
                    Optional ByVal pUseB1ProgressBar As Boolean = True, _
                    Optional ByVal pUseB1StatusBar As Boolean = True, _
                    Optional ByVal pWinFormProgressBar As Windows.Forms.ProgressBar = Nothing, _
                    Optional ByVal pWinFormLabel As Windows.Forms.Label = Nothing) As Boolean

                ' Definitions are loaded from the file only when ds is still Nothing and a file
                ' name is given; otherwise the already loaded ds is reused.
                If ds Is Nothing AndAlso pFileName <> "" Then LoadDefs(pFileName)
                'Doit t'on installer la structure de la base ?
                If SearchWhatToDo() = True Then
                    'Si demandé par l'appelant, on demande le droit à l'utilisateur de mettre à jour la structure de la base
                    'ou bien on force l'update et on arrete la classe utilisateur.
                    If pAskUserConfirmation = False OrElse GetUserConfirmation(True) Then
                        'faire l'update
                        DoWhatToDo( _
                            pUseB1ProgressBar:=pUseB1ProgressBar, _
                            pUseB1StatusBar:=pUseB1StatusBar, _
                            pWinFormProgressBar:=pWinFormProgressBar, _
                            pWinFormLabel:=pWinFormLabel)
                    Else
                        'sinon, on quitte tout ca...
                        Exit Function
                    End If
                Else
                    ' Nothing is missing, so the function returns the default False without
                    ' touching the database.
                    Exit Function
                End If

                'si demandé par l'appelant, on attend que B1 nous envoi la notif en suivant cette procédure...
                If pWaitForB1Notif = True Then WaitForB1Notif()

                ' True tells the caller that the structure was changed in this call.
                Return True
            End Function
        End Class
    End Class
End Class
