''' <summary>
''' Does the clinic program's part for the locations screen: makes clsSetting and shows the
''' locations grid filled from the database.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim clsSetting As New DLL_Setting.clsSetting(If(args.Length > 0, args(0), "tc"))
        Dim grd As New DataGridView With {.Dock = DockStyle.Fill}
        Dim frm As New Form With {.Text = "Locations", .Width = 400, .Height = 300}
        frm.Controls.Add(grd)
        clsSetting.fetchLocation(grd)
        Application.Run(frm)
    End Sub
End Module
