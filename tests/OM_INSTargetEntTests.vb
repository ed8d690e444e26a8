Imports System.Xml.Linq
Imports WELNONO.OM_INS

''' <summary>The jobs of the target entry screen, run as the example runs them.</summary>
Public Class OM_INSTargetEntTests
    Inherits TestDb

    ''' <summary>
    ''' Unlike the collection screen, this screen's calls take the flag as the string "false".
    ''' </summary>
    Private Shared Function NewOM() As OM_INSTargetEnt
        Return New OM_INSTargetEnt With {.ScrXmlSchema = ScreenFile("OM_INSTargetEnt.xsd"), .ScrXmlCaption = ScreenFile("OM_INSTargetEnt.captions.xml")}
    End Function

    ''' <summary>
    ''' targetId, amount and hdu are positional in that order, so calls like Req("GF", "1", "65000",
    ''' draftId) put a draft id into HDU_PK_ID. brId sets the record's branch and session sets
    ''' evBrId, and either can change without the other. CusID is fixed at C100.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal targetId As String = "", Optional ByVal amount As String = "50000",
                                Optional ByVal hdu As String = "", Optional ByVal user As String = "U7", Optional ByVal brId As String = "01",
                                Optional ByVal session As String = "01") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSTGT</evMnuId><evScrId>OM_INSTargetEnt</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>" & session & "</evBrId>" &
            "<evBusnsDt>15-12-2026</evBusnsDt><evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tTargetEnt><TargetID>" & targetId & "</TargetID><BrID>" & brId & "</BrID><BusnsDt>15-12-2026</BusnsDt>" &
            "<Month>12</Month><Year>2026</Year><CusID>C100</CusID><TargetAmt>" & amount & "</TargetAmt></INS_tTargetEnt>" &
            "<TBLCONTROL><Address/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>A response posted again as the next request, with another tag and user.</summary>
    Private Shared Function Repost(ByVal response As String, ByVal tag As String, Optional ByVal user As String = "U7") As String
        ' Re-posting a parsed response carries every field the screen filled back into the next
        ' request. Only the first evOprtnTag and evUsrId are rewritten.
        Dim doc As XDocument = XDocument.Parse(response)
        doc.Descendants("evOprtnTag").First().Value = tag
        doc.Descendants("evUsrId").First().Value = user
        Return doc.ToString()
    End Function

    Private Shared Sub NeedChecker()
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSTGT'")
    End Sub

    ''' <summary>
    ''' The target id and branch are bound as parameters, but cols is pasted into the SQL so it can
    ''' be a concatenation. The result is Nothing when no row matches.
    ''' </summary>
    Private Shared Function Target(ByVal cols As String, ByVal targetId As String, Optional ByVal brId As String = "01") As String
        Return Scalar("SELECT " & cols & " FROM INS_tTargetEnt WHERE TargetID = @p0 AND BrID = @p1", targetId, brId)
    End Function

    <Fact>
    Public Sub InitPage_TakesBranchAndBusinessDateFromTheSession()
        ' With the record branch blank, BrID is expected to come from the session's evBrId, 01.
        Dim res() As String = NewOM().FnInitPage(Req("", brId:=""))
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "BrID"))
        Assert.Equal("15-12-2026", Field(res(1), "BusnsDt"))
    End Sub

    <Fact>
    Public Sub FetchNew_ProposesTheSameNumberWhileNothingIsSaved()
        ' Fetching "N" twice proposes 1 both times, so a proposal does not reserve the number.
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N"), "false")(1), "TargetID"))
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N"), "false")(1), "TargetID"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_IsStoredApprovedAndNotQueued()
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal({"P006"}, MsgIds(res(1)))
        ' Without a checker, the record is marked approved by "Auto" and nothing is queued.
        Assert.Equal("Auto", Scalar("SELECT LstApprvdBy FROM INS_tTargetEnt WHERE BrID = '01' AND TargetID = '1'"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredAndQueued()
        NeedChecker()
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC", "1"), "false")(0))
        ' With the checker on, the new target has an empty approver and a queue row with Status P,
        ' keyed by its TargetID.
        Assert.Equal("", Scalar("SELECT LstApprvdBy FROM INS_tTargetEnt WHERE TargetID = '1'"))
        Assert.Equal("P", Scalar("SELECT Status FROM SYS_tUnAuth WHERE MnuId = 'INSTGT' AND KeyVal = '1'"))
    End Sub

    <Fact>
    Public Sub SaveNew_ShownNumberTakenMeanwhile_IsSavedUnderTheNextNumber()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' Number 1 is already taken, so the save stores 70000 under 2 and returns 2 in the
        ' response.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", "70000"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal("2", Field(res(1), "TargetID"))
        Assert.Equal("70000", Scalar("SELECT TargetAmt FROM INS_tTargetEnt WHERE TargetID = '2'"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowsAndUpdatesTheTarget_AndAnUnknownOneIsNotFound()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", "1", ""), "false")
        Assert.Equal("-1", view(0))
        Assert.Equal("50000", Field(view(1), "TargetAmt"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", ""), "false")
        ' Only the amount changes. Everything else comes from the stored target via the modify
        ' response.
        Dim changed As String = Repost(modify(1), "MC").Replace("<TargetAmt>50000</TargetAmt>", "<TargetAmt>75000</TargetAmt>")
        Assert.Equal("-1", NewOM().FnSetToDB(changed, "false")(0))
        Assert.Equal("75000", Scalar("SELECT TargetAmt FROM INS_tTargetEnt WHERE TargetID = '1'"))

        ' Number 99 was never saved, so the view answers "0" with P019.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", "99"), "false")
        Assert.Equal("0", unknown(0))
        Assert.Contains("P019", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_FetchesApprovesAndRejectsPendingCopies()
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1", "60000"), "false")
        NewOM().FnSetToDB(Req("NC", "2"), "false")
        ' Two targets are pending. The checker opens only the first, by the UnAuthID of KeyVal 1.
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE KeyVal = '1'"), user:="U8"), "false")
        Assert.Equal("-1", pending(0))
        Assert.Equal("60000", Field(pending(1), "TargetAmt"))

        Dim approve() As String = NewOM().FnSetToDB(Repost(pending(1), "A", "U8"), "false")
        Assert.Equal("-1", approve(0))
        Assert.Contains("P003", MsgIds(approve(1)))
        Assert.Equal("U8|Y", Scalar("SELECT LstApprvdBy || '|' || Approve FROM INS_tTargetEnt WHERE TargetID = '1'"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE KeyVal = '1'"))

        ' Rejecting target 2 sets its Reject flag. Unlike approval, its queue row stays, now with
        ' Status R.
        Dim reject() As String = NewOM().FnSetToDB(Req("R", "2", user:="U8"), "false")
        Assert.Contains("P004", MsgIds(reject(1)))
        Assert.Equal("Y", Scalar("SELECT Reject FROM INS_tTargetEnt WHERE TargetID = '2'"))
        Assert.Equal("R", Scalar("SELECT Status FROM SYS_tUnAuth WHERE KeyVal = '2'"))
    End Sub

    <Fact>
    Public Sub Checker_ModifyKeepsTheDataUntilApproved_AndARejectedOneLeavesIt()
        ' Stored before the checker is on, so 60000 is the live value that the later change must
        ' not overwrite until approved.
        NewOM().FnSetToDB(Req("NC", "1", "60000"), "false")
        NeedChecker()
        Dim save() As String = NewOM().FnSetToDB(Req("MC", "1", "65000", user:="U9"), "false")
        Assert.Equal({"P001"}, MsgIds(save(1)))
        ' The change is held: the amount stays 60000, SendToEdit becomes Y, and U9 is recorded as
        ' the modifier.
        Assert.Equal("60000|Y|U9", Target("TargetAmt || '|' || SendToEdit || '|' || LstModBy", "1"))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(Req("A", "1", user:="U8"), "false")(1)))
        Assert.Equal("65000", Target("TargetAmt", "1"))

        NewOM().FnSetToDB(Req("MC", "1", "70000", user:="U9"), "false")
        Assert.Contains("P004", MsgIds(NewOM().FnSetToDB(Req("R", "1", user:="U8"), "false")(1)))
        ' The rejected 70000 never reaches the row. 65000 stays and Reject is set.
        Assert.Equal("65000|Y", Target("TargetAmt || '|' || Reject", "1"))
    End Sub

    <Fact>
    Public Sub Checker_PendingCopiesOfOneNumberInTwoBranchesStayApart()
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('01', 'Main'), ('02', 'East')")
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NewOM().FnSetToDB(Req("R", "1", user:="U8"), "false")
        ' The same number 1 is saved in branch 02 while branch 01's rejected queue row still
        ' exists.
        Dim saved() As String = NewOM().FnSetToDB(Req("NC", "1", "70000", brId:="02", session:="02"), "false")
        Assert.Equal("-1", saved(0))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", "", brId:="02", session:="02"), "false")
        Assert.Equal("-1", modify(0))
        ' The modify fetch in branch 02 shows branch 02's own pending copy (70000, P), not branch
        ' 01's.
        Assert.Equal("70000|P", Field(modify(1), "TargetAmt") & "|" & Field(modify(1), "evRecStatus"))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(Req("A", "1", user:="U8", brId:="02", session:="02"), "false")(1)))
        Assert.Equal("U8", Target("LstApprvdBy", "1", "02"))
        ' Branch 01's target is untouched: still no approver and still rejected. Its queue row is
        ' the only one left.
        Assert.Equal("|Y", Target("LstApprvdBy || '|' || Reject", "1"))
        Assert.Equal("01|R", Scalar("SELECT BrId || '|' || Status FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub Drafts_AreSavedUpdatedOpenedAndSavedAsTargets()
        ' "NF" saves a draft and answers P005. The draft's id is then read back for the following
        ' calls.
        Assert.Contains("P005", MsgIds(NewOM().FnSetToDB(Req("NF", "1"), "false")(1)))
        Dim draftId As String = Scalar("SELECT DraftID FROM SYS_tDraft")
        ' "GF" updates the draft, which is named through HDU_PK_ID, with 65000.
        Assert.Equal("-1", NewOM().FnSetToDB(Req("GF", "1", "65000", draftId), "false")(0))
        Dim opened() As String = NewOM().FnFetchFrmDB(Req("G", "1", "", draftId), "false")
        Assert.Equal("65000", Field(opened(1), "TargetAmt"))
        ' Saving the opened draft as a target stores its 65000 and removes the draft.
        Assert.Equal("-1", NewOM().FnSetToDB(Repost(opened(1), "GC"), "false")(0))
        Assert.Equal("65000", Scalar("SELECT TargetAmt FROM INS_tTargetEnt WHERE TargetID = '1'"))
        Assert.Null(Scalar("SELECT DraftID FROM SYS_tDraft"))
    End Sub

    <Fact>
    Public Sub History_ShowsTheTargetWithItsCustomersAddresses()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' An address history row is added for customer C100, which every request uses.
        Sql("INSERT INTO SAM_tAddDetl_H (PURPOSE, ID, SUBID, ADDR1) VALUES ('CUS', 'C100', '1', '12 Hill Road')")
        ' "H" opens history with "1" in HDU_PK_ID. The response is expected to carry the target
        ' and the customer's address in the Address control.
        Dim res() As String = NewOM().FnFetchFrmDB(Req("H", "1", "", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal("50000", Field(res(1), "TargetAmt"))
        Assert.Contains("12 Hill Road", Field(res(1), "Address"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheTargetAndItsPendingCopy()
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' Deleting under the checker removes both the target and its pending queue row.
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Scalar("SELECT 1 FROM INS_tTargetEnt"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub Delete_LeavesTheSameNumberOfAnotherBranch()
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('01', 'Main'), ('02', 'East')")
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NewOM().FnSetToDB(Req("NC", "1", brId:="02", session:="02"), "false")
        ' Branch 01's delete removes only branch 01's target and queue row, leaving branch 02's
        ' copies of number 1.
        Assert.Equal("-1", NewOM().FnDeleteFrmDB(Req("D", "1"), "false")(0))
        Assert.Equal("02", Scalar("SELECT group_concat(BrID) FROM INS_tTargetEnt"))
        Assert.Equal("02", Scalar("SELECT group_concat(BrId) FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ControlEvent_ResetsBranchAndBusinessDate()
        ' The event call returns an Object, so it is cast to a string array. The request says
        ' branch 09, but the response resets BrID to the session's 01.
        Dim res() As String = CType(NewOM().FnCallFrmUIEvent(Req("", brId:="09"), "TXTTargetID", "TextChanged", "false"), String())
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "BrID"))
    End Sub

    <Fact>
    Public Sub List_HoldsTheBranchsTargets()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' The second save keeps session 01 but sets record branch 02. The list built for session
        ' 01 then holds a single entry.
        NewOM().FnSetToDB(Req("NC", "1", brId:="02"), "false")
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSTGT", Req("")))
        Assert.Equal(1, list.Root.Elements().Count())
    End Sub

End Class
