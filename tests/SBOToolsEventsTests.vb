Imports LorriNo

''' <summary>The client's events reach the handlers of SBOTools once it is connected.</summary>
Public Class SBOToolsEventsTests

    Private Class MenuForm
        Inherits clsSBOForms
        Public ReadOnly Menus As New List(Of String)

        Public Overrides Function Load(Optional ByVal pFormUID As String = "") As String
            SBOTools.SBOapp.LoadBatchActions("<Application><forms><action type=""add""><form uid=""sbt_menu"" FormType=""sbt_menu"" visible=""1""/></action></forms></Application>")
            Return "sbt_menu"
        End Function

        Public Overrides Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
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
        Assert.True(SBOTools.ConnectOnlyUI("sbt"))
        Dim f As New MenuForm
        SBOTools.UI.Forms.Add(f)
        Try
            SBOTools.SBOapp.UserChooseMenu("1282")
            Assert.Equal({"1282"}, f.Menus)
        Finally
            f.Close()
        End Try
    End Sub

End Class
