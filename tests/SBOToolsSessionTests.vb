Imports LorriNo

''' <summary>SBOTools in the client's session: the client's events reach its handlers, and the reading
''' connection is kept in the company.</summary>
Public Class SBOToolsSessionTests

    ''' <summary>
    ''' Registered form that builds itself from a one-form batch and records every menu UID it is
    ''' handed before the action; its item, data and picker handlers do nothing.
    ''' </summary>
    Private Class MenuForm
        Inherits clsSBOForms
        Public ReadOnly Menus As New List(Of String)

        Public Overrides Function Load(Optional ByVal pFormUID As String = "") As String
            ' The batch declares uid and type "sbt_menu", and Load returns that same uid, so the
            ' key handed back matches the form the batch created.
            SBOTools.SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""sbt_menu"" FormType=""sbt_menu"" visible=""1""/></action></forms></Application>")
            Return "sbt_menu"
        End Function

        Public Overrides Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
            ' Only the before-action pass is recorded, so one menu choice gives exactly one entry
            ' even though the handler is also called after the action.
            If pVal.BeforeAction Then Menus.Add(pVal.MenuUID)
        End Sub

        Public Overrides Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
        End Sub
        Public Overrides Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
        End Sub
        Public Overrides Sub PickerEvent(ByVal pItemUID As String, ByVal pColUID As String, ByVal pRowUID As String)
        End Sub
    End Class

    <Fact>
    Public Sub RegisteredForm_GetsTheMenusChosenOnIt()
        ' Connects only the UI side under the id "sbt"; the test stops here if that returns False.
        Assert.True(SBOTools.ConnectOnlyUI("sbt"))
        Dim f As New MenuForm
        ' Registering the form is what routes the application's menu events to its MenuEvent,
        ' which the single-entry assert below depends on.
        SBOTools.UI.Forms.Add(f)
        Try
            SBOTools.SBOapp.UserChooseMenu("1282")
            Assert.Equal({"1282"}, f.Menus)
        Finally
            ' The form is closed even when the assert fails, so it does not stay open for later
            ' tests.
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReadingConnection_IsReadFromTheTableItsSetupCreates()
        ' The company database comes from this variable, as the DATABASE part of the expected
        ' string shows, so it must be set before Connect.
        Environment.SetEnvironmentVariable("SBO_COMPANY_DB", "sbt_readparams")
        ' Dropping the schema first makes the setup below create the table from nothing.
        Using cn = MariaDbBridge.Db.Open("", "sbt_readparams")
            MariaDbBridge.Db.Execute(cn, "DROP DATABASE sbt_readparams")
        End Using
        Assert.True(SBOTools.Connect("sbt"), SBOTools.LastErrorString)
        ' Creates the user table the reading connection is read from; UserTables.Item below only
        ' finds it after this returns True.
        Assert.True(SBOTools.initIXVINOR_SBO_READPARAMS())
        Dim t = SBOTools.SBOcomp.UserTables.Item("IXVINOR_SBO_READPARAMS")
        ' GetByKey tells whether row "sbt" already exists and picks Update or Add below, so the
        ' test passes on a fresh schema and on one that kept the row.
        Dim known = t.GetByKey("sbt")
        t.Code = "sbt" : t.Name = "sbt"
        t.UserFields.Fields.Item("U_Active").Value = "Y"
        t.UserFields.Fields.Item("U_Server").Value = "hana"
        t.UserFields.Fields.Item("U_Port").Value = "30015"
        t.UserFields.Fields.Item("U_Login").Value = "READER"
        Assert.Equal(0, If(known, t.Update(), t.Add()))
        ' Traced from the row: U_Login gives UID=READER, no password field was set so PWD is
        ' empty, U_Server and U_Port join as hana:30015, and DATABASE is the company database from
        ' the environment variable.
        Assert.Equal("DRIVER={HDBODBC32};UID=READER;PWD=;SERVERNODE=hana:30015;DATABASE=sbt_readparams", SBOTools.GetReadingCnxString("sbt"))
    End Sub

End Class
