Imports System.IO
Imports DLL_Connection
Imports Xunit

''' <summary>
''' Jobs 4 to 11: switches, clinic schedule, reading and saving settings, checks and preview,
''' images, keys and report headers, herb recovery.
''' </summary>
Public Class SettingTests
    Implements IDisposable

    ''' <summary>
    ''' One clsSetting built with "tc" serves the whole class; xUnit makes a new instance of the
    ''' class for each test, so the constructor and Dispose run around every single test.
    ''' </summary>
    Private ReadOnly setting As New DLL_Setting.clsSetting("tc")

    ''' <summary>
    ''' Runs before each test: rows whose names start with test, such as test_added and test_upload,
    ''' are removed so inserts cannot clash with leftovers.
    ''' </summary>
    Public Sub New()
        ' Each test starts from the schema's setting rows.
        Exec("DELETE FROM general_setting WHERE genSet_name LIKE 'test%'")
        ' Both switches are reset to 0 so the switch test starts with the second radio button of
        ' each pair expected.
        Exec("UPDATE general_setting SET genSet_val = '0' WHERE genSet_name IN ('schedule_use', 'consult_list')")
    End Sub

    ''' <summary>
    ''' Runs after each test, even a failing one, putting back dispense_unit and backup_path, which
    ''' two tests change outside a Finally block.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Exec("UPDATE general_setting SET genSet_val = 'g' WHERE genSet_name = 'dispense_unit'")
        Exec("UPDATE general_setting SET genSet_val = '' WHERE genSet_name = 'backup_path'")
    End Sub

    <Fact>
    Public Sub ScheduleSwitchesAreReadBackAsTheCheckedButton()
        Dim rbtUse As New RadioButton, rbtNoUse As New RadioButton, rbtShow As New RadioButton, rbtNoShow As New RadioButton
        Dim dbSave As New clsDB
        ' Both switch updates go through dbSave, and the test reads them back only after
        ' bCommitTransaction succeeds.
        dbSave.beginTransaction(True, "")
        Assert.True(setting.UpdateScheduleUse(1, dbSave))
        Assert.True(setting.UpdateConsultList(1, dbSave))
        Assert.True(dbSave.bCommitTransaction(True))
        setting.GetScheduleUse(rbtUse, rbtNoUse)
        setting.GetConsultList(rbtShow, rbtNoShow)
        Assert.True(rbtUse.Checked AndAlso rbtShow.Checked)

        ' This round passes a fresh clsDB with no transaction begun, and the test expects the 0
        ' values to be saved without any commit.
        setting.UpdateScheduleUse(0, New clsDB)
        setting.UpdateConsultList(0, New clsDB)
        setting.GetScheduleUse(rbtUse, rbtNoUse)
        setting.GetConsultList(rbtShow, rbtNoShow)
        Assert.True(rbtNoUse.Checked AndAlso rbtNoShow.Checked)
    End Sub

    ''' <summary>
    ''' Saving with use 1 must leave exactly one row with schedule_status 1, the new one, and
    ''' GetMaxSchedule(0) must point at it so GetSchedule returns the values just saved.
    ''' </summary>
    <Fact>
    Public Sub SaveScheduleEndsTheOldScheduleAndStoresTheNew()
        Dim dbSave As New clsDB
        dbSave.beginTransaction(True, "")
        Assert.True(setting.SaveSchedule("09:00", "18:00", 30, 1, "tester", dbSave))
        Assert.True(dbSave.bCommitTransaction(True))
        Dim iMax As Integer = setting.GetMaxSchedule(0)
        Dim dr As DataRow = setting.GetSchedule(iMax).DataTable.Rows(0)
        Assert.Equal("09:00", dr("schedule_start_time"))
        Assert.Equal(30, dr("schedule_period"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM schedule WHERE schedule_status = 1"))

        ' With use other than 1 the schedule in force is only ended.
        Assert.True(setting.SaveSchedule("10:00", "12:00", 15, 0, "tester", New clsDB))
        ' No new row is added, so the highest id is unchanged, yet the row in force loses status
        ' 1.
        Assert.Equal(iMax, setting.GetMaxSchedule(0))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM schedule WHERE schedule_status = 1"))
    End Sub

    <Fact>
    Public Sub SavedSessionScheduleIsReadBackByDrSchedule()
        setting.fetchSchedule()
        ' Arguments are three sessions of start, end and flag, then the period and the user; the
        ' third session's flag "0" is what comes back as schedule_night_duty.
        Assert.True(setting.bSaveSchedule("09:00", "13:00", "1", "14:00", "18:00", "1", "19:00", "21:00", "0", "30", "tester", New clsDB))
        setting.fetchSchedule()
        ' The highest id is taken to be the row just saved and is passed to drSchedule as a
        ' string.
        Dim dr As DataRow = setting.drSchedule(Scalar("SELECT MAX(schedule_id) FROM schedule"))
        Assert.Equal("14:00", dr("schedule_pm_start_time"))
        Assert.Equal("0", dr("schedule_night_duty").ToString)
        ' An id that is not there gives a new empty row.
        Assert.True(IsDBNull(setting.drSchedule("99999")("schedule_id")))
    End Sub

    <Fact>
    Public Sub ValidStartEndRefusesNegativeParts()
        ' Arguments are start hour, start minute, end hour and end minute; a single negative part,
        ' like minute -1 or hour -18, gives False.
        Assert.True(setting.ValidStartEnd(9, 0, 18, 30))
        Assert.False(setting.ValidStartEnd(9, -1, 18, 0))
        Assert.False(setting.ValidStartEnd(9, 0, -18, 0))
    End Sub

    <Fact>
    Public Sub GettersGiveTheStoredSettings()
        ' Three rows are set to non-default values for this test and restored in the Finally
        ' block; every other expected value below comes from the rows already in general_setting.
        Exec("UPDATE general_setting SET genSet_val = '2' WHERE genSet_name = 'dispense_label_lang'")
        Exec("UPDATE general_setting SET genSet_val = '1.5' WHERE genSet_name = 'dispense_threshold'")
        Exec("UPDATE general_setting SET genSet_val = '1;0;1;0;1;0;1' WHERE genSet_name = 'pat_field'")
        Try
            Dim iLang As Integer, sLangSel As String = "", iMech As Integer
            setting.GetDispLabelLang(iLang, sLangSel)
            setting.GetMechineUse(iMech)
            ' The language comes back as an integer and its selection as a separate string, which
            ' CInt turns into 0 for the comparison.
            Assert.Equal({2, 0}, {iLang, CInt(sLangSel)})
            Assert.Equal(0, iMech)
            Assert.Equal(0, setting.GetPresDispenserSignature())
            Assert.Equal(0, setting.GetRecriptPrintCMPSignature())

            Dim dPack, dGram, dThre, dL, dH, dNotice As Double, iL, iH As Integer, sPort As String = ""
            setting.GetMechineSetting(dPack, dGram)
            setting.GetInaccuracySetting(dThre, iL, iH, dL, dH, sPort)
            setting.GetNoticeTime(dNotice)
            ' Only the threshold, 1.5, comes from the update above; pack 1, gram 10 and notice 5
            ' are the stored values.
            Assert.Equal({1.0, 10.0, 1.5, 5.0}, {dPack, dGram, dThre, dNotice})
            Assert.Equal("COM1", sPort)

            ' Eight fresh controls are filled in pairs; the expected values show bounds 0 and 12,
            ' 13 and 17, 18 and 64, 65 and 99.
            Dim nud = Enumerable.Range(0, 8).Select(Function(i) New NumericUpDown).ToArray()
            Dim iAge As Integer = -1
            setting.GetOtherSetting(iAge, nud(0), nud(1), nud(2), nud(3), nud(4), nud(5), nud(6), nud(7))
            Assert.Equal({0D, 12D, 13D, 17D, 18D, 64D, 65D, 99D}, nud.Select(Function(n) n.Value).ToArray())

            Dim chk = Enumerable.Range(0, 6).Select(Function(i) New CheckBox).ToArray()
            setting.getPatInfoSetting(chk(0), chk(1), chk(2), chk(3), chk(4), chk(5))
            ' Entry 2 is skipped: 1;0;1;0;1;0;1 gives entries 1, 0, 0, 1, 0, 1.
            Assert.Equal({True, False, False, True, False, True}, chk.Select(Function(c) c.Checked).ToArray())
            ' The overload without controls returns all seven entries of pat_field, including the
            ' one the checkbox overload skips.
            Assert.Equal(7, setting.getPatInfoSetting().Length)

            Dim rbtA6 As New RadioButton, rbtA7 As New RadioButton, rbtOn As New RadioButton, rbtOff As New RadioButton, rbtPD As New RadioButton, rbtDP As New RadioButton
            ' The stored size is "A6", so the A6 button is checked and the call returns True.
            Assert.True(setting.bGetPatLabelSize(rbtA6, rbtA7))
            Assert.True(rbtA6.Checked)
            setting.getMedicineSetting(rbtOn, rbtOff, rbtPD, rbtDP)
            Assert.True(rbtOff.Checked AndAlso rbtPD.Checked)
            ' Without arguments getMedicineSetting returns the get_med_use switch as a Boolean,
            ' False while it is 0.
            Assert.False(setting.getMedicineSetting())
            Assert.False(setting.getBackupImageSetting())

            ' dtGenSet and dtfetchAllSetting return the same number of rows, while the password
            ' table holds only two.
            Assert.True(setting.dtGenSet().Rows.Count > 30)
            Assert.Equal(setting.dtGenSet().Rows.Count, setting.dtfetchAllSetting().Rows.Count)
            Assert.Equal(2, setting.dtfetchpwdSetting().Rows.Count)
        Finally
            Exec("UPDATE general_setting SET genSet_val = '0' WHERE genSet_name = 'dispense_label_lang'")
            Exec("UPDATE general_setting SET genSet_val = '0.5' WHERE genSet_name = 'dispense_threshold'")
            Exec("UPDATE general_setting SET genSet_val = '1;1;1;1;1;1;1' WHERE genSet_name = 'pat_field'")
        End Try
    End Sub

    ''' <summary>
    ''' A missing row leaves its ByRef argument as it was passed: bReceipt starts True and stays
    ''' True, while bPres turns False from its stored '0'; the Finally block puts the deleted row
    ''' back with '1'.
    ''' </summary>
    <Fact>
    Public Sub GetAskSettingLeavesAnArgumentWhoseRowIsMissing()
        Exec("UPDATE general_setting SET genSet_val = '0' WHERE genSet_name = 'ask_print_pres'")
        Exec("DELETE FROM general_setting WHERE genSet_name = 'ask_print_receipt'")
        Try
            Dim bPres As Boolean = True, bReceipt As Boolean = True
            setting.GetAskSetting(bPres, bReceipt)
            Assert.False(bPres)
            Assert.True(bReceipt)
        Finally
            Exec("UPDATE general_setting SET genSet_val = '1' WHERE genSet_name = 'ask_print_pres'")
            Exec("INSERT INTO general_setting (genSet_name, genSet_val) VALUES ('ask_print_receipt', '1')")
        End Try
    End Sub

    <Fact>
    Public Sub BGetPatLabelSizeChecksA6OnlyForA6()
        ' Lowercase 'a6' does not match "A6", so the A7 button is checked instead.
        Exec("UPDATE general_setting SET genSet_val = 'a6' WHERE genSet_name = 'patient_label_size'")
        Try
            Dim rbtA6 As New RadioButton, rbtA7 As New RadioButton
            setting.bGetPatLabelSize(rbtA6, rbtA7)
            Assert.True(rbtA7.Checked)
        Finally
            Exec("UPDATE general_setting SET genSet_val = 'A6' WHERE genSet_name = 'patient_label_size'")
        End Try
    End Sub

    <Fact>
    Public Sub SavedSettingsAreReadBack()
        ' The two-argument overload saves at once; the four-argument one below runs inside dbSave
        ' and records the user.
        Assert.True(setting.UpdateSetting("tael", "dispense_unit"))
        Dim sUnit As String = ""
        setting.GetDispenseUnit(sUnit)
        Assert.Equal("tael", sUnit)

        Dim dbSave As New clsDB
        dbSave.beginTransaction(True, "")
        Assert.True(setting.UpdateSetting("g", "dispense_unit", dbSave, "tester"))
        Assert.True(setting.updateGetMedicineSetting(1, "get_med_use", dbSave))
        Dim dt As DataTable = setting.dtfetchAllSetting()
        ' Select returns the table's own rows, so editing element 0 changes dt, and bUpdateSettung
        ' must update that row and insert the added one.
        dt.Select("genSet_name = 'payment_dispense'")(0)("genSet_val") = "1"
        ' The three values fill name, value and description, the column order of the table from
        ' dtfetchAllSetting.
        dt.Rows.Add("test_added", "x", "added by the test")
        Assert.True(setting.bUpdateSettung(dt, "tester", dbSave))
        Assert.True(dbSave.bCommitTransaction(True))
        Try
            setting.GetDispenseUnit(sUnit)
            Assert.Equal("g", sUnit)
            Assert.True(setting.getMedicineSetting())
            Assert.Equal("1", Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'payment_dispense'"))
            Assert.Equal("x", setting.dtfetchAllSetting().Select("genSet_name = 'test_added'")(0)("genSet_val"))
        Finally
            Exec("UPDATE general_setting SET genSet_val = '0' WHERE genSet_name IN ('get_med_use', 'payment_dispense')")
        End Try
    End Sub

    <Fact>
    Public Sub BackupUploadAndPasswordSettingsKeepBackslashes()
        ' Each value carries backslashes, including a leading double one and a trailing single
        ' one, and must come back unchanged after saving.
        Dim dt As DataTable = setting.dtGenSet()
        dt.Select("genSet_name = 'backup_path'")(0)("genSet_val") = "D:\Backup"
        ' Two values fill name and value; bSaveDBUpload must insert this new row as well as update
        ' backup_path.
        dt.Rows.Add("test_upload", "\\srv\up")
        Assert.True(setting.bSaveDBUpload(dt, "tester"))
        Assert.Equal("D:\Backup", setting.dtGenSet().Select("genSet_name = 'backup_path'")(0)("genSet_val"))
        Assert.Equal("\\srv\up", setting.dtGenSet().Select("genSet_name = 'test_upload'")(0)("genSet_val"))

        dt = setting.dtGenSet()
        dt.Select("genSet_name = 'backup_path'")(0)("genSet_val") = "E:\Copy"
        Assert.True(setting.bSaveDBBackup(dt, "tester"))
        Assert.Equal("E:\Copy", setting.dtGenSet().Select("genSet_name = 'backup_path'")(0)("genSet_val"))

        Dim pwdt As DataTable = setting.dtfetchpwdSetting()
        pwdt.Select("genSet_name = 'pwd_min_length'")(0)("genSet_val") = "8\"
        Assert.True(setting.bSavepwdSetting1(pwdt, "tester"))
        Assert.Equal("8\", setting.dtfetchpwdSetting().Select("genSet_name = 'pwd_min_length'")(0)("genSet_val"))
        ' Puts the password minimum length back to 6.
        Exec("UPDATE general_setting SET genSet_val = '6' WHERE genSet_name = 'pwd_min_length'")
    End Sub

    <Fact>
    Public Sub BSaveDBUploadKeepsNothingWhenAStatementFails()
        ' The stored value is read first so the test can show that the backup_path update made in
        ' the same failing call was not kept.
        Dim sBefore As String = Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'backup_path'")
        Dim dt As DataTable = setting.dtGenSet()
        dt.Select("genSet_name = 'backup_path'")(0)("genSet_val") = "D:\Lost"
        ' A second row with an existing name fails its insert.
        dt.Rows.Add("dispense_unit", "x")
        ' The failed insert makes bSaveDBUpload return False as a whole.
        Assert.False(setting.bSaveDBUpload(dt, "tester"))
        Assert.Equal(sBefore, Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'backup_path'"))
    End Sub

    <Fact>
    Public Sub InputChecksAndNumberPreview()
        ' Spaces around a number are accepted; "12a" is refused and the test expects the call to
        ' raise the single caption shown.
        Assert.True(setting.ValidNumber(New TextBox With {.Text = " 12.5 "}))
        Dim bValid As Boolean = True
        Assert.Equal({"提示"}, Captions(Sub() bValid = setting.ValidNumber(New TextBox With {.Text = "12a"})))
        Assert.False(bValid)
        Assert.True(setting.validSecond(New TextBox With {.Text = "30"}))
        Assert.False(setting.validSecond(New TextBox With {.Text = "thirty"}))

        Dim txt As New TextBox With {.Text = "RX"}, chk As New CheckBox, cmb As New ComboBox With {.Text = "yyyyMMdd"}
        Dim nudZero As New NumericUpDown With {.Value = 4}, nudStart As New NumericUpDown With {.Value = 7}, lbl As New Label
        ' Prefix RX with start 7 padded to 4 digits gives RX0007; a third argument adds it and a
        ' dash in front.
        setting.GenPreview(txt, chk, cmb, nudZero, nudStart, lbl)
        Assert.Equal("RX0007", lbl.Text)
        setting.GenPreview(txt, chk, cmb, nudZero, nudStart, lbl, "1")
        Assert.Equal("1-RX0007", lbl.Text)
        chk.Checked = True
        setting.GenPreview(txt, chk, cmb, nudZero, nudStart, lbl, "1")
        ' With the box checked, today's date in the combo box's format sits between prefix and
        ' number: "1-RX" plus 8 plus 4 is 16 characters, still allowed, while "12-" makes 17.
        Assert.Equal("1-RX" & Now.ToString("yyyyMMdd") & "0007", lbl.Text)
        ' One character more than 16 shows the message instead.
        setting.GenPreview(txt, chk, cmb, nudZero, nudStart, lbl, "12")
        Assert.Equal("字串太長", lbl.Text)
    End Sub

    <Fact>
    Public Sub ImagesConvertAndFit()
        Dim bmp As New Bitmap(800, 600)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Red)
        End Using
        ' The bytes written to the stream and read back by Byte2Image keep the 800 by 600 size; a
        ' single byte gives Nothing rather than an error.
        Dim ms As MemoryStream = setting.BmpToBytes_MemStream(bmp)
        Dim img As Image = setting.Byte2Image(ms.ToArray())
        Assert.Equal(New Size(800, 600), img.Size)
        Assert.Null(setting.Byte2Image({1}))
        Assert.Equal(Imaging.ImageFormat.Bmp.Guid, setting.GetEncoder(Imaging.ImageFormat.Bmp).FormatID)
        Dim bytes() As Byte = setting.ConvertToByteArray(bmp)
        ' FF D8 is the JPEG start marker, so ConvertToByteArray writes JPEG data.
        Assert.Equal("FF-D8", BitConverter.ToString(bytes, 0, 2))

        ' Shrinks to the box keeping its shape, and never enlarges.
        Dim pic As New PictureBox With {.Width = 200, .Height = 200}
        setting.AutosizeImage(ms, pic)
        ' 200/800 is 0.25, and 600 times 0.25 gives 150, so the result is 200 by 150.
        Assert.Equal(New Size(200, 150), pic.Image.Size)
        Dim sFile As String = Path.GetTempFileName()
        Dim small As New Bitmap(100, 80)
        small.Save(sFile, Imaging.ImageFormat.Png)
        ' The stream is closed by Using before the temp file is deleted; the 100 by 80 image is
        ' smaller than the box, so it keeps its size while the given size mode is set.
        Using fs As New FileStream(sFile, FileMode.Open)
            setting.AutosizeImage(fs, pic, PictureBoxSizeMode.Zoom)
        End Using
        Assert.Equal(New Size(100, 80), pic.Image.Size)
        Assert.Equal(PictureBoxSizeMode.Zoom, pic.SizeMode)
        File.Delete(sFile)

        ' 800x600 into 100x100 is drawn 100x75, centred on white.
        Dim fixedBmp As Bitmap = setting.FixedSize(bmp, 100, 100)
        Assert.Equal(New Size(100, 100), fixedBmp.Size)
        ' 600 times 100/800 is 75 rows high, so the picture starts 12.5 rows down and row 5 is
        ' white border while the centre is red.
        Assert.Equal(Color.White.ToArgb, fixedBmp.GetPixel(50, 5).ToArgb)
        Assert.Equal(Color.Red.ToArgb, fixedBmp.GetPixel(50, 50).ToArgb)
    End Sub

    <Fact>
    Public Sub KeysAreReadAndWrittenBackAndReportHeadersRead()
        ' Both tables, and the report_header in the tcma_log schema, are emptied and seeded so
        ' counts and values are fixed.
        Exec("DELETE FROM key_setting")
        Exec("INSERT INTO key_setting (key_name, key_val) VALUES ('alpha', 'A1'), ('beta', 'B1')")
        Exec("DELETE FROM report_header")
        Exec("INSERT INTO report_header (header_tc, header_sc, header_en) VALUES ('診所', '诊所', 'Clinic')")
        Exec("DELETE FROM tcma_log.report_header")
        Exec("INSERT INTO tcma_log.report_header (header_tc, header_sc, header_en) VALUES ('日誌', '日志', 'Log')")

        Assert.Equal("A1", setting.GetKey("alpha").DataView(0)("key_val"))
        ' An empty name returns every key row; bKeysUpdate must write the edited values back in
        ' the same row order.
        Dim dt As DataTable = setting.GetKey("").DataTable
        Assert.Equal(2, dt.Rows.Count)
        dt.Rows(0)("key_val") = "A2"
        dt.Rows(1)("key_val") = "B2"
        Assert.True(setting.bKeysUpdate(dt, "tester"))
        Assert.Equal("A2,B2", String.Join(",", setting.GetKey("").DataTable.Rows.Cast(Of DataRow).Select(Function(r) r("key_val"))))

        Assert.Equal("Clinic", setting.GetReportHeader().DataView(0)("header_en"))
        Assert.Equal("Log", setting.GetLogReport().DataView(0)("header_en"))
    End Sub

    <Fact>
    Public Sub HerbRecoveryIsListedAndPutBackIntoStock()
        Exec("DELETE FROM herb")
        ' Columns are id, English name, Chinese name, stock and recovery amount.
        Exec("INSERT INTO herb VALUES ('H1', 'Ginseng', '人參', 10, 2.5), ('H2', 'Licorice', '甘草', 5, 0), ('H3', 'Red Ginseng', '紅參', 1, 1)")
        ' "ginseng" in lower case matches Ginseng and Red Ginseng, so the search ignores case.
        Assert.Equal(2, setting.dvHerbRecovery("ginseng").Count)
        Dim dt As New DataTable
        setting.daHerbRecovery("H3", "Ginseng").Fill(dt)
        Assert.Equal("紅參", dt.Rows.Cast(Of DataRow).Single()("herb_name_tc"))

        Assert.True(setting.bHerbRecovery())
        ' Recovery is added to stock, 10 plus 2.5 giving 12.50, 5 plus 0 giving 5.00 and 1 plus 1
        ' giving 2.00, and every recovery amount is then zeroed.
        Assert.Equal("12.50,5.00,2.00", String.Join(",", New clsDB("SELECT herb_stock FROM herb ORDER BY herb_id").DataTable.Rows.Cast(Of DataRow).Select(Function(r) r(0))))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM herb WHERE herb_recovery <> 0"))
    End Sub
End Class
