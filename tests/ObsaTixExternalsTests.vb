Imports System.Windows.Forms
Imports ObsaTix

Public Class ObsaTixExternalsTests

    ' unixODBC data source ObsaTix_MariaDB (driver "MariaDB Unicode"), declared by stubs/start-cups-odbc.sh.
    <Fact>
    Public Sub ListeDSNdansComboBox_ListsTheDataSourcesOfUnixOdbc()
        Dim cb As New ComboBox
        ODBClib.ListeDSNdansComboBox(cb)
        Assert.Equal("(Aucun)", cb.Items(0))
        Assert.Contains("ObsaTix_MariaDB", cb.Items.Cast(Of String))
        ODBClib.ListeDSNdansComboBox(cb, "MariaDB")
        Assert.Contains("ObsaTix_MariaDB", cb.Items.Cast(Of String))
        ODBClib.ListeDSNdansComboBox(cb, "mariadb")
        Assert.Equal({"(Aucun)"}, cb.Items.Cast(Of String))
    End Sub

End Class
