Imports DLL_Connection
Imports Xunit

''' <summary>
''' Jobs 12 and 13: locations and rooms.
''' </summary>
Public Class LocationRoomTests
    ''' <summary>
    ''' Two active locations and three rooms; the largest room id, 2-005, belongs to location 2.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM location")
        Exec("DELETE FROM room")
        Exec("INSERT INTO location (location_id, location_name, location_status) VALUES (1, 'Central', 1), (2, 'Mong Kok', 1)")
        Exec("INSERT INTO room (room_id, room_name, location_id) VALUES ('1-001', 'Room A', 1), ('1-002', 'Room C', 1), ('2-005', 'Room X', 2)")
    End Sub

    ''' <summary>
    ''' Runs the save inside a transaction on a fresh clsDB and commits only when the save returns
    ''' True; AndAlso skips the commit on False.
    ''' </summary>
    Private Function Save(ByVal pSave As Func(Of clsDB, Boolean)) As Boolean
        Dim dbSave As New clsDB
        dbSave.beginTransaction(True, "")
        Return pSave(dbSave) AndAlso dbSave.bCommitTransaction(True)
    End Function

    <Fact>
    Public Sub LocationRenamedAndDeactivatedIsStoredAndReloaded()
        Dim setting As New DLL_Setting.clsSetting("en")
        Dim grd As DataGridView = NewGrid()
        setting.fetchLocation(grd)
        Assert.Equal("Activate", grd.Rows(0).Cells("status").Value)

        ' The name is given with spaces around it and the location is deactivated.
        Assert.True(setting.modifyLocation(0, " Mary's ", False))
        Assert.True(setting.bLocationHasChange())
        Assert.True(Save(Function(db) setting.saveLocation("tester", db)))
        setting.reloadLocation()
        Assert.False(setting.bLocationHasChange())
        ' The stored name is trimmed and keeps its quote, and the status column shows the inactive
        ' label.
        Assert.Equal("Mary's", grd.Rows(0).Cells("location_name").Value)
        Assert.Equal("Dectivate", grd.Rows(0).Cells("status").Value)
        Assert.Equal("0", Scalar("SELECT location_status FROM location WHERE location_id = 1"))

        ' A deactivated location comes back active once its status is set again.
        setting.modifyLocation(0, "Mary's", True)
        Save(Function(db) setting.saveLocation("tester", db))
        setting.reloadLocation()
        Assert.Equal("Activate", grd.Rows(0).Cells("status").Value)
    End Sub

    <Fact>
    Public Sub LocationColumnsAndStatusFollowTheLanguage()
        ' Deactivating location 2 makes row 1 show the inactive label in each language.
        Exec("UPDATE location SET location_status = 0 WHERE location_id = 2")
        For Each lang In {({"tc", "名稱", "停用"}), ({"sc", "名称", "停用"}), ({"en", "Location Name", "Dectivate"})}
            Dim grd As DataGridView = NewGrid()
            Dim setting As New DLL_Setting.clsSetting(lang(0))
            setting.fetchLocation(grd)
            Assert.Equal(lang(1), grd.Columns("location_name").HeaderText)
            Assert.Equal(lang(2), grd.Rows(1).Cells("status").Value)
            ' Of all the columns, only the name and the status are visible.
            Assert.Equal({"location_name", "status"}, grd.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Name).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub EmptyOrDuplicateLocationNameIsRefused()
        Dim setting As New DLL_Setting.clsSetting("tc")
        setting.fetchLocation(NewGrid())
        Dim bOK As Boolean = True
        ' A name of spaces only, and another location's name, each raise one box with the "提示"
        ' caption and are refused.
        Assert.Equal({"提示"}, Captions(Sub() bOK = setting.modifyLocation(0, "  ", True)))
        Assert.False(bOK)
        Assert.Equal({"提示"}, Captions(Sub() bOK = setting.modifyLocation(0, "Mong Kok", True)))
        Assert.False(bOK)
        ' Keeping a location's own name is no duplicate.
        Assert.True(setting.modifyLocation(1, "Mong Kok", True))
    End Sub

    <Fact>
    Public Sub RoomsAddedEditedAndDeletedAreStoredForTheirLocation()
        Dim setting As New DLL_Setting.clsSetting("tc")
        Dim grd As DataGridView = NewGrid()
        setting.fetchRoom("1", grd)
        Assert.Equal("Room A,Room C", String.Join(",", grd.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("room_name").Value)))

        ' The next id continues after the largest in the database (2-005) and in the grid.
        Assert.True(setting.modifyRoom(0, "Room B", "ADD", "1"))
        Assert.True(setting.modifyRoom(0, "Room D", "ADD", "1"))
        ' Set before the EDIT call.
        setting.RoomEditMode = True
        ' Indexes 0 and 1 still point at the seeded rooms A and C after the two adds.
        Assert.True(setting.modifyRoom(0, "Room A's", "EDIT", "1"))
        Assert.True(setting.modifyRoom(1, "Room C", "DEL", "1"))
        Assert.True(setting.bRoomHasChange())
        Assert.True(Save(Function(db) setting.saveRoom("tester", db)))

        setting.reloadRoom()
        Assert.False(setting.bRoomHasChange())
        Assert.Equal("1-001 Room A's,1-006 Room B,1-007 Room D",
                     String.Join(",", grd.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells("room_id").Value & " " & r.Cells("room_name").Value)))
        ' The room at location 2 is untouched.
        Assert.Equal("Room X", Scalar("SELECT room_name FROM room WHERE location_id = 2"))
    End Sub

    <Fact>
    Public Sub EmptyOrDuplicateRoomNameIsRefused()
        Dim setting As New DLL_Setting.clsSetting("tc")
        setting.fetchRoom("1", NewGrid())
        Dim bOK As Boolean = True
        ' An empty name, and on ADD or EDIT the name of an existing room at the same location, are
        ' each refused with one "提示" box.
        Assert.Equal({"提示"}, Captions(Sub() bOK = setting.modifyRoom(0, "", "ADD", "1")))
        Assert.False(bOK)
        Assert.Equal({"提示"}, Captions(Sub() bOK = setting.modifyRoom(0, "Room C", "ADD", "1")))
        Assert.False(bOK)
        setting.RoomEditMode = True
        Assert.Equal({"提示"}, Captions(Sub() bOK = setting.modifyRoom(0, "Room C", "EDIT", "1")))
        Assert.False(bOK)
    End Sub
End Class
