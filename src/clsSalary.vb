' Configures salary grid columns and saves salary edits for a screen that works in one of three
' languages. The language code stored at construction chooses both the grid header text and the
' language of the save-failure messages. The three dv functions each build a fresh clsDB from a
' query string returned by clsSQL and hand back its DataView. bSaveSalary writes only the pending
' changes of two tables through one clsDB transaction and commits only after every row has been
' written.
Imports System.Windows.Forms
Imports DLL_Connection

Public Class clsSalary
    Private clsOthers As New DLL_Others.clsOther
    Private clsSQL As New DLL_SQL.clsSQL

    Private dbCMP As New clsDB
    Private dbCMPSalary As New clsDB
    Private dbPayItem As New clsDB

    ''' <summary>
    ''' Expected values are "tc", "sc" and "en", which select columns 0, 1 and 2 of the header
    ''' table; any other value falls back to column 0.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As Integer = 0

    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
    End Sub

    ''' <summary>
    ''' This overload leaves miGuard at its default of 0.
    ''' </summary>
    Public Sub New(ByVal psLang As String)
        msLang = psLang
    End Sub

    ''' <summary>
    ''' Each call replaces the clsDB held in the field with a new one, so any earlier view's source
    ''' object is no longer referenced here.
    ''' </summary>
    Function dvCMP() As DataView
        dbCMP = New DLL_Connection.clsDB(clsSQL.fetchCMPList)
        Return dbCMP.DataView
    End Function

    Function dvCMPSalary() As DataView
        dbCMPSalary = New DLL_Connection.clsDB(clsSQL.fetchCMPSalary)
        Return dbCMPSalary.DataView
    End Function

    Function dvPayItem() As DataView
        dbPayItem = New DLL_Connection.clsDB(clsSQL.fetchGroupByPayItem)
        Return dbPayItem.DataView
    End Function

    Function bAddColumn(ByVal pgrd As DataGridView) As Boolean
        ' Each row is one header, with its texts ordered tc, sc, en to match piLang.
        Dim psHeader As Object = {{"薪金編號", "薪金编号", "Salary ID"}, {"員工編號", "员工编号", "Staff ID"}, {"員工名稱", "员工名称", "Staff Name"}, {"收費類別ID", "收费类别ID", "Payment Group ID"}, {"收費類別", "收费类别", "Payment Group"}, {"收費項目ID", "收费项目ID", "Payment Item ID"}, {"收費項目", "收费项目", "Payment Item"}, {"算式", "算式", "Cal. Method"}, {"計算方法", "计算方法", "Salary Amount"}, {"計算方法", "计算方法", "Salary Formula"}, {"新增員工", "新增员工", "Created By"}, {"新增日期", "新增日期", "Create Datetime"}, {"修改員工", "修改员工", "Updated By"}, {"修改日期", "修改日期", "Update Datetime"}}
        ' Identity matrix: pbValue(piLang, k) is True only when k equals piLang. For "sc", piLang
        ' is 1, so only the _sc name column gets True in the sixth argument.
        Dim pbValue As Object = {{True, False, False}, {False, True, False}, {False, False, True}}
        Dim piLang As Integer = 0

        Select Case msLang
            Case "tc" : piLang = 0
            Case "sc" : piLang = 1
            Case "en" : piLang = 2
        End Select

        clsOthers.addColumn(pgrd, psHeader(0, piLang), "salary_id", , , False, True)
        clsOthers.addColumn(pgrd, psHeader(1, piLang), "staff_id", , , False, True)
        clsOthers.addColumn(pgrd, psHeader(2, piLang), "staff_name", , , True, True)
        clsOthers.addColumn(pgrd, psHeader(3, piLang), "payGrp_id", , , False, True)
        ' These three columns take their header from a fixed language column rather than piLang,
        ' so each shows its own language's label.
        clsOthers.addColumn(pgrd, psHeader(4, 0), "payGrp_item_name_tc", , , pbValue(piLang, 0), True)
        clsOthers.addColumn(pgrd, psHeader(4, 1), "payGrp_item_name_sc", , , pbValue(piLang, 1), True)
        clsOthers.addColumn(pgrd, psHeader(4, 2), "payGrp_item_name_en", , , pbValue(piLang, 2), True)
        clsOthers.addColumn(pgrd, psHeader(5, piLang), "payItem_id", , , False, True)
        clsOthers.addColumn(pgrd, psHeader(6, 0), "payItem_name_tc", , , pbValue(piLang, 0), True)
        clsOthers.addColumn(pgrd, psHeader(6, 1), "payItem_name_sc", , , pbValue(piLang, 1), True)
        clsOthers.addColumn(pgrd, psHeader(6, 2), "payItem_name_en", , , pbValue(piLang, 2), True)
        clsOthers.addColumn(pgrd, psHeader(7, piLang), "payItem_package", , , False, True)
        clsOthers.addColumn(pgrd, psHeader(7, piLang), "salary_cal_method", , , False, True)
        ' Two decimals, so 1234.5 shows as "1234.50".
        clsOthers.addColumn(pgrd, psHeader(8, piLang), "salary_amt", , , False, True, , "####0.00", DataGridViewContentAlignment.MiddleRight)
        clsOthers.addColumn(pgrd, psHeader(9, piLang), "salary_formula", , , True, True)
        clsOthers.addColumn(pgrd, psHeader(10, piLang), "create_by", , , False, True)
        clsOthers.addColumn(pgrd, psHeader(11, piLang), "create_dt", , , False, True)
        ' Only the two update columns pass an explicit width.
        clsOthers.addColumn(pgrd, psHeader(12, piLang), "update_by", 140, , False, True)
        clsOthers.addColumn(pgrd, psHeader(13, piLang), "update_dt", 85, , False, True)

        Return True
    End Function

    ''' <summary>
    ''' Returns True only if every changed salary row and every modified discount row is written and
    ''' the commit succeeds; otherwise it shows a message and returns False.
    ''' </summary>
    Function bSaveSalary(ByVal pdtSalary As DataTable, ByVal pdtCMPBasic As DataTable) As Boolean
        Try
            Dim db As New clsDB
            db.beginTransaction()

            Dim pobjStatus As Object
            Dim pobjRow As Object

            '   Save Salary

            Dim pdtCMPSalary As Object = IIf(pdtSalary.GetChanges Is Nothing, New DataTable, pdtSalary.GetChanges)
            ' GetChanges yields a copy holding only Added, Modified and Deleted rows with their
            ' RowState kept. IIf evaluates both branches, so GetChanges runs twice. When nothing
            ' changed, the empty table makes this loop run zero times.
            For pi As Integer = 0 To pdtCMPSalary.Rows.Count - 1
                pobjRow = pdtCMPSalary.Rows(pi)
                pobjStatus = pobjRow.RowState
                ' Added rows go to InsertSalary and Modified rows to UpdateSalary; Unchanged rows
                ' are absent from the change copy.
                If pobjStatus = DataRowState.Added Then
                    If Not db.bExNonQuery(clsSQL.InsertSalary(pobjRow), , , "tcma") Then
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                            Case "sc" : MsgBox("储存失败", vbCritical + vbOKOnly, "错误")
                            Case "en" : MsgBox("Save failed", vbCritical + vbOKOnly, "Error")
                            Case Else : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                        End Select
                        ' The first failing row ends the save; later rows are skipped and the
                        ' transaction is not committed.
                        Return False
                    End If
                ElseIf pobjStatus = DataRowState.Modified Then
                    If Not db.bExNonQuery(clsSQL.UpdateSalary(pobjRow), , , "tcma") Then
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                            Case "sc" : MsgBox("储存失败", vbCritical + vbOKOnly, "错误")
                            Case "en" : MsgBox("Save failed", vbCritical + vbOKOnly, "Error")
                            Case Else : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                        End Select
                        Return False
                    End If
                ElseIf pobjStatus = DataRowState.Deleted Then
                    ' A Deleted row's values cannot be read through Item, so RejectChanges
                    ' restores the row in the change copy, making salary_id readable for the
                    ' delete statement. pdtSalary itself is untouched.
                    pobjRow.RejectChanges()
                    If Not db.bExNonQuery(clsSQL.DeleteSalary(pobjRow.Item("salary_id").ToString()), , , "tcma") Then
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                            Case "sc" : MsgBox("储存失败", vbCritical + vbOKOnly, "错误")
                            Case "en" : MsgBox("Save failed", vbCritical + vbOKOnly, "Error")
                            Case Else : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                        End Select
                        Return False
                    End If
                End If
            Next
            pdtCMPSalary = Nothing

            '   Save Salary Discount

            Dim pdtCMPSalaryDisc As Object = IIf(pdtCMPBasic.GetChanges Is Nothing, New DataTable, pdtCMPBasic.GetChanges)
            For pi As Integer = 0 To pdtCMPSalaryDisc.Rows.Count - 1
                pobjRow = pdtCMPSalaryDisc.Rows(pi)
                pobjStatus = pobjRow.RowState
                If pobjStatus = DataRowState.Modified Then
                    If Not db.bExNonQuery(clsSQL.UpdateSalaryDiscount(pobjRow), , , "tcma") Then
                        Select Case msLang
                            Case "tc" : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                            Case "sc" : MsgBox("储存失败", vbCritical + vbOKOnly, "错误")
                            Case "en" : MsgBox("Save failed", vbCritical + vbOKOnly, "Error")
                            Case Else : MsgBox("儲存失敗", vbCritical + vbOKOnly, "錯誤")
                        End Select
                        Return False
                    End If
                End If
            Next
            pdtCMPSalaryDisc = Nothing

            ' Reached only after both loops succeed. A failed commit returns False without showing
            ' a message.
            If Not db.bCommitTransaction Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception shows its full text, including the stack trace, and the save reports
            ' failure.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
