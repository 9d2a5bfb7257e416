''' <summary>
''' An example add-on, started as the client starts an add-on: with the connection string as its first argument
''' (the toolkit's default one when none is given). It does the host's part through the toolkit's own classes.
''' </summary>
Public Module Program

    Public Sub Main(ByVal args As String())
        If Start(args) Then Application.Run()
    End Sub

    ''' <summary>Connects, installs the log tables and loads their settings and checks the licence; shows the licence form when the licence
    ''' is not valid, else starts the document monitor. False when the add-on can go no further.</summary>
    Public Function Start(ByVal args As String()) As Boolean
        Dim connected As Boolean = If(args.Length > 0, SBOTools.Connect(args(0)), SBOTools.Connect())
        If Not connected Then
            Console.WriteLine("Connection failed: " & SBOTools.LastErrorString)
            Return False
        End If
        SBOTools.InitLogTable()
        SBOTools.LoadSettings()

        Dim modified As Boolean = False
        LicenseLib.CheckInstall(modified)
        Dim status = LicenseLib.CheckLicense(LicenseLib.en_StorageType.Database)
        Console.WriteLine("Licence status: " & status.ToString())
        If status <> LicenseLib.enLicenseStatut.Valid Then
            LicenseLib.ShowFrmLicense()
        Else
            clsDocMonitor.Init(SBOTools.SBOapp, pTimerAutoActu:=30)
        End If
        Return True
    End Function

End Module
