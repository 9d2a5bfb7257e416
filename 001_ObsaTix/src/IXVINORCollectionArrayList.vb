''' <summary>
''' Adds an object only when the list doesn't already contain it.
''' </summary>
Public Class IXVINORCollectionArrayList

    Inherits ArrayList

    Public Sub AddDistinct(ByVal pObject As Object)
        If Not MyBase.Contains(pObject) Then
            MyBase.Add(pObject)
        End If
    End Sub

End Class
