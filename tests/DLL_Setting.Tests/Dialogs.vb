''' <summary>
''' Closes the message boxes that a test's own call opens, since MsgBox blocks under Xvfb.
''' </summary>
Public Module Dialogs
    ''' <summary>
    ''' Runs the call and gives the caption of each message box it opened.
    ''' </summary>
    Public Function Captions(ByVal pCall As Action) As List(Of String)
        Dim lst As New List(Of String)
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If frm.Modal Then
                                         lst.Add(frm.Text)
                                         frm.Close()
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Try
            pCall()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        Return lst
    End Function
End Module

Public Module Screens
    ''' <summary>
    ''' A grid on a form, as the settings screens hold it, so that binding fills its rows.
    ''' </summary>
    Public Function NewGrid() As DataGridView
        Dim frm As New Form
        Dim grd As New DataGridView
        frm.Controls.Add(grd)
        grd.BindingContext = frm.BindingContext
        Return grd
    End Function
End Module
