Imports Xunit

''' <summary>
''' Jobs 16 and 17: the doctors' consult schedule and the doctors' order.
''' </summary>
Public Class CmpScheduleTests
    Private ReadOnly setting As New DLL_Setting.clsSetting("tc")
    ''' <summary>
    ''' NewGrid puts the grid on a form so that binding fills its rows.
    ''' </summary>
    Private ReadOnly grd As DataGridView = NewGrid()
    ''' <summary>
    ''' These stand in for the screen's option buttons and date pickers, which bRefreshCMPSche sets
    ''' from the stored schedule.
    ''' </summary>
    Private ReadOnly optAll As New RadioButton, optPeriod As New RadioButton
    Private ReadOnly dtpStart As New DateTimePicker, dtpEnd As New DateTimePicker

    ''' <summary>
    ''' Empties the four schedule tables and seeds one clinic schedule (30-minute slots, 09:00–12:00
    ''' and 14:00–18:00, created yesterday) and two CMP doctors. Staff id 1-001 sorts first, and the
    ''' consult arrays in the tests follow that order.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM schedule")
        Exec("DELETE FROM staff")
        Exec("DELETE FROM cmp_schedule")
        Exec("DELETE FROM cmp_order")
        Exec("INSERT INTO schedule (schedule_period, schedule_am_start_time, schedule_am_end_time, schedule_am_duty, schedule_pm_start_time, " &
             "schedule_pm_end_time, schedule_pm_duty, schedule_night_duty, create_by, create_dt) " &
             "VALUES (30, '09:00', '12:00', 1, '14:00', '18:00', 1, 0, 'seed', NOW() - INTERVAL 1 DAY)")
        Exec("INSERT INTO staff (staff_id, staff_cmp_code, staff_name, staff_name_tc, staff_name_sc, staff_name_en, staff_type) VALUES " &
             "('1-001', 'M001', 'Dr Chan', '陳醫師', '陈医师', 'Dr Chan', 'CMP'), ('1-002', 'M002', 'Dr Lee', '李醫師', '李医师', 'Dr Lee', 'CMP')")
        ' The doctor-schedule screen: one column a day, Monday to Sunday.
        For Each sDay In {"Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"}
            ' Column index 0 is Monday through 6 for Sunday. Marked reports column indexes, so
            ' "2@16:00" means Wednesday at 16:00.
            grd.Columns.Add(sDay, sDay)
        Next
        ' Without the new-row placeholder, grid rows match time slots one to one.
        grd.AllowUserToAddRows = False
    End Sub

    Private Function RowOf(ByVal psTime As String) As Integer
        ' First throws when no row has that time header.
        Return grd.Rows.Cast(Of DataGridViewRow).First(Function(r) r.HeaderCell.Value = psTime).Index
    End Function

    ''' <summary>
    ''' Lists the cells flagged CMPREST and painted gray as "column@time", in row order and then
    ''' column order; gives "" when there are none.
    ''' </summary>
    Private Function Marked() As String
        Return String.Join(",", From r As DataGridViewRow In grd.Rows, c As DataGridViewCell In r.Cells
                                Where c.ErrorText = "CMPREST" AndAlso c.Style.BackColor = Color.Gray
                                Select c.ColumnIndex & "@" & r.HeaderCell.Value)
    End Function

    ''' <summary>
    ''' Binds the doctors to a combo box on a form, checks that the first item shows its tc name,
    ''' and returns the bound view. The consult and checked arrays passed to the save calls line up
    ''' with this view's rows.
    ''' </summary>
    Private Function Doctors() As DataView
        Dim cmb As New ComboBox
        Dim frm As New Form
        frm.Controls.Add(cmb)
        setting.fetchCMP(cmb)
        Assert.Equal("陳醫師", cmb.GetItemText(cmb.Items(0)))
        Return CType(cmb.DataSource, DataView)
    End Function

    <Fact>
    Public Sub ClinicScheduleGivesTheSlotsAndTheRestRows()
        Assert.True(setting.bRefreshSche(Today, grd))
        ' From 09:00 to 18:00 in 30-minute steps gives 18 slots plus an 18:00 row, 19 in all, and
        ' that last row is hidden.
        Assert.Equal(19, grd.RowCount)
        Assert.Equal("09:00", grd.Rows(0).HeaderCell.Value)
        Assert.False(grd.Rows(18).Visible)
        Dim rest = grd.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.ErrorText = "REST" AndAlso r.DefaultCellStyle.BackColor = Color.Gray)
        ' The rest rows fill the gap between the morning end (12:00) and the afternoon start
        ' (14:00): 12:00, 12:30, 13:00 and 13:30.
        Assert.Equal({"12:00", "12:30", "13:00", "13:30"}, rest.Select(Function(r) r.HeaderCell.Value.ToString).ToArray())

        Exec("DELETE FROM schedule")
        ' With no clinic schedule left, the refresh reports failure.
        Assert.False(setting.bRefreshSche(Today, grd))
    End Sub

    <Fact>
    Public Sub RestTimesMarkedSavedAndReloadedArePaintedAgain()
        ' Only 1-002 has an order row at location 1; 1-001 has none.
        Exec("INSERT INTO cmp_order (staff_id, location_id, cmp_order) VALUES ('1-002', '1', 2)")
        Dim pdv As DataView = Doctors()
        setting.bRefreshSche(Today, grd)
        Assert.True(setting.bActiveCMPSche("1-001", True, True, Today, Today, "1", grd, True))
        For Each sTime In {"09:00", "09:30"}
            ' Marks Monday 09:00 and 09:30, then Wednesday 16:00, the way the screen flags a
            ' doctor's cells.
            grd.Item(0, RowOf(sTime)).ErrorText = "CMPREST"
        Next
        grd.Item(2, RowOf("16:00")).ErrorText = "CMPREST"
        ' bUpdateCMPSche takes the flagged cells into the pending schedule, and buildSchedule
        ' repaints that schedule onto the grid.
        Assert.True(setting.bUpdateCMPSche("1-001", True, Today, Today, "1", grd))
        Assert.True(setting.buildSchedule("1-001", True, True, Today, Today, "1", grd))
        Assert.Equal("0@09:00,0@09:30,2@16:00", Marked())

        ' Clearing leaves the clinic's rest rows.
        setting.bClearSche(grd)
        Assert.Equal("", Marked())
        Assert.Equal("REST", grd.Rows(RowOf("12:00")).ErrorText)

        Assert.True(setting.bCMPScheHasChange())
        ' Doctor 1-001 is checked and 1-002 is not, in the row order of the view that Doctors
        ' returned.
        Assert.True(setting.bSaveCMPSche({True, False}, pdv, "tester", "1"))
        Assert.True(setting.bInactiveCMPSche({True, False}, pdv, "tester"))
        ' After a reload nothing is pending any more.
        setting.reloadCMPSche()
        Assert.False(setting.bCMPScheHasChange())

        setting.bRefreshCMPSche("1-001", "1", optAll, optPeriod, dtpStart, dtpEnd, grd)
        Assert.Equal("0@09:00,0@09:30,2@16:00", Marked())
        Assert.True(optAll.Checked)
        ' The two Monday half-hour slots are stored merged into one range, 09:00 to 10:00, ending
        ' one period after the last slot.
        Assert.Equal("09:00-10:00", Scalar("SELECT cmpSchedule_mon FROM cmp_schedule WHERE staff_id = '1-001' ORDER BY cmpSchedule_id DESC LIMIT 1"))
        ' A checked doctor without an order row gets 0, an unchecked one above -1 gets -1.
        Assert.Equal("0", Scalar("SELECT cmp_order FROM cmp_order WHERE staff_id = '1-001' AND location_id = '1'"))
        Assert.Equal("-1", Scalar("SELECT cmp_order FROM cmp_order WHERE staff_id = '1-002' AND location_id = '1'"))
    End Sub

    <Fact>
    Public Sub PeriodScheduleSetsThePickersAndAppliesTheLastDays()
        ' A period schedule (cmpSchedule_all = 0) with a Tuesday range from 14:00 to 15:00.
        Exec("INSERT INTO cmp_schedule (cmpSchedule_id, staff_id, cmpSchedule_location_id, cmpSchedule_all, cmpSchedule_start_time, cmpSchedule_end_time, " &
             "cmpSchedule_tue, cmpSchedule_status) VALUES (7, '1-001', 1, 0, '2026-01-05', '2026-01-20', '14:00-15:00', 1)")
        setting.bRefreshSche(Today, grd)
        setting.bRefreshCMPSche("1-001", "1", optAll, optPeriod, dtpStart, dtpEnd, grd)
        Assert.True(optPeriod.Checked)
        Assert.Equal(#1/5/2026#, dtpStart.Value.Date)
        ' The stored range is split back into 30-minute slots: Tuesday 14:00 and 14:30.
        Assert.Equal("1@14:00,1@14:30", Marked())

        ' A new period schedule takes the pickers' dates and the last schedule's days.
        Assert.True(setting.bActiveCMPSche("1-001", True, False, #2/1/2026#, #2/28/2026#, "1", grd, True, True))
        Assert.Equal("1@14:00,1@14:30", Marked())
        Assert.True(setting.bSaveCMPSche({True}, Doctors(), "tester", "1"))
        ' The save adds row 8, which takes the new start date and the previous Tuesday range and
        ' is active.
        Assert.Equal("2026-02-01 14:00-15:00 1", Scalar("SELECT CONCAT(cmpSchedule_start_time, ' ', cmpSchedule_tue, ' ', cmpSchedule_status) FROM cmp_schedule WHERE cmpSchedule_id = 8"))
    End Sub

    <Fact>
    Public Sub DoctorAtTwoLocationsIsPaintedWithEachLocationsDays()
        ' One doctor with a separate schedule at each of two locations: Tuesday at location 3 and
        ' Friday at location 4.
        Exec("INSERT INTO cmp_schedule (cmpSchedule_id, staff_id, cmpSchedule_location_id, cmpSchedule_all, cmpSchedule_tue, cmpSchedule_fri, cmpSchedule_status) VALUES " &
             "(6, '1-001', 3, 1, '10:00-11:00', NULL, 1), (7, '1-001', 4, 1, NULL, '15:00-16:00', 1)")
        setting.bRefreshSche(Today, grd)
        Assert.True(setting.bRefreshCMPSche("1-001", "3", optAll, optPeriod, dtpStart, dtpEnd, grd))
        ' Only the requested location's days are painted, so the Friday range from location 4 does
        ' not appear here.
        Assert.Equal("1@10:00,1@10:30", Marked())
        setting.bRefreshCMPSche("1-001", "4", optAll, optPeriod, dtpStart, dtpEnd, grd)
        Assert.Equal("4@15:00,4@15:30", Marked())
    End Sub

    <Fact>
    Public Sub CancelDropsThePendingSchedule()
        setting.bRefreshSche(Today, grd)
        ' Starting a schedule leaves a pending change, and cancelling it for that doctor removes
        ' the change.
        setting.bActiveCMPSche("1-001", True, True, Today, Today, "1", grd, True)
        Assert.True(setting.bCMPScheHasChange())
        Assert.True(setting.cancelEditSchedule("1-001"))
        Assert.False(setting.bCMPScheHasChange())
    End Sub

    <Fact>
    Public Sub ConsultStatusIsSetReadAndStored()
        ' 1-001 is active and 1-002 inactive; their order values are -1 and 3.
        Exec("INSERT INTO cmp_schedule (cmpSchedule_id, staff_id, cmpSchedule_location_id, cmpSchedule_all, cmpSchedule_status) VALUES " &
             "(1, '1-001', 1, 1, 1), (2, '1-002', 1, 1, 0)")
        Exec("INSERT INTO cmp_order (staff_id, location_id, cmp_order) VALUES ('1-001', '1', -1), ('1-002', '1', 3)")
        Dim pdv As DataView = Doctors()
        setting.bRefreshSche(Today, grd)
        Dim bConsult() As Boolean = Nothing
        setting.refreshCMPConsult(bConsult, "1", pdv)
        ' The consult flags follow each doctor's schedule status, in view order.
        Assert.Equal({True, False}, bConsult)

        ' Changes only the pending status; the stored status stays 0 until bSaveCMPSche writes it.
        setting.UpdateCMPScheStatus("1-002", True, "1")
        setting.refreshCMPConsult(bConsult, "1", pdv)
        Assert.Equal({True, True}, bConsult)
        Assert.True(setting.bSaveCMPSche(bConsult, pdv, "tester", "1"))
        Assert.Equal("1", Scalar("SELECT cmpSchedule_status FROM cmp_schedule WHERE cmpSchedule_id = 2"))
        ' A checked doctor at -1 gets 0; one whose state matches keeps its order.
        Assert.Equal("0,3", Scalar("SELECT GROUP_CONCAT(cmp_order ORDER BY staff_id) FROM cmp_order"))

        ' Unchecked doctors' latest schedules are inactivated.
        setting.reloadCMPSche()
        ' 1-001 is now unchecked, so its latest schedule goes to status 0 while 1-002's stays 1.
        Assert.True(setting.bInactiveCMPSche({False, True}, pdv, "tester"))
        Assert.Equal("0,1", Scalar("SELECT GROUP_CONCAT(cmpSchedule_status ORDER BY cmpSchedule_id) FROM cmp_schedule"))
    End Sub

    <Fact>
    Public Sub DoctorsOrderIsListedAndWrittenBack()
        ' At location 1, 1-002 comes before 1-001 by order value; location 2 has an order row of
        ' its own that must not change.
        Exec("INSERT INTO cmp_order (staff_id, location_id, cmp_order) VALUES ('1-001', '1', 1), ('1-002', '1', 0), ('1-001', '2', 0)")
        Dim grdOrder As DataGridView = NewGrid()
        Dim sc As New DLL_Setting.clsSetting("en")
        sc.fetchCmpOrder(grdOrder, "1")
        ' Rows are listed by ascending order value, with the "en" names and headers.
        Assert.Equal("M002 Dr Lee,M001 Dr Chan", String.Join(",", grdOrder.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("staff_cmp_code").Value & " " & r.Cells("staff_name").Value)))
        Assert.Equal("CMP Code", grdOrder.Columns("staff_cmp_code").HeaderText)
        Assert.False(grdOrder.Columns("cmp_order").Visible)

        Dim dv As DataView = grdOrder.DataSource
        ' Row 0 is 1-002 and row 1 is 1-001, so these lines swap their order values.
        dv(0)("cmp_order") = 1
        dv(1)("cmp_order") = 0
        Assert.True(sc.updateCmpOrder(grdOrder, "1", "tester"))
        ' Only location 1's rows are rewritten; location 2's row keeps 0.
        Assert.Equal("1-001:0,1-002:1,1-001:0", Scalar("SELECT GROUP_CONCAT(staff_id, ':', cmp_order ORDER BY location_id, staff_id) FROM cmp_order"))
    End Sub
End Class
