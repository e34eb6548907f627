Imports DLL_Connection
Imports Xunit

Public Class SettingTests
    Private ReadOnly setting As New DLL_Setting.clsSetting("tc")

    <Fact>
    Public Sub UpdateSettingIsReadBackByGetDispenseUnit()
        Try
            Assert.True(setting.UpdateSetting("tael", "dispense_unit"))
            Dim sUnit As String = ""
            setting.GetDispenseUnit(sUnit)
            Assert.Equal("tael", sUnit)
        Finally
            Exec("UPDATE general_setting SET genSet_val = 'g' WHERE genSet_name = 'dispense_unit'")
        End Try
    End Sub
End Class
