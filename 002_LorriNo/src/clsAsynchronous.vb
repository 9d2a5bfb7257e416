Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Threading
Imports LorriNo.SBOTools
''' <summary>
''' SetVal takes no arguments, so the form, item, optional matrix column and row, value and delay
''' are all set on the fields before it is called, possibly well after creation.
''' </summary>
Public Class clsAsynchronous

    ''' <summary>
    ''' Captured from SBOTools when the instance is created, not when SetVal runs.
    ''' </summary>
    Public SBOforms As SAPbouiCOM.Forms = SBOTools.SBOforms
    Public FormUID As String = ""
    Public ItemUID As String = ""
    Public ColUID As String = ""
    Public RowUID As Integer = 0
    Public Val As String = ""
    Public DelayBeforeSet As Long = 0

    Public Sub SetVal()
        Try
            ' A zero delay writes immediately. Otherwise the thread sleeps first.
            If DelayBeforeSet <> 0 Then
                Threading.Thread.Sleep(DelayBeforeSet)
            End If
            ' A non-empty ColUID writes into the EditText in row RowUID of that matrix column.
            ' Otherwise the item itself must be an EditText. A missing form or a wrong cast is
            ' reported on the status bar instead of being thrown.
            If ColUID <> "" Then
                DirectCast(DirectCast(SBOforms.Item(FormUID).Items.Item(ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(ColUID).Cells.Item(RowUID).Specific, SAPbouiCOM.EditText).Value = Val
            Else
                DirectCast(SBOforms.Item(FormUID).Items.Item(ItemUID).Specific, SAPbouiCOM.EditText).Value = Val
            End If
        Catch ex As Exception
            SetStatusBarMessage("Asynchronous SetVal Exception : " & ex.Message & " Stacktrace=" & ex.StackTrace & " FormUID=" & FormUID & ", ItemUID=" & ItemUID & " ColUID=" & ColUID & ", RowUID=" & RowUID.ToString, CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
End Class
