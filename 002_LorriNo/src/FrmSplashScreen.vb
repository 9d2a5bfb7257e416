''' <summary>
''' Declares an empty class that no other class can inherit from.
''' </summary>
Public NotInheritable Class FrmSplashScreen

End Class
