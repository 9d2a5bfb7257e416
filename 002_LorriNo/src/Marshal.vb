''' <summary>
''' LorriNo's code releases the host objects it gets from the client with Marshal.ReleaseComObject.
''' Inside LorriNo that name reaches this module, which releases a COM object as the framework does
''' and leaves any other object alone, where the framework's call would throw.
''' </summary>
Friend Module Marshal
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If Not System.Runtime.InteropServices.Marshal.IsComObject(o) Then Return 0
        Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
    End Function
End Module
