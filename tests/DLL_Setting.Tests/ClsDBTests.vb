Imports DLL_Connection
Imports Xunit

Public Class ClsDBTests
    ''' <summary>
    ''' Builds the SQL text that the clsDB calls run.
    ''' </summary>
    Private ReadOnly clsSQL As New DLL_SQL.clsSQL

    <Fact>
    Public Sub ValueWithBackslashAndQuoteRoundTrips()
        Dim db As New clsDB
        ' The value holds both a backslash and a single quote; reading the same value back shows
        ' the statement kept both characters as written.
        Assert.True(db.bExNonQuery(clsSQL.UpdateSetting("D:\a'b", "backup_path", "t"), True, "", "tcma"))
        Assert.Equal("D:\a'b", db.sExReader(clsSQL.GetSetting("backup_path"), "genSet_val"))
    End Sub

    <Fact>
    Public Sub SExReaderGivesEmptyWhenNoRow()
        ' A query with no matching row gives an empty string, not Nothing and not an exception.
        Assert.Equal("", New clsDB().sExReader(clsSQL.GetSetting("no_such_setting"), "genSet_val"))
    End Sub

    <Fact>
    Public Sub CommitKeepsWhatTheTransactionWrote()
        Dim db As New clsDB
        db.beginTransaction(True, "")
        db.bExNonQuery(clsSQL.UpdateSetting("kg", "dispense_unit", ""), True, "", "tcma")
        ' Outside the transaction the old value still shows until the commit.
        Assert.Equal("g", Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'dispense_unit'"))
        Assert.True(db.bCommitTransaction(True))
        Assert.Equal("kg", Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'dispense_unit'"))
        ' Puts back the seeded 'g' so other tests find the original value.
        Exec("UPDATE general_setting SET genSet_val = 'g' WHERE genSet_name = 'dispense_unit'")
    End Sub

    <Fact>
    Public Sub RefusedStatementEndsTheTransactionAndIsLoggedOnce()
        Dim sLog As String = IO.Path.Combine(Application.StartupPath, "ErrorLog.txt")
        ' Earlier log text is remembered so that only the lines this test adds are counted.
        Dim sBefore As String = If(IO.File.Exists(sLog), IO.File.ReadAllText(sLog), "")
        Dim db As New clsDB
        db.beginTransaction(True, "")
        Assert.True(db.bExNonQuery(clsSQL.UpdateSetting("kg", "dispense_unit", ""), True, "", "tcma"))
        Assert.False(db.bExNonQuery("INSERT INTO no_such_table VALUES (1)", True, "", "tcma"))
        ' After the refused insert the commit reports failure, and the earlier update is not kept
        ' either.
        Assert.False(db.bCommitTransaction(True))
        Assert.Equal("g", Scalar("SELECT genSet_val FROM general_setting WHERE genSet_name = 'dispense_unit'"))
        Dim sAdded As String = IO.File.ReadAllText(sLog).Substring(sBefore.Length)
        ' Counts lines that begin with a "yyyy-MM-dd HH:mm:ss " stamp; exactly one means the
        ' failure was logged once, not once per call.
        Assert.Single(Text.RegularExpressions.Regex.Matches(sAdded, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d ", Text.RegularExpressions.RegexOptions.Multiline))
    End Sub

    <Fact>
    Public Sub UpdateDataSetDropsPendingChanges()
        ' Loads the single dispense_unit row into the object's DataSet.
        Dim db As New clsDB(clsSQL.GetSetting("dispense_unit"))
        db.DataView(0)("genSet_val") = "changed"
        db.DataTable.Rows.Add("extra", "x")
        ' An edited row and an added row are both thrown away: one row remains, holding the stored
        ' 'g', and nothing is pending.
        db.updateDataSet()
        Assert.False(db.DataSet.HasChanges())
        Assert.Equal(1, db.DataView.Count)
        Assert.Equal("g", db.DataView(0)("genSet_val"))
    End Sub
End Class
