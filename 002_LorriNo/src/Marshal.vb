''' <summary>
''' LorriNo's code releases the host objects it gets from the client with Marshal.ReleaseComObject.
''' Inside LorriNo that name reaches this module, which hands on to ObsaTix.Objets.ReleaseComObject: a COM
''' object is released as the framework does, any other object is left alone where the framework's call would throw.
''' </summary>
Friend Module Marshal
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        Return ObsaTix.Objets.ReleaseComObject(o)
    End Function
End Module
