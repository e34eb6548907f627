''' <summary>
''' Shared helpers for the settings screens.
''' </summary>
Public Class clsOther
    ''' <summary>
    ''' Adds a text column bound to psField. A width of 0 keeps the default width, since a hidden
    ''' column is passed 0 and a width below MinimumWidth throws. piMinWidth, piMaxLength and
    ''' pFont apply only when given (above 0, or not Nothing).
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeader As String, ByVal psField As String,
                         Optional ByVal piWidth As Integer = 0, Optional ByVal piMinWidth As Integer = 0,
                         Optional ByVal pbVisible As Boolean = True, Optional ByVal pbReadOnly As Boolean = False,
                         Optional ByVal piMaxLength As Integer = 0, Optional ByVal psFormat As String = Nothing,
                         Optional ByVal pAlign As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft,
                         Optional ByVal pFont As Font = Nothing)
        Dim col As New DataGridViewTextBoxColumn
        col.Name = psField
        col.DataPropertyName = psField
        col.HeaderText = psHeader
        If piMinWidth > 0 Then col.MinimumWidth = piMinWidth
        If piWidth >= col.MinimumWidth Then col.Width = piWidth
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        If piMaxLength > 0 Then col.MaxInputLength = piMaxLength
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = pAlign
        If pFont IsNot Nothing Then col.DefaultCellStyle.Font = pFont

        ' Only the columns added here are shown once the grid is bound.
        pgrd.AutoGenerateColumns = False
        pgrd.Columns.Add(col)
    End Sub
End Class
