''' <summary>
''' Job 9: members and staff with their groups and roles (export both ways, replace and orphan clean-up at the branch).
''' </summary>
Public Class Job09Tests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase
    Private ReadOnly fromDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(-5))
    Private ReadOnly toDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now.AddDays(1))

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub Reset()
        For Each t As String In {"ProductLevel", "MemberGroup", "MemberGroupAccess", "Members", "UserDefineValue", "FingerPrintDetailMember",
                                 "RewardPointSummary", "HistoryOfChangeMemberCode", "iNetLoga_MemberLink", "MemberSaleHistory", "MemberTopSaleProduct",
                                 "StaffRole", "Staffs", "StaffAccess", "StaffRoleAccessUser", "StaffShopData", "StaffRoleAccessInventory",
                                 "StaffRoleViewInventory", "MemberSearchColumn", "FingerPrintDetailStaff", "StaffWorkingSession", "TransferDataLog"}
            db.Exec("Delete From " & t)
        Next
    End Sub

    Private Function AllTables(ByVal ParamArray absent() As String) As DataTable
        Dim dt As DataTable = db.List("Select TABLE_NAME as Name From information_schema.TABLES Where TABLE_SCHEMA = DATABASE()")
        For Each name As String In absent
            dt.Select("Name = '" & name & "'")(0).Delete()
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    Private Shared Function Ids(ByVal dt As DataTable, ByVal column As String) As String
        Dim values As New List(Of String)
        For Each r As DataRow In dt.Rows
            values.Add(CStr(r(column)))
        Next
        values.Sort(StringComparer.Ordinal)
        Return String.Join(",", values)
    End Function

    Private Sub AddMembers()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, SynchronizeMemberGroup, SynchronizeStaffRole) VALUES (1, NULL, NULL), (2, '1,2', '1,2');" &
                "Insert INTO MemberGroup(MemberGroupID, Deleted, InsertAtProductLevelID) VALUES (1, 0, 1), (2, 0, 1), (3, 0, 2);" &
                "Insert INTO MemberGroupAccess(MemberGroupID, ProductLevelID) VALUES (1, 2), (2, 2), (1, 3);" &
                "Insert INTO Members(MemberID, MemberCode, MemberGroupID, Deleted, UpdateDate) VALUES (1, 'M1', 1, 0, Now() - INTERVAL 1 DAY)," &
                "(2, 'M2', 2, 0, Now() - INTERVAL 1 DAY), (3, 'M3', 3, 0, Now() - INTERVAL 1 DAY), (4, 'M4', 1, 0, Now() - INTERVAL 30 DAY), (5, 'M5', 1, 0, NULL);" &
                "Insert INTO UserDefineValue(MemberOrStaff, MemberStaffID, UDDID) VALUES (1, 1, 1), (0, 1, 1), (1, 4, 1);" &
                "Insert INTO FingerPrintDetailMember(MemberID, FingerID, UpdateDate) VALUES (1, 1, Now() - INTERVAL 1 DAY), (3, 1, Now() - INTERVAL 1 DAY), (4, 1, Now() - INTERVAL 30 DAY);" &
                "Insert INTO RewardPointSummary(MemberID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (4, Now() - INTERVAL 30 DAY);" &
                "Insert INTO iNetLoga_MemberLink(MemberID, UpdateDate) VALUES (1, Now() - INTERVAL 1 DAY), (4, Now() - INTERVAL 30 DAY);" &
                "Insert INTO HistoryOfChangeMemberCode(HistoryID, ProductLevelID, HistoryDateTime) VALUES (1, 2, Now() - INTERVAL 1 DAY), (2, 3, Now() - INTERVAL 1 DAY), (3, 2, Now() - INTERVAL 30 DAY);" &
                "Insert INTO MemberSaleHistory(MemberID) VALUES (1), (2), (3);" &
                "Insert INTO MemberTopSaleProduct(MemberID) VALUES (1), (3);")
    End Sub

    <Fact>
    Public Sub ExportMemberSet_ExportsSynchronizedGroupsToTheBranchAndBranchGroupsToHQ()
        Reset()
        AddMembers()

        Dim ds As DataSet = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, AllTables(), 1, 2, fromDate, toDate, True, ManageDataTypeMode.NormalMode, "", False)

        Assert.Equal("1,2", Ids(ds.Tables("MemberGroupAccess"), "MemberGroupID"))
        Assert.Equal("1,2", Ids(ds.Tables("MemberGroup"), "MemberGroupID"))
        Assert.Equal("1,2", Ids(ds.Tables("Members"), "MemberID"))        ' group 3 not synchronized, 4 and 5 out of range
        Assert.Equal("1", Ids(ds.Tables("MemberUserDefineValue"), "MemberStaffID"))
        Assert.Equal("1", Ids(ds.Tables("FingerPrintDetailMember"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("RewardPointSummary"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("HistoryOfChangeMemberCode"), "HistoryID"))
        Assert.False(ds.Tables.Contains("iNetLoga_MemberLink"))
        Assert.Equal(0L, db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ExportMemberID'"))

        ' Branch to HQ: the groups made at the branch, every changed member, no access or summary rows.
        ds = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, AllTables(), 2, 1, fromDate, toDate, False, ManageDataTypeMode.NormalMode, "", False)
        Assert.Equal("3", Ids(ds.Tables("MemberGroup"), "MemberGroupID"))
        Assert.Equal("1,2,3", Ids(ds.Tables("Members"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("iNetLoga_MemberLink"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("HistoryOfChangeMemberCode"), "HistoryID"))
        Assert.False(ds.Tables.Contains("MemberGroupAccess") OrElse ds.Tables.Contains("RewardPointSummary"))

        ' Optional tables that are absent are left out.
        ds = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, AllTables("iNetLoga_MemberLink", "HistoryOfChangeMemberCode"), 2, 1, fromDate, toDate, False, ManageDataTypeMode.NormalMode, "", False)
        Assert.False(ds.Tables.Contains("iNetLoga_MemberLink") OrElse ds.Tables.Contains("HistoryOfChangeMemberCode"))
    End Sub

    <Fact>
    Public Sub ExportMemberSet_ShopWithoutProductLevelRowGetsAllGroupsSinceTheLastTransfer()
        Reset()
        AddMembers()

        ' Shop 9 has no ProductLevel row: every group; no transfer logged: ten years back, members without UpdateDate too.
        Dim ds As DataSet = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, AllTables(), 1, 9, "", "", True, ManageDataTypeMode.NormalMode, "", False)

        Assert.Equal("1,2,3", Ids(ds.Tables("MemberGroup"), "MemberGroupID"))
        Assert.Equal("1,2,3,4,5", Ids(ds.Tables("Members"), "MemberID"))
        Assert.Equal(0, ds.Tables("MemberGroupAccess").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExportMemberSaleHistorySet_TakesOnlySynchronizedGroupsForTheBranch()
        Reset()
        AddMembers()
        db.Exec("Update ProductLevel Set SynchronizeMemberGroup = '1' Where ProductLevelID = 2")

        Dim ds As DataSet = ExportDataMySQL.ExportMemberSaleHistorySet(db.DBUtil, db.Conn, New DataSet, 1, 2, "", "", True, ManageDataTypeMode.NormalMode)
        Assert.Equal("1", Ids(ds.Tables("MemberSaleHistory"), "MemberID"))
        Assert.Equal("1", Ids(ds.Tables("MemberTopSaleProduct"), "MemberID"))

        ds = ExportDataMySQL.ExportMemberSaleHistorySet(db.DBUtil, db.Conn, New DataSet, 2, 1, "", "", False, ManageDataTypeMode.NormalMode)
        Assert.Equal("1,2,3", Ids(ds.Tables("MemberSaleHistory"), "MemberID"))
        Assert.Equal("1,3", Ids(ds.Tables("MemberTopSaleProduct"), "MemberID"))
    End Sub

    <Fact>
    Public Sub ExportStaffSet_ExportsSynchronizedRolesToTheBranchAndBranchRolesToHQ()
        Reset()
        AddMembers()
        Dim key As String = GlobalVariable.strMySQLEncodePassword
        db.Exec("Insert INTO StaffRole(StaffRoleID, AddingFromBranch, Deleted) VALUES (1, 0, 0), (2, 0, 0), (3, 0, 0), (4, 2, 0);" &
                "Insert INTO Staffs(StaffID, StaffRoleID, AddingFromBranch, Deleted, UpdateDate, StaffPasswordPocket) VALUES " &
                "(1, 1, 0, 0, Now() - INTERVAL 1 DAY, Encode('pw1', '" & key & "')), (2, 2, 2, 0, Now() - INTERVAL 1 DAY, NULL)," &
                "(3, 3, 0, 0, Now() - INTERVAL 1 DAY, NULL), (4, 1, 5, 0, Now() - INTERVAL 1 DAY, NULL), (5, 1, 0, 0, Now() - INTERVAL 30 DAY, NULL);" &
                "Insert INTO StaffAccess(ProductLevelID, StaffRoleID) VALUES (2, 1), (2, 3), (3, 1);" &
                "Insert INTO StaffRoleAccessUser(StaffRoleID) VALUES (1), (3);" &
                "Insert INTO StaffShopData(StaffID) VALUES (1), (3);" &
                "Insert INTO StaffRoleAccessInventory(ProductLevelID, StaffRoleID) VALUES (2, 1), (2, 3);" &
                "Insert INTO StaffRoleViewInventory(ProductLevelID, StaffRoleID) VALUES (2, 2), (3, 2);" &
                "Insert INTO MemberSearchColumn(StaffID) VALUES (1), (3);" &
                "Insert INTO FingerPrintDetailStaff(StaffID, FingerID, UpdateDate) VALUES (1, 1, Now() - INTERVAL 1 DAY), (3, 1, Now() - INTERVAL 1 DAY), (1, 2, Now() - INTERVAL 30 DAY);" &
                "Insert INTO StaffWorkingSession(ProductLevelID, WorkingID, StaffID, SessionDate) VALUES (2, 1, 1, CurDate()), (2, 2, 3, CurDate() - INTERVAL 30 DAY);")

        Dim ds As DataSet = ExportDataMySQL.ExportStaffSet(db.DBUtil, db.Conn, New DataSet, 1, 2, fromDate, toDate, True, ManageDataTypeMode.NormalMode)

        Assert.Equal("1", Ids(ds.Tables("StaffAccess"), "StaffRoleID"))
        Assert.True(ds.Tables.Contains("PermissionFavorites") AndAlso ds.Tables.Contains("StaffPermission"))
        Assert.Equal("1", Ids(ds.Tables("StaffRoleAccessUser"), "StaffRoleID"))
        Assert.Equal("1,2", Ids(ds.Tables("StaffRole"), "StaffRoleID"))
        ' 3 has another role, 4 was added at another branch, 5 is out of range.
        Assert.Equal("1,2", Ids(ds.Tables("Staffs"), "StaffID"))
        Assert.Equal("pw1", CStr(ds.Tables("Staffs").Rows(0)("DecodePasswordPocket")))
        Assert.Equal("1", Ids(ds.Tables("StaffUserDefineValue"), "MemberStaffID"))
        Assert.Equal("1", Ids(ds.Tables("StaffShopData"), "StaffID"))
        Assert.Equal("1", Ids(ds.Tables("StaffRoleAccessInventory"), "StaffRoleID"))
        Assert.Equal("2", Ids(ds.Tables("StaffRoleViewInventory"), "StaffRoleID"))
        Assert.Equal("1", Ids(ds.Tables("MemberSearchColumn"), "StaffID"))
        Assert.Equal("1:1", String.Join(",", ds.Tables("FingerPrintDetailStaff").Rows.Cast(Of DataRow).Select(Function(r) r("StaffID") & ":" & r("FingerID"))))
        Assert.False(ds.Tables.Contains("StaffWorkingSession"))

        ' Branch 2 to HQ: the roles made at the branch, staff of HQ and of the branch, the working sessions.
        ds = ExportDataMySQL.ExportStaffSet(db.DBUtil, db.Conn, New DataSet, 2, 1, fromDate, toDate, False, ManageDataTypeMode.NormalMode)
        Assert.Equal("4", Ids(ds.Tables("StaffRole"), "StaffRoleID"))
        Assert.Equal("1,2,3", Ids(ds.Tables("Staffs"), "StaffID"))
        Assert.Equal("1", Ids(ds.Tables("StaffWorkingSession"), "WorkingID"))
        Assert.False(ds.Tables.Contains("StaffAccess") OrElse ds.Tables.Contains("MemberSearchColumn"))
    End Sub

    <Fact>
    Public Sub ImportAtBranch_ReplacesGroupsAndRolesExceptBranchOnesAndClearsOrphans()
        Reset()
        db.Exec("Insert INTO ProductLevel(ProductLevelID) VALUES (1), (2);" &
                "Insert INTO MemberGroup(MemberGroupID, Deleted, InsertAtProductLevelID) VALUES (1, 0, 1), (2, 0, 1), (9, 0, 2);" &
                "Insert INTO Members(MemberID, MemberGroupID, Deleted) VALUES (1, 1, 0), (2, 2, 0), (3, 9, 0), (4, 3, 0);" &
                "Insert INTO StaffRole(StaffRoleID, AddingFromBranch, Deleted) VALUES (1, 0, 0), (2, 0, 0), (8, 2, 0);" &
                "Insert INTO Staffs(StaffID, StaffRoleID, Deleted) VALUES (1, 1, 0), (2, 2, 0), (3, 8, 0);")
        Dim groups As DataTable = db.List("Select * From MemberGroup Where 1 = 0")
        groups.Rows.Add(1, 0, 1)
        groups.Rows.Add(3, 0, 1)
        Dim roles As DataTable = db.List("Select * From StaffRole Where 1 = 0")
        roles.Rows.Add(1, 0, 0)

        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            Dim keptGroups As String = ImportDataMySQL.GetMemberGroupAddingFromBranch(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.DeleteAllMemberGroupDataAndAddDataToDatabaseForBranch(db.DBUtil, db.Conn, tr, groups, "MemberGroup", keptGroups, False, "")
            Dim keptRoles As String = ImportDataMySQL.GetStaffRoleAddingFromBranch(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.DeleteAllStaffRoleDataAndAddDataToDatabaseForBranch(db.DBUtil, db.Conn, tr, roles, "StaffRole", keptRoles, False, "")
            ImportDataMySQL.ClearMemberNotInAnyMemberGroup(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.ClearStaffNotInAnyStaffRole(db.DBUtil, db.Conn, tr)
            tr.Commit()
        End Using

        Assert.Equal("1,3,9", Ids(db.List("Select MemberGroupID From MemberGroup"), "MemberGroupID"))
        Assert.Equal("1,8", Ids(db.List("Select StaffRoleID From StaffRole"), "StaffRoleID"))
        Assert.Equal("1:0,2:1,3:0,4:0", String.Join(",", db.List("Select MemberID, Deleted From Members Order by MemberID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))
        Assert.Equal("1:0,2:1,3:0", String.Join(",", db.List("Select StaffID, Deleted From Staffs Order by StaffID").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1))))

        ' With no orphans left nothing more is flagged.
        db.Exec("Update Members Set Deleted = 0; Update Staffs Set Deleted = 0; Delete From Members Where MemberID = 2; Delete From Staffs Where StaffID = 2")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            Assert.Equal(0, ImportDataMySQL.ClearMemberNotInAnyMemberGroup(db.DBUtil, db.Conn, tr))
            Assert.Equal(0, ImportDataMySQL.ClearStaffNotInAnyStaffRole(db.DBUtil, db.Conn, tr))
            tr.Commit()
        End Using
        Assert.Equal(0L, db.Scalar("Select Count(*) From Members Where Deleted = 1") + db.Scalar("Select Count(*) From Staffs Where Deleted = 1"))
    End Sub

End Class
