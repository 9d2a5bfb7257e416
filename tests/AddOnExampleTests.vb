Imports LorriNo

''' <summary>The example add-on's start, on a fresh company database of the stand-ins.</summary>
Public Class AddOnExampleTests

    <Fact>
    Public Sub Start_WithNoLicence_ShowsTheLicenceFormWithItsStatus()
        ' SBO_COMPANY_DB names the company database. Dropping it first makes the add-on start on a
        ' fresh company.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "ex_start")
        Using cn = MariaDbBridge.Db.Open("", "")
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE IF EXISTS ex_start")
        End Using

        Assert.True(AddOnExample.Program.Start({}))

        Assert.Equal(LicenseLib.enLicenseStatut.Empty, LicenseLib.Statut)
        Dim form As SAPbouiCOM.Form = Nothing
        ' The open forms are searched by TypeEx for the licence form.
        For i = 0 To SBOTools.SBOforms.Count - 1
            If SBOTools.SBOforms.Item(i).TypeEx = "IXVINOR_Licence" Then form = SBOTools.SBOforms.Item(i)
        Next
        Assert.NotNull(form)
        ' With no licence, the form's status label reads "Licence absente".
        Assert.Equal("Licence absente", form.Items.Item("lStatus").Specific.Caption)
        Assert.Equal(SBOTools.SBOcomp.CompanyName, form.Items.Item("lSociete").Specific.Caption)
        form.Close()
    End Sub

End Class
