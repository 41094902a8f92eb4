''' <summary>Members and staff with groups and roles, both ways; replace and orphan clean-up at the branch.</summary>
Public Class MemberStaffTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly db As TestDatabase

    Public Sub New(ByVal fixture As TestDatabase)
        db = fixture
    End Sub

    Private Sub AddMembers()
        db.ClearAll()
        db.Exec("Insert INTO ProductLevel(ProductLevelID, SynchronizeMemberGroup, SynchronizeStaffRole) VALUES (1, NULL, NULL), (2, '1,2', '1,2');" &
                "Insert INTO MemberGroup(MemberGroupID, InsertAtProductLevelID) VALUES (1, 1), (2, 1), (3, 2);" &
                "Insert INTO MemberGroupAccess(MemberGroupID, ProductLevelID) VALUES (1, 2), (2, 2), (1, 3);" &
                "Insert INTO Members(MemberID, MemberGroupID, UpdateDate) VALUES (1, 1, @d1), (2, 2, @d1), (3, 3, @d1), (4, 1, @d30), (5, 1, NULL);" &
                "Insert INTO RewardPointSummary(MemberID, UpdateDate) VALUES (1, @d1), (4, @d30);" &
                "Insert INTO iNetLoga_MemberLink(MemberID, UpdateDate) VALUES (1, @d1), (4, @d30);" &
                "Insert INTO HistoryOfChangeMemberCode(HistoryID, ProductLevelID, HistoryDateTime) VALUES (1, 2, @d1), (2, 3, @d1), (3, 2, @d30);" &
                "Insert INTO MemberSaleHistory(MemberID) VALUES (1), (2), (3);")
    End Sub

    <Fact>
    Public Sub ExportMemberSet_AndSaleHistory_ExportSynchronizedGroupsToTheBranchAndBranchGroupsToHQ()
        AddMembers()

        ' HQ 1 to shop 2, with the True flag these tests pass for branch-bound exports and False
        ' for the way back to HQ.
        Dim ds As DataSet = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, db.AllTables(), 1, 2, Ago(5), Ago(-1), True, ManageDataTypeMode.NormalMode, "", False)

        ' Shop 2 synchronizes groups 1 and 2; members 4 and 5 changed before the range or never.
        Assert.Equal("1:2,2:2|1,2|1,2", Sets(ds, "MemberGroupAccess.MemberGroupID.ProductLevelID", "MemberGroup.MemberGroupID", "Members.MemberID"))
        ' Only member 1 and history 1 are expected. Member 4's reward row is dated @d30, history 2
        ' belongs to level 3, and history 3 is dated @d30.
        Assert.Equal("1|1", Sets(ds, "RewardPointSummary.MemberID", "HistoryOfChangeMemberCode.HistoryID"))
        ' iNetLoga_MemberLink is expected only in the export toward HQ below.
        Assert.False(ds.Tables.Contains("iNetLoga_MemberLink"))
        ' No table named ExportMemberID may be left in the current schema after the export.
        Assert.Equal(0L, db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'ExportMemberID'"))

        ' Branch 2 to HQ: the groups made at the branch, every changed member, no access or summary rows.
        ds = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, db.AllTables(), 2, 1, Ago(5), Ago(-1), False, ManageDataTypeMode.NormalMode, "", False)
        ' From shop 2 only group 3, inserted at level 2, goes. Members 1, 2 and 3 come regardless
        ' of group, while member 4 (@d30) and member 5 (no UpdateDate) stay behind. The link and
        ' code history rows are those of member 1 and history 1.
        Assert.Equal("3|1,2,3|1|1", Sets(ds, "MemberGroup.MemberGroupID", "Members.MemberID", "iNetLoga_MemberLink.MemberID", "HistoryOfChangeMemberCode.HistoryID"))
        Assert.False(ds.Tables.Contains("MemberGroupAccess") OrElse ds.Tables.Contains("RewardPointSummary"))

        ' Shop 9 has no ProductLevel row: every group; no transfer logged: ten years back, members without UpdateDate too.
        ds = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, db.AllTables(), 1, 9, "", "", True, ManageDataTypeMode.NormalMode, "", False)
        ' Groups 1 to 3 all go, and with empty dates members 4 (@d30) and 5 (NULL UpdateDate) come
        ' along with 1 to 3.
        Assert.Equal("1,2,3|1,2,3,4,5", Sets(ds, "MemberGroup.MemberGroupID", "Members.MemberID"))
        ' Since the last transfer to shop 2: the group filter holds for dated members and fingerprints too.
        db.Exec("Insert INTO FingerPrintDetailMember(MemberID, FingerID, UpdateDate) VALUES (1, 1, @d1), (3, 1, @d1)")
        ds = ExportDataMySQL.ExportMemberSet(db.DBUtil, db.Conn, New DataSet, db.AllTables(), 1, 2, "", "", True, ManageDataTypeMode.NormalMode, "", False)
        ' Members 4 and 5 now join 1 and 2, but member 3 of the unsynchronized group 3 stays out.
        ' Of the two fingerprints, only member 1's is expected.
        Assert.Equal("1,2,4,5|1", Sets(ds, "Members.MemberID", "FingerPrintDetailMember.MemberID"))

        ' Sale history goes for the synchronized groups to the branch, for all members to HQ.
        Assert.Equal("1,2", Sets(ExportDataMySQL.ExportMemberSaleHistorySet(db.DBUtil, db.Conn, New DataSet, 1, 2, "", "", True, ManageDataTypeMode.NormalMode), "MemberSaleHistory.MemberID"))
        ' Toward HQ there is no group filter, so member 3's sale history goes as well, while the
        ' branch-bound call before gives only 1 and 2.
        Assert.Equal("1,2,3", Sets(ExportDataMySQL.ExportMemberSaleHistorySet(db.DBUtil, db.Conn, New DataSet, 2, 1, "", "", False, ManageDataTypeMode.NormalMode), "MemberSaleHistory.MemberID"))
    End Sub

    <Fact>
    Public Sub ExportStaffSet_ExportsSynchronizedRolesToTheBranchAndBranchRolesToHQ()
        AddMembers()
        ' pw closes an Encode call with GlobalVariable.strMySQLEncodePassword as the key, so staff
        ' 1 and 2 store Encode('pw1', key) and Encode('pw2', key). The export must return them
        ' decoded as pw1 and pw2.
        Dim pw As String = "', '" & GlobalVariable.strMySQLEncodePassword & "')"
        ' Roles 1 to 3 come from HQ (AddingFromBranch 0), and role 4 was added at branch 2. Staff
        ' 2 was added at branch 2, staff 4 at branch 5, and staff 5 is dated @d30.
        db.Exec("Insert INTO StaffRole(StaffRoleID, AddingFromBranch, Deleted) VALUES (1, 0, 0), (2, 0, 0), (3, 0, 0), (4, 2, 0);" &
                "Insert INTO Staffs(StaffID, StaffRoleID, AddingFromBranch, UpdateDate, StaffPasswordPocket) VALUES (1, 1, 0, @d1, Encode('pw1" & pw & "), " &
                "(2, 2, 2, @d1, Encode('pw2" & pw & "), (3, 3, 0, @d1, NULL), (4, 1, 5, @d1, NULL), (5, 1, 0, @d30, NULL);" &
                "Insert INTO StaffAccess(ProductLevelID, StaffRoleID) VALUES (2, 1), (2, 3), (3, 1);" &
                "Insert INTO StaffRoleViewInventory(ProductLevelID, StaffRoleID) VALUES (2, 2), (3, 2), (2, 3);" &
                "Insert INTO StaffWorkingSession(ProductLevelID, WorkingID, StaffID, SessionDate) VALUES (2, 1, 1, CurDate()), (2, 2, 3, @d30);")

        Dim ds As DataSet = ExportDataMySQL.ExportStaffSet(db.DBUtil, db.Conn, New DataSet, 1, 2, Ago(5), Ago(-1), True, ManageDataTypeMode.NormalMode)

        ' Level 2 has StaffAccess for roles 1 and 3, but only role 1 is expected.
        ' StaffRoleViewInventory keeps only role 2 at level 2. Both follow ProductLevel 2's
        ' synchronized roles 1 and 2.
        Assert.Equal("1|1,2|2", Sets(ds, "StaffAccess.StaffRoleID", "StaffRole.StaffRoleID", "StaffRoleViewInventory.StaffRoleID"))
        ' 3 has a role not synchronized, 4 was added at another branch, 5 changed before the range; passwords come decoded.
        Assert.Equal("1:pw1,2:pw2", Sets(ds, "Staffs.StaffID.DecodePasswordPocket"))
        ' Working sessions are expected only toward HQ.
        Assert.False(ds.Tables.Contains("StaffWorkingSession"))

        ' Branch 2 to HQ: the roles made at the branch, staff of HQ and of the branch, their working sessions.
        ds = ExportDataMySQL.ExportStaffSet(db.DBUtil, db.Conn, New DataSet, 2, 1, Ago(5), Ago(-1), False, ManageDataTypeMode.NormalMode)
        ' Role 4 made at branch 2 goes, and staff 1, 2 and 3 go even though staff 3's role is not
        ' synchronized. Staff 4 of branch 5 and staff 5 (@d30) stay out. Of the two sessions only
        ' WorkingID 1, dated CurDate(), is expected; the other is dated @d30.
        Assert.Equal("4|1,2,3|1", Sets(ds, "StaffRole.StaffRoleID", "Staffs.StaffID", "StaffWorkingSession.WorkingID"))
        Assert.False(ds.Tables.Contains("StaffAccess"))
    End Sub

    <Fact>
    Public Sub ImportAtBranch_ReplacesGroupsAndRolesExceptBranchOnesAndClearsOrphans()
        db.ClearAll()
        ' Groups 1 and 2 came from HQ level 1, and group 9 was inserted at level 2. Member 4
        ' points at group 3, which does not exist yet but arrives with the import. Role 8 was
        ' added at branch 2.
        db.Exec("Insert INTO ProductLevel(ProductLevelID) VALUES (1), (2);" &
                "Insert INTO MemberGroup(MemberGroupID, InsertAtProductLevelID) VALUES (1, 1), (2, 1), (9, 2);" &
                "Insert INTO Members(MemberID, MemberGroupID, Deleted) VALUES (1, 1, 0), (2, 2, 0), (3, 9, 0), (4, 3, 0);" &
                "Insert INTO StaffRole(StaffRoleID, AddingFromBranch) VALUES (1, 0), (2, 0), (8, 2);" &
                "Insert INTO Staffs(StaffID, StaffRoleID, Deleted) VALUES (1, 1, 0), (2, 2, 0), (3, 8, 0);")
        ' Received groups 1 and 3 and role 1 are everything HQ sends; group 2 and role 2 are
        ' absent on purpose.
        Dim groups As DataTable = db.List("Select MemberGroupID, InsertAtProductLevelID From MemberGroup Where 1 = 0")
        groups.Rows.Add(1, 1)
        groups.Rows.Add(3, 1)
        Dim roles As DataTable = db.List("Select StaffRoleID, AddingFromBranch From StaffRole Where 1 = 0")
        roles.Rows.Add(1, 0)

        ' As the import does at a branch: keep what the branch made, replace the rest, then flag orphans.
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' kept comes from GetMemberGroupAddingFromBranch and is handed to the replace, so
            ' group 9 survives while HQ group 2 is removed. Roles use the same pair of calls.
            Dim kept As String = ImportDataMySQL.GetMemberGroupAddingFromBranch(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.DeleteAllMemberGroupDataAndAddDataToDatabaseForBranch(db.DBUtil, db.Conn, tr, groups, "MemberGroup", kept, False, "")
            kept = ImportDataMySQL.GetStaffRoleAddingFromBranch(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.DeleteAllStaffRoleDataAndAddDataToDatabaseForBranch(db.DBUtil, db.Conn, tr, roles, "StaffRole", kept, False, "")
            ' Orphan clearing runs after both replaces, so it sees the new groups and roles.
            ' Member 2 lost group 2 and staff 2 lost role 2. Each is flagged Deleted = 1 and not
            ' removed.
            ImportDataMySQL.ClearMemberNotInAnyMemberGroup(db.DBUtil, db.Conn, tr)
            ImportDataMySQL.ClearStaffNotInAnyStaffRole(db.DBUtil, db.Conn, tr)
            tr.Commit()
        End Using

        Assert.Equal("1,3,9|1,8", db.Sets("MemberGroup.MemberGroupID", "StaffRole.StaffRoleID"))
        ' Member 4's group 3 arrived with the import, so member 4 is not flagged.
        Assert.Equal("1:0,2:1,3:0,4:0|1:0,2:1,3:0", db.Sets("Members.MemberID.Deleted", "Staffs.StaffID.Deleted"))

        ' With no orphans left nothing more is flagged.
        db.Exec("Update Members Set Deleted = 0; Update Staffs Set Deleted = 0; Delete From Members Where MemberID = 2; Delete From Staffs Where StaffID = 2")
        Using tr As MySqlTransaction = db.Conn.BeginTransaction()
            ' Both calls return how many rows they flagged. With member 2 and staff 2 deleted,
            ' every remaining row has a group or role, so the sum is 0.
            Assert.Equal(0, ImportDataMySQL.ClearMemberNotInAnyMemberGroup(db.DBUtil, db.Conn, tr) + ImportDataMySQL.ClearStaffNotInAnyStaffRole(db.DBUtil, db.Conn, tr))
            tr.Commit()
        End Using
        Assert.Equal("1:0,3:0,4:0|1:0,3:0", db.Sets("Members.MemberID.Deleted", "Staffs.StaffID.Deleted"))
    End Sub


    <Fact>
    Public Sub SameCodeCheckKeepsTheCallersTransactionAndTakesMembersWithoutCode()
        ' Only Members is reset here; member 1 already holds code M1.
        db.Exec("Delete From Members; Insert INTO Members(MemberID, MemberCode, Deleted) VALUES (1, 'M1', 0)")
        ' Received member 2 reuses code M1 under another ID, and received member 3 has no code.
        Dim received As DataTable = db.Shape("Members", {"MemberID", 2, "MemberCode", "M1"}, {"MemberID", 3})
        Assert.True(db.RolledBack(Sub(tr) ImportDataMySQL.CheckAndUpdateMemberDataForSameCodeDifferenceID(db.DBUtil, db.Conn, tr, received, 2)))
        ' The clash is resolved in the received DataTable itself: member 2's code becomes M1_DUP.
        Assert.Equal("M1_DUP", CStr(received.Rows(0)("MemberCode")))
        ' No received member has a code: nothing clashes.
        Dim noCode As DataTable = db.Shape("Members", {"MemberID", 4})
        ' Nothing is passed as the transaction. A lone member with no code must keep MemberCode as
        ' DBNull.
        ImportDataMySQL.CheckAndUpdateMemberDataForSameCodeDifferenceID(db.DBUtil, db.Conn, Nothing, noCode, 2)
        Assert.True(IsDBNull(noCode.Rows(0)("MemberCode")))
    End Sub
End Class
