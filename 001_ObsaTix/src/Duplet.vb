' Pairs a code with a display text so ComboBox items can show one of four layouts while the code
' identifies them; the shared helpers find, select and read items by code and expect every item in
' the box to be a Duplet.
Imports System.Windows.Forms

Public Class Duplet
    Public Enum enTypeString
        Code
        Value
        Code_Value
        Value_Code
    End Enum

#Region "Public Fields"
    Public Code As String
    Public Value As String
    Public TypeString As enTypeString = enTypeString.Value
#End Region

#Region "Public Methods"
    Public Overrides Function ToString() As String
        Select Case TypeString
            Case enTypeString.Value
                Return Value
            Case enTypeString.Code
                Return Code
            Case enTypeString.Code_Value
                Return Code & " - " & Value
            Case enTypeString.Value_Code
                Return Value & " (" & Code & ")"
            Case Else
                Return Value
        End Select
    End Function

    Public Shared Function RetrieveIndexOfCodeInCB(ByVal pCB As ComboBox, ByVal pCode As String)
        Dim i As Integer = 0

        ' Linear scan that stops at the first matching code; a non-Duplet item makes DirectCast
        ' throw.
        While i < pCB.Items.Count() AndAlso DirectCast(pCB.Items(i), Duplet).Code <> pCode
            i += 1
        End While

        If i < pCB.Items.Count() AndAlso DirectCast(pCB.Items(i), Duplet).Code = pCode Then
            Return i
        Else
            ' With no match, -1 is returned, so SelectCodeInCB clears the selection.
            Return -1
        End If

    End Function

    Public Shared Sub SelectCodeInCB(ByVal pCB As ComboBox, ByVal pCode As String)
        pCB.SelectedIndex = RetrieveIndexOfCodeInCB(pCB, pCode)
    End Sub

    Public Shared Function SelectedCodeInCB(ByVal pCB As ComboBox) As String
        If pCB.SelectedIndex < 0 Then
            ' An empty code returned here cannot be told apart from no selection.
            Return ""
        Else
            Return DirectCast(pCB.SelectedItem, Duplet).Code
        End If
    End Function
#End Region

#Region "Creator"
    Public Sub New(Optional ByVal pCode As String = "", Optional ByVal pValue As String = "", Optional ByVal pTypeToString As enTypeString = enTypeString.Value)
        ' With an empty pCode nothing is stored, so Code and Value stay Nothing even when pValue
        ' is given.
        If pCode <> "" Then
            Code = pCode
            Value = pValue
            TypeString = pTypeToString
        End If
    End Sub
#End Region

End Class
