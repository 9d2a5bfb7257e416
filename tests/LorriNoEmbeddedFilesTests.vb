Imports LorriNo

''' <summary>LorriNo's embedded files as the code loads them: the object type list and the client forms.</summary>
Public Class LorriNoEmbeddedFilesTests

    <Fact>
    Public Sub ObjectTypeList_NamesEveryObjectTypeOfTheDataApi()
        ' GetObjectTypeList throws when a BoObjectTypes value has no row in the embedded list.
        Dim list = SBOTools.GetObjectTypeList()
        Assert.Equal([Enum].GetValues(GetType(SAPbobsCOM.BoObjectTypes)).Length, list.Count)
        Assert.Equal("oQuotations", list("23"))
        Assert.Equal("23", SBOTools.GetObjectTypeFromStrings("OQUOTATIONS"))
    End Sub

    <Fact>
    Public Sub FrmSelect_OpensFromItsFormDefinitionAndReportsTheChosenRow()
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "sbt_select")
        Assert.True(SBOTools.ConnectOnlyUI("sbt"))
        Dim chosen As Collection = Nothing
        Dim done As frmSelect.SelectCompletedEventHandler = Sub(parent, cols) chosen = cols
        AddHandler frmSelect.SelectCompleted, done
        AddHandler SBOTools.SBOapp.ItemEvent, AddressOf RouteToFrmSelect
        Try
            Dim f As New frmSelect("MainMenu") With {.KeyColumn = "K"}
            f.SQL_Select = "SELECT 'A' AS K UNION ALL SELECT 'B'"
            Dim uid = SBOTools.SBOforms.ActiveForm.UniqueID
            Assert.Equal("IXVINOR_Select", SBOTools.SBOforms.ActiveForm.TypeEx)
            SBOTools.SBOapp.UserPress(uid, "ZeGrid", 1)
            SBOTools.SBOapp.UserPress(uid, "bSelect")
            Assert.Equal("B", chosen(1))
            Assert.False(f.visible)
        Finally
            RemoveHandler SBOTools.SBOapp.ItemEvent, AddressOf RouteToFrmSelect
            RemoveHandler frmSelect.SelectCompleted, done
        End Try
    End Sub

    ''' <summary>What an add-on does with the client's item events for its selection dialogs.</summary>
    Private Shared Sub RouteToFrmSelect(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        frmSelect.ItemEvents(FormUID, pVal, BubbleEvent)
    End Sub

End Class
