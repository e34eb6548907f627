Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SevenZip
Imports System.Drawing.Drawing2D

''' <summary>
''' One instance serves one screen language, fixed when it is created, and keeps the loaded tables
''' of the location, room and schedule editors between calls, so the same instance must be used from
''' fetch through save.
''' </summary>
Public Class clsSetting
    ''' <summary>
    ''' Shared reader for the single-value Get* methods. GetSchedule, GetKey and GetReportHeader
    ''' replace it with a clsDB loaded by their own query, so later Get* calls run through that
    ''' replaced object.
    ''' </summary>
    Private db As New DLL_Connection.clsDB
    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Chooses the message and column header texts. "sc" and "en" have their own texts; most Select
    ''' Case blocks send any other value to the traditional Chinese ("tc") text, but fetchLocation,
    ''' fetchRoom and fetchCMP have no Case Else and do nothing for other values.
    ''' </summary>
    Private msLang As String = "tc"
    ''' <summary>
    ''' Archive password chosen in the constructor. It encrypts the backup zip and is needed again
    ''' to open it for validation and recovery, so a backup only restores on an installation whose
    ''' registry Owner resolves to the same entry.
    ''' </summary>
    Private sPWD As String = ""
    ''' <summary>
    ''' Refreshed from clsMail.getSMTPConfig at the start of every bDatabaseBackup call, and checked
    ''' before each notification mail that the backup sends.
    ''' </summary>
    Private isSendMail As Boolean = False
    Private clsMail As New clsMail()
    Private clsOther As New DLL_Others.clsOther

    ''' <summary>
    ''' Maps owner names to archive passwords, then reads the Owner value from the registry key
    ''' under HKEY_LOCAL_MACHINE. When the key is missing, the value is empty, the value is not one
    ''' of the map's keys, or reading throws (the error is logged), owner stays "General". The
    ''' parameter has the same name as the field, which is why the field is set through Me at the
    ''' end.
    ''' </summary>
    Public Sub New(ByVal msLang As String)
        Dim passwords As New Dictionary(Of String, String)

        ' Each entry pairs an owner name with the password used for that installation's backup
        ' archives; the key must match the registry Owner text exactly.
        passwords.Add("General", "<GENERAL_ARCHIVE_PASSWORD>")
        passwords.Add("CYSALIX", "<CYSALIX_ARCHIVE_PASSWORD>")

        Dim owner As String = "General"

        Try

            '利用Registry來製作一個可寄存Owner的地方
            'Owner寄存在Registry之後，可以在入到setting時，get出來
            '有一個彈出的視窗，一開始未有User Account的時候，只可以輸入Owner(在Reg.有)
            Dim reg As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FendaNex Informatics Limited\TCMA")

            ' OpenSubKey returns Nothing when the key does not exist, and then the default owner
            ' is kept without reading a value.
            If reg IsNot Nothing Then
                Dim obj As String = reg.GetValue("Owner", "")

                ' Example: Owner "CYSALIX" selects that entry; Owner "" or an unlisted name leaves
                ' owner as "General". ContainsKey is case-sensitive here because the dictionary
                ' uses the default comparer.
                If obj <> "" AndAlso passwords.ContainsKey(obj) Then
                    owner = obj
                End If

                reg.Close()
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

        ' This lookup cannot miss, because owner is either "General" or a name that ContainsKey
        ' has just confirmed.
        sPWD = passwords(owner)

        Me.msLang = msLang
    End Sub

    ''' <summary>
    ''' Checks rbtUse when the stored value equals 1 and rbtNoUse for any other value, including 0.
    ''' When the query throws, the error is logged and neither button is changed.
    ''' </summary>
    Public Sub GetScheduleUse(ByVal rbtUse As RadioButton, ByVal rbtNoUse As RadioButton)
        Try
            If db.sExReader(clsSQL.GetScheduleUse, "genSet_val") = 1 Then
                rbtUse.Checked = True
            Else
                rbtNoUse.Checked = True
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Retrieve consult list setting
    ''' </summary>
    ''' <param name="rbtShow">Show consult list radio button</param>
    ''' <param name="rbtNoShow">No show consult list radio button</param>
    Public Sub GetConsultList(ByVal rbtShow As RadioButton, ByVal rbtNoShow As RadioButton)
        Try
            ' Same pattern as GetScheduleUse: a stored 1 checks rbtShow, anything else checks
            ' rbtNoShow, and an exception is logged and leaves both buttons as they were.
            If db.sExReader(clsSQL.GetConsultList, "genSet_val") = 1 Then
                rbtShow.Checked = True
            Else
                rbtNoShow.Checked = True
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Get Schedule Maximum Schedule ID 
    ''' </summary>
    Public Function GetMaxSchedule(ByRef iMaxSchedule As Integer) As Integer
        ' IIf evaluates both of its branches, so the max_schedule_id query runs twice in every
        ' call. An empty result becomes 0; otherwise the value read is converted to Integer on
        ' return. The ByRef argument is not assigned, so callers must use the return value.
        Return IIf(db.sExReader(clsSQL.GetMaxSchedule(), "max_schedule_id") = "", 0, db.sExReader(clsSQL.GetMaxSchedule(), "max_schedule_id"))
    End Function

    ''' <summary>
    ''' Get Schedule data form database.
    ''' </summary>
    ''' <returns>A clsdb object of schedule which retrieved from DB.</returns>
    Public Function GetSchedule(ByVal iMaxID As Integer) As DLL_Connection.clsDB
        ' Replaces the shared db field with a clsDB loaded by this query and returns that same
        ' object, so the caller and the later Get* methods share it.
        db = New DLL_Connection.clsDB(clsSQL.GetSchedule(iMaxID))
        Return db
    End Function

    ''' <summary>
    ''' Update Schedule consult list Use setting
    ''' </summary>
    ''' <param name="iShow">Schedule consult list Use setting</param>
    Public Function UpdateConsultList(ByVal iShow As Integer, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Runs on the caller's dbSave, not the shared db, so it joins whatever connection or
            ' transaction the caller has open there. A False from bExNonQuery or an exception
            ' (which is logged) both give False.
            If Not dbSave.bExNonQuery(clsSQL.UpdateConsultList(iShow), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Update Schedule Use setting
    ''' </summary>
    ''' <param name="iUse">Schedule Use setting</param>
    Public Function UpdateScheduleUse(ByVal iUse As Integer, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Same pattern as UpdateConsultList, on the caller's dbSave, for the schedule Use
            ' flag.
            If Not dbSave.bExNonQuery(clsSQL.UpdateScheduleUse(iUse), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Update schedule status.
    ''' </summary>
    Public Function UpdateStatus(ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Runs clsSQL.UpdateScheStatus on dbSave. SaveSchedule calls it first in both
            ' branches, before any new schedule is inserted.
            If Not dbSave.bExNonQuery(clsSQL.UpdateScheStatus, True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Insert a new schedule.
    ''' </summary>
    ''' <param name="sStart">schedule start time</param>
    ''' <param name="sEnd">schedule ebd time</param>
    ''' <param name="iPeriod">schedule period</param>
    ''' <param name="sStaffName">schdule staff name</param>
    Public Function InsertSche(ByVal sStart As String, ByVal sEnd As String, ByVal iPeriod As Integer, ByVal sStaffName As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Inserts one schedule row built from the start and end strings, period and staff
            ' name. Any failure, reported or thrown, gives False.
            If Not dbSave.bExNonQuery(clsSQL.InsertSche(sStart, sEnd, iPeriod, sStaffName), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Save schedule data.
    ''' </summary>
    ''' <param name="sStart">String of schedule start time</param>
    ''' <param name="sEnd">String of schedule end start</param>
    ''' <param name="iPeriod">Integer of schedule period</param>
    ''' <param name="iUse">Integer of schdule use value</param>
    ''' <param name="sStaffName">String of schedule staff name</param>
    ''' <returns>Boolean: True if save successed; False if failed</returns>
    Public Function SaveSchedule(ByVal sStart As String, ByVal sEnd As String, ByVal iPeriod As Integer, ByVal iUse As Integer, ByVal sStaffName As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' With iUse = 1 the status update runs and then a new schedule is inserted; with any
            ' other value only the status update runs. VB's Or does not short-circuit, so
            ' InsertSche still runs when UpdateStatus fails, and the result is False if either
            ' step fails.
            If iUse = 1 Then
                If Not UpdateStatus(dbSave) Or Not InsertSche(sStart, sEnd, iPeriod, sStaffName, dbSave) Then Return False
            Else
                If Not UpdateStatus(dbSave) Then Return False
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validate if schdule start time and end time is vaild.
    ''' </summary>
    ''' <param name="iStartHr">Integer of schdule start time hour</param>
    ''' <param name="iStartMin">Integer of schedule start time minuti</param>
    ''' <param name="iEndHr">Integer of schedule end time hour</param>
    ''' <param name="iEndMin">Integer of schedule end time munite></param>
    ''' <returns>
    ''' False: if schedule start time or end time is invaild
    ''' True: if schedule start time or end time is valid
    ''' </returns>
    Public Function ValidStartEnd(ByVal iStartHr As Integer, ByVal iStartMin As Integer, ByVal iEndHr As Integer, ByVal iEndMin As Integer)
        ' Checks only the sign of each of the four parts and never compares start with end, so
        ' (18, 0, 9, 0) returns True and (-1, 0, 9, 0) returns False. No return type is declared,
        ' so the Boolean comes back boxed as Object.
        Try
            ' If the start time hour and minutes invaild then return false
            If iStartHr < 0 Or iStartMin < 0 Then
                Return False
            End If

            If iEndHr < 0 Or iEndMin < 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decodes image bytes with GDI+. The MemoryStream is not disposed because an image from
    ''' Image.FromStream needs its stream for its whole life. Any exception, including a Nothing
    ''' array or undecodable bytes, gives Nothing without logging.
    ''' </summary>
    Public Function Byte2Image(ByVal ByteArr() As Byte) As Image
        Try
            ' GetUpperBound(0) > 0 means at least two bytes, so a one-byte array gives Nothing
            ' without any decode attempt.
            If ByteArr.GetUpperBound(0) > 0 Then
                Dim ms As New MemoryStream(ByteArr)
                Return Image.FromStream(ms)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get dispense_label_lang and dispense_label_lang_selection
    ''' </summary>
    ''' <param name="iDispLabelLang">General_setting dispense_label_lang value</param>
    ''' <param name="iDispLabelLangSelection">General_setting dispense_label_lang_selection value</param>
    Public Sub GetDispLabelLang(ByRef iDispLabelLang As Integer, ByRef iDispLabelLangSelection As String)
        ' IIf runs each query twice. An empty dispense_label_lang becomes 0; otherwise the text is
        ' converted to Integer when assigned to the ByRef argument, and non-numeric text throws to
        ' the caller because there is no Try here.
        iDispLabelLang = IIf(db.sExReader(clsSQL.GetSetting("dispense_label_lang"), "genSet_val").ToString = "", 0, db.sExReader(clsSQL.GetSetting("dispense_label_lang"), "genSet_val").ToString)
        ' The selection output is a String, so an empty stored value arrives as "0", while a
        ' non-empty value is passed through as read.
        iDispLabelLangSelection = IIf(db.sExReader(clsSQL.GetSetting("dispense_label_lang_selection"), "genSet_val").ToString = "", 0, db.sExReader(clsSQL.GetSetting("dispense_label_lang_selection"), "genSet_val"))
    End Sub

    ''' <summary>
    ''' Get packing machine installed setting
    ''' </summary>
    ''' <param name="iMechineUse">General_setting packing_machine_installed value</param>
    Public Sub GetMechineUse(ByRef iMechineUse As Integer)
        ' No empty-value handling and no Try: the value is converted to Integer on assignment, and
        ' a conversion failure reaches the caller.
        iMechineUse = db.sExReader(clsSQL.GetSetting("packing_machine_installed"), "genSet_val")
    End Sub

    ''' <summary>
    ''' Print Pres Use
    ''' </summary>
    Public Function GetPresDispenserSignature() As Integer
        ' Returns the pres_dispenser_sign value converted to Integer; like the other Get* readers
        ' it has no Try, so a bad value throws to the caller.
        Return db.sExReader(clsSQL.GetSetting("pres_dispenser_sign"), "genSet_val")
    End Function

    ''' <summary>
    ''' RecriptPrint Use
    ''' </summary>
    Public Function GetRecriptPrintCMPSignature() As Integer
        Return db.sExReader(clsSQL.GetSetting("PrintRecript_CMPSignature"), "genSet_val")
    End Function


    ''' <summary>
    ''' Get packing_per_time and packing_weight_per_pack
    ''' </summary>
    ''' <param name="dPack">General_setting packing_per_time value</param>
    ''' <param name="dGram">General_setting packing_weight_per_pack value</param>
    Public Sub GetMechineSetting(ByRef dPack As Double, ByRef dGram As Double)
        ' Two separate queries on the shared db, each converted to Double on assignment. Both
        ' outputs are ByRef and are set even when the caller only needs one of them.
        dPack = db.sExReader(clsSQL.GetSetting("packing_per_time"), "genSet_val")
        dGram = db.sExReader(clsSQL.GetSetting("packing_weight_per_pack"), "genSet_val")
    End Sub

    ''' <summary>
    ''' Rtrieve inaccuracy setting from db
    ''' </summary>
    ''' <param name="dGram">dispense_threshold setting</param>
    ''' <param name="iLMethod">dispense_less_thre_method setting</param>
    ''' <param name="iHMethod">dispense_large_thre_method setting</param>
    ''' <param name="dLQty">dispense_true_increase setting</param>
    ''' <param name="dHQty">dispense_false_increase setting</param>
    Public Sub GetInaccuracySetting(ByRef dGram As Double, ByRef iLMethod As Integer, ByRef iHMethod As Integer, ByRef dLQty As Double, ByRef dHQty As Double, ByRef sCOMPort As String)
        ' Six independent single-value queries fill the ByRef outputs in order. sCOMPort takes the
        ' balance_port text unchanged. A conversion failure stops at that point, so the outputs
        ' before it are already updated.
        dGram = db.sExReader(clsSQL.GetSetting("dispense_threshold"), "genSet_val")
        iLMethod = db.sExReader(clsSQL.GetSetting("dispense_less_thre_method"), "genSet_val")
        iHMethod = db.sExReader(clsSQL.GetSetting("dispense_large_thre_method"), "genSet_val")
        dLQty = db.sExReader(clsSQL.GetSetting("dispense_true_increase"), "genSet_val")
        dHQty = db.sExReader(clsSQL.GetSetting("dispense_false_increase"), "genSet_val")
        sCOMPort = db.sExReader(clsSQL.GetSetting("balance_port"), "genSet_val")
    End Sub

    ''' <summary>
    ''' retrieve notice time setting from db
    ''' </summary>
    ''' <param name="pdNotice">notice time setting of genSet</param>
    Public Sub GetNoticeTime(ByRef pdNotice As Double)
        ' Converts dispense_notice to Double on assignment; an empty or non-numeric value throws
        ' to the caller.
        pdNotice = db.sExReader(clsSQL.GetSetting("dispense_notice"), "genSet_val")
    End Sub

    ''' <summary>
    ''' Retrieve dispense unit from db
    ''' </summary>
    ''' <param name="psDispUnit">g or tael</param>
    Public Sub GetDispenseUnit(ByRef psDispUnit As String)
        ' Passes the stored dispense_unit text through without checking which unit it names.
        psDispUnit = db.sExReader(clsSQL.GetSetting("dispense_unit"), "genSet_val")
    End Sub

    ''' <summary>
    ''' Save setting to DB
    ''' </summary>
    ''' <param name="sVal">Setting value</param>
    ''' <param name="sName">Setting name</param>
    ''' <returns>Boolean: True: if save successed; False: if save failed</returns>
    Public Function UpdateSetting(ByVal sVal As String, ByVal sName As String) As Boolean
        Try
            ' Uses the shared db field and an empty staff argument. Callers that need a specific
            ' connection, or want the change recorded against a staff name, use the overload that
            ' takes dbSave.
            If Not db.bExNonQuery(clsSQL.UpdateSetting(sVal, sName, ""), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Save setting to DB
    ''' </summary>
    ''' <param name="sVal">Setting value</param>
    ''' <param name="sName">Setting name</param>
    ''' <returns>Boolean: True: if save successed; False: if save failed</returns>
    Public Function UpdateSetting(ByVal sVal As String, ByVal sName As String, ByVal dbSave As DLL_Connection.clsDB, Optional ByVal psStaff As String = "") As Boolean
        Try
            ' Same update as the two-argument overload, but on the caller's dbSave and with the
            ' optional staff name passed to clsSQL.UpdateSetting.
            If Not dbSave.bExNonQuery(clsSQL.UpdateSetting(sVal, sName, psStaff), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Valid input data is numeric or not
    ''' </summary>
    ''' <param name="txtbox">Input text box</param>
    ''' <returns>
    ''' False: if data enter is not numeric
    ''' True: if data enter is numeric
    ''' </returns>
    Public Function ValidNumber(ByVal txtbox As TextBox) As Boolean
        Try

            ' The text is trimmed, then parsed with Double.TryParse under the current culture.
            ' Example: " 12.5 " gives True; "abc" or "" moves focus back to the box, shows the
            ' message in the screen language and gives False.
            Dim sInput As String = txtbox.Text.Trim
            Dim iNum As Double = 0

            ' Check the value is numeric
            If Not Double.TryParse(sInput, iNum) Then
                txtbox.Focus()
                ' Message text follows msLang: "sc" simplified, "en" English, and any other value
                ' traditional Chinese.
                Select Case msLang
                    Case "sc"
                        MsgBox("输入错误", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("輸入錯誤", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensure input is numeric
    ''' </summary>
    ''' <param name="txtbox">Input text box</param>
    ''' <returns>
    ''' False: if data enter is not numeric
    ''' True: if data enter is numeric
    ''' </returns>
    Public Function validSecond(ByVal txtbox As TextBox) As Boolean
        Try

            ' Same numeric test as ValidNumber, but with no trim, no focus change and no message,
            ' for checks that must stay silent.
            Dim sInput As String = txtbox.Text
            Dim iNum As Double = 0

            ' Check the value is numeric
            If Double.TryParse(sInput, iNum) Then Return True

            Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Retrieve other setting
    ''' </summary>
    ''' <param name="piShowAge">show best use until age</param>
    Public Sub GetOtherSetting(ByRef piShowAge As Integer, ByVal pnudGrpAFm As NumericUpDown, ByVal pnudGrpATo As NumericUpDown, _
                               ByVal pnudGrpBFm As NumericUpDown, ByVal pnudGrpBTo As NumericUpDown, ByVal pnudGrpCFm As NumericUpDown, _
                               ByVal pnudGrpCTo As NumericUpDown, ByVal pnudGrpDFm As NumericUpDown, ByVal pnudGrpDTo As NumericUpDown)
        ' Fills piShowAge and the eight age-group bounds. There is no Try, so a failed query or
        ' conversion throws to the caller.
        Dim dbAskPres As New DLL_Connection.clsDB(clsSQL.GetSetting("ask_print_pres"))
        If dbAskPres.DataTable.Select("genSet_name = 'ask_print_pres'").Length > 0 Then piShowAge = dbAskPres.DataTable.Select("genSet_name = 'ask_print_pres'")(0)("genSet_val").ToString
        ' piShowAge ends up holding the pres_show_age value, because this assignment comes after
        ' the ask_print_pres read.
        piShowAge = db.sExReader(clsSQL.GetSetting("pres_show_age"), "genSet_val")

        ' Rtrieve Patients Age Setting
        pnudGrpAFm.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpA_frm"), "genSet_val")
        ' Each group boundary is written straight into a NumericUpDown. A stored value outside
        ' that control's Minimum..Maximum makes Value throw ArgumentOutOfRangeException, which
        ' propagates, leaving the earlier controls already updated.
        pnudGrpATo.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpA_to"), "genSet_val")
        pnudGrpBFm.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpB_frm"), "genSet_val")
        pnudGrpBTo.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpB_to"), "genSet_val")
        pnudGrpCFm.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpC_frm"), "genSet_val")
        pnudGrpCTo.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpC_to"), "genSet_val")
        pnudGrpDFm.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpD_frm"), "genSet_val")
        pnudGrpDTo.Value = db.sExReader(clsSQL.GetSetting("pres_age_grpD_to"), "genSet_val")
    End Sub

    ''' <summary>
    ''' Retrieve ask print pres and print receipt setting from db
    ''' </summary>
    ''' <param name="pbAskPres">Ask print pres</param>
    ''' <param name="pbAskReceipt">Ask print Receipt</param>
    Public Sub GetAskSetting(ByRef pbAskPres As Boolean, ByRef pbAskReceipt As Boolean)
        ' The local db shadows the shared field, so these queries do not replace the object the
        ' other Get* methods use. Each flag is assigned only when its setting row exists;
        ' otherwise the caller's current value stays.
        Dim db As New DLL_Connection.clsDB(clsSQL.GetSetting("ask_print_pres"))

        ' The string is compared with the number 1 under VB conversion rules: "1" gives True, "0"
        ' gives False, and non-numeric text throws because there is no Try.
        If db.DataTable.Select("genSet_name = 'ask_print_pres'").Length > 0 Then
            If db.DataTable.Select("genSet_name = 'ask_print_pres'")(0)("genSet_val").ToString = 1 Then
                pbAskPres = True
            Else
                pbAskPres = False
            End If
        End If

        ' A second query loads ask_print_receipt into the same local variable; the presence check
        ' and 1/other mapping repeat the ask_print_pres pattern.
        db = New DLL_Connection.clsDB(clsSQL.GetSetting("ask_print_receipt"))

        If db.DataTable.Select("genSet_name = 'ask_print_receipt'").Length > 0 Then
            If db.DataTable.Select("genSet_name = 'ask_print_receipt'")(0)("genSet_val").ToString = 1 Then
                pbAskReceipt = True
            Else
                pbAskReceipt = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get keys data form DB.
    ''' </summary>
    ''' <param name="sKeyName">Key name except return all key data</param>
    ''' <returns>A clsdb object of key retrieved from DB.</returns>
    Public Function GetKey(ByVal sKeyName As String) As DLL_Connection.clsDB
        ' Replaces the shared db field, like GetSchedule, and returns it; the key-name argument is
        ' passed straight to clsSQL.GetKey.
        db = New DLL_Connection.clsDB(clsSQL.GetKey(sKeyName))
        Return db
    End Function

    ''' <summary>
    ''' Generate the text in preview.
    ''' </summary>
    ''' <param name="txtHeader">Header control for data input</param>
    ''' <param name="chkUseFormat">Check box control for identify include date time or not</param>
    ''' <param name="cmbDTFormat">Combo box formate control for date time</param>
    ''' <param name="nubZero">number up downnumber of zero</param>
    ''' <param name="nubStart">number up down start number</param>
    ''' <param name="lblPreview">Output preview string</param>
    Public Sub GenPreview(ByVal txtHeader As TextBox, ByVal chkUseFormat As CheckBox, ByVal cmbDTFormat As ComboBox, _
                            ByVal nubZero As NumericUpDown, ByVal nubStart As NumericUpDown, ByRef lblPreview As Label, Optional ByVal slocationId As String = "")
        ' Builds a sample number as [location-]header[current date/time formatted with the combo
        ' text]start, with start left-padded with "0" to nubZero characters. Example with no date
        ' format: location "A1", header "RX", zeros 5, start 12 gives "A1-RX00012". PadLeft sets a
        ' total width, so start 123456 with zeros 4 stays "123456".
        Dim sTxt As String = ""
        If chkUseFormat.Checked = True Then
            If slocationId = "" Then
                ' Format(Now(), cmbDTFormat.Text) applies the combo text as a .NET date format
                ' string, so the preview uses the moment GenPreview runs.
                sTxt = txtHeader.Text + Format(Now(), cmbDTFormat.Text) + nubStart.Value.ToString.PadLeft(Convert.ToInt32(nubZero.Value), "0")
            Else
                sTxt = slocationId + "-" + txtHeader.Text + Format(Now(), cmbDTFormat.Text) + nubStart.Value.ToString.PadLeft(Convert.ToInt32(nubZero.Value), "0")
            End If
        Else
            If slocationId = "" Then
                sTxt = txtHeader.Text + nubStart.Value.ToString.PadLeft(Convert.ToInt32(nubZero.Value), "0")
            Else
                sTxt = slocationId + "-" + txtHeader.Text + nubStart.Value.ToString.PadLeft(Convert.ToInt32(nubZero.Value), "0")
            End If
        End If

        ' Results longer than 16 characters are not shown; the label gets a language-specific
        ' "text too long" message instead, so callers reading lblPreview.Text must not treat it as
        ' the generated value.
        If sTxt.Length > 16 Then
            Select Case msLang
                Case "sc"
                    lblPreview.Text = "字串太长"
                Case "en"
                    lblPreview.Text = "Text Too Long"
                Case Else
                    lblPreview.Text = "字串太長"
            End Select
        Else
            lblPreview.Text = sTxt
        End If
    End Sub

    ''' <summary>
    ''' Retrieving Report header in all language.
    ''' </summary>
    ''' <returns>Report header in all format</returns>
    Public Function GetReportHeader() As DLL_Connection.clsDB
        db = New DLL_Connection.clsDB(clsSQL.GetReportHeader())
        Return db
    End Function

    ''' <summary>
    ''' Change bmp to Byte array
    ''' </summary>
    ''' <param name="bmp">Image</param>
    ''' <returns>MemoryStream</returns>
    Public Function BmpToBytes_MemStream(ByVal bmp As Bitmap) As MemoryStream
        ' JPEG-encodes the bitmap at the default quality. After Save the stream's Position is at
        ' its end, so a reader that reads from the current position must rewind first.
        Dim ms As New MemoryStream
        bmp.Save(ms, Imaging.ImageFormat.Jpeg)
        Return ms
    End Function

    Public Function ConvertToByteArray(ByVal value As Bitmap) As Byte()
        ' Looks up the JPEG codec by format GUID so Save can take an explicit quality parameter,
        ' which the plain ImageFormat overload of Save does not accept.
        Dim jpgEncoder As Imaging.ImageCodecInfo = GetEncoder(Imaging.ImageFormat.Jpeg)
        Dim myEncoder As Imaging.Encoder = Imaging.Encoder.Quality
        Dim myEncoderParameters As New Imaging.EncoderParameters(1)
        ' Quality 50 trades image detail for a smaller array. The value is passed as a Long
        ' literal because the GDI+ Quality parameter is a 64-bit integer.
        Dim myEncoderParameter As New Imaging.EncoderParameter(myEncoder, 50L)
        myEncoderParameters.Param(0) = myEncoderParameter

        ' ToArray copies the bytes out before Using disposes the stream, so the returned array
        ' stays valid.
        Using imgStream As New MemoryStream()
            value.Save(imgStream, jpgEncoder, myEncoderParameters)
            Return imgStream.ToArray()
        End Using
    End Function

    Public Function GetEncoder(ByVal format As Imaging.ImageFormat) As Imaging.ImageCodecInfo
        ' Searches the installed decoders and returns the first whose FormatID equals the format's
        ' Guid, or Nothing when none matches. For built-in formats such as JPEG, the decoder and
        ' encoder share that FormatID.
        Dim codecs() As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageDecoders()

        Dim codec As Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Autosize picturebox
    ''' </summary>
    ''' <param name="ImageStream">Inputimage stream</param>
    ''' <param name="picBox">Picturebox for display</param>
    Public Sub AutosizeImage(ByVal ImageStream As MemoryStream, ByVal picBox As PictureBox, Optional ByVal pSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.CenterImage)
        ' Shows a stream's image in a PictureBox, shrinking it proportionally only when it is
        ' larger than the box. Example: an 800x600 image in a 400x400 box gives x_scale 2 and
        ' y_scale 1.5, so scale 2 produces 400x300; a 300x200 image is copied at 300x200 and
        ' centred by the default CenterImage mode. Errors are logged and leave the box empty.
        Try
            picBox.Image = Nothing
            picBox.SizeMode = pSizeMode

            ' The image is redrawn into a new Bitmap so that the displayed result no longer
            ' depends on imgSrc or its stream, which lets imgSrc be disposed before display.
            Dim imgSrc As Bitmap = Image.FromStream(ImageStream)
            ' Make a bitmap for the result.
            Dim Result As Bitmap

            ' Make a Graphics object for the result Bitmap.
            Dim Graphic As Graphics

            ' Calculate the scaling factor.
            Dim x_scale As Double = imgSrc.Width / picBox.Width
            Dim y_scale As Double = imgSrc.Height / picBox.Height

            ' Using the larger of the two ratios makes both dimensions fit; dividing by the
            ' smaller one would leave the other side larger than the box.
            If x_scale > 1 Or y_scale > 1 Then
                Dim scale As Double
                If x_scale > y_scale Then
                    scale = x_scale
                Else
                    scale = y_scale
                End If
                ' CInt rounds to the nearest integer (ties to even), so a dimension can differ
                ' from the exact quotient by up to half a pixel.
                Result =
                    New Bitmap(CInt(imgSrc.Width / scale),
                        CInt(imgSrc.Height / scale))

                ' Copy the source image into the Result Bitmap.
                If imgSrc.HorizontalResolution > 0 Then Result.SetResolution(imgSrc.HorizontalResolution, imgSrc.VerticalResolution)

                ' Copies the source DPI only when it reports a positive horizontal resolution,
                ' then draws the whole source rectangle into the scaled destination with bicubic
                ' interpolation.
                Graphic = Graphics.FromImage(Result)
                Graphic.InterpolationMode =
                    InterpolationMode.HighQualityBicubic
                Graphic.DrawImage(imgSrc,
                    New Rectangle(0, 0,
                        CInt(imgSrc.Width / scale),
                        CInt(imgSrc.Height / scale)),
                    0, 0, imgSrc.Width, imgSrc.Height,
                    GraphicsUnit.Pixel)
                Graphic.Dispose()

            Else
                ' Make the result Bitmap.
                Result =
                    New Bitmap(imgSrc.Width, imgSrc.Height)
                ' Copy the source image into the Result Bitmap.
                If imgSrc.HorizontalResolution > 0 Then Result.SetResolution(imgSrc.HorizontalResolution, imgSrc.VerticalResolution)
                Graphic = Graphics.FromImage(Result)
                Graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
                Graphic.DrawImage(imgSrc,
                    New Rectangle(0, 0, imgSrc.Width, imgSrc.Height),
                    0, 0, imgSrc.Width, imgSrc.Height,
                    GraphicsUnit.Pixel)
                Graphic.Dispose()
            End If

            ' Display the result.
            imgSrc.Dispose()
            ' The box was cleared first, so if decoding or drawing throws, it stays empty rather
            ' than showing the previous image.
            picBox.Image = Result
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Autosize picturebox
    ''' </summary>
    ''' <param name="ImageStream">Inputimage stream</param>
    ''' <param name="picBox">Picturebox for display</param>
    Public Sub AutosizeImage(ByVal ImageStream As FileStream, ByVal picBox As PictureBox, Optional ByVal pSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.CenterImage)
        ' Same resize logic as the MemoryStream overload, for images read from a FileStream; any
        ' change to the scaling should be made in both overloads.
        Try
            picBox.Image = Nothing
            picBox.SizeMode = pSizeMode

            Dim imgSrc As Bitmap = Image.FromStream(ImageStream)
            ' Make a bitmap for the result.
            Dim Result As Bitmap

            ' Make a Graphics object for the result Bitmap.
            Dim Graphic As Graphics

            ' Calculate the scaling factor.
            Dim x_scale As Double = imgSrc.Width / picBox.Width
            Dim y_scale As Double = imgSrc.Height / picBox.Height

            If x_scale > 1 Or y_scale > 1 Then
                Dim scale As Double
                If x_scale > y_scale Then
                    scale = x_scale
                Else
                    scale = y_scale
                End If
                Result =
                    New Bitmap(CInt(imgSrc.Width / scale),
                        CInt(imgSrc.Height / scale))

                ' Copy the source image into the Result Bitmap.
                If imgSrc.HorizontalResolution > 0 Then Result.SetResolution(imgSrc.HorizontalResolution, imgSrc.VerticalResolution)

                Graphic = Graphics.FromImage(Result)
                Graphic.InterpolationMode =
                    InterpolationMode.HighQualityBicubic
                Graphic.DrawImage(imgSrc,
                    New Rectangle(0, 0,
                        CInt(imgSrc.Width / scale),
                        CInt(imgSrc.Height / scale)),
                    0, 0, imgSrc.Width, imgSrc.Height,
                    GraphicsUnit.Pixel)
                Graphic.Dispose()

            Else
                ' Make the result Bitmap.
                Result =
                    New Bitmap(imgSrc.Width, imgSrc.Height)
                ' Copy the source image into the Result Bitmap.
                If imgSrc.HorizontalResolution > 0 Then Result.SetResolution(imgSrc.HorizontalResolution, imgSrc.VerticalResolution)
                Graphic = Graphics.FromImage(Result)
                Graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
                Graphic.DrawImage(imgSrc,
                    New Rectangle(0, 0, imgSrc.Width, imgSrc.Height),
                    0, 0, imgSrc.Width, imgSrc.Height,
                    GraphicsUnit.Pixel)
                Graphic.Dispose()
            End If

            ' Display the result.
            imgSrc.Dispose()
            picBox.Image = Result
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Letterboxes an image into an exact Width x Height, 24-bit canvas with a white background,
    ''' scaling by the smaller ratio and centring along the other axis. Example: a 400x200 source
    ''' into 100x100 gives nPercentW 0.25 and nPercentH 0.5, so nPercent 0.25, destY (100 - 50) / 2
    ''' = 25, and the image is drawn 100x50 at (0, 25).
    ''' </summary>
    Public Function FixedSize(ByVal imgPhoto As Bitmap, ByVal Width As Integer, ByVal Height As Integer) As Bitmap
        Dim sourceWidth = imgPhoto.Width
        Dim sourceHeight = imgPhoto.Height
        Dim sourceX = 0
        Dim sourceY = 0
        Dim destX = 0
        Dim destY = 0


        Dim nPercent = 0.0F
        Dim nPercentW = 0.0F
        Dim nPercentH = 0.0F

        ' The ratios are stored in Single variables (declared with 0.0F), so the Double division
        ' results are narrowed to Single precision.
        nPercentW = Width / sourceWidth
        nPercentH = Height / sourceHeight

        ' When the height ratio is smaller, height limits the scale and the horizontal margin is
        ' centred; otherwise width limits it and the vertical margin is centred. Equal ratios go
        ' to the Else branch with destY 0.
        If nPercentH < nPercentW Then
            nPercent = nPercentH
            destX = System.Convert.ToInt16((Width - (sourceWidth * nPercent)) / 2)
        Else
            nPercent = nPercentW
            destY = System.Convert.ToInt16((Height - (sourceHeight * nPercent)) / 2)
        End If

        Dim destWidth = CInt(Fix(sourceWidth * nPercent))
        Dim destHeight = CInt(Fix(sourceHeight * nPercent))


        ' The canvas is always the requested size, whatever the source proportions; the unused
        ' margin keeps the white fill from Clear.
        Dim bmPhoto = New System.Drawing.Bitmap(Width, _
        Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        If imgPhoto.HorizontalResolution > 0 Then bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)

        Dim grPhoto = Graphics.FromImage(bmPhoto)
        grPhoto.Clear(Color.White)
        grPhoto.InterpolationMode = InterpolationMode.HighQualityBicubic


        grPhoto.DrawImage(imgPhoto, New Rectangle(destX, destY, destWidth, destHeight), _
        New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight), GraphicsUnit.Pixel)

        grPhoto.Dispose()

        Return bmPhoto
    End Function

    ''' <summary>
    ''' Loads herb recovery rows for one English item name (empty herb id, flag True) and returns
    ''' their DataView, or Nothing after logging an error.
    ''' </summary>
    Public Function dvHerbRecovery(ByVal psItemEngName As String) As DataView
        Dim dbHerbRecovery As New DLL_Connection.clsDB()
        Try
            dbHerbRecovery = New DLL_Connection.clsDB(clsSQL.fetchHerbRecovery("", True, psItemEngName))
            Return dbHerbRecovery.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs clsSQL.setHerbRecovery once on a new clsDB and returns its result; an exception is
    ''' logged and gives False.
    ''' </summary>
    Public Function bHerbRecovery() As Boolean
        Dim rtBool As Boolean
        Dim dbHerbRecovery As New DLL_Connection.clsDB()
        Try
            rtBool = dbHerbRecovery.bExNonQuery(clsSQL.setHerbRecovery, True, "", "tcma")
            Return rtBool
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same fetch as dvHerbRecovery, but for one herb id with the flag False, and it returns the
    ''' DataAdapter rather than the rows, so the caller works with the adapter that loaded them.
    ''' </summary>
    Public Function daHerbRecovery(ByVal psHerbID As String, ByVal psItemEngName As String) As System.Data.Odbc.OdbcDataAdapter
        Dim dbHerbRecovery As New DLL_Connection.clsDB()
        Try
            dbHerbRecovery = New DLL_Connection.clsDB(clsSQL.fetchHerbRecovery(psHerbID, False, psItemEngName))
            Return dbHerbRecovery.DataAdapter
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function
#Region "Location"
    ''' <summary>
    ''' Location table loaded by fetchLocation. reloadLocation, modifyLocation, saveLocation and
    ''' bLocationHasChange read it, so fetchLocation must run first; before that the field is
    ''' Nothing and those methods fail.
    ''' </summary>
    Private dbLoc As DLL_Connection.clsDB
    Private bLocationEditMode As Boolean = False

    Public Property LocationEditMode() As Boolean
        Get
            Return bLocationEditMode
        End Get
        Set(ByVal value As Boolean)
            bLocationEditMode = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the locations in the screen language, defines the grid columns and binds them. Only
    ''' location_name and status get header text and width; the other fields are added with empty
    ''' headers and zero width. Errors are logged and leave the grid unbound.
    ''' </summary>
    Public Sub fetchLocation(ByVal pgrd As DataGridView)
        Try
            dbLoc = New DLL_Connection.clsDB(clsSQL.fetchLocation(msLang))
            ' The grid is unbound while its columns are defined and is bound again at the end, so
            ' each column is added before any data is shown.
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "location_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_contact_name", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_tel", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_ip_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "status", 15, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_status", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "location_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_contact_name", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_tel", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_ip_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "status", 15, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_status", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Location Name", "location_name", 75, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_contact_name", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_tel", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_ip_addr", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "status", 40, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_status", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            pgrd.DataSource = dbLoc.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Sub reloadLocation()
        ' Calls updateDataSet on the table loaded by fetchLocation; there is no Try, so a Nothing
        ' dbLoc or a failure inside reaches the caller.
        dbLoc.updateDataSet()
    End Sub

    Public Function modifyLocation(ByVal piRowIndex As Integer, ByVal psLocation As String, ByVal pbStatus As Boolean) As Boolean
        Try
            ' Renames the location at a row index of dbLoc.DataView (its current sort and filter
            ' order) and sets its localized status text. An empty name or a duplicate shows a
            ' message, in traditional Chinese for every language, and returns False.
            If psLocation.Trim <> "" Then
                ' A duplicate is another row with the same trimmed name and a different
                ' location_id. Quotes are doubled for the filter syntax, so "O'Neil" becomes
                ' 'O''Neil'. The id is inserted unquoted, so it must be numeric text.
                If dbLoc.DataTable.Select("location_name = '" & Replace(psLocation.Trim, "'", "''") & "' AND location_id <> " & dbLoc.DataView(piRowIndex)("location_id").ToString.Trim & "").Length > 0 Then
                    MsgBox("服務地點名稱重複", MsgBoxStyle.Exclamation, "提示")
                    Return False
                Else
                    dbLoc.DataView(piRowIndex)("location_name") = psLocation.Trim

                    ' The status column holds display text, chosen here by pbStatus and msLang;
                    ' "sc" and "tc" share the same inactive wording.
                    Select Case msLang
                        Case "tc"
                            dbLoc.DataView(piRowIndex)("status") = IIf(pbStatus, "啟用", "停用")
                        Case "sc"
                            dbLoc.DataView(piRowIndex)("status") = IIf(pbStatus, "启用", "停用")
                        Case "en"
                            dbLoc.DataView(piRowIndex)("status") = IIf(pbStatus, "Activate", "Dectivate")
                        Case Else
                            dbLoc.DataView(piRowIndex)("status") = IIf(pbStatus, "啟用", "停用")
                    End Select

                    ' EndEdit commits the row changes, so the row's RowState becomes Modified and
                    ' saveLocation picks it up.
                    dbLoc.DataView(piRowIndex).EndEdit()
                    Return True
                End If
            Else
                MsgBox("請輸入服務地點名稱", MsgBoxStyle.Exclamation, "提示")
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function saveLocation(ByVal psStaff As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' GetChanges returns Nothing when there are no changes, and an empty DataTable
            ' replaces it so the loop runs zero times. dt is declared Object, so its members are
            ' late-bound. Only Modified rows are sent, because modifyLocation only edits existing
            ' rows.
            Dim dt As Object = IIf(dbLoc.DataTable.GetChanges() Is Nothing, New DataTable, dbLoc.DataTable.GetChanges())

            For i As Integer = 0 To dt.rows.count - 1
                If dt.Rows(i).RowState = DataRowState.Modified Then
                    If Not dbSave.bExNonQuery(clsSQL.updateLocation(dt.Rows(i)), True, "", "tcma") Then
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        ' The first failed update shows a message and returns False; rows already
                        ' sent stay sent. This method does not call AcceptChanges, so the
                        ' in-memory rows keep their Modified state.
                        Return False
                    End If
                End If
            Next
            dt = Nothing
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function bLocationHasChange() As Boolean
        ' HasChanges covers every table in dbLoc's DataSet, so any pending edit made through
        ' modifyLocation counts.
        Return dbLoc.DataSet.HasChanges()
    End Function
#End Region

#Region "Schedule"
    ''' <summary>
    ''' Schedule table used by drSchedule and bSaveSchedule. It starts as an empty clsDB and is
    ''' replaced by fetchSchedule.
    ''' </summary>
    Private dbSche As New DLL_Connection.clsDB

    Public Sub fetchSchedule()
        Try
            ' Replaces dbSche with freshly loaded rows; on failure the error is logged and the
            ' previous object stays.
            dbSche = New DLL_Connection.clsDB(clsSQL.fetchSchedule)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Function drSchedule(ByVal psScheID As String) As DataRow
        Try
            ' psScheID is inserted unquoted into the filter, so it must be numeric text. Example:
            ' "5" returns the first row with schedule_id 5.
            If dbSche.DataTable.Select("schedule_id = " & psScheID & "").Length > 0 Then
                Return dbSche.DataTable.Select("schedule_id = " & psScheID & "")(0)
            Else
                ' NewRow creates a detached row with the table's columns and default values and
                ' does not add it to the table, so callers get a usable row even when the id is
                ' unknown or the lookup fails.
                Return dbSche.DataTable.NewRow
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return dbSche.DataTable.NewRow
        End Try
    End Function

    Public Function bSaveSchedule(ByVal psAMStart As String, ByVal psAMEnd As String, _
                                  ByVal psAMDuty As String, ByVal psPMStart As String, _
                                  ByVal psPMEnd As String, ByVal psPMDuty As String, _
                                  ByVal psNightStart As String, ByVal psNightEnd As String, _
                                  ByVal psNightDuty As String, ByVal psPeriod As String, _
                                  ByVal psStaff As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' The row is never added to dbSche; it only carries the values into
            ' clsSQL.insertSchedule. dbSche.DataTable must therefore already have the schedule
            ' columns, which fetchSchedule provides.
            Dim dr As DataRow = dbSche.DataTable.NewRow
            With dr
                .Item("schedule_period") = psPeriod
                .Item("schedule_am_start_time") = psAMStart
                .Item("schedule_am_end_time") = psAMEnd
                .Item("schedule_am_duty") = psAMDuty
                .Item("schedule_pm_start_time") = psPMStart
                .Item("schedule_pm_end_time") = psPMEnd
                .Item("schedule_pm_duty") = psPMDuty
                .Item("schedule_night_start_time") = psNightStart
                .Item("schedule_night_end_time") = psNightEnd
                .Item("schedule_night_duty") = psNightDuty
            End With

            ' The result of the insert on the caller's dbSave is returned directly; an exception
            ' is logged and gives False.
            Return dbSave.bExNonQuery(clsSQL.insertSchedule(dr, psStaff), True, "", "tcma")
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#End Region

#Region "Room"
    ''' <summary>
    ''' Room table for one location, loaded by fetchRoom. It is used by modifyRoom, saveRoom,
    ''' reloadRoom, bRoomHasChange and sMaxRoomID, so fetchRoom must come first.
    ''' </summary>
    Private dbRoom As DLL_Connection.clsDB
    Private bRoomEditMode As Boolean = False

    Public Property RoomEditMode() As Boolean
        Get
            Return bRoomEditMode
        End Get
        Set(ByVal value As Boolean)
            bRoomEditMode = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the rooms of psLocationID, defines a hidden room_id column, a visible room name column
    ''' and a hidden location_id column, then binds the data. Only "tc", "sc" and "en" define
    ''' columns.
    ''' </summary>
    Public Sub fetchRoom(ByVal psLocationID As String, ByVal pgrd As DataGridView)
        Try
            dbRoom = New DLL_Connection.clsDB(clsSQL.fetchRoom(psLocationID))
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "room_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "房間", "room_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "room_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "房间", "room_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "room_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Room", "room_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            pgrd.DataSource = dbRoom.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Public Sub reloadRoom()
        Try
            ' Calls updateDataSet on the room table; unlike reloadLocation, a failure here is
            ' logged rather than thrown.
            dbRoom.updateDataSet()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Applies one edit to the in-memory room table: psMode "ADD" appends a row, "EDIT" renames the
    ''' row at piRowIndex, and "DEL" deletes that row. Any other mode falls through the Select and
    ''' returns the default False.
    ''' </summary>
    Public Function modifyRoom(ByVal piRowIndex As Integer, ByVal psRoom As String, ByVal psMode As String, ByVal psLocationID As String) As Boolean
        Try
            Dim drNew As DataRow = Nothing
            Dim sFilter As String = ""

            ' A non-empty name is required except for "DEL". A delete with an empty name still
            ' goes through the duplicate check, where the filter room_name = '' normally matches
            ' no row, so the delete proceeds.
            If psRoom.Trim <> "" Or psMode = "DEL" Then
                ' The current row's own room_id is excluded only when RoomEditMode is True. The
                ' caller must set it before an "EDIT", or an unchanged name counts as a duplicate
                ' of itself.
                If bRoomEditMode AndAlso dbRoom.DataView(piRowIndex)("room_id").ToString.Trim <> "" Then
                    sFilter = " AND room_id <> '" & dbRoom.DataView(piRowIndex)("room_id").ToString.Trim & "'"
                End If

                If dbRoom.DataTable.Select("room_name = '" & Replace(psRoom.Trim, "'", "''") & "' " & sFilter & "").Length = 0 Then
                    Select Case psMode
                        Case "ADD"
                            drNew = dbRoom.DataTable.NewRow()
                            ' The new id comes from sMaxRoomID, which also counts rows added here
                            ' but not yet saved, so two ADDs in a row get consecutive ids.
                            drNew("room_id") = sMaxRoomID(psLocationID)
                            drNew("room_name") = psRoom.Trim
                            drNew("location_id") = psLocationID
                            dbRoom.DataTable.Rows.Add(drNew)
                            Return True
                        Case "EDIT"
                            dbRoom.DataView(piRowIndex)("room_name") = psRoom.Trim
                            dbRoom.DataView(piRowIndex).EndEdit()
                            Return True
                        Case "DEL"
                            ' DataView.Delete marks a row loaded from the database as Deleted for
                            ' saveRoom, but removes a row that was added and not yet saved, so
                            ' that row never reaches the database.
                            dbRoom.DataView.Delete(piRowIndex)
                            Return True
                    End Select
                Else
                    MsgBox("房間名稱重複", MsgBoxStyle.Exclamation, "提示")
                    Return False
                End If
            Else
                MsgBox("請輸入房間名稱", MsgBoxStyle.Exclamation, "提示")
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function saveRoom(ByVal psStaff As String, ByVal dbSave As DLL_Connection.clsDB) As Boolean
        Try
            ' Turns each pending room change into SQL on dbSave: Added rows are inserted, Modified
            ' rows updated and Deleted rows deleted by room_id. The first failure shows a message
            ' and returns False, leaving earlier statements applied.
            Dim dt As Object = IIf(dbRoom.DataTable.GetChanges() Is Nothing, New DataTable, dbRoom.DataTable.GetChanges())

            For i As Integer = 0 To dt.rows.count - 1
                If dt.Rows(i).RowState = DataRowState.Added Then
                    If Not dbSave.bExNonQuery(clsSQL.insertRoom(dt.Rows(i), psStaff, "", ""), True, "", "tcma") Then
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Return False
                    End If
                ElseIf dt.Rows(i).RowState = DataRowState.Modified Then
                    If Not dbSave.bExNonQuery(clsSQL.updateRoom(dt.Rows(i), psStaff, "", ""), True, "", "tcma") Then
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Return False
                    End If
                ElseIf dt.Rows(i).RowState = DataRowState.Deleted Then
                    ' A Deleted row's values cannot be read, so RejectChanges restores them before
                    ' room_id is read. dt is the copy made by GetChanges, so this does not undo
                    ' the delete in dbRoom.
                    dt.Rows(i).RejectChanges()
                    If Not dbSave.bExNonQuery(clsSQL.deleteRoom(dt.Rows(i).Item("room_id").ToString.Trim), True, "", "tcma") Then
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                        Return False
                    End If
                End If
            Next
            dt = Nothing
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function bRoomHasChange() As Boolean
        Return dbRoom.DataSet.HasChanges()
    End Function

    ''' <summary>
    ''' Builds the next room id as "&lt;location&gt;-NNN" from the larger numeric suffix of the
    ''' maximum in the database and the maximum in the loaded table, plus one, padded to three
    ''' digits. Example: database "2-007" and an unsaved "2-009" give "2-010"; no rows give "2-001".
    ''' Errors are logged and give "".
    ''' </summary>
    Private Function sMaxRoomID(ByVal psLocationID As String) As String
        Dim db As New DLL_Connection.clsDB
        Dim ar() As DataRow = Nothing
        Dim sID As String = ""
        Dim sNewID As String = ""
        Try
            ' Loads the fetchMaxRoomID result into a local clsDB over its own Connection; only the
            ' max_id column of the first row is read.
            db.setClsDB(clsSQL.fetchMaxRoomID(), db.Connection, True)

            With db.DataView
                sID = .Item(0)("max_id").ToString.Trim
            End With

            ' An empty maximum becomes "<location>-000", so the numbering starts at 001. The
            ' suffix is taken after the last "-", which allows location ids that contain dashes.
            sID = IIf(sID = "", psLocationID & "-000", sID)
            sID = sID.Substring(sID.LastIndexOf("-") + 1)

            ' The in-memory maximum covers rows added by modifyRoom that are not yet saved, so
            ' unsaved ADDs are not given the same id twice.
            ar = dbRoom.DataTable.Select("room_id = MAX(room_id)")

            If ar.Length > 0 Then
                sNewID = ar(0)("room_id").ToString.Trim

                ' The in-memory suffix wins when it is greater than or equal to the database one.
                ' CInt throws on a non-numeric suffix, which ends in the Catch with "".
                If CInt(sID) <= CInt(sNewID.Substring(sNewID.LastIndexOf("-") + 1)) Then sID = sNewID.Substring(sNewID.LastIndexOf("-") + 1)
            End If

            ' PadLeft sets a minimum width of three, so suffix 1000 stays "1000".
            Return psLocationID & "-" & Convert.ToString(CInt(sID) + 1).PadLeft(3, "0")
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function
#End Region

#Region "Setting"

    ''' <summary>
    ''' Returns the 32-bit Program Files folder. It comes from ProgramFiles(x86) when the process is
    ''' 64-bit (IntPtr.Size 8) or runs under WOW64, where Windows sets PROCESSOR_ARCHITEW6432, and
    ''' from ProgramFiles otherwise.
    ''' </summary>
    Private Function ProgramFilesx86() As String
        If 8 = IntPtr.Size OrElse (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If

        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function

    ''' <summary>
    ''' Returns the general settings table; when loading throws, the error is logged and an empty
    ''' DataTable is returned instead of Nothing.
    ''' </summary>
    Public Function dtGenSet() As DataTable
        Dim db As New DLL_Connection.clsDB

        Try
            db = New DLL_Connection.clsDB(clsSQL.fetchGeneralSetting)
            Return db.DataTable
        Catch ex As Exception
            EL.errLog(ex, "")
            Return New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Formats the dbBackup_dt of the first row returned by fetchDatabaseBackup, so which backup
    ''' counts as the last depends on that query's order. No rows, or a value CDate rejects, gives
    ''' "N/A".
    ''' </summary>
    Public Function sLastBackup() As String
        Try
            Dim db As New DLL_Connection.clsDB(clsSQL.fetchDatabaseBackup)
            If db.DataView.Count = 0 Then Return "N/A"
            ' In a custom .NET format "/" and ":" are the culture's separators, so the displayed
            ' text follows the current culture.
            Return CDate(db.DataView(0)("dbBackup_dt")).ToString("yyyy/MM/dd HH:mm")
        Catch ex As Exception
            EL.errLog(ex, "")
            Return "N/A"
        End Try
    End Function

    ''' <summary>
    ''' Saves changed general settings inside one transaction: Modified rows become updates and
    ''' Added rows inserts, while other states are skipped. With no changes it returns True without
    ''' opening a transaction.
    ''' </summary>
    Public Function bSaveDBUpload(ByVal pdt As DataTable, ByVal psStaff As String) As Boolean
        Dim db As New DLL_Connection.clsDB

        Try
            ' GetChanges is called once to test and again to copy, so the loop works on a snapshot
            ' that edits to pdt during the save do not affect.
            If pdt.GetChanges() IsNot Nothing Then
                Dim dt As DataTable = pdt.GetChanges.Copy()

                db.beginTransaction(True, "")

                For Each dr As DataRow In dt.Rows
                    Select Case dr.RowState
                        Case DataRowState.Modified
                            ' A failing statement returns False at once, so bCommitTransaction is
                            ' not reached for this clsDB.
                            If Not db.bExNonQuery(clsSQL.updateGenSet(dr("genSet_name").ToString.Trim, dr("genSet_val").ToString.Trim, psStaff), True, "", "tcma") Then Return False
                        Case DataRowState.Added
                            If Not db.bExNonQuery(clsSQL.InsertGenSet(dr("genSet_name").ToString.Trim, dr("genSet_val").ToString.Trim, psStaff), True, "", "tcma") Then Return False
                    End Select
                Next

                ' The result is the commit result; True is returned only when every statement and
                ' the commit succeed.
                If db.bCommitTransaction(True) Then Return True Else Return False
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every changed row of pdt as an update keyed by genSet_name, whatever its RowState,
    ''' inside one transaction. Unlike bSaveDBUpload, it begins the transaction and commits even
    ''' when nothing changed.
    ''' </summary>
    Public Function bSaveDBBackup(ByVal pdt As DataTable, ByVal psStaff As String) As Boolean
        Dim db As New DLL_Connection.clsDB

        Try
            db.beginTransaction(True, "")

            With pdt
                ' The empty-table substitute keeps the loop at zero iterations when GetChanges
                ' returns Nothing; dt is late-bound Object.
                Dim dt As Object = IIf(.GetChanges() Is Nothing, New DataTable, .GetChanges())

                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim sGenID As String = dt.Rows(i).Item("genSet_name").ToString.Trim

                    If Not db.bExNonQuery(clsSQL.updateGenSet(sGenID, dt.Rows(i).Item("genSet_val").ToString.Trim, psStaff), True, "", "tcma") Then Return False
                Next

                dt = Nothing
            End With

            If db.bCommitTransaction(True) Then Return True Else Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the image folder from the Config XML. A Config file under Documents\.TCMA takes
    ''' precedence; otherwise the Config next to the running assembly is used. Type 0 returns the
    ''' folder part of Source, Type 1 returns "\\&lt;Source&gt;\Image\", and anything else, a
    ''' missing entry or an error gives "".
    ''' </summary>
    Private Function ImagePath() As String
        Dim ds As DataSet = New DataSet

        ' sConfigPath names a file (File.Exists is used on it), not a folder.
        Dim sConfigPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\.TCMA\Config"
        Dim sCurrLoc As String = Replace(System.Reflection.Assembly.GetExecutingAssembly().Location, "Lib\", "")
        Dim sFinal As String = ""

        If File.Exists(sConfigPath) Then
            sFinal = sConfigPath
        Else
            ' The assembly path has "Lib\" removed before its folder is taken. Example:
            ' C:\App\Lib\x.dll becomes C:\App\x.dll, and the config path becomes C:\App\Config.
            sFinal = sCurrLoc.Substring(0, sCurrLoc.LastIndexOf(Path.DirectorySeparatorChar)) & "\Config"
        End If

        Dim sType As String = ""
        Dim sServer As String = ""

        Try
            ' ReadXml infers a table of name/value rows; only the first table is searched, for the
            ' rows named Type and Source.
            ds.ReadXml(sFinal)

            If ds.Tables.Count = 0 Then Return ""

            With ds.Tables(0)
                If .Select("name = 'Type'").Length > 0 Then
                    sType = .Select("name = 'Type'")(0)("value").ToString.Trim
                Else
                    Return ""
                End If

                If .Select("name = 'Source'").Length > 0 Then
                    sServer = .Select("name = 'Source'")(0)("value").ToString.Trim

                    ' sType is a string compared with numeric cases, so VB converts it; "0" and
                    ' "1" select a branch, and non-numeric text throws, which the Catch turns into
                    ' "". Example: Type 0 with Source "D:\data\db" gives "D:\data"; Type 1 with
                    ' Source "srv01" gives "\\srv01\Image\".
                    Select Case sType
                        Case 0 ' local
                            sServer = sServer.Substring(0, sServer.LastIndexOf("\"))
                            Return sServer
                        Case 1 ' Server
                            Return "\\" & sServer & "\Image\"
                        Case Else
                            Return ""
                    End Select
                End If

                Return ""
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the image tree one level deep: each subfolder of the image path becomes
    ''' psBackupPath\image\&lt;subfolder&gt;, and the files directly inside it are copied. Files in
    ''' the image root and deeper folders are not copied. An empty image path or any error gives
    ''' False.
    ''' </summary>
    Public Function bImageBackup(ByVal psBackupPath As String, ByVal backupFloderName As String) As Boolean
        Try
            Dim sImagePath As String = ImagePath()

            If sImagePath = "" Then Return False

            ' GetDirectories returns only the immediate subfolders of the image path, which is why
            ' deeper nesting is not followed.
            Dim dirs As String() = Directory.GetDirectories(sImagePath)

            For Each dir As String In dirs
                Dim slocation As String = New DirectoryInfo(dir).Name
                ' Both target folders are created on demand; CreateDirectory also creates missing
                ' parents.
                If Not Directory.Exists(psBackupPath & "\image") Then Directory.CreateDirectory(psBackupPath & "\image")
                If Not Directory.Exists(psBackupPath & "\image\" & slocation) Then Directory.CreateDirectory(psBackupPath & "\image\" & slocation)
                Dim files As String() = Directory.GetFiles(dir)

                For Each sFile As String In files
                    Dim sImageName As String = New FileInfo(sFile).Name

                    ' File.Copy without the overwrite flag throws if the target already exists,
                    ' which ends the whole image backup with False.
                    File.Copy(sFile, psBackupPath & "\image\" & slocation & "\" & sImageName)
                Next
            Next
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads backup_image directly with inline SQL. No row gives False; otherwise the value is
    ''' compared with 1 under VB conversion, so "1" gives True.
    ''' </summary>
    Public Function getBackupImageSetting() As Boolean
        Dim db As New DLL_Connection.clsDB("SELECT * FROM general_setting WHERE genSet_name = 'backup_image'")
        Dim dt As DataTable = db.DataTable

        If dt.Rows.Count = 0 Then Return False
        If dt.Rows(0).Item("genSet_val") = 1 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Backs up the MySQL data files: it checks the data folders, copies the tcma and tcma_log
    ''' folders, ibdata1 and optionally images into a timestamped folder under psBackupPath, packs
    ''' them into an AES-128 zip protected by sPWD, deletes the loose copies, writes a backup record
    ''' with status 1 and mails the result. Any exception is mailed and recorded with status 0.
    ''' </summary>
    Public Function bDatabaseBackup(ByVal psBackupPath As String, ByVal psStaff As String, ByVal bBackupImage As Boolean) As Boolean
        Dim db As New DLL_Connection.clsDB
        Dim sRootPath As String = ""
        Dim sDataPath As String = ""
        ' The timestamp names both the backup folder and the zip, at one-second resolution, so two
        ' backups started in the same second share a folder.
        Dim sDateTime As String = Now.ToString("yyyyMMdd_HHmmss")

        Dim dbPath As New DLL_Connection.clsDB
        ' @@basedir and @@datadir are MySQL server variables. A backslash is appended so file and
        ' folder names can be concatenated directly onto these paths below.
        sRootPath = dbPath.sExReader("select @@basedir as base", "base") & "\"
        sDataPath = dbPath.sExReader("select @@datadir as data", "data") & "\"

        If sRootPath = "" Or sDataPath = "" Then Return False

        ' Reads the SMTP configuration once per backup; its result decides whether each later
        ' notification mail is sent.
        isSendMail = clsMail.getSMTPConfig

        ' SetLibraryPath points SevenZipSharp at Lib\7z.dll under the startup folder; it must run
        ' before a compressor is created.
        Try
            ' Set 7z dll
            SevenZipBase.SetLibraryPath(Path.Combine(Application.StartupPath, "Lib", "7z.dll"))

            ' A machine reporting no logical drives is treated as a failed backup before any file
            ' is touched.
            If Directory.GetLogicalDrives().Length = 0 Then Return False

            ' The backup only runs when my.ini is in the MySQL base folder; otherwise it returns
            ' False with no record and no mail.
            If File.Exists(sRootPath & "my.ini") Then
                ' Both database folders must exist and contain files and ibdata1 must exist;
                ' otherwise False is returned before anything is copied.
                If Not Directory.Exists(sDataPath & "tcma") Then Return False
                If Directory.GetFiles(sDataPath & "tcma").Length = 0 Then Return False
                If Not Directory.Exists(sDataPath & "tcma_log") Then Return False
                If Directory.GetFiles(sDataPath & "tcma_log").Length = 0 Then Return False
                If Not File.Exists(sDataPath & "ibdata1") Then Return False
                ' The timestamped folder and its tcma subfolder are created before copying;
                ' File.Copy below does not create folders.
                If Not Directory.Exists(psBackupPath & "\" & sDateTime) Then Directory.CreateDirectory(psBackupPath & "\" & sDateTime)
                If Not Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma") Then Directory.CreateDirectory(psBackupPath & "\" & sDateTime & "\tcma")
                Dim files As String() = Directory.GetFiles(sDataPath & "tcma")

                For Each sFile As String In files
                    ' The target name is the text after the last directory separator, so only
                    ' files directly in tcma are copied; subfolders are not.
                    File.Copy(sFile, psBackupPath & "\" & sDateTime & "\tcma\" & sFile.Substring(sFile.LastIndexOf(Path.DirectorySeparatorChar) + 1))
                Next

                If Not Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma_log") Then Directory.CreateDirectory(psBackupPath & "\" & sDateTime & "\tcma_log")
                files = Directory.GetFiles(sDataPath & "tcma_log")

                For Each sFile As String In files
                    File.Copy(sFile, psBackupPath & "\" & sDateTime & "\tcma_log\" & sFile.Substring(sFile.LastIndexOf(Path.DirectorySeparatorChar) + 1))
                Next

                Call File.Copy(sDataPath & "ibdata1", psBackupPath & "\" & sDateTime & "\ibdata1")

                ' A failed image copy does not stop the database backup. It sends a mail when
                ' enabled and clears bBackupImage, so the zip and the clean-up below skip the
                ' image folder.
                If bBackupImage Then
                    If Not bImageBackup(psBackupPath & "\" & sDateTime, sDateTime) Then
                        If isSendMail Then clsMail.sendMail("Database backup: Image backup cannot be done @" & Now.ToString("yyyy-MM-dd HH:mm:ss"))
                        bBackupImage = False
                    End If

                End If

                ' The zip is written inside the timestamped folder as tcma(<timestamp>).zip; Using
                ' closes the FileStream after compression.
                Using sFileStream = New FileStream(psBackupPath & "\" & sDateTime & "\tcma(" & sDateTime & ").zip", FileMode.Create)
                    ' Zip format with AES-128 entry encryption, fast compression and folder
                    ' structure kept, so entries keep the relative paths given as dictionary keys.
                    Dim compressor As New SevenZipCompressor With
                    {
                        .CompressionMethod = CompressionMethod.Default,
                        .CompressionLevel = CompressionLevel.Fast,
                        .CompressionMode = CompressionMode.Create,
                        .DirectoryStructure = True,
                        .PreserveDirectoryRoot = False,
                        .ZipEncryptionMethod = ZipEncryptionMethod.Aes128,
                        .ArchiveFormat = OutArchiveFormat.Zip
                    }

                    ' Keys are archive entry names and values are source file paths. The helper
                    ' makes keys relative to the parent of each folder, so entries look like
                    ' "tcma\..." and "tcma_log\...", and bDatabaseRecovery can extract them
                    ' straight into the data folder.
                    Dim dictionary As New Dictionary(Of String, String)()

                    ' Add files from tcma folder to the dictionary.
                    AddFilesFromDirectoryToDictionary(dictionary, psBackupPath & "\" & sDateTime & "\tcma")

                    ' Add files from tcma_log  folder to the dictionary.
                    AddFilesFromDirectoryToDictionary(dictionary, psBackupPath & "\" & sDateTime & "\tcma_log")

                    ' Add files from image folder to the dictionary.
                    If bBackupImage Then
                        If Directory.Exists(psBackupPath & "\" & sDateTime & "\image") Then AddFilesFromDirectoryToDictionary(dictionary, psBackupPath & "\" & sDateTime & "\image")
                    End If

                    ' Add the ibdata1 file to the dictionary.
                    Call dictionary.Add("ibdata1", psBackupPath & "\" & sDateTime & "\ibdata1")

                    ' Compress the files into a stream.
                    Dim dtCompressStart As DateTime = Now
                    ' CompressFileDictionary encrypts every entry with sPWD; the same password
                    ' must be supplied to SevenZipExtractor when the archive is validated or
                    ' restored.
                    compressor.CompressFileDictionary(dictionary, sFileStream, sPWD)
                    Console.WriteLine("Time Used: " & (Now - dtCompressStart).TotalSeconds)
                End Using

                'Remove tcma,tcma_log and each location schedule data in image loaction schedule folder
                If Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma") Then
                    ' Directory.Delete without the recursive flag only removes empty folders, so
                    ' the files of each copied folder are deleted first, and the folders after.
                    files = Directory.GetFiles(psBackupPath & "\" & sDateTime & "\tcma")
                    For Each sFile As String In files
                        File.Delete(sFile)
                    Next
                End If
                If Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma_log") Then
                    files = Directory.GetFiles(psBackupPath & "\" & sDateTime & "\tcma_log")
                    For Each sFile As String In files
                        File.Delete(sFile)
                    Next
                End If

                If bBackupImage Then
                    If Directory.Exists(psBackupPath & "\" & sDateTime & "\image") Then
                        Dim dirs As String() = Directory.GetDirectories(psBackupPath & "\" & sDateTime & "\image")
                        For Each dir As String In dirs
                            files = Directory.GetFiles(dir)
                            For Each sFile As String In files
                                File.Delete(sFile)
                            Next
                        Next

                        ' The per-location image subfolders are removed only after their files are
                        ' gone, then the image folder itself further down.
                        Dim dirs2 As String() = Directory.GetDirectories(psBackupPath & "\" & sDateTime & "\image")
                        For Each dir As String In dirs2
                            Directory.Delete(dir)
                        Next
                    End If
                End If

                If Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma") Then
                    Directory.Delete(psBackupPath & "\" & sDateTime & "\tcma")
                End If
                If Directory.Exists(psBackupPath & "\" & sDateTime & "\tcma_log") Then
                    Directory.Delete(psBackupPath & "\" & sDateTime & "\tcma_log")
                End If

                If bBackupImage Then
                    If Directory.Exists(psBackupPath & "\" & sDateTime & "\image") Then
                        Directory.Delete(psBackupPath & "\" & sDateTime & "\image")
                    End If
                End If

                ' The copied ibdata1 is deleted only when the data folder's ibdata1 still exists;
                ' otherwise the copy stays beside the zip.
                If File.Exists(sDataPath & "ibdata1") Then File.Delete(psBackupPath & "\" & sDateTime & "\ibdata1")

                'Insert backup record
                If db.bExNonQuery(clsSQL.insertDatabaseBackup(1, psStaff), True, "", "tcma") Then
                    ' True is returned only after the status-1 record is written; if that insert
                    ' fails, the method returns False even though the zip exists, and no mail is
                    ' sent.
                    If isSendMail Then clsMail.sendMail("Database backup: Success @" & Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    Return True
                End If
                Return False
            Else
                Return False
            End If
        Catch exx As Exception ' If Database backup fail 
            ' Any exception after the path queries ends here. The full exception text is mailed
            ' when enabled and a status-0 record is attempted, whose own result is ignored.
            EL.errLog(exx, "")
            If isSendMail Then clsMail.sendMail("Database backup: Failure @" & Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf & "Error message:" & vbCrLf & exx.ToString())
            'Insert backup record
            db.bExNonQuery(clsSQL.insertDatabaseBackup(0, psStaff), True, "", "tcma")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts a path only if it ends in .zip (any case), opens with sPWD, and has a root entry
    ''' named exactly "ibdata1", the name bDatabaseBackup gives it. Any exception while opening or
    ''' reading is logged and gives False.
    ''' </summary>
    Public Function bValidateRecoveryPath(ByVal psRecoverPath As String) As Boolean
        Try
            Dim FI As New FileInfo(psRecoverPath)

            ' Only the extension is checked before opening, so the file's contents are first
            ' examined by SevenZipExtractor.
            If FI.Extension.ToLower() = ".zip" Then
                Using sevenZipExtractor = New SevenZipExtractor(psRecoverPath, sPWD)
                    ' Check for ibdata1 file.
                    If sevenZipExtractor.ArchiveFileNames.Contains("ibdata1") Then
                        Return True
                    End If
                End Using

                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a backup zip over the MySQL data folder. It stops the MySQL service, deletes the
    ''' tcma and tcma_log folders and both InnoDB redo log files, extracts the archive, deletes any
    ''' log files it contained, moves an extracted image folder to C:/image, restarts the service
    ''' and writes a backup record with status 0.
    ''' </summary>
    Public Function bDatabaseRecovery(ByVal psRecoverPath As String, ByVal psStaff As String) As Boolean
        Dim db As New DLL_Connection.clsDB
        Dim sRootPath As String = ""
        Dim sDataPath As String = ""

        Dim dbPath As New DLL_Connection.clsDB
        ' Unlike the backup, no backslash is appended; the paths are joined with Path.Combine
        ' below.
        sRootPath = dbPath.sExReader("select @@basedir as base", "base")
        sDataPath = dbPath.sExReader("select @@datadir as data", "data")

        If sRootPath = "" Or sDataPath = "" Then Return False

        Try
            ' Set 7z dll
            SevenZipBase.SetLibraryPath(Path.Combine(Application.StartupPath, "Lib", "7z.dll"))

            If Directory.GetLogicalDrives().Length = 0 Then Return False

            ' Without my.ini in the base folder, nothing happens and the function ends with its
            ' default value, False.
            If File.Exists(Path.Combine(sRootPath, "my.ini")) Then
                ' The archive is checked before the service is stopped, so a wrong path leaves
                ' MySQL untouched.
                If Not File.Exists(psRecoverPath) Then Return False

                ' Stop MySQL
                If Not bRunCommand("net stop MySQL") Then Return False

                ' Delete tcma, tcma_log and log files
                If Directory.Exists(Path.Combine(sDataPath, "tcma")) Then Directory.Delete(Path.Combine(sDataPath, "tcma"), True)
                ' The current database folders and redo logs are removed before extraction, so the
                ' restored files replace them instead of being mixed with stale ones.
                If Directory.Exists(Path.Combine(sDataPath, "tcma_log")) Then Directory.Delete(Path.Combine(sDataPath, "tcma_log"), True)
                If File.Exists(Path.Combine(sDataPath, "ib_logfile0")) Then File.Delete(Path.Combine(sDataPath, "ib_logfile0"))
                If File.Exists(Path.Combine(sDataPath, "ib_logfile1")) Then File.Delete(Path.Combine(sDataPath, "ib_logfile1"))

                Dim dataDir As DirectoryInfo

                'Extract zip file recover database
                Using sevenZipExtractor = New SevenZipExtractor(psRecoverPath, sPWD)
                    ' Extraction uses the archive's stored paths under the data folder, recreating
                    ' tcma, tcma_log and ibdata1 at the places the backup took them from.
                    sevenZipExtractor.ExtractArchive(sDataPath)
                End Using

                'Delete ib_logfile0 and ib_logfile1 after archive.
                If File.Exists(Path.Combine(sDataPath, "ib_logfile0")) Then File.Delete(Path.Combine(sDataPath, "ib_logfile0"))
                ' The InnoDB redo logs belong to the tablespace that was replaced; deleting them
                ' before the restart lets the server create fresh logs for the restored ibdata1.
                If File.Exists(Path.Combine(sDataPath, "ib_logfile1")) Then File.Delete(Path.Combine(sDataPath, "ib_logfile1"))

                ' Move the image folder to C:\image
                dataDir = New DirectoryInfo(sDataPath)

                ' The first data subfolder named "image" (any case) is moved to C:/image. An
                ' existing C:/image is renamed first with a timestamp suffix, so earlier images
                ' are kept.
                If dataDir.Exists Then
                    For Each fi As DirectoryInfo In dataDir.GetDirectories()
                        If fi.Name.ToLower().Equals("image") Then
                            If Directory.Exists("C:/image") Then
                                Directory.Move("C:/image", "C:/image(" & Now.ToString("yyyyMMdd_HHmmss") & ")")
                            End If
                            ' MoveTo fails if the destination exists, which is why the old
                            ' C:/image is renamed first.
                            Call fi.MoveTo("C:/image")
                            Exit For
                        End If
                    Next
                End If

                ' Start MySQL
                If Not bRunCommand("net start MySQL") Then Return False

                'Insert backup record
                If db.bExNonQuery(clsSQL.insertDatabaseBackup(0, psStaff), True, "", "tcma") Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            ' Finally issues "net start MySQL" on every path, including success and early returns,
            ' so the service is started again even after a failure halfway through.
            bRunCommand("net start MySQL")
        End Try
    End Function

    ''' <summary>
    ''' Runs one command line in a hidden cmd.exe by writing the command and then "exit" to its
    ''' standard input and waiting for the process to end. It returns True once cmd exits, whatever
    ''' the command's own result; only an exception while starting or writing gives False.
    ''' </summary>
    Private Function bRunCommand(ByVal psCMD As String) As Boolean
        Dim p As New Process()

        Try
            With p
                ' The "runas" verb is set only when the OS major version is above 5.
                If Environment.OSVersion.Version.Major > 5 Then
                    .StartInfo.Verb = "runas"
                End If

                .StartInfo.FileName = "cmd.exe"
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardInput = True
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.RedirectStandardError = True
                .StartInfo.CreateNoWindow = True

                'Then start the process
                .Start()

                'Write one or more commands to the latest command prompt.
                .StandardInput.WriteLine(psCMD) 'Then write the echo command
                .StandardInput.WriteLine("exit") 'Then close it
                ' WaitForExit blocks until cmd has processed "exit", so the command has completed
                ' before the caller continues, for example before files are deleted after "net
                ' stop".
                .WaitForExit()
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
#End Region

#Region "CMP OrderSchedule"
    ''' <summary>
    ''' Holds the clinic schedule row for the date passed to bRefreshSche; its first row gives the
    ''' time slots and breaks.
    ''' </summary>
    Private dbSchedule As DLL_Connection.clsDB
    ''' <summary>
    ''' Per-staff schedule rows, loaded in bRefreshSche and then filtered, edited and saved by the
    ''' other schedule methods. Its shared DataView RowFilter changes with each call, so each method
    ''' sets its own filter before reading.
    ''' </summary>
    Private dbCMPSche As DLL_Connection.clsDB
    ''' <summary>
    ''' Time-slot table built by generateSchedule; bRefreshSche copies its slot texts into the grid
    ''' row headers.
    ''' </summary>
    Private dtSche As DataTable


    ''' <summary>
    ''' Fetch CMP to combo box.
    ''' </summary>
    ''' <param name="pcmb">Combo box to display</param>
    Public Sub fetchCMP(ByVal pcmb As ComboBox)
        ' Binds the staff list to the combo with a display column chosen by msLang. The value is
        ' staff_id. Other languages leave DisplayMember unchanged. Errors are logged and leave the
        ' combo unbound.
        Try
            pcmb.DataSource = Nothing

            Dim db As New DLL_Connection.clsDB(clsSQL.fetchCMP(False, ""))

            Select Case msLang
                Case "tc"
                    pcmb.DisplayMember = "staff_name_tc"
                Case "sc"
                    pcmb.DisplayMember = "staff_name_sc"
                Case "en"
                    pcmb.DisplayMember = "staff_name_en"
            End Select
            ' ValueMember and DisplayMember are set before DataSource, so binding happens once
            ' with both members already known.
            pcmb.ValueMember = "staff_id"
            pcmb.DataSource = db.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refresh order schedule from system date and consult period have switch.
    ''' </summary>
    Public Function bRefreshSche(ByVal pdt As Date, ByVal pgrd As DataGridView) As Boolean
        ' Rebuilds the time grid for a date: it loads dbCMPSche and the schedule for pdt, then
        ' adds one row per time slot, headed by the slot time. Returns False when no schedule
        ' exists for the date.
        Dim sStart As DateTime
        Dim sEnd As DateTime
        Dim iPeriod As Integer = 0

        Try
            ' dbCMPSche is loaded here and nowhere else in this class, so bRefreshSche must run
            ' before the other schedule methods that read it.
            dbCMPSche = New DLL_Connection.clsDB(clsSQL.fetchCMPSchedule())
            dbSchedule = New DLL_Connection.clsDB(clsSQL.fetchSche(pdt, ""))

            ' No schedule for the date leaves the grid as it was and returns False; dbCMPSche has
            ' already been reloaded.
            If dbSchedule.DataView.Count = 0 Then Return False

            ' Clear rows
            pgrd.Rows.Clear()

            pgrd.ScrollBars = ScrollBars.None
            With dbSchedule.DataView
                ' Get the first start time
                If .Item(0)("schedule_am_duty").ToString.Trim = "1" Then
                    ' The grid starts at the first enabled session in AM, PM, night order. If no
                    ' duty flag is "1", sStart keeps its default DateTime value, midnight.
                    sStart = .Item(0)("schedule_am_start_time")
                ElseIf .Item(0)("schedule_pm_duty").ToString.Trim = "1" Then
                    sStart = .Item(0)("schedule_pm_start_time")
                ElseIf .Item(0)("schedule_night_duty").ToString.Trim = "1" Then
                    sStart = .Item(0)("schedule_night_start_time")
                End If

                ' Get the last end time
                If .Item(0)("schedule_night_duty").ToString.Trim = "1" Then
                    ' The grid ends at the last enabled session in night, PM, AM order. Example:
                    ' AM 09:00-13:00 and PM 14:00-18:00 with night off give a 09:00-18:00 span
                    ' that includes the lunch gap.
                    sEnd = .Item(0)("schedule_night_end_time")
                ElseIf .Item(0)("schedule_pm_duty").ToString.Trim = "1" Then
                    sEnd = .Item(0)("schedule_pm_end_time")
                ElseIf .Item(0)("schedule_am_duty").ToString.Trim = "1" Then
                    sEnd = .Item(0)("schedule_am_end_time")
                End If

                ' schedule_period is the slot length in minutes that generateSchedule steps by.
                iPeriod = .Item(0)("schedule_period")
            End With

            ' Get the schdeule datatable
            If Not generateSchedule(sStart, sEnd, iPeriod) Then Return False

            ' Each row header gets a slot time; buildSchedule and bUpdateCMPSche later match these
            ' header texts against the stored "start-end" ranges.
            For i As Integer = 0 To dtSche.Rows.Count - 1
                pgrd.Rows.Add()
                pgrd.Rows(i).HeaderCell.Value = dtSche.Rows(i)("sche_time_slot")
            Next
            ' The last row, the slot at or after the end time, is hidden but stays in the grid,
            ' where it still serves as the end marker for ranges that finish at the closing time.
            pgrd.Rows(pgrd.RowCount - 1).Visible = False
            pgrd.RowHeadersWidth = 90
            pgrd.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
            pgrd.ScrollBars = ScrollBars.Both

            ' Marks the breaks between sessions as gray rows with ErrorText "REST", which
            ' bClearSche leaves untouched.
            setRestTimeTable(dbSchedule.DataTable.Rows(0), pgrd)
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Shows one staff member's active schedule at one location. Unless bChangeDate is True, the
    ''' radio buttons and date pickers are first loaded from the last matching row, then the grid is
    ''' cleared and redrawn. No matching rows, or a Nothing staff id, leaves the grid cleared and
    ''' returns False.
    ''' </summary>
    Public Function bRefreshCMPSche(ByVal psStaffID As String, ByVal psLocationID As String, ByVal poptAll As RadioButton, _
                                     ByVal poptPeriod As RadioButton, ByVal pdtStart As DateTimePicker, ByVal pdtEnd As DateTimePicker, _
                                     ByVal pgrd As DataGridView, Optional ByVal bChangeDate As Boolean = False) As Boolean
        Try
            ' psLocationID is unquoted here, so it must be numeric text. Only rows with status 1
            ' are considered.
            dbCMPSche.DataView.RowFilter = "staff_id = '" & psStaffID & "' AND cmpSchedule_location_id = " & psLocationID & " AND cmpSchedule_status = 1 "

            ' When the caller has just changed the dates, the loaded dates are not written back
            ' into the pickers, so the user's choice is kept.
            If Not bChangeDate Then
                ' Clear schedule and date fields
                If dbCMPSche.DataView.Count <> 0 Then
                    With dbCMPSche.DataView(dbCMPSche.DataView.Count - 1)
                        If Convert.ToBoolean(dbCMPSche.DataView(dbCMPSche.DataView.Count - 1)("cmpSchedule_all")) Then
                            poptAll.Checked = True
                        Else
                            poptPeriod.Checked = True

                            ' The dates are applied only when later than the picker's MinDate,
                            ' since a Value below MinDate would throw.
                            If CDate(.Item("cmpSchedule_start_time")).Date > pdtStart.MinDate Then pdtStart.Value = CDate(.Item("cmpSchedule_start_time")).Date
                            If CDate(.Item("cmpSchedule_end_time")).Date > pdtEnd.MinDate Then pdtEnd.Value = CDate(.Item("cmpSchedule_end_time")).Date
                        End If
                    End With
                End If
            End If

            bClearSche(pgrd)

            If dbCMPSche.DataView.Count = 0 Then Exit Function

            If psStaffID Is Nothing Then Exit Function

            ' buildSchedule sets its own filter without the status test, so it draws the last row
            ' for the staff, location and all-flag, which may differ from the row checked above.
            buildSchedule(psStaffID, True, Convert.ToBoolean(dbCMPSche.DataView(dbCMPSche.DataView.Count - 1)("cmpSchedule_all")), pdtStart.Value, pdtEnd.Value, psLocationID, pgrd)
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills bCMPConsult, one flag per row of pdv in the same order. Each flag is True when the
    ''' last "all" schedule of that staff at the location has status "1", and False otherwise.
    ''' </summary>
    Public Sub refreshCMPConsult(ByRef bCMPConsult() As Boolean, ByVal psLocationID As String, ByVal pdv As DataView)
        Try
            ' This Count applies whatever RowFilter a previous call left on the shared view. When
            ' it is 0 the array is not resized and keeps its previous contents.
            If dbCMPSche.DataView.Count > 0 Then
                ReDim bCMPConsult(pdv.Count - 1)

                For i As Integer = 0 To pdv.Count - 1
                    ' The loop leaves the view filtered on the last staff member; later readers
                    ' set their own filter.
                    dbCMPSche.DataView.RowFilter = "staff_id = '" & pdv.Item(i)("staff_id").ToString.Trim & "' " & " and cmpSchedule_location_id = '" & psLocationID & "' AND cmpSchedule_all = 1"

                    If dbCMPSche.DataView.Count > 0 Then
                        bCMPConsult(i) = IIf(dbCMPSche.DataView(dbCMPSche.DataView.Count - 1)("cmpSchedule_status").ToString.Trim = "1", True, False)
                    Else
                        bCMPConsult(i) = False
                    End If
                Next
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Reload CMP schedule
    ''' </summary>
    Public Sub reloadCMPSche()
        ' Calls updateDataSet on dbCMPSche without a Try, so a failure, or dbCMPSche still being
        ' Nothing, reaches the caller.
        dbCMPSche.updateDataSet()
    End Sub

    ''' <summary>
    ''' When click cmp active, identify whether new schedule is needed or enabled the current.
    ''' </summary>
    ''' <param name="pbActive">Actived or not</param>
    ''' <param name="pbScheAll">All schedule or not</param>
    ''' <param name="pdtStart">Start all schedule</param>
    ''' <param name="pdtEnd">End all schedule</param>
    Public Function bActiveCMPSche(ByVal psStaffID As String, ByVal pbActive As Boolean, ByVal pbScheAll As Boolean, ByVal pdtStart As DateTime, ByVal pdtEnd As DateTime, _
                                    ByVal psLocationID As String, ByVal pgrd As DataGridView, ByVal pbAddNew As Boolean, Optional ByVal pdApply As Boolean = False) As Boolean
        ' Handles the user turning a staff schedule on or off. An unsaved row is one whose
        ' cmpSchedule_id is NULL for this staff and all-flag. When none exists and pbAddNew is
        ' True, a new row is added; when one exists, it is filled in. Active rows get status 1 and
        ' inactive rows status 0, and the grid is then redrawn through buildSchedule.
        Try
            If Not dbCMPSche Is Nothing Then
                With dbCMPSche.DataView
                    ' Set filter to select the data that is not commit into  database
                    .RowFilter = "staff_id = '" & psStaffID & "' AND cmpSchedule_all = '" & IIf(pbScheAll, 1, 0) & "' AND cmpSchedule_id IS NULL"

                    ' Activating with no unsaved row: a new active row is added. "All" schedules
                    ' run from today to tomorrow; period schedules use pdtStart..pdtEnd.
                    If pbActive AndAlso .Count = 0 AndAlso pbAddNew Then
                        Dim drCopy As DataRow = Nothing
                        Dim sID As String = ""

                        ' With pdApply, the weekly break texts are copied from the staff's
                        ' existing row with the highest id and the same all-flag.
                        If pdApply AndAlso dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "' AND cmpSchedule_all = '" & IIf(pbScheAll, 1, 0) & "'", "cmpSchedule_id").Length > 0 Then
                            drCopy = dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "' AND cmpSchedule_all = '" & IIf(pbScheAll, 1, 0) & "'", "cmpSchedule_id")(dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "' AND cmpSchedule_all = '" & IIf(pbScheAll, 1, 0) & "'", "cmpSchedule_id").Length - 1)
                        End If

                        ' New ids are the table-wide MAX(cmpSchedule_id) plus one, with an empty
                        ' table counted as 0. Example: max 41 gives 42. sID is a String, and VB
                        ' turns "41" + 1 into numeric addition.
                        sID = If(IsDBNull(dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty)), 0, dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty))

                        ' Select all new insert data
                        ' choose datatable
                        .AddNew()
                        ' Fill data
                        .Item(.Count - 1).BeginEdit()
                        ' Once the id is set, the row no longer matches the IS NULL part of the
                        ' filter, so after EndEdit it drops out of this view but stays in the
                        ' table as Added.
                        .Item(.Count - 1).Item("cmpSchedule_id") = sID + 1
                        .Item(.Count - 1).Item("staff_id") = psStaffID
                        .Item(.Count - 1).Item("cmpSchedule_location_id") = psLocationID
                        .Item(.Count - 1).Item("cmpSchedule_all") = IIf(pbScheAll, 1, 0)
                        ' Dates are stored as "yyyy/MM/dd" text; "/" in a .NET custom format is
                        ' the culture's date separator.
                        .Item(.Count - 1).Item("cmpSchedule_start_time") = IIf(pbScheAll, Now.Date.ToString("yyyy/MM/dd"), pdtStart.ToString("yyyy/MM/dd"))
                        .Item(.Count - 1).Item("cmpSchedule_end_time") = IIf(pbScheAll, Now.Date.AddDays(1).Date.ToString("yyyy/MM/dd"), pdtEnd.ToString("yyyy/MM/dd"))
                        .Item(.Count - 1).Item("cmpSchedule_status") = 1

                        ' Break texts are copied only for day columns visible in the grid, so
                        ' hidden days keep the new row's empty values.
                        If pdApply AndAlso Not drCopy Is Nothing Then
                            Dim sCol As String = ""
                            For i As Integer = 0 To 6
                                Select Case i
                                    Case 0
                                        sCol = "cmpSchedule_mon"
                                    Case 1
                                        sCol = "cmpSchedule_tue"
                                    Case 2
                                        sCol = "cmpSchedule_wed"
                                    Case 3
                                        sCol = "cmpSchedule_thu"
                                    Case 4
                                        sCol = "cmpSchedule_fri"
                                    Case 5
                                        sCol = "cmpSchedule_sat"
                                    Case 6
                                        sCol = "cmpSchedule_sun"
                                End Select
                                If pgrd.Columns(i).Visible Then
                                    .Item(.Count - 1).Item(sCol) = drCopy(sCol)
                                End If
                            Next
                        End If

                        .Item(.Count - 1).EndEdit()
                    ElseIf pbActive AndAlso .Count > 0 Then
                        ' Active Contiune on adding data
                        Dim lastID As String = ""

                        ' Activating with an unsaved row already present: that row gets the next
                        ' table-wide id and active values instead of a second row being added.
                        lastID = If(IsDBNull(dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty)), 0, dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty))
                        .Item(.Count - 1).BeginEdit()
                        .Item(.Count - 1).Item("cmpSchedule_id") = lastID + 1
                        .Item(.Count - 1).Item("staff_id") = psStaffID
                        .Item(.Count - 1).Item("cmpSchedule_location_id") = psLocationID
                        .Item(.Count - 1).Item("cmpSchedule_all") = IIf(pbScheAll, 1, 0)
                        .Item(.Count - 1).Item("cmpSchedule_start_time") = IIf(pbScheAll, Now.Date.ToString("yyyy/MM/dd"), pdtStart.ToString("yyyy/MM/dd"))
                        .Item(.Count - 1).Item("cmpSchedule_end_time") = IIf(pbScheAll, Now.Date.AddDays(1).Date.ToString("yyyy/MM/dd"), pdtEnd.ToString("yyyy/MM/dd"))
                        .Item(.Count - 1).Item("cmpSchedule_status") = 1
                        .Item(.Count - 1).EndEdit()
                    ElseIf Not pbActive AndAlso .Count = 0 AndAlso pbAddNew Then
                        ' Deactivating with no unsaved row: a new row with status 0 and all-flag 1
                        ' is added from today to tomorrow. With pdApply, breaks come from the
                        ' staff's highest-id row of either kind.
                        Dim drCopy2 As DataRow = Nothing
                        Dim lastID As String = ""

                        If pdApply AndAlso dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "'", "cmpSchedule_id").Length > 0 Then
                            drCopy2 = dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "'", "cmpSchedule_id")(dbCMPSche.DataTable.Select("staff_id = '" & psStaffID & "'", "cmpSchedule_id").Length - 1)
                        End If

                        ' Unlike the active branches, this MAX has no DBNull check before one is
                        ' added.
                        lastID = dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty)
                        ' Select all new insert data
                        ' choose datatable
                        .AddNew()
                        ' Fill data
                        .Item(.Count - 1).BeginEdit()
                        .Item(.Count - 1).Item("cmpSchedule_id") = lastID + 1
                        .Item(.Count - 1).Item("staff_id") = psStaffID
                        .Item(.Count - 1).Item("cmpSchedule_location_id") = psLocationID
                        .Item(.Count - 1).Item("cmpSchedule_all") = 1
                        .Item(.Count - 1).Item("cmpSchedule_start_time") = Now.Date.ToString("yyyy/MM/dd")
                        .Item(.Count - 1).Item("cmpSchedule_end_time") = Now.Date.AddDays(1).Date.ToString("yyyy/MM/dd")
                        ' Status 0 is written into the new row; when saved, it is stored as
                        ' inactive for this staff.
                        .Item(.Count - 1).Item("cmpSchedule_status") = 0

                        If pdApply AndAlso Not drCopy2 Is Nothing Then
                            Dim sCol As String = ""
                            For i As Integer = 0 To 6
                                Select Case i
                                    Case 0
                                        sCol = "cmpSchedule_mon"
                                    Case 1
                                        sCol = "cmpSchedule_tue"
                                    Case 2
                                        sCol = "cmpSchedule_wed"
                                    Case 3
                                        sCol = "cmpSchedule_thu"
                                    Case 4
                                        sCol = "cmpSchedule_fri"
                                    Case 5
                                        sCol = "cmpSchedule_sat"
                                    Case 6
                                        sCol = "cmpSchedule_sun"
                                End Select
                                If pgrd.Columns(i).Visible Then
                                    .Item(.Count - 1).Item(sCol) = drCopy2(sCol)
                                End If
                            Next
                        End If

                        .Item(.Count - 1).EndEdit()
                    ElseIf Not pbActive AndAlso .Count > 0 Then
                        ' In active Contiune on adding data
                        Dim lastID As String = ""

                        ' Deactivating with an unsaved row: that row is filled in with status 0
                        ' and today-to-tomorrow dates. BeginEdit is called twice on the same row
                        ' before EndEdit.
                        .Item(.Count - 1).BeginEdit()
                        lastID = dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", String.Empty)
                        ' Select all new insert data
                        ' choose datatable
                        .Item(.Count - 1).BeginEdit()
                        ' Fill data
                        .Item(.Count - 1).Item("cmpSchedule_id") = lastID + 1
                        .Item(.Count - 1).Item("staff_id") = psStaffID
                        .Item(.Count - 1).Item("cmpSchedule_location_id") = psLocationID
                        .Item(.Count - 1).Item("cmpSchedule_all") = IIf(pbScheAll, 1, 0)
                        .Item(.Count - 1).Item("cmpSchedule_start_time") = Now.Date.ToString("yyyy/MM/dd")
                        .Item(.Count - 1).Item("cmpSchedule_end_time") = Now.Date.AddDays(1).Date.ToString("yyyy/MM/dd")
                        .Item(.Count - 1).Item("cmpSchedule_status") = 0
                        .Item(.Count - 1).EndEdit()
                    End If
                End With
            End If

            If Not psStaffID Is Nothing Then buildSchedule(psStaffID, pbActive, pbScheAll, pdtStart, pdtEnd, psLocationID, pgrd)

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the table has any pending change, removes the row with this staff's highest
    ''' cmpSchedule_id. Rows.Remove takes it out of the table completely, so it produces no SQL on
    ''' save. Example: ids 3 and an unsaved 42 remove 42. Always returns True.
    ''' </summary>
    Public Function cancelEditSchedule(ByVal psStaffID As String) As Boolean
        If Not dbCMPSche.DataTable.GetChanges() Is Nothing Then
            ' MAX is computed only over this staff's rows, and the row is then found by that id
            ' alone, quoted for the filter.
            Dim msID As String = dbCMPSche.DataTable.Compute("MAX(cmpSchedule_id)", "staff_id = '" & psStaffID & "'")
            Dim dr As DataRow = dbCMPSche.DataTable.Select("cmpSchedule_id = '" & msID & "'")(0)
            dbCMPSche.DataTable.Rows.Remove(dr)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Draws a staff member's stored breaks onto the grid. It uses the last row for the staff,
    ''' location (quoted) and all-flag, and takes grid columns 0..6 as Monday..Sunday. At least one
    ''' matching row is required, since the last-row index is -1 otherwise and there is no Try here.
    ''' </summary>
    Public Function buildSchedule(ByVal psStaffID As String, ByVal pbActive As Boolean, ByVal pbScheAll As Boolean, ByVal pdtStart As DateTime, ByVal pdtEnd As DateTime, _
                                   ByVal psLocationID As String, ByVal pgrd As DataGridView) As Boolean
        Dim sColName As String = ""
        Dim sSche() As String = Nothing
        Dim sStart As String = ""
        Dim sEnd As String = ""
        Dim bRestTime As Boolean = False

        dbCMPSche.DataView.RowFilter = "staff_id = '" & psStaffID & "' AND cmpSchedule_location_id = '" & psLocationID & "' AND cmpSchedule_all = '" & IIf(pbScheAll, 1, 0) & "'"
        ' The grid is cleared after the filter is set, so only the breaks of the selected row
        ' remain, besides the session-gap rows.
        With dbCMPSche.DataView(dbCMPSche.DataView.Count - 1)
            bClearSche(pgrd)

            ' Each day text is ";"-separated "HH:mm-HH:mm" ranges; hidden day columns are skipped
            ' even when they have stored breaks.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                Select Case i
                    Case 0
                        sColName = "cmpSchedule_mon"
                    Case 1
                        sColName = "cmpSchedule_tue"
                    Case 2
                        sColName = "cmpSchedule_wed"
                    Case 3
                        sColName = "cmpSchedule_thu"
                    Case 4
                        sColName = "cmpSchedule_fri"
                    Case 5
                        sColName = "cmpSchedule_sat"
                    Case 6
                        sColName = "cmpSchedule_sun"
                End Select

                ' Generte every user schedule based on the configure schedule
                If .Item(sColName).ToString.Trim <> "" Then
                    If pgrd.Columns(i).Visible Then
                        sSche = Split(.Item(sColName).ToString.Trim, ";")

                        For j As Integer = 0 To sSche.Length - 1
                            ' Example: "12:00-13:00" with 15-minute slots marks the 12:00, 12:15,
                            ' 12:30 and 12:45 cells gray with ErrorText "CMPREST"; the 13:00 row
                            ' is the end and stays clear.
                            sStart = Split(sSche(j), "-")(0)
                            sEnd = Split(sSche(j), "-")(1)

                            For k As Integer = 0 To pgrd.RowCount - 1
                                ' Start and end are matched by exact header text. A start that is
                                ' not found marks nothing; an end that is not found marks every
                                ' row from the start to the bottom.
                                If Not bRestTime AndAlso pgrd.Rows(k).HeaderCell.Value = sStart Then
                                    bRestTime = True
                                    pgrd.Item(i, k).Style.BackColor = Color.Gray
                                    pgrd.Item(i, k).ErrorText = "CMPREST"
                                ElseIf bRestTime AndAlso pgrd.Rows(k).HeaderCell.Value <> sEnd Then
                                    pgrd.Item(i, k).Style.BackColor = Color.Gray
                                    pgrd.Item(i, k).ErrorText = "CMPREST"
                                ElseIf pgrd.Rows(k).HeaderCell.Value = sEnd Then
                                    bRestTime = False
                                End If
                            Next
                            ' The flag is reset after each range so that a range whose end was not
                            ' found does not run into the next one.
                            bRestTime = False
                        Next

                        Array.Clear(sSche, 0, sSche.Length)
                    End If
                End If
            Next

        End With
        Return True
    End Function

    ''' <summary>
    ''' The reverse of buildSchedule: it reads the "CMPREST" cells of each day column back into
    ''' "start-end;start-end" text and stores it in this staff's unsaved row (cmpSchedule_id IS
    ''' NULL). The first day column creates that row with status 1 and later columns update it.
    ''' </summary>
    Public Function bUpdateCMPSche(ByVal psStaffID As String, ByVal pbScheAll As Boolean, ByVal pdtStart As DateTime, ByVal pdtEnd As DateTime, _
                                   ByVal psLocationID As String, ByVal pgrd As DataGridView) As Boolean
        Dim bRestTime As Boolean = False
        Dim sSignStart As String = ""
        Dim sSignEnd As String = ""
        Dim sNewColName As String = ""
        Dim alRestDur As New ArrayList

        Try
            ' Runs scan top to bottom per column. Example: 12:00..12:45 marked and 13:00 clear
            ' gives "12:00-13:00", which buildSchedule redraws the same way.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                For j As Integer = 0 To pgrd.RowCount - 1
                    ' Only cell ErrorText is read; the session gaps set by setRestTimeTable mark
                    ' the row ErrorText, not the cells, so they are not saved as breaks.
                    If Not bRestTime AndAlso pgrd.Item(i, j).ErrorText = "CMPREST" Then
                        sSignStart = pgrd.Rows(j).HeaderCell.Value
                        bRestTime = True
                    ElseIf bRestTime AndAlso pgrd.Item(i, j).ErrorText = "" Then
                        ' A run ends at the first cell whose ErrorText is empty, and that row's
                        ' header becomes the end time, exclusive like the end in buildSchedule.
                        sSignEnd = pgrd.Rows(j).HeaderCell.Value
                        bRestTime = False
                        alRestDur.Add(sSignStart & "-" & sSignEnd)
                    ElseIf bRestTime AndAlso j = pgrd.RowCount - 1 Then
                        ' A run still open at the last row ends with that row's header, so the
                        ' hidden last row acts as the closing time.
                        sSignEnd = pgrd.Rows(j).HeaderCell.Value
                        bRestTime = False
                        alRestDur.Add(sSignStart & "-" & sSignEnd)
                    End If
                Next
                Select Case i
                    Case 0
                        sNewColName = "cmpSchedule_mon"
                    Case 1
                        sNewColName = "cmpSchedule_tue"
                    Case 2
                        sNewColName = "cmpSchedule_wed"
                    Case 3
                        sNewColName = "cmpSchedule_thu"
                    Case 4
                        sNewColName = "cmpSchedule_fri"
                    Case 5
                        sNewColName = "cmpSchedule_sat"
                    Case 6
                        sNewColName = "cmpSchedule_sun"
                End Select

                With dbCMPSche.DataView
                    ' The filter ignores location and all-flag, so one unsaved row per staff
                    ' collects the breaks for every column.
                    .RowFilter = "staff_id = '" & psStaffID & "' AND cmpSchedule_id IS NULL"
                    If .Count = 0 Then
                        .AddNew()
                        .Item(.Count - 1).BeginEdit()
                        .Item(.Count - 1).Item("staff_id") = psStaffID
                        .Item(.Count - 1).Item("cmpSchedule_location_id") = psLocationID
                        .Item(.Count - 1).Item("cmpSchedule_all") = IIf(pbScheAll, 1, 0)
                        .Item(.Count - 1).Item("cmpSchedule_start_time") = pdtStart.ToString("yyyy/MM/dd")
                        .Item(.Count - 1).Item("cmpSchedule_end_time") = pdtEnd.ToString("yyyy/MM/dd")
                        .Item(.Count - 1).Item("cmpSchedule_status") = 1
                        ' A column with no breaks stores "", which clears that day when saved.
                        .Item(.Count - 1).Item(sNewColName) = Join(alRestDur.ToArray, ";")
                        .Item(.Count - 1).EndEdit()
                    Else
                        .Item(.Count - 1).BeginEdit()
                        .Item(.Count - 1).Item(sNewColName) = Join(alRestDur.ToArray, ";")
                        .Item(.Count - 1).EndEdit()
                    End If
                End With
                ' The run state and the list are reset per column, so runs never continue from
                ' Sunday into the next column.
                bRestTime = False
                alRestDur.Clear()

            Next
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets cells to white with no ErrorText, except in rows whose row ErrorText is "REST". Cell
    ''' styles override the row's gray DefaultCellStyle, so skipping those rows keeps the session
    ''' gaps gray.
    ''' </summary>
    Public Sub bClearSche(ByVal pgrd As DataGridView)
        Try
            For i As Integer = 0 To pgrd.ColumnCount - 1
                For j As Integer = 0 To pgrd.RowCount - 1
                    If pgrd.Rows(j).ErrorText <> "REST" Then
                        pgrd.Item(i, j).Style.BackColor = Color.White
                        pgrd.Item(i, j).ErrorText = ""
                    End If
                Next
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' HasChanges covers added, edited and removed schedule rows in dbCMPSche's DataSet.
    ''' </summary>
    Public Function bCMPScheHasChange() As Boolean
        Return dbCMPSche.DataSet.HasChanges()
    End Function

    ''' <summary>
    ''' Validate the inserted new schedule whether their ID is the same
    ''' </summary>
    Private Sub validateCMPScheduleID()
        ' Reads the largest saved cmpSchedule_id from the database and the smallest id among added
        ' rows of dbCMPSche, using the DefaultView's RowStateFilter and Sort. Errors are logged.
        Dim db As New DLL_Connection.clsDB
        Dim sID As String = ""
        Dim sNewID As String = ""

        Dim dbTmp As New DLL_Connection.clsDB("SELECT * FROM cmp_schedule")

        Try
            ' RowStateFilter Added limits the view to rows not yet saved; with none, the method
            ' leaves before querying the database.
            dbCMPSche.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbCMPSche.DataTable.DefaultView.Count = 0 Then Exit Sub

            sID = db.sExReader(clsSQL.fetchMaxID("cmp_schedule", "cmpSchedule_id", ""), "ID")

            With dbCMPSche.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "cmpSchedule_id"

                If .Count = 0 Then Exit Sub

                sNewID = .Item(0)("cmpSchedule_id").ToString

            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Finally restores the DefaultView to current rows with no filter or sort on every
            ' exit path, including the early Exit Sub, so later readers see the normal view.
            dbCMPSche.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbCMPSche.DataTable.DefaultView.RowFilter = ""
            dbCMPSche.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Saves schedule edits and cmp_order state in one transaction on dbCMPSche. Added rows are
    ''' inserted and Modified rows updated, then each staff in pdv gets an order entry. bCMPSche(k)
    ''' must correspond to pdv row k. The first failed statement returns False before the commit.
    ''' </summary>
    Public Function bSaveCMPSche(ByVal bCMPSche() As Boolean, ByVal pdv As DataView, ByVal psStaff As String, ByVal psLocationId As String) As Boolean
        Dim dt As DataTable
        Try
            ' The location id is escaped for a MySQL string literal: backslashes are doubled
            ' first, then quotes, so "a\'b" becomes 'a\\''b'.
            dt = New DLL_Connection.clsDB(String.Concat("select staff_id, cmp_order from cmp_order where location_id = '", Replace(Replace(psLocationId, "\", "\\"), "'", "''"), "'")).DataTable

            ' Runs before the transaction starts, on its own clsDB, reading the saved maximum id
            ' and the added rows' ids.
            validateCMPScheduleID()

            dbCMPSche.beginTransaction(True, "")

            With dbCMPSche.DataTable
                ' The late-bound changes copy, or an empty table when there are none, lets the
                ' loop skip unchanged data without a Nothing check.
                Dim dtCMPSche As Object = IIf(.GetChanges() Is Nothing, New DataTable, .GetChanges())

                For i As Integer = 0 To dtCMPSche.Rows.Count - 1
                    If dtCMPSche.Rows(i).RowState = DataRowState.Added Then
                        If Not dbCMPSche.bExNonQuery(clsSQL.insertCMPSchedule(dtCMPSche.Rows(i), psStaff), True, "", "tcma") Then Return False
                    End If

                    If dtCMPSche.Rows(i).RowState = DataRowState.Modified Then
                        If Not dbCMPSche.bExNonQuery(clsSQL.updateCMPSchedule(dtCMPSche.Rows(i), psStaff), True, "", "tcma") Then Return False
                    End If
                Next
                dtCMPSche = Nothing
            End With

            'Update cmp_order order
            For k As Integer = 0 To bCMPSche.Length - 1
                If pdv.Item(k)("staff_id") = "1-076" Then
                    Console.WriteLine("1-076")
                End If
                ' staff id already exist
                If dt.Select("staff_id = '" & pdv.Item(k)("staff_id") & "'").Length > 0 Then
                    ' status not change 
                    If dt.Select("staff_id = '" & pdv.Item(k)("staff_id") & "'")(0)("cmp_order") = -1 And bCMPSche(k) Then
                        ' Existing staff: an order of -1 with the flag now True becomes 0, and an
                        ' order above -1 with the flag now False becomes -1. An active staff
                        ' member that stays active keeps the order it already had.
                        If Not dbCMPSche.bExNonQuery(clsSQL.updateCmpOrder(pdv.Item(k)("staff_id"), 0, psLocationId, psStaff), True, "", "tcma") Then
                            Return False
                        End If
                        'status changed
                    ElseIf dt.Select("staff_id = '" & pdv.Item(k)("staff_id") & "'")(0)("cmp_order") > -1 And Not bCMPSche(k) Then
                        ' Setting -1 is how this method records a staff member as not active at
                        ' this location.
                        If Not dbCMPSche.bExNonQuery(clsSQL.updateCmpOrder(pdv.Item(k)("staff_id"), -1, psLocationId, psStaff), True, "", "tcma") Then
                            Return False
                        End If
                    End If
                    'new staff_id
                Else
                    ' A staff member with no cmp_order row at this location gets one: 0 when
                    ' active, -1 when not.
                    If bCMPSche(k) Then
                        If Not dbCMPSche.bExNonQuery(clsSQL.insertCmpOrder(pdv.Item(k)("staff_id"), 0, psLocationId, psStaff), True, "", "tcma") Then
                            Return False
                        End If
                    Else
                        If Not dbCMPSche.bExNonQuery(clsSQL.insertCmpOrder(pdv.Item(k)("staff_id"), -1, psLocationId, psStaff), True, "", "tcma") Then
                            Return False
                        End If
                    End If
                End If
            Next

            ' The commit result is the method's result, so True means every schedule and order
            ' statement was applied together.
            Return dbCMPSche.bCommitTransaction(True)
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each staff whose flag is False, sends an inactivate statement for the last row of that
    ''' staff in the view, inside one transaction. Rows without an id (not yet saved) are skipped.
    ''' The first failure returns False before the commit.
    ''' </summary>
    Public Function bInactiveCMPSche(ByVal bCMPSche() As Boolean, ByVal pdv As DataView, ByVal psStaff As String) As Boolean
        Try
            dbCMPSche.beginTransaction(True, "")

            For i As Integer = 0 To pdv.Count - 1
                If Not bCMPSche(i) Then
                    With dbCMPSche.DataView
                        .RowFilter = "staff_id = '" & pdv.Item(i)("staff_id").ToString.Trim & "'"

                        ' The filter is by staff only, so the last row across all locations and
                        ' both schedule kinds is the one inactivated.
                        If .Count > 0 AndAlso .Item(.Count - 1)("cmpSchedule_id").ToString.Trim <> "" Then
                            If Not dbCMPSche.bExNonQuery(clsSQL.inactiveCMPSchedule(.Item(.Count - 1)("cmpSchedule_id").ToString.Trim, psStaff), True, "", "tcma") Then Return False
                        End If
                    End With
                End If
            Next

            Return dbCMPSche.bCommitTransaction(True)
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Generate the schdule datatable with time slot base on the schedule start time, end time and period.
    ''' </summary>
    ''' <param name="pdtStart">Schedule start time</param>
    ''' <param name="pdtEnd">Schedule end time</param>
    ''' <param name="piPeriod">Schedule period</param>
    ''' <returns>True when the schedule datatable is generated</returns>
    Private Function generateSchedule(ByVal pdtStart As DateTime, ByVal pdtEnd As DateTime, ByVal piPeriod As Integer) As Boolean
        ' Builds one slot row per period step from start, including the slot at or beyond the end.
        ' The count is Ceiling(minutes / period) + 1. Example: 09:00-18:00 with 15 minutes gives
        ' 37 rows, 09:00 to 18:00; 09:00-10:10 with 30 gives 09:00, 09:30, 10:00 and 10:30.
        Try
            dtSche = New DataTable

            ' Generate datatable that store the schedule time slot every row
            dtSche.Columns.Add("sche_index")
            dtSche.Columns.Add("sche_time_slot")

            ' Populate the schedule datatable with time slot
            For i As Integer = 0 To Math.Ceiling((pdtEnd - pdtStart).TotalMinutes / piPeriod)
                ' The columns have no declared type, so they store strings; the index is kept as
                ' text and the slot as "HH:mm" in 24-hour form.
                dtSche.Rows.Add(i, pdtStart.ToString("HH:mm"))
                pdtStart = pdtStart.AddMinutes(piPeriod)
            Next

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    '''  Set rest color if the time table have setting am/pm/night schedule but have gap.
    ''' </summary>
    ''' <param name="pdrSche">Contain diff schedule time type start and end time </param>
    ''' <param name="pgrd">Schedule time table usercontrol</param>
    Private Function setRestTimeTable(ByVal pdrSche As DataRow, ByVal pgrd As DataGridView) As Boolean
        ' Greys whole grid rows for the gaps between enabled sessions and sets their row ErrorText
        ' to "REST": AM to PM, PM to night, and AM to night when PM is "0". Only the time of day
        ' of the stored times is used.
        Dim sAMEnd As DateTime ' AM End Time
        Dim sPMStart As DateTime ' PM Start Time
        Dim sPMEnd As DateTime ' PM End Time
        Dim sNightStart As DateTime ' Nght Start Time
        Dim iStart As Integer = 0

        Try
            ' Session times are read only for enabled sessions; a disabled one keeps its default
            ' DateTime of midnight.
            With pdrSche
                ' Assigned am/pm/night end time if schdeule configured
                ' AM setting
                If .Item("schedule_am_duty").ToString.Trim = "1" Then
                    sAMEnd = CDate(.Item("schedule_am_end_time").ToString.Trim)
                End If

                ' PM setting
                If .Item("schedule_pm_duty").ToString.Trim = "1" Then
                    sPMStart = CDate(.Item("schedule_pm_start_time").ToString.Trim)
                    sPMEnd = CDate(.Item("schedule_pm_end_time").ToString.Trim)
                End If

                ' Night setting
                If .Item("schedule_night_duty").ToString.Trim = "1" Then
                    sNightStart = CDate(.Item("schedule_night_start_time").ToString.Trim)
                End If
            End With


            ' The branches are independent, so with all three sessions enabled both the AM/PM and
            ' the PM/night gaps are marked.
            With pgrd
                ' AM set, PM set
                If pdrSche.Item("schedule_am_duty").ToString.Trim = "1" And pdrSche.Item("schedule_pm_duty").ToString.Trim = "1" Then
                    ' Search starting color is gray
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            ' Each header is turned into a full date-time by joining today's date
                            ' and the slot text, then parsed with CDate, so parsing follows the
                            ' current culture; only TimeOfDay is compared.
                            If CDate(Now.Date & " " & .Rows(i).HeaderCell.Value).TimeOfDay > sAMEnd.TimeOfDay Then
                                ' Starts one row before the first slot after the AM end, which is
                                ' the slot at the end time. Example: AM end 13:00 and PM start
                                ' 14:00 with 15-minute slots mark 13:00, 13:15, 13:30 and 13:45;
                                ' 14:00 stops the loop.
                                iStart = i - 1
                                Exit For
                            End If
                        End If
                    Next

                    ' Set color
                    For i As Integer = iStart To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            ' Marking stops at the first slot at or after the next session's
                            ' start, so that session's first slot stays normal.
                            If CDate(Now.Date & " " & .Rows(i).HeaderCell.Value).TimeOfDay < sPMStart.TimeOfDay Then
                                .Rows(i).DefaultCellStyle.BackColor = Color.Gray
                                .Rows(i).ErrorText = "REST"
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' PM set, Night set
                If pdrSche.Item("schedule_pm_duty").ToString.Trim = "1" And pdrSche.Item("schedule_night_duty").ToString.Trim = "1" Then
                    ' Search starting color is gray
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            If CDate(Now.Date & " " & .Rows(i).HeaderCell.Value).TimeOfDay > sPMEnd.TimeOfDay Then
                                iStart = i - 1
                                Exit For
                            End If
                        End If
                    Next

                    ' Set color
                    For i As Integer = iStart To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            If CDate(Now.Date & " " & .Rows(i).HeaderCell.Value).TimeOfDay < sNightStart.TimeOfDay Then
                                .Rows(i).DefaultCellStyle.BackColor = Color.Gray
                                .Rows(i).ErrorText = "REST"
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Night set, AM set, PM not set
                If pdrSche.Item("schedule_am_duty").ToString.Trim = "1" And pdrSche.Item("schedule_night_duty").ToString.Trim = "1" And pdrSche.Item("schedule_pm_duty").ToString.Trim = "0" Then
                    ' Search starting slot index
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            ' With PM "0", the first gap row is found by an exact match with the
                            ' AM end time rather than by stepping back one row; if no slot equals
                            ' it, iStart keeps its earlier value.
                            If CDate(.Rows(i).HeaderCell.Value).TimeOfDay = CDate(sAMEnd).TimeOfDay Then
                                iStart = i
                                Exit For
                            End If
                        End If
                    Next

                    ' Set color
                    For i As Integer = iStart To .RowCount - 1
                        If .Rows(i).HeaderCell.Value <> " " Then
                            If CDate(.Rows(i).HeaderCell.Value).TimeOfDay < CDate(sNightStart).TimeOfDay Then
                                .Rows(i).DefaultCellStyle.BackColor = Color.Gray
                                .Rows(i).ErrorText = "REST"
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Writes status 1 or 0 into the last "all" schedule row for the staff and location, in memory
    ''' only; bSaveCMPSche later saves it as a Modified row. Nothing happens when no such row
    ''' exists.
    ''' </summary>
    Public Sub UpdateCMPScheStatus(ByVal psStaffId As String, ByVal pbStatus As Boolean, ByVal psLocationID As String)
        With dbCMPSche.DataView
            .RowFilter = "staff_id = '" & psStaffId & "'  and cmpSchedule_location_id = '" & psLocationID & "' AND cmpSchedule_all = 1"

            If .Count > 0 Then
                .Item(dbCMPSche.DataView.Count - 1)("cmpSchedule_status") = IIf(pbStatus, 1, 0)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Get all the directory & file names from the specified directory recursively and save it in dictionary.
    ''' </summary>
    ''' <param name="filesDictionary">Dictionary of archive entry name and full file path</param>
    ''' <param name="pathToDirectory">Directory to add</param>
    Private Shared Sub AddFilesFromDirectoryToDictionary(ByVal filesDictionary As Dictionary(Of String, String), ByVal pathToDirectory As String)
        ' Collects every file under the folder, recursively, with keys relative to the folder's
        ' parent and lowercased. Example: D:\bk\T\tcma\a.frm is keyed "tcma\a.frm". Add throws on
        ' a key that is already present, which makes the backup fail as a whole.
        Dim directoryInfo As New DirectoryInfo(pathToDirectory)
        Dim files As FileInfo() = directoryInfo.GetFiles("*.*", SearchOption.AllDirectories)

        For Each fileInfo As FileInfo In files
            ' Removing the parent path plus one separator keeps the folder's own name at the front
            ' of the key, so each folder keeps its own subtree inside the archive.
            filesDictionary.Add(fileInfo.FullName.Replace(directoryInfo.Parent.FullName + Path.DirectorySeparatorChar, "").ToLower(), fileInfo.FullName)
        Next
    End Sub

#Region "Medicine Setting"
    ''' <summary>
    ''' Loads two settings into radio pairs: get_med_use 1 checks prbtEnable and anything else
    ''' prbtDisable; payment_dispense 0 checks poptPayDisp and anything else poptDispPay. An error
    ''' is logged and leaves the buttons unchanged.
    ''' </summary>
    Public Sub getMedicineSetting(ByRef prbtEnable As RadioButton, ByRef prbtDisable As RadioButton, _
                                  ByVal poptPayDisp As RadioButton, ByVal poptDispPay As RadioButton)
        Try
            If db.sExReader(clsSQL.GetSetting("get_med_use"), "genSet_val") = 1 Then
                prbtEnable.Checked = True
            Else
                prbtDisable.Checked = True
            End If

            If db.sExReader(clsSQL.GetSetting("payment_dispense"), "genSet_val") = 0 Then
                poptPayDisp.Checked = True
            Else
                poptDispPay.Checked = True
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' Get whether the get medicine count down is in use
    ''' <returns>Use/No use (True/False)</returns>
    Public Function getMedicineSetting() As Boolean
        ' Returns True only when get_med_use equals 1. On an exception, the error is logged and
        ' the function ends without a Return, so it gives the default False.
        Try
            If db.sExReader(clsSQL.GetSetting("get_med_use"), "genSet_val") = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Function

    ''' Save get medicine count down "Use/No use" setting in DB
    ''' <returns>Boolean:True:Save successed; False:Save failed</returns>
    Public Function updateGetMedicineSetting(ByVal piUse As Integer, ByVal psName As String, ByVal pdb As DLL_Connection.clsDB) As Boolean
        Try
            ' piUse is passed where UpdateSetting takes the value, so 1 or 0 is stored as the
            ' setting's value for psName.
            If Not pdb.bExNonQuery(clsSQL.UpdateSetting(piUse, psName, ""), True, "", "tcma") Then Return False
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#End Region

#Region "Patient Setting"
    ''' <summary>
    ''' Splits pat_field on ";" and sets each box from its element by VB's string-to-Boolean
    ''' conversion: "True"/"False" or numbers, with "0" False and other numbers True. Element 2 is
    ''' not read. A string with fewer than seven parts throws after the earlier boxes are set, and
    ''' the error is logged.
    ''' </summary>
    Public Sub getPatInfoSetting(ByRef pChkChiName As CheckBox, ByRef pChkEngName As CheckBox, ByRef pChkDOB As CheckBox, _
                             ByRef pChkHKID As CheckBox, ByRef pChkTel As CheckBox, ByRef pChkAddr As CheckBox)
        Try
            Dim sValueArr() As String = db.sExReader(clsSQL.GetSetting("pat_field"), "genSet_val").Trim.Split(";")

            pChkChiName.Checked = sValueArr(0)
            pChkEngName.Checked = sValueArr(1)
            pChkDOB.Checked = sValueArr(3)
            pChkHKID.Checked = sValueArr(4)
            pChkTel.Checked = sValueArr(5)
            pChkAddr.Checked = sValueArr(6)
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the same split array unconverted, so callers read positions 0..6 themselves; an
    ''' error is logged and gives Nothing.
    ''' </summary>
    Public Function getPatInfoSetting() As String()
        Try
            Return db.sExReader(clsSQL.GetSetting("pat_field"), "genSet_val").Trim.Split(";")
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function


#End Region

#Region "Patient Label"
    ''' <summary>
    ''' A stored "A6" checks the A6 button; any other value checks A7. False is returned only when
    ''' the loaded DataTable is Nothing.
    ''' </summary>
    Public Function bGetPatLabelSize(ByRef pRbtPatLabelA6 As RadioButton, ByRef pRbtPatLabelA7 As RadioButton) As Boolean
        Dim dt As DataTable = New DLL_Connection.clsDB(clsSQL.GetSetting("patient_label_size")).DataTable

        If Not dt Is Nothing Then
            If dt.Select("genSet_name = 'patient_label_size'")(0)("genSet_val") = "A6" Then
                pRbtPatLabelA6.Checked = True
            Else
                pRbtPatLabelA7.Checked = True
            End If
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    Public Function GetLogReport() As DLL_Connection.clsDB
        ' Returns a new clsDB loaded with the log report header query by assigning to the function
        ' name; the shared db field is not changed.
        GetLogReport = New DLL_Connection.clsDB(clsSQL.GetLogReportHeader)
    End Function

    ''' <summary>
    ''' Sends every row of pdtKeyTable, changed or not, as a key update inside one transaction. The
    ''' first failed statement returns False before the commit; otherwise the commit result decides.
    ''' </summary>
    Public Function bKeysUpdate(ByVal pdtKeyTable As DataTable, ByVal psStaffName As String) As Boolean
        Dim dbSave As New DLL_Connection.clsDB

        dbSave.beginTransaction(True, "")

        For i As Integer = 0 To pdtKeyTable.Rows.Count - 1
            If Not dbSave.bExNonQuery(clsSQL.UpdateKeys(pdtKeyTable.Rows(i), psStaffName), True, "", "tcma") Then Return False
        Next

        If Not dbSave.bCommitTransaction(True) Then Return False Else Return True
    End Function

    Public Function dtfetchAllSetting() As DataTable
        ' Returns the table loaded by fetchAllSetting; there is no Try, so a load error reaches
        ' the caller.
        Return New DLL_Connection.clsDB(clsSQL.fetchAllSetting).DataTable
    End Function

    ''' <summary>
    ''' Inserts Added rows and updates Modified rows on the caller's pdbSave; Deleted and unchanged
    ''' rows are skipped. There is no transaction or Try here, so grouping and error handling are
    ''' left to the caller.
    ''' </summary>
    Public Function bUpdateSettung(ByVal pdtSetting As DataTable, ByVal psStaff As String, ByVal pdbSave As DLL_Connection.clsDB) As Boolean
        For Each dr As DataRow In pdtSetting.Rows
            If dr.RowState = DataRowState.Added Then
                If Not pdbSave.bExNonQuery(clsSQL.InsertSetting(dr, psStaff), True, "", "tcma") Then Return False
            ElseIf dr.RowState = DataRowState.Modified Then
                If Not pdbSave.bExNonQuery(clsSQL.UpdateSetting(dr, psStaff), True, "", "tcma") Then Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Binds the doctor order list for a location under localized headers, with staff_id and
    ''' cmp_order hidden. The grid gets a copy of the rows, so changes in the grid do not affect
    ''' dbCmpOrder; updateCmpOrder later reads them back from the grid's DataView.
    ''' </summary>
    Public Sub fetchCmpOrder(ByVal pgrd As DataGridView, ByVal psLocationId As String)
        Try
            Dim dbCmpOrder As New DLL_Connection.clsDB(clsSQL.fetchCmpOrder(psLocationId))
            pgrd.DataSource = Nothing
            ' Columns are removed before they are added again, so repeated calls do not accumulate
            ' columns.
            pgrd.Columns.Clear()

            Select Case msLang
                Case "sc"
                    clsOther.addColumn(pgrd, "", "staff_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "医师注册编号", "staff_cmp_code", 60, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "医师名称", "staff_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "cmp_order", "cmp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "staff_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "CMP Code", "staff_cmp_code", 60, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Name", "staff_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "cmp_order", "cmp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case Else
                    clsOther.addColumn(pgrd, "", "staff_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "醫師註冊編號", "staff_cmp_code", 60, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "醫師名稱", "staff_name", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "cmp_order", "cmp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            If dbCmpOrder.DataTable.Rows.Count > 0 Then
                pgrd.DataSource = dbCmpOrder.DataTable.Copy.DefaultView
            Else
                ' With no rows, an empty DataView with no table is bound; updateCmpOrder then sees
                ' Count 0 and saves nothing.
                pgrd.DataSource = New DataView
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the cmp_order of every row of the grid's bound DataView, in view order, on a new
    ''' clsDB without a transaction. The first failure returns False with earlier rows already
    ''' written.
    ''' </summary>
    Public Function updateCmpOrder(ByVal pgrd As DataGridView, ByVal psLocationId As String, ByVal psStaff As String) As Boolean
        Try
            Dim db As New DLL_Connection.clsDB

            ' The grid must be bound to a DataView, as fetchCmpOrder does; another DataSource type
            ' makes CType throw, and the error is logged.
            Dim dv As DataView = CType(pgrd.DataSource(), DataView)

            For i As Integer = 0 To dv.Count - 1
                If Not db.bExNonQuery(clsSQL.updateCmpOrder(dv.Item(i)("staff_id"), dv.Item(i)("cmp_order"), psLocationId, psStaff), True, "", "tcma") Then Return False
            Next
            dv = Nothing

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
    Public Function dtfetchpwdSetting() As DataTable
        ' Returns the table loaded by fetchpwdSetting; like dtfetchAllSetting it has no Try.
        Return New DLL_Connection.clsDB(clsSQL.fetchpwdSetting).DataTable
    End Function

    ''' <summary>
    ''' Same pattern as bSaveDBBackup for password settings: each changed row's genSet_val is sent
    ''' through updatepwdSet inside one transaction that is always started. The first failure
    ''' returns False before the commit.
    ''' </summary>
    Public Function bSavepwdSetting1(ByVal pwdt As DataTable, ByVal sStaff As String) As Boolean
        Dim db As New DLL_Connection.clsDB

        Try
            db.beginTransaction(True, "")
            Dim dt As Object = IIf(pwdt.GetChanges() Is Nothing, New DataTable, pwdt.GetChanges())

            For i As Integer = 0 To dt.Rows.Count - 1
                Dim sGenID As String = dt.Rows(i).Item("genSet_name").ToString.Trim

                If Not db.bExNonQuery(clsSQL.updatepwdSet(sGenID, dt.Rows(i).Item("genSet_val").ToString.Trim, sStaff), True, "", "tcma") Then Return False
            Next

            dt = Nothing

            If db.bCommitTransaction(True) Then Return True Else Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
End Class
