' Stands in for the VB6 compatibility library's Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString
' (ODBClib.ListeDSNdansComboBox): a string of a fixed number of characters, padded with blanks or cut to it.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class FixedLengthString

        Private ReadOnly _length As Integer
        Private _value As String

        Public Sub New(ByVal MaxChars As Integer)
            _length = MaxChars
            _value = New String(ChrW(0), MaxChars)
        End Sub

        Public Property Value As String
            Get
                Return _value
            End Get
            Set(ByVal v As String)
                If v Is Nothing Then v = ""
                _value = If(v.Length >= _length, v.Substring(0, _length), v.PadRight(_length))
            End Set
        End Property

    End Class

End Namespace
