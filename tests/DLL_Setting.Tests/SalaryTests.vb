Imports Xunit

''' <summary>
''' Jobs 2 and 3: the salary grid and the salary save.
''' </summary>
Public Class SalaryTests
    ''' <summary>
    ''' Three staff, two of them CMP (discounts 10 and 0) and one STAFF; one pay group with items 10
    ''' and 11; three salary rows.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM salary")
        Exec("DELETE FROM staff")
        Exec("DELETE FROM pay_item")
        Exec("DELETE FROM pay_group")
        Exec("INSERT INTO staff (staff_id, staff_cmp_code, staff_name, staff_name_tc, staff_name_sc, staff_name_en, staff_type, staff_salary_disc) VALUES " &
             "('1-001', 'M001', 'Dr Chan', '陳醫師', '陈医师', 'Dr Chan', 'CMP', 10), ('1-002', 'M002', 'Dr Lee', '李醫師', '李医师', 'Dr Lee', 'CMP', 0), " &
             "('1-900', NULL, 'Clerk', '文員', '文员', 'Clerk', 'STAFF', 0)")
        Exec("INSERT INTO pay_group VALUES (1, '診金', '诊金', 'Consultation')")
        Exec("INSERT INTO pay_item VALUES (10, 1, '初診', '初诊', 'First visit', 0), (11, 1, '覆診', '复诊', 'Follow-up', 1)")
        Exec("INSERT INTO salary (salary_id, staff_id, payGrp_id, payItem_id, salary_cal_method, salary_amt, create_by) VALUES " &
             "(1, '1-001', 1, 10, 'FIX', 100, 'seed'), (2, '1-001', 1, 11, 'FIX', 80, 'seed'), (3, '1-002', 1, 10, 'PCT', 1234.56, 'seed')")
    End Sub

    <Fact>
    Public Sub GridListsSalariesDoctorsAndPayItemsInTheLanguage()
        Dim salary As New DLL_Setting.clsSalary("en")
        ' Only the two CMP staff are listed, not the STAFF clerk.
        Assert.Equal(2, salary.dvCMP().Count)
        Assert.Equal(2, salary.dvPayItem().Count)
        Dim dv As DataView = salary.dvCMPSalary()
        Assert.Equal(3, dv.Count)
        ' Row 1 is salary 2, item 11, named in English.
        Assert.Equal("Follow-up", dv(1)("payItem_name_en"))

        Dim grd As DataGridView = NewGrid()
        ' bAddColumn runs before the DataSource is set, so the grid uses the columns and headers
        ' it defines.
        Assert.True(salary.bAddColumn(grd))
        grd.DataSource = dv
        Assert.Equal({"staff_name", "payGrp_item_name_en", "payItem_name_en", "salary_formula"},
                     grd.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Name).ToArray())
        Assert.Equal("Salary Amount", grd.Columns("salary_amt").HeaderText)
        Assert.Equal("1234.56", grd.Rows(2).Cells("salary_amt").FormattedValue)
        Assert.Equal("Dr Lee", grd.Rows(2).Cells("staff_name").Value)

        Dim grdTc As DataGridView = NewGrid()
        ' The tc instance shows the _tc name columns and hides the English ones.
        Call New DLL_Setting.clsSalary("tc").bAddColumn(grdTc)
        Assert.Equal("員工名稱", grdTc.Columns("staff_name").HeaderText)
        Assert.True(grdTc.Columns("payItem_name_tc").Visible)
        Assert.False(grdTc.Columns("payItem_name_en").Visible)
    End Sub

    <Fact>
    Public Sub SaveWritesAddedModifiedAndDeletedSalariesAndDiscounts()
        Dim salary As New DLL_Setting.clsSalary("tc")
        Dim dtSalary As DataTable = salary.dvCMPSalary().Table
        Dim dtCMP As DataTable = salary.dvCMP().Table
        ' One row modified, salary 2 deleted, a new row added for 1-002 with item 11, and the
        ' second CMP row's discount changed; one save has to write all four.
        dtSalary.Rows(0)("salary_amt") = 150
        dtSalary.Rows(0)("update_by") = "tester"
        dtSalary.Rows(1).Delete()
        Dim dr As DataRow = dtSalary.NewRow()
        dr("staff_id") = "1-002" : dr("payGrp_id") = 1 : dr("payItem_id") = 11 : dr("salary_cal_method") = "FIX"
        dr("salary_amt") = 60 : dr("create_by") = "tester"
        dtSalary.Rows.Add(dr)
        dtCMP.Rows(1)("staff_salary_disc") = 5

        Assert.True(salary.bSaveSalary(dtSalary, dtCMP))

        ' After reloading, amounts come back with two decimals, and the deleted salary 2 is gone.
        Assert.Equal("1-001 10 150.00,1-002 10 1234.56,1-002 11 60.00",
                     String.Join(",", salary.dvCMPSalary().Cast(Of DataRowView).Select(Function(r) r("staff_id") & " " & r("payItem_id") & " " & r("salary_amt"))))
        Assert.Equal("tester", salary.dvCMPSalary()(0)("update_by"))
        ' Row 1 of the CMP view is 1-002, whose discount changes from 0 to 5.
        Assert.Equal(5D, CDec(salary.dvCMP()(1)("staff_salary_disc")))
    End Sub

    <Fact>
    Public Sub FailingStatementKeepsNothingOfTheSave()
        Dim salary As New DLL_Setting.clsSalary("en")
        Dim dtSalary As DataTable = salary.dvCMPSalary().Table
        dtSalary.Rows(0)("salary_amt") = 999
        ' A salary without staff is refused by the database.
        Dim dr As DataRow = dtSalary.NewRow()
        ' A row with only an amount has no staff and is refused by the database.
        dr("salary_amt") = 1
        dtSalary.Rows.Add(dr)
        Dim bSaved As Boolean = True
        ' The failure shows one box captioned "Error" and returns False.
        Assert.Equal({"Error"}, Captions(Sub() bSaved = salary.bSaveSalary(dtSalary, salary.dvCMP().Table)))
        Assert.False(bSaved)
        ' Salary 1 keeps 100.00 and the row count stays 3, so the earlier change to 999 was not
        ' kept either.
        Assert.Equal("100.00", Scalar("SELECT salary_amt FROM salary WHERE salary_id = 1"))
        Assert.Equal("3", Scalar("SELECT COUNT(*) FROM salary"))
    End Sub
End Class
