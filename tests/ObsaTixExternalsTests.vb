Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ObsaTix

' ODBC data sources, printers and geocoding, on this machine's unixODBC and CUPS (stubs/start-cups-odbc.sh
' declares the data source ObsaTix_MariaDB and the queues PDF and PDF2) and the web stand-in (stubs/WebStandIns).
Public Class ObsaTixExternalsTests

    <Fact>
    Public Sub ListeDSNdansComboBox_ListsUnixOdbcDataSources_WithAndWithoutDriverFilter()
        Dim cb As New ComboBox
        ODBClib.ListeDSNdansComboBox(cb)
        Assert.Equal("(Aucun)", cb.Items(0))
        Assert.Contains("ObsaTix_MariaDB", cb.Items.Cast(Of String))
        ODBClib.ListeDSNdansComboBox(cb, "MariaDB")
        Assert.Equal({"(Aucun)", "ObsaTix_MariaDB"}, cb.Items.Cast(Of String))
        ODBClib.ListeDSNdansComboBox(cb, "mariadb") ' the filter is case-sensitive
        Assert.Equal({"(Aucun)"}, cb.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub Printers_ListExistsDefault_AndSetDefaultPrinterThroughWScript()
        Dim old = Printers.GetDefaultPrinter()
        Try
            Assert.Equal({"PDF", "PDF2"}, Printers.GetPrintersList().Cast(Of String).Where(Function(p) p.StartsWith("PDF")).OrderBy(Function(p) p))
            Assert.True(Printers.Exists("PDF2"))
            Assert.False(Printers.Exists("pdf2"))
            Dim other = If(old = "PDF", "PDF2", "PDF")
            Assert.True(Printers.SetDefaultPrinter(other))
            Assert.Equal(other, Printers.GetDefaultPrinter())
            Assert.Contains(other, RunLpstatD())
            ' A queue that CUPS lacks: False, and the default stays.
            Assert.False(Printers.SetDefaultPrinter("NoSuchQueue", Printers.enSetDefaultPrinterMethod.WScript))
            Assert.Equal(other, Printers.GetDefaultPrinter())
        Finally
            Printers.SetDefaultPrinter(old)
        End Try
    End Sub

    ' The other two methods are Windows' own: Registry writes the user's Device value (Mono keeps a registry of
    ' its own, which CUPS does not read), Shell runs rundll32 printui.dll, which this machine lacks.
    <Fact>
    Public Sub SetDefaultPrinter_RegistryWritesDeviceValue_ShellRunsRundll32()
        Const key = "Software\Microsoft\Windows NT\CurrentVersion\Windows"
        Registry.CurrentUser.CreateSubKey(key).Close()
        Assert.True(Printers.SetDefaultPrinter("PDF2", Printers.enSetDefaultPrinterMethod.Registry))
        Assert.Equal("PDF2,winspool,FILE:", Registry.CurrentUser.OpenSubKey(key).GetValue("Device"))
        Assert.True(Printers.SetDefaultPrinter("PD""F", Printers.enSetDefaultPrinterMethod.Shell)) ' a quote: nothing run
        Assert.Throws(Of IO.FileNotFoundException)(Function() Printers.SetDefaultPrinter("PDF2", Printers.enSetDefaultPrinterMethod.Shell))
    End Sub

    Private Shared Function RunLpstatD() As String
        Dim p = Process.Start(New ProcessStartInfo("lpstat", "-d") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim s = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return s
    End Function

    <Fact>
    Public Sub GetGeoCodeXML_ReadsFoundNotFoundAndBadRequest_FromGoogleAndYahoo()
        WebStandIns.Server.Start()
        Dim g = GoogleMap.GetGeoCodeXML("10 place Bellecour, 69002 Lyon")
        Assert.Equal(GoogleMap.enXMLStatus.OK, GoogleMap.XMLGetStatus(g))
        Assert.Equal({"45.7578", "4.8320"}, {GoogleMap.XMLGetLatitude(g), GoogleMap.XMLGetLongitude(g)})
        g = GoogleMap.GetGeoCodeXML("1 rue Inconnue, 99999 Nulle Part")
        Assert.Equal(GoogleMap.enXMLStatus.ZERO_RESULTS, GoogleMap.XMLGetStatus(g))
        Assert.Equal("0", GoogleMap.XMLGetLatitude(g))
        Assert.Equal(GoogleMap.enXMLStatus.INVALID_REQUEST, GoogleMap.XMLGetStatus(GoogleMap.GetGeoCodeXML("")))
        Dim u As New Xml.XmlDocument
        u.LoadXml("<GeocodeResponse><status>UNKNOWN_ERROR</status></GeocodeResponse>")
        Assert.Equal(GoogleMap.enXMLStatus.INVALID_XML, GoogleMap.XMLGetStatus(u))

        Dim y = YahooMap.GetGeoCodeXML("5 quai des Chartrons, 33000 Bordeaux")
        Assert.Equal(YahooMap.enXMLStatus.OK, YahooMap.XMLGetStatus(y))
        Assert.Equal({"44.8510", "-0.5710"}, {YahooMap.XMLGetLatitude(y), YahooMap.XMLGetLongitude(y)})
        y = YahooMap.GetGeoCodeXML("1 rue Inconnue, 99999 Nulle Part")
        Assert.Equal(YahooMap.enXMLStatus.ZERO_RESULTS, YahooMap.XMLGetStatus(y))
        Assert.Equal("0", YahooMap.XMLGetLongitude(y))
        ' No address: Yahoo's error 100 (no input parameters), which the code counts as no result (below 1000).
        y = YahooMap.GetGeoCodeXML("")
        Assert.Equal("100", y.SelectSingleNode("/ResultSet/Error").InnerText)
        Assert.Equal(YahooMap.enXMLStatus.ZERO_RESULTS, YahooMap.XMLGetStatus(y))
    End Sub

End Class
