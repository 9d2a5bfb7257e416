' Shared helpers for WinForms DataGridView grids. They delete rows, find and replace cell text,
' number rows and test whether a row is empty. Rows can be numbered by writing header values once
' or by drawing the number during each RowPostPaint. ClipBoardTools copies the selection, and cut
' is copy followed by DeleteSelectedRows. Paste turns tab-separated clipboard lines into new rows
' inserted at the selected row. The only shared state is the StringFormat that DrawRowNum creates
' on first use.
Imports System.Drawing
Imports System.Windows.Forms

Public Class DataGridViewTools
    Public Enum enTypeRemplace
        RemplaceDansTexte
        RemplaceContenuCelluleEntier
    End Enum

    Public Enum enSelectionLignes
        Toutes
        Selectionnes
    End Enum

    ''' <summary>
    ''' The uncommitted new-row placeholder cannot be removed from the grid, so it is skipped while
    ''' the selected rows are removed.
    ''' </summary>
    Public Shared Sub DeleteSelectedRows(ByVal pDataGridView As DataGridView)
        For Each _row As DataGridViewRow In pDataGridView.SelectedRows
            If Not _row.IsNewRow Then
                pDataGridView.Rows.Remove(_row)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every row at once. Unlike DeleteSelectedRows, it does not look at the selection.
    ''' </summary>
    Public Shared Sub DeleteAllRow(ByVal pDataGridView As DataGridView, Optional ByVal pNoFail As Boolean = False)
        pDataGridView.Rows.Clear()
    End Sub

    ''' <summary>
    ''' An empty column name searches every column, and an empty search text matches every cell in
    ''' scope; in-text replacing then changes nothing. Matching is case-sensitive.
    ''' </summary>
    Public Shared Sub SearchAndReplace(pDG As DataGridView, pSelectionLignes As enSelectionLignes, pSelectionColonne As String, pRecherche As String, pRemplace As String, Optional pMethodeRemplace As enTypeRemplace = enTypeRemplace.RemplaceContenuCelluleEntier)
        ' Typed as IEnumerable so that either the full row collection or the selected rows can
        ' feed the same loop.
        Dim lesLignes As IEnumerable
        If pSelectionLignes = enSelectionLignes.Toutes Then
            lesLignes = pDG.Rows
        Else
            lesLignes = pDG.SelectedRows
        End If
        For Each _r As DataGridViewRow In lesLignes
            For Each _c As DataGridViewCell In _r.Cells
                ' An empty column name matches every cell of the row. Otherwise the cell's column
                ' Name must equal the argument exactly.
                If pSelectionColonne = "" OrElse _c.OwningColumn.Name = pSelectionColonne Then
                    ' With a non-empty search text, a cell whose Value is Nothing never matches.
                    ' With an empty search text, every cell in scope matches, empty cells
                    ' included.
                    If pRecherche = "" OrElse (Not _c.Value Is Nothing AndAlso _c.Value.ToString().IndexOf(pRecherche) >= 0) Then
                        If pMethodeRemplace = enTypeRemplace.RemplaceContenuCelluleEntier Then
                            ' Whole-cell mode stores the replacement as a String, whatever type
                            ' the cell held before.
                            _c.Value = pRemplace
                        ElseIf pRecherche <> "" Then
                            ' Reached only with a non-empty search text, so the check above has
                            ' already made sure Value is not Nothing. Every occurrence is
                            ' replaced: "AB-AB" with search "AB" and replacement "X" becomes
                            ' "X-X".
                            _c.Value = _c.Value.ToString().Replace(pRecherche, pRemplace)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes fixed labels "1", "2", ... into the row header cells. RowCount includes the new-row
    ''' placeholder when users may add rows. The labels do not follow later inserts or deletes
    ''' unless this is called again.
    ''' </summary>
    Public Shared Sub NumeroteLignes(pDG As DataGridView)
        For _i As Integer = 0 To pDG.RowCount - 1
            pDG.Rows(_i).HeaderCell.Value = (_i + 1).ToString()
        Next
    End Sub

    ''' <summary>
    ''' Created on the first paint and then reused by every grid that uses DrawRowNum.
    ''' </summary>
    Private Shared f As StringFormat 'used in eventhandler, declare here for performance
    ''' <summary>
    ''' Intended as a RowPostPaint handler, and sender must be the DataGridView. The number comes
    ''' from the row's current index, so row index 0 shows "1" and numbers follow sorting or
    ''' insertion without any stored state.
    ''' </summary>
    Public Shared Sub DrawRowNum(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim dgrid As DataGridView = CType(sender, DataGridView)
        Dim num As String = (e.RowIndex + 1).ToString
        If (f Is Nothing) Then
            f = New StringFormat
            f.Alignment = StringAlignment.Center
            f.LineAlignment = StringAlignment.Center
        End If
        ' The header area spans from the row's left edge across RowHeadersWidth, and the number is
        ' centered in it both ways.
        Dim headerBounds As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, dgrid.RowHeadersWidth, e.RowBounds.Height)
        e.Graphics.DrawString(num, dgrid.Font, SystemBrushes.ControlText, headerBounds, f)
    End Sub


    Public Class RowTools

        ''' <summary>
        ''' Appends the text of each cell, taken through Objets.GetStr, until the text holds
        ''' something other than commas, dots, zeros or spaces; the loop then stops early. With
        ''' pIgnoreVal0, cells "0" and "0,00" give "00,00", which strips to "" and returns True.
        ''' Without it, the same row returns False because "00,00" is not blank.
        ''' </summary>
        Public Shared Function IsEmpty(pRow As DataGridViewRow, Optional pIgnoreVal0 As Boolean = False)
            Dim i As Integer
            Dim j As Integer
            Dim lStr As String = ""
            i = 0
            j = pRow.Cells.Count
            While (i < j) AndAlso lStr.Replace(",", "").Replace(".", "").Replace("0", "").Trim() = ""
                lStr += Objets.GetStr(pRow.Cells(i).Value, False)
                i += 1
            End While
            If pIgnoreVal0 Then lStr = lStr.Replace(",", "").Replace(".", "").Replace("0", "")
            Return (lStr.Trim() = "")
        End Function

    End Class

    Public Class ClipBoardTools

        ''' <summary>
        ''' Puts whatever GetClipboardContent builds from the current selection on the clipboard, in
        ''' the formats the grid's copy mode produces.
        ''' </summary>
        Public Shared Sub CopySelectedRows(pDataGridView As DataGridView)
            Clipboard.SetDataObject(pDataGridView.GetClipboardContent())
        End Sub

        ''' <summary>
        ''' Copies before deleting, so the clipboard holds the rows' content before they leave the
        ''' grid.
        ''' </summary>
        Public Shared Sub CutSelectedRows(pDataGridView As DataGridView)
            DataGridViewTools.ClipBoardTools.CopySelectedRows(pDataGridView)
            DataGridViewTools.DeleteSelectedRows(pDataGridView)
        End Sub

        ''' <summary>
        ''' Called once for each pasted row, after all of its cells have been filled.
        ''' </summary>
        Public Delegate Sub dlgCallEventModifiedRow(pRow As DataGridViewRow)
        ''' <summary>
        ''' Inserts one row per clipboard line above the row of the first selected cell, keeping the
        ''' clipboard order. pRefreshEveryNbLines must be at least 1, because zero makes the Mod
        ''' below throw.
        ''' </summary>
        Public Shared Sub InsertBeforeSelectedRow(pDataGridView As DataGridView, Optional ByVal CallEventModifiedRow As dlgCallEventModifiedRow = Nothing, Optional pRefreshEveryNbLines As Integer = 1)
            Dim iData As IDataObject = Clipboard.GetDataObject()

            Dim clipText As String = CStr(iData.GetData(DataFormats.Text))
            ' Without text (an image, for example) there is nothing to paste.
            If clipText Is Nothing Then Exit Sub
            ' Lines are split on CR LF, and empty entries are dropped, such as the one after a
            ' trailing line break.
            Dim lesLignes As String() = clipText.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim rowChampsV As String()
            ' Needs at least one selected cell, since its row index is the insertion point.
            Dim idx As Integer = pDataGridView.SelectedCells.Item(0).RowIndex
            Dim nbPasted As Integer = 0

            ' Text without any tab is treated as a single value and goes whole into the current
            ' cell, line breaks included, with no rows inserted.
            If Not clipText.Contains(vbTab) Then
                pDataGridView.CurrentCell.Value = clipText
                Exit Sub
            End If

            ' Layout and drawing stay suspended for the whole paste. Both are resumed after the
            ' loop, including after the Exit For on a column mismatch.
            pDataGridView.SuspendLayout()
            WinFormsTools.SuspendDrawing(pDataGridView)
            For Each _ligne As String In lesLignes
                ' The text before the first tab is dropped, and the rest is split on tabs with
                ' empty fields kept. "1\tA\t\tB" gives {"A", "", "B"}. A line with no tab is kept
                ' whole as one field.
                rowChampsV = _ligne.Substring(_ligne.IndexOf(vbTab) + 1).Split(New String() {vbTab}, StringSplitOptions.None)
                ' The field count must equal the number of visible columns. On a mismatch the
                ' paste stops, and rows inserted for earlier lines stay in the grid.
                If rowChampsV.Length <> pDataGridView.Columns.Cast(Of DataGridViewColumn).Count(Function(c) c.Visible) Then
                    MsgBox("Impossible de coller les données du presse papier. Nombre de colones incorrectes", MsgBoxStyle.Exclamation, "Coller")
                    Exit For
                End If
                ' The new empty row takes position idx and pushes the old row down. idx is then
                ' incremented, so the next line lands below this one.
                pDataGridView.Rows.Insert(idx, 1)
                Dim pos As Integer = 0
                For Each _c As DataGridViewCell In pDataGridView.Rows(idx).Cells
                    ' Hidden columns are skipped and do not use up a field, so fields map to
                    ' visible columns in order.
                    If pos <= rowChampsV.Length AndAlso _c.Visible Then
                        If _c.OwningColumn.CellType Is GetType(DataGridViewComboBoxCell) Then
                            Dim combo As DataGridViewComboBoxCell = CType(_c, DataGridViewComboBoxCell)
                            Dim itemCount As Integer = combo.Items.Count
                            Dim pos2 As Integer = 0
                            Dim searchVal As String = rowChampsV(pos)
                            ' For items that are DataRowView, the field is matched against column
                            ' 1 and column 0 is stored as text. With an item row (5, "Paris"), the
                            ' field "Paris" sets Value "5". When nothing matches, the cell stays
                            ' empty.
                            If itemCount > 0 AndAlso combo.Items(0).GetType Is GetType(Data.DataRowView) Then
                                While pos2 < itemCount AndAlso DirectCast(combo.Items(pos2), Data.DataRowView)(1).ToString <> searchVal
                                    pos2 += 1
                                End While
                                If pos2 < itemCount Then combo.Value = DirectCast(combo.Items(pos2), Data.DataRowView)(0).ToString
                            Else
                                ' For other item types, the field is compared with each item's
                                ' ToString, and the matching item itself is stored.
                                While pos2 < itemCount AndAlso combo.Items(pos2).ToString <> searchVal
                                    pos2 += 1
                                End While
                                If pos2 < itemCount Then combo.Value = combo.Items(pos2)
                            End If
                        Else
                            _c.Value = rowChampsV(pos)
                        End If

                        pos += 1
                    End If
                Next
                If CallEventModifiedRow IsNot Nothing Then CallEventModifiedRow(pDataGridView.Rows(idx))
                idx += 1
                nbPasted += 1
                ' Briefly resuming drawing lets the grid repaint during long pastes. With 10, it
                ' repaints after rows 10, 20 and so on.
                If nbPasted Mod pRefreshEveryNbLines = 0 Then
                    WinFormsTools.ResumeDrawing(pDataGridView)
                    WinFormsTools.SuspendDrawing(pDataGridView)
                End If
            Next
            WinFormsTools.ResumeDrawing(pDataGridView)
            pDataGridView.ResumeLayout()
        End Sub
    End Class
End Class
