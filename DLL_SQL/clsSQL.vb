Imports System.Data.Odbc

''' <summary>
''' Builds the statements of the settings screens. Each returns an OdbcCommand whose values are
''' ? parameters, for DLL_Connection.clsDB to run.
''' </summary>
Public Class clsSQL
    ' Location status text by language (tc, sc, en): active, then inactive.
    Private Shared ReadOnly sActive() As String = {"啟用", "启用", "Activate"}
    ''' <summary>
    ''' sInactive is read by index alongside sActive in fetchLocation only; updateLocation maps any
    ''' text not found in sActive to 0, so the inactive texts never need matching on the way back.
    ''' </summary>
    Private Shared ReadOnly sInactive() As String = {"停用", "停用", "Dectivate"}

    Private Function cmd(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As OdbcCommand
        Dim c As New OdbcCommand(psSQL)
        For i As Integer = 0 To pValues.Length - 1
            ' A Nothing value becomes DBNull.Value, so it reaches the server as NULL. A DataRow
            ' field that is already DBNull passes through unchanged, and AddWithValue infers the
            ' parameter type from each value's runtime type.
            c.Parameters.AddWithValue("@p" & i, If(pValues(i), DBNull.Value))
        Next
        Return c
    End Function

    ''' <summary>
    ''' A date text for a stamp; "" stands for now.
    ''' </summary>
    Private Function dtStamp(ByVal psDate As String) As DateTime
        ' In VB, Nothing compares equal to "", so Nothing also gives now. The stamp comes from the
        ' client clock, unlike the server NOW() used elsewhere. CDate parses with the current
        ' culture, and text it cannot read throws while the command is being built, before any SQL
        ' runs.
        Return If(psDate = "", Now, CDate(psDate))
    End Function

#Region "General setting"
    ''' <summary>
    ''' GetScheduleUse and GetConsultList call this with fixed names, and the value comes back in
    ''' genSet_val.
    ''' </summary>
    Public Function GetSetting(ByVal psName As String) As OdbcCommand
        Return cmd("SELECT genSet_name, genSet_val FROM general_setting WHERE genSet_name = ?", psName)
    End Function

    Public Function GetScheduleUse() As OdbcCommand
        Return GetSetting("schedule_use")
    End Function

    Public Function GetConsultList() As OdbcCommand
        Return GetSetting("consult_list")
    End Function

    Public Function UpdateSetting(ByVal psVal As String, ByVal psName As String, ByVal psStaff As String) As OdbcCommand
        ' The values go in ? order (value, staff, name), which differs from the order of the
        ' method's own parameters.
        Return cmd("UPDATE general_setting SET genSet_val = ?, update_by = ?, update_dt = NOW() WHERE genSet_name = ?", psVal, psStaff, psName)
    End Function

    Public Function UpdateSetting(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        ' ToString turns a DBNull field into "", so an empty value is written where the row held
        ' NULL.
        Return UpdateSetting(pdr("genSet_val").ToString, pdr("genSet_name").ToString, psStaff)
    End Function

    Public Function InsertSetting(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        ' The fields are passed as objects, so a DBNull field is stored as NULL, unlike
        ' UpdateSetting(DataRow), which sends text.
        Return cmd("INSERT INTO general_setting (genSet_name, genSet_val, genSet_desc, update_by, update_dt) VALUES (?, ?, ?, ?, NOW())",
                   pdr("genSet_name"), pdr("genSet_val"), pdr("genSet_desc"), psStaff)
    End Function

    Public Function UpdateScheduleUse(ByVal piUse As Integer) As OdbcCommand
        ' The Integer goes into the String parameter as its digits, for example 1 becomes "1", and
        ' update_by is written as "".
        Return UpdateSetting(piUse, "schedule_use", "")
    End Function

    Public Function UpdateConsultList(ByVal piShow As Integer) As OdbcCommand
        Return UpdateSetting(piShow, "consult_list", "")
    End Function

    Public Function updateGenSet(ByVal psName As String, ByVal psVal As String, ByVal psStaff As String) As OdbcCommand
        ' This has the same effect as UpdateSetting, but the name comes first here.
        Return UpdateSetting(psVal, psName, psStaff)
    End Function

    Public Function InsertGenSet(ByVal psName As String, ByVal psVal As String, ByVal psStaff As String) As OdbcCommand
        ' genSet_desc is not in the column list, so the table's default applies.
        Return cmd("INSERT INTO general_setting (genSet_name, genSet_val, update_by, update_dt) VALUES (?, ?, ?, NOW())", psName, psVal, psStaff)
    End Function

    Public Function updatepwdSet(ByVal psName As String, ByVal psVal As String, ByVal psStaff As String) As OdbcCommand
        Return UpdateSetting(psVal, psName, psStaff)
    End Function

    Public Function fetchGeneralSetting() As OdbcCommand
        Return cmd("SELECT genSet_name, genSet_val FROM general_setting ORDER BY genSet_name")
    End Function

    Public Function fetchAllSetting() As OdbcCommand
        Return cmd("SELECT * FROM general_setting ORDER BY genSet_name")
    End Function

    Public Function fetchpwdSetting() As OdbcCommand
        ' LIKE 'pwd%' matches every name that starts with pwd.
        Return cmd("SELECT genSet_name, genSet_val FROM general_setting WHERE genSet_name LIKE 'pwd%' ORDER BY genSet_name")
    End Function
#End Region

#Region "Clinic schedule"
    Public Function GetMaxSchedule() As OdbcCommand
        ' When schedule is empty, MAX gives one row holding NULL, which clsDB.sExReader returns as
        ' "".
        Return cmd("SELECT MAX(schedule_id) AS max_schedule_id FROM schedule")
    End Function

    Public Function GetSchedule(ByVal piScheduleID As Integer) As OdbcCommand
        Return cmd("SELECT * FROM schedule WHERE schedule_id = ?", piScheduleID)
    End Function

    ''' <summary>
    ''' Ends the schedule in force.
    ''' </summary>
    Public Function UpdateScheStatus() As OdbcCommand
        ' Run this before InsertSche, which adds a row with status 1, so the new row is left as
        ' the only active one. Between clsDB.beginTransaction and bCommitTransaction both
        ' statements share one transaction, and a failed statement rolls back both.
        Return cmd("UPDATE schedule SET schedule_status = 0 WHERE schedule_status = 1")
    End Function

    Public Function InsertSche(ByVal psStart As String, ByVal psEnd As String, ByVal piPeriod As Integer, ByVal psStaff As String) As OdbcCommand
        ' schedule_id is not in the column list, so the database assigns it. schedule_status is
        ' fixed at 1.
        Return cmd("INSERT INTO schedule (schedule_start_time, schedule_end_time, schedule_period, schedule_status, create_by, create_dt) VALUES (?, ?, ?, 1, ?, NOW())",
                   psStart, psEnd, piPeriod, psStaff)
    End Function

    Public Function fetchSchedule() As OdbcCommand
        Return cmd("SELECT * FROM schedule ORDER BY schedule_id")
    End Function

    Public Function insertSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        ' The twelve values follow the column list one for one, with the row's fields first and
        ' psStaff last. This statement does not clear the status of earlier schedules;
        ' UpdateScheStatus does that.
        Return cmd("INSERT INTO schedule (schedule_period, schedule_am_start_time, schedule_am_end_time, schedule_am_duty, " &
                   "schedule_pm_start_time, schedule_pm_end_time, schedule_pm_duty, schedule_night_start_time, schedule_night_end_time, " &
                   "schedule_night_duty, schedule_status, create_by, create_dt) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 1, ?, NOW())",
                   pdr("schedule_period"), pdr("schedule_am_start_time"), pdr("schedule_am_end_time"), pdr("schedule_am_duty"),
                   pdr("schedule_pm_start_time"), pdr("schedule_pm_end_time"), pdr("schedule_pm_duty"),
                   pdr("schedule_night_start_time"), pdr("schedule_night_end_time"), pdr("schedule_night_duty"), psStaff)
    End Function

    ''' <summary>
    ''' The clinic schedule in force on pdt: the latest one made by that day. The schedule is the
    ''' clinic's own, so psLocationID does not narrow it.
    ''' </summary>
    Public Function fetchSche(ByVal pdt As Date, ByVal psLocationID As String) As OdbcCommand
        ' DATE(create_dt) compares only the day part, and pdt.Date drops the time, so a schedule
        ' made later on pdt itself still counts. Ordering by schedule_id picks the last one
        ' inserted. For example, schedules 3 and 4 made on days 1 and 10 of a month give 3 for day
        ' 5. No row comes back when none had been made by that day.
        Return cmd("SELECT * FROM schedule WHERE DATE(create_dt) <= ? ORDER BY schedule_id DESC LIMIT 1", pdt.Date)
    End Function
#End Region

#Region "Keys and report headers"
    ''' <summary>
    ''' The key of that name, or every key for "".
    ''' </summary>
    Public Function GetKey(ByVal psKeyName As String) As OdbcCommand
        ' Each ? takes its own parameter, so the name is bound twice. With "" the first test is
        ' true and every key is returned. With Nothing both tests compare against NULL, so no row
        ' matches.
        Return cmd("SELECT * FROM key_setting WHERE ? = '' OR key_name = ? ORDER BY key_name", psKeyName, psKeyName)
    End Function

    Public Function UpdateKeys(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        ' key_val is written and matched by key_name; the row's other fields are ignored.
        Return cmd("UPDATE key_setting SET key_val = ?, update_by = ?, update_dt = NOW() WHERE key_name = ?", pdr("key_val"), psStaff, pdr("key_name"))
    End Function

    Public Function GetReportHeader() As OdbcCommand
        Return cmd("SELECT * FROM report_header ORDER BY header_id")
    End Function

    Public Function GetLogReportHeader() As OdbcCommand
        ' Qualifying the table with tcma_log reads from that database over the connection clsDB
        ' opens on tcma, with no ChangeDatabase needed.
        Return cmd("SELECT * FROM tcma_log.report_header ORDER BY header_id")
    End Function
#End Region

#Region "Herb recovery"
    ''' <summary>
    ''' Herbs whose English name holds psItemEngName with their recovered quantity: all of them
    ''' with pbAll, else only psHerbID.
    ''' </summary>
    Public Function fetchHerbRecovery(ByVal psHerbID As String, ByVal pbAll As Boolean, ByVal psItemEngName As String) As OdbcCommand
        ' CONCAT puts % on both sides of the name, so "" matches every non-NULL English name, and
        ' % or _ in the input act as wildcards. pbAll is sent as 1 or 0 for the ? = 1 test. For
        ' example, pbAll False with psHerbID "H01" returns only H01, and only if its name also
        ' matches.
        Return cmd("SELECT herb_id, herb_name_en, herb_name_tc, herb_stock, herb_recovery FROM herb " &
                   "WHERE herb_name_en LIKE CONCAT('%', ?, '%') AND (? = 1 OR herb_id = ?) ORDER BY herb_id",
                   psItemEngName, If(pbAll, 1, 0), psHerbID)
    End Function

    ''' <summary>
    ''' Puts each herb's recovered quantity back into its stock.
    ''' </summary>
    Public Function setHerbRecovery() As OdbcCommand
        ' herb_stock is assigned before herb_recovery is zeroed, so the stock gains the recovery
        ' amount from before the update. The WHERE skips rows whose recovery is 0 or NULL.
        Return cmd("UPDATE herb SET herb_stock = herb_stock + herb_recovery, herb_recovery = 0 WHERE herb_recovery <> 0")
    End Function
#End Region

#Region "Location and room"
    ''' <summary>
    ''' Locations with status as the display text of psLang.
    ''' </summary>
    Public Function fetchLocation(ByVal psLang As String) As OdbcCommand
        ' IndexOf gives -1 for an unknown language or Nothing, which Math.Max turns into 0. So
        ' "en" gives 2 and "fr" falls back to 0, the tc texts.
        Dim i As Integer = Math.Max(0, Array.IndexOf({"tc", "sc", "en"}, psLang))
        ' Both status texts are bound as parameters. Status 1 shows the active text, and any other
        ' value, NULL included, shows the inactive one.
        Return cmd("SELECT location_id, location_name, location_addr, location_contact_name, location_tel, location_ip_addr, " &
                   "CASE location_status WHEN 1 THEN ? ELSE ? END AS status, location_status, update_by, update_dt FROM location ORDER BY location_id",
                   sActive(i), sInactive(i))
    End Function

    ''' <summary>
    ''' Stores the name, and location_status from the status display text.
    ''' </summary>
    Public Function updateLocation(ByVal pdr As DataRow) As OdbcCommand
        ' Contains looks through the active text of all three languages, so a grid in any language
        ' maps back to 1. Any other text, "" included, writes 0. update_by is left as stored.
        Return cmd("UPDATE location SET location_name = ?, location_status = ?, update_dt = NOW() WHERE location_id = ?",
                   pdr("location_name"), If(sActive.Contains(pdr("status").ToString), 1, 0), pdr("location_id"))
    End Function

    Public Function fetchRoom(ByVal psLocationID As String) As OdbcCommand
        ' Rooms are listed for one location; the location_id column lets a new row carry it back
        ' into insertRoom.
        Return cmd("SELECT room_id, room_name, location_id FROM room WHERE location_id = ? ORDER BY room_id", psLocationID)
    End Function

    Public Function fetchMaxRoomID() As OdbcCommand
        ' MAX gives NULL when room is empty, so the caller has to handle "" before adding 1 to it.
        Return cmd("SELECT MAX(room_id) AS max_id FROM room")
    End Function

    ''' <summary>
    ''' psCreateDt and psUpdateDt are the stamps written; "" stands for now.
    ''' </summary>
    Public Function insertRoom(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psCreateDt As String, ByVal psUpdateDt As String) As OdbcCommand
        ' room_id comes from the row, and psStaff is written as both creator and updater. Both
        ' stamps come through dtStamp from the client clock.
        Return cmd("INSERT INTO room (room_id, room_name, location_id, create_by, create_dt, update_by, update_dt) VALUES (?, ?, ?, ?, ?, ?, ?)",
                   pdr("room_id"), pdr("room_name"), pdr("location_id"), psStaff, dtStamp(psCreateDt), psStaff, dtStamp(psUpdateDt))
    End Function

    ''' <summary>
    ''' psUpdateDt is the stamp written, "" for now; an update keeps the stored create_dt, so
    ''' psCreateDt is not written.
    ''' </summary>
    Public Function updateRoom(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psCreateDt As String, ByVal psUpdateDt As String) As OdbcCommand
        ' The row is matched by room_id; location_id and create_by are left as stored.
        Return cmd("UPDATE room SET room_name = ?, update_by = ?, update_dt = ? WHERE room_id = ?",
                   pdr("room_name"), psStaff, dtStamp(psUpdateDt), pdr("room_id"))
    End Function

    Public Function deleteRoom(ByVal psRoomID As String) As OdbcCommand
        Return cmd("DELETE FROM room WHERE room_id = ?", psRoomID)
    End Function
#End Region

#Region "Salary"
    Public Function fetchCMPList() As OdbcCommand
        ' Staff of type 'CMP' are listed with staff_salary_disc, the value that
        ' UpdateSalaryDiscount writes back.
        Return cmd("SELECT staff_id, staff_cmp_code, staff_name, staff_name_tc, staff_name_sc, staff_name_en, staff_salary_disc " &
                   "FROM staff WHERE staff_type = 'CMP' ORDER BY staff_id")
    End Function

    Public Function fetchCMPSalary() As OdbcCommand
        ' The inner JOIN drops salary rows whose staff row is missing. The LEFT JOINs keep rows
        ' with no matching group or item, with those name columns NULL.
        Return cmd("SELECT s.salary_id, s.staff_id, st.staff_name, s.payGrp_id, g.payGrp_item_name_tc, g.payGrp_item_name_sc, g.payGrp_item_name_en, " &
                   "s.payItem_id, i.payItem_name_tc, i.payItem_name_sc, i.payItem_name_en, i.payItem_package, s.salary_cal_method, s.salary_amt, " &
                   "s.salary_formula, s.create_by, s.create_dt, s.update_by, s.update_dt FROM salary s " &
                   "JOIN staff st ON st.staff_id = s.staff_id LEFT JOIN pay_group g ON g.payGrp_id = s.payGrp_id " &
                   "LEFT JOIN pay_item i ON i.payItem_id = s.payItem_id ORDER BY s.salary_id")
    End Function

    Public Function fetchGroupByPayItem() As OdbcCommand
        ' The inner join leaves out pay items whose group does not exist; the rows are grouped by
        ' group, then item.
        Return cmd("SELECT i.payItem_id, i.payItem_name_tc, i.payItem_name_sc, i.payItem_name_en, i.payItem_package, g.payGrp_id, " &
                   "g.payGrp_item_name_tc, g.payGrp_item_name_sc, g.payGrp_item_name_en FROM pay_item i " &
                   "JOIN pay_group g ON g.payGrp_id = i.payGrp_id ORDER BY g.payGrp_id, i.payItem_id")
    End Function

    Public Function InsertSalary(ByVal pdr As DataRow) As OdbcCommand
        ' salary_id, create_by and update_by all come from the row, so the caller fills them in
        ' before the insert. Both stamps use the server NOW().
        Return cmd("INSERT INTO salary (salary_id, staff_id, payGrp_id, payItem_id, salary_cal_method, salary_amt, salary_formula, " &
                   "create_by, create_dt, update_by, update_dt) VALUES (?, ?, ?, ?, ?, ?, ?, ?, NOW(), ?, NOW())",
                   pdr("salary_id"), pdr("staff_id"), pdr("payGrp_id"), pdr("payItem_id"), pdr("salary_cal_method"), pdr("salary_amt"),
                   pdr("salary_formula"), pdr("create_by"), pdr("update_by"))
    End Function

    Public Function UpdateSalary(ByVal pdr As DataRow) As OdbcCommand
        ' The create columns are left as stored; only update_dt is restamped.
        Return cmd("UPDATE salary SET staff_id = ?, payGrp_id = ?, payItem_id = ?, salary_cal_method = ?, salary_amt = ?, salary_formula = ?, " &
                   "update_by = ?, update_dt = NOW() WHERE salary_id = ?",
                   pdr("staff_id"), pdr("payGrp_id"), pdr("payItem_id"), pdr("salary_cal_method"), pdr("salary_amt"), pdr("salary_formula"),
                   pdr("update_by"), pdr("salary_id"))
    End Function

    Public Function DeleteSalary(ByVal psSalaryID As String) As OdbcCommand
        Return cmd("DELETE FROM salary WHERE salary_id = ?", psSalaryID)
    End Function

    Public Function UpdateSalaryDiscount(ByVal pdr As DataRow) As OdbcCommand
        ' Only the discount changes, and the staff row is matched by staff_id.
        Return cmd("UPDATE staff SET staff_salary_disc = ? WHERE staff_id = ?", pdr("staff_salary_disc"), pdr("staff_id"))
    End Function
#End Region

#Region "Doctors' schedule and order"
    ''' <summary>
    ''' Doctors: active ones unless pbAll, at psLocationID unless it is "".
    ''' </summary>
    Public Function fetchCMP(ByVal pbAll As Boolean, ByVal psLocationID As String) As OdbcCommand
        ' The location filter uses psLocationID twice, and "" skips the subquery. Any cmp_order
        ' row at the location counts here, including one whose order is -1, which fetchCmpOrder
        ' hides.
        Return cmd("SELECT staff_id, staff_cmp_code, staff_name, staff_name_tc, staff_name_sc, staff_name_en FROM staff " &
                   "WHERE staff_type = 'CMP' AND (? = 1 OR staff_status = 1) " &
                   "AND (? = '' OR staff_id IN (SELECT staff_id FROM cmp_order WHERE location_id = ?)) ORDER BY staff_id",
                   If(pbAll, 1, 0), psLocationID, psLocationID)
    End Function

    Public Function fetchCMPSchedule() As OdbcCommand
        Return cmd("SELECT * FROM cmp_schedule ORDER BY cmpSchedule_id")
    End Function

    Public Function insertCMPSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        ' cmpSchedule_id and the status come from the row, and psStaff fills both create_by and
        ' update_by.
        Return cmd("INSERT INTO cmp_schedule (cmpSchedule_id, staff_id, cmpSchedule_location_id, cmpSchedule_all, cmpSchedule_start_time, " &
                   "cmpSchedule_end_time, cmpSchedule_mon, cmpSchedule_tue, cmpSchedule_wed, cmpSchedule_thu, cmpSchedule_fri, cmpSchedule_sat, " &
                   "cmpSchedule_sun, cmpSchedule_status, create_by, create_dt, update_by, update_dt) " &
                   "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, NOW(), ?, NOW())",
                   pdr("cmpSchedule_id"), pdr("staff_id"), pdr("cmpSchedule_location_id"), pdr("cmpSchedule_all"), pdr("cmpSchedule_start_time"),
                   pdr("cmpSchedule_end_time"), pdr("cmpSchedule_mon"), pdr("cmpSchedule_tue"), pdr("cmpSchedule_wed"), pdr("cmpSchedule_thu"),
                   pdr("cmpSchedule_fri"), pdr("cmpSchedule_sat"), pdr("cmpSchedule_sun"), pdr("cmpSchedule_status"), psStaff, psStaff)
    End Function

    Public Function updateCMPSchedule(ByVal pdr As DataRow, ByVal psStaff As String) As OdbcCommand
        Return cmd("UPDATE cmp_schedule SET staff_id = ?, cmpSchedule_location_id = ?, cmpSchedule_all = ?, cmpSchedule_start_time = ?, " &
                   "cmpSchedule_end_time = ?, cmpSchedule_mon = ?, cmpSchedule_tue = ?, cmpSchedule_wed = ?, cmpSchedule_thu = ?, " &
                   "cmpSchedule_fri = ?, cmpSchedule_sat = ?, cmpSchedule_sun = ?, cmpSchedule_status = ?, update_by = ?, update_dt = NOW() " &
                   "WHERE cmpSchedule_id = ?",
                   pdr("staff_id"), pdr("cmpSchedule_location_id"), pdr("cmpSchedule_all"), pdr("cmpSchedule_start_time"),
                   pdr("cmpSchedule_end_time"), pdr("cmpSchedule_mon"), pdr("cmpSchedule_tue"), pdr("cmpSchedule_wed"), pdr("cmpSchedule_thu"),
                   pdr("cmpSchedule_fri"), pdr("cmpSchedule_sat"), pdr("cmpSchedule_sun"), pdr("cmpSchedule_status"), psStaff, pdr("cmpSchedule_id"))
    End Function

    Public Function inactiveCMPSchedule(ByVal psScheduleID As String, ByVal psStaff As String) As OdbcCommand
        ' The schedule is kept and marked inactive with status 0 rather than deleted.
        Return cmd("UPDATE cmp_schedule SET cmpSchedule_status = 0, update_by = ?, update_dt = NOW() WHERE cmpSchedule_id = ?", psStaff, psScheduleID)
    End Function

    ''' <summary>
    ''' The largest psColumn of psTable as ID; psCondition, when not "", narrows the rows.
    ''' </summary>
    Public Function fetchMaxID(ByVal psTable As String, ByVal psColumn As String, ByVal psCondition As String) As OdbcCommand
        ' Table and column names cannot be bound as ? parameters, so all three texts are joined
        ' into the SQL as they stand. For example, ("room", "room_id", "") gives SELECT
        ' MAX(room_id) AS ID FROM room, and an empty table gives NULL.
        Return cmd("SELECT MAX(" & psColumn & ") AS ID FROM " & psTable & If(psCondition = "", "", " WHERE " & psCondition))
    End Function

    Public Function fetchCmpOrder(ByVal psLocationID As String) As OdbcCommand
        ' cmp_order > -1 hides rows set to -1 or lower. Doctors sharing an order value are listed
        ' by staff_id.
        Return cmd("SELECT o.staff_id, s.staff_cmp_code, s.staff_name, o.cmp_order FROM cmp_order o JOIN staff s ON s.staff_id = o.staff_id " &
                   "WHERE o.location_id = ? AND o.cmp_order > -1 ORDER BY o.cmp_order, o.staff_id", psLocationID)
    End Function

    Public Function updateCmpOrder(ByVal psStaffID As String, ByVal piOrder As Integer, ByVal psLocationID As String, ByVal psStaff As String) As OdbcCommand
        ' The row is matched on the staff and location pair. When no row matches, nothing changes
        ' and clsDB.bExNonQuery still returns True, so the caller uses insertCmpOrder for a new
        ' pair.
        Return cmd("UPDATE cmp_order SET cmp_order = ?, update_by = ?, update_dt = NOW() WHERE staff_id = ? AND location_id = ?",
                   piOrder, psStaff, psStaffID, psLocationID)
    End Function

    Public Function insertCmpOrder(ByVal psStaffID As String, ByVal piOrder As Integer, ByVal psLocationID As String, ByVal psStaff As String) As OdbcCommand
        ' The values follow the column order (staff, location, order), not the order of the
        ' method's own parameters.
        Return cmd("INSERT INTO cmp_order (staff_id, location_id, cmp_order, update_by, update_dt) VALUES (?, ?, ?, ?, NOW())",
                   psStaffID, psLocationID, piOrder, psStaff)
    End Function
#End Region

#Region "Database backup"
    ''' <summary>
    ''' Successful backups, latest first.
    ''' </summary>
    Public Function fetchDatabaseBackup() As OdbcCommand
        ' Rows with any other status are hidden, and backups made at the same time are ordered by
        ' id.
        Return cmd("SELECT * FROM database_backup WHERE dbBackup_status = 1 ORDER BY dbBackup_dt DESC, dbBackup_id DESC")
    End Function

    Public Function insertDatabaseBackup(ByVal piStatus As Integer, ByVal psStaff As String) As OdbcCommand
        ' The given status is stored as is, with the stamp taken from the server NOW().
        Return cmd("INSERT INTO database_backup (dbBackup_status, dbBackup_dt, dbBackup_by) VALUES (?, NOW(), ?)", piStatus, psStaff)
    End Function
#End Region
End Class
