Imports System.Xml.Linq
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_Insurance
Imports WELNONO.BRValidation
Imports WELNONO.OM_Insurance

''' <summary>The jobs of the claim details screen, run as the example runs them, on accounts 1001
''' and 1002 of branch 01 and product 69, whose policy plan is PN-77.</summary>
Public Class OM_ClaimDetlsTests
    Inherits TestDb

    Public Sub New()
        Sql("INSERT INTO INS_tInstEnt (BrID, PrdID, AcctID) VALUES ('01', '69', '1001'), ('01', '69', '1002');" &
            "INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq) VALUES ('1', '01', '69', 'PN-77', 'Endowment', '500000', '2500', 'M')")
    End Sub

    Private Shared Function NewOM() As OM_ClaimDetls
        Return New OM_ClaimDetls With {.ScrXmlSchema = ScreenFile("OM_ClaimDetls.xsd"), .ScrXmlCaption = ScreenFile("OM_ClaimDetls.captions.xml")}
    End Function

    ''' <summary>
    ''' Builds the request envelope. ENTITYVAR carries the user, menu INSCLM, the fixed timestamp
    ''' 20261215093000, business date 15-12-2026 and the operation tag. DETAIL carries the claim key
    ''' fields. With the defaults, Req("NC", "1") is a new-claim save of claim 1 on account 1001 in
    ''' branch 01. The empty TBLCONTROL elements are left for the screen to fill with the plan
    ''' labels.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal claimId As String = "", Optional ByVal acctId As String = "1001",
                                Optional ByVal hdu As String = "", Optional ByVal user As String = "U7", Optional ByVal brId As String = "01") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSCLM</evMnuId><evScrId>OM_ClaimDetls</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evBrId>01</evBrId><evBusnsDt>15-12-2026</evBusnsDt><evOprtnTag>" & tag & "</evOprtnTag>" &
            "<evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR><DETAIL><INS_tClaimDetails><BrID>" & brId & "</BrID><PrdID>69</PrdID><AcctID>" & acctId &
            "</AcctID><ClaimID>" & claimId & "</ClaimID><ClaimDt>15-12-2026</ClaimDt></INS_tClaimDetails><TBLCONTROL><OprBrID/><BusnDate/><PolicyNo/>" &
            "<PolicyDescr/><SumAssured/><PremAmount/><PremFreq/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF>" &
            "<TBLOMTASK/></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>A response posted again as the next request, with another tag and user.</summary>
    Private Shared Function Repost(ByVal response As String, ByVal tag As String, Optional ByVal user As String = "U7") As String
        ' Only the first evOprtnTag and evUsrId are replaced. Every other field, including the
        ' keys and HDU_PK_ID, is kept from the response, so the next step works on the record the
        ' screen returned.
        Dim doc As XDocument = XDocument.Parse(response)
        doc.Descendants("evOprtnTag").First().Value = tag
        doc.Descendants("evUsrId").First().Value = user
        Return doc.ToString()
    End Function

    ''' <summary>
    ''' Sets AuthReq to 'Y' for menu INSCLM. Saves made earlier in the same test ran without a
    ''' checker, and tests rely on that to build an approved record first.
    ''' </summary>
    Private Shared Sub NeedChecker()
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSCLM'")
    End Sub

    Private Shared Function Claim(ByVal column As String, Optional ByVal claimId As String = "1") As String
        Return Scalar("SELECT " & column & " FROM INS_tClaimDetails WHERE BrID = '01' AND PrdID = '69' AND ClaimID = @p0", claimId)
    End Function

    <Fact>
    Public Sub InitPage_TakesBranchProductAndBusinessDate()
        ' The request's branch is empty, yet the response is expected to hold BrID 01 (the value
        ' of evBrId), product 69, and the business date 15-12-2026 in both ClaimDt and BusnDate.
        Dim res() As String = NewOM().FnInitPage(Req("", brId:=""))
        Assert.Equal("-1", res(0))
        Assert.Equal("01|69|15-12-2026|15-12-2026", Field(res(1), "BrID") & "|" & Field(res(1), "PrdID") & "|" & Field(res(1), "ClaimDt") & "|" & Field(res(1), "BusnDate"))
    End Sub

    <Fact>
    Public Sub FetchNew_ProposesTheNextClaimNumber_WhichTheCheckTakes()
        ' With nothing stored, the new fetch proposes claim 1. The check on candidate 1 still
        ' answers 1. FuncGenDocCode then answers 2, and afterwards the same check on 1 answers 2,
        ' so it moves past a number once the sequence has issued it.
        Dim res() As String = NewOM().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("1", Field(res(1), "ClaimID"))
        Assert.Equal("1", NewOM().FuncGenDocCodeChk("k", "1", "CLAIM"))
        Assert.Equal("2", NewOM().FuncGenDocCode("k", "CLAIM"))
        Assert.Equal("2", NewOM().FuncGenDocCodeChk("k", "1", "CLAIM"))
    End Sub

    <Fact>
    Public Sub AccountEvent_FillsThePolicyLabels_AndAnUnknownAccountAnswersV269()
        ' The account event on 1001 returns all five plan fields. Account 999 is not seeded, so
        ' the same event returns status 0 with V269.
        Dim res() As String = NewOM().FnCallFrmUIEvent(Req("N"), "TXTACCTID", "TextChanged")
        Assert.Equal("-1", res(0))
        Assert.Equal("PN-77|Endowment|500000|2500|M", String.Join("|", {"PolicyNo", "PolicyDescr", "SumAssured", "PremAmount", "PremFreq"}.Select(Function(c) Field(res(1), c))))
        Dim unknown() As String = NewOM().FnCallFrmUIEvent(Req("N", acctId:="999"), "TXTACCTID", "TextChanged")
        Assert.Equal("0", unknown(0))
        Assert.Contains("V269", MsgIds(unknown(1)))
        ' The event closes its connection, so there is none left to close.
        Assert.False(New DAComCon().FuncCloseConnection("U7OM_ClaimDetls20261215093000"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_IsStoredApproved()
        ' With AuthReq unset, the save answers P020 and stores Approve Y, SendToEdit N and
        ' LstApprvdBy Auto, with no queue row.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P020", MsgIds(res(1)))
        Assert.Equal("1001|Y|N|Auto", Claim("AcctID || '|' || Approve || '|' || SendToEdit || '|' || LstApprvdBy"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredUnapprovedAndQueued()
        ' With a checker required, the claim is stored with Approve N and SendToEdit Y. A pending
        ' queue row with Status P is added, keyed as branch|product|claim, here 01|69|1.
        NeedChecker()
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P006", MsgIds(res(1)))
        Assert.Equal("N|Y", Claim("Approve || '|' || SendToEdit"))
        Assert.Equal("P", Scalar("SELECT Status FROM SYS_tUnAuth WHERE MnuId = 'INSCLM' AND KeyVal = '01|69|1'"))
    End Sub

    <Fact>
    Public Sub SaveNew_OnAnAccountWithoutPolicy_IsRefusedByTheBusinessRule()
        ' The refusal by the business rule returns status 1, not 0, and no claim row is written.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", "999"), "false")
        Assert.Equal("1", res(0))
        Assert.Contains("V269", MsgIds(res(1)))
        Assert.Null(Claim("ClaimID"))
    End Sub

    <Fact>
    Public Sub SaveNew_ShownNumberTakenMeanwhile_IsSavedUnderTheNextNumberWithP010()
        ' The first save takes claim 1. The second request still shows 1, so it is stored as claim
        ' 2 for account 1002, and the response carries ClaimID 2 with P010.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", "1002"), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P010", MsgIds(res(1)))
        Assert.Equal("2", Field(res(1), "ClaimID"))
        Assert.Equal("1002", Claim("AcctID", "2"))
    End Sub

    <Fact>
    Public Sub SaveNew_WhoseInsertFails_RollsBackAndQueuesNothing()
        ' Claim 1 is inserted directly, without the sequence, so the save's insert collides. The
        ' test expects V110, no queue row and no sequence value, so the queue write and the
        ' sequence change are undone together.
        NeedChecker()
        Sql("INSERT INTO INS_tClaimDetails (BrID, PrdID, ClaimID, AcctID) VALUES ('01', '69', '1', '1002')")
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("0", res(0))
        Assert.Contains("V110", MsgIds(res(1)))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
        Assert.Null(Scalar("SELECT NextValue FROM SYS_tSequence"))
    End Sub

    <Fact>
    Public Sub Drafts_AreSavedUpdatedOpenedAndSavedAsClaims()
        ' NF saves a draft (P005). GF with that DraftID in HDU_PK_ID rewrites it for account 1002.
        ' G opens it, and GC on the reposted response stores it as claim 1 and removes the draft.
        ' Opening the same draft afterwards answers P019 alone.
        Assert.Contains("P005", MsgIds(NewOM().FnSetToDB(Req("NF", "1"), "false")(1)))
        Dim draftId As String = Scalar("SELECT DraftID FROM SYS_tDraft")
        Assert.Equal("-1", NewOM().FnSetToDB(Req("GF", "1", "1002", draftId), "false")(0))
        Dim opened() As String = NewOM().FnFetchFrmDB(Req("G", hdu:=draftId), False)
        Assert.Equal("1002", Field(opened(1), "AcctID"))
        Assert.Equal("-1", NewOM().FnSetToDB(Repost(opened(1), "GC"), "false")(0))
        Assert.Equal("1002", Claim("AcctID"))
        Assert.Null(Scalar("SELECT DraftID FROM SYS_tDraft"))
        Assert.Equal({"P019"}, MsgIds(NewOM().FnFetchFrmDB(Req("G", hdu:=draftId), False)(1)))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowTheClaimWithItsPolicy_AndSaveTheChange()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' V and M fetch by claim ID with an empty account, and the view joins the plan's PolicyNo.
        ' The modify response is reposted as MC with the account swapped to 1002, giving P001 and
        ' LstModBy U7. For claim 9, which does not exist, V answers P019 and MC returns 0 without
        ' P001.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", "1", ""), False)
        Assert.Equal("-1", view(0))
        Assert.Equal("1001|PN-77", Field(view(1), "AcctID") & "|" & Field(view(1), "PolicyNo"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", ""), False)
        Dim res() As String = NewOM().FnSetToDB(Repost(modify(1), "MC").Replace("<AcctID>1001</AcctID>", "<AcctID>1002</AcctID>"), "false")
        Assert.Contains("P001", MsgIds(res(1)))
        Assert.Equal("1002|U7", Claim("AcctID || '|' || LstModBy"))
        Assert.Contains("P019", MsgIds(NewOM().FnFetchFrmDB(Req("V", "9"), False)(1)))
        Dim unknown() As String = NewOM().FnSetToDB(Req("MC", "9"), "false")
        Assert.Equal("0", unknown(0))
        Assert.DoesNotContain("P001", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_ApprovesAChange_WhoseEarlierVersionHistoryShows_AndRejectsANewClaim()
        ' Claim 1 is saved approved before the checker is switched on, so the later change is
        ' queued. The stored row keeps account 1001 and only gains SendToEdit Y, while U with the
        ' queue ID shows the pending account 1002.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NeedChecker()
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", ""), False)
        NewOM().FnSetToDB(Repost(modify(1), "MC").Replace("<AcctID>1001</AcctID>", "<AcctID>1002</AcctID>"), "false")
        Assert.Equal("1001|Y", Claim("AcctID || '|' || SendToEdit"))
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth"), user:="U8"), False)
        Assert.Equal("1002", Field(pending(1), "AcctID"))
        ' Approval by U7, who made the change, returns 0 with P007. Approval by U8 answers P003,
        ' applies account 1002, clears SendToEdit and records U8.
        Dim own() As String = NewOM().FnSetToDB(Repost(pending(1), "A"), "false")
        Assert.Equal("0", own(0))
        Assert.Contains("P007", MsgIds(own(1)))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(Repost(pending(1), "A", "U8"), "false")(1)))
        Assert.Equal("1002|N|U8", Claim("AcctID || '|' || SendToEdit || '|' || LstApprvdBy"))
        Assert.Equal({"P019"}, MsgIds(NewOM().FnFetchFrmDB(Req("U", hdu:="999", user:="U8"), False)(1)))

        ' The approved change left a history row with the earlier account. H with its HistID shows
        ' 1001 together with the plan number.
        Dim hist() As String = NewOM().FnFetchFrmDB(Req("H", "1", "", Scalar("SELECT HistID FROM INS_tClaimDetails_H")), False)
        Assert.Equal("-1", hist(0))
        Assert.Equal("1001|PN-77", Field(hist(1), "AcctID") & "|" & Field(hist(1), "PolicyNo"))

        ' Claim 2 is new and queued, so rejection by U8 gives P004, sets Reject Y and marks its
        ' queue row R. Rejecting the already approved claim 1 returns 0.
        NewOM().FnSetToDB(Req("NC", "2"), "false")
        Assert.Contains("P004", MsgIds(NewOM().FnSetToDB(Req("R", "2", user:="U8"), "false")(1)))
        Assert.Equal("Y", Claim("Reject", "2"))
        Assert.Equal("R", Scalar("SELECT Status FROM SYS_tUnAuth WHERE KeyVal = '01|69|2'"))
        Assert.Equal("0", NewOM().FnSetToDB(Req("R", "1", user:="U8"), "false")(0))
    End Sub

    <Fact>
    Public Sub History_OfAnUnknownClaim_KeepsTheScreenWithV002()
        ' H on the unknown claim 9 returns status 1 with V002 and keeps ClaimID 9 in the response.
        Dim res() As String = NewOM().FnFetchFrmDB(Req("H", "9", hdu:="1"), False)
        Assert.Equal("1", res(0))
        Assert.Contains("V002", MsgIds(res(1)))
        Assert.Equal("9", Field(res(1), "ClaimID"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesAnApprovedClaim_ButNotANewOneThatWaitsForTheChecker()
        ' Claim 1 is stored approved, then claim 2 is stored pending once the checker is on.
        ' Deleting 1 gives P002 and removes it, deleting 2 gives V099, and the unknown claim 9
        ' gives P019.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "2"), "false")
        Dim res() As String = CType(NewOM().FnDeleteFrmDB(Req("D", "1")), String())
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Claim("ClaimID"))
        Assert.Contains("V099", MsgIds(CType(NewOM().FnDeleteFrmDB(Req("D", "2")), String())(1)))
        Assert.Contains("P019", MsgIds(CType(NewOM().FnDeleteFrmDB(Req("D", "9")), String())(1)))
    End Sub

    <Fact>
    Public Sub RecValdtn_NeedsTheKeyOfEachMode_AndTellsWhetherTheClaimExists()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' FnRecValdtn is called on the business layer with only captions set. N with the key
        ' fields passes (-1), and N without a branch fails (0). V without a claim ID fails. M on
        ' the stored claim 1 returns 1, and M on the missing claim 9 returns -1 with P019. For the
        ' account event, an empty account fails, while account 999 passes this check.
        Dim bl As New BL_ClaimDetls With {.ScrXmlCaption = ScreenFile("OM_ClaimDetls.captions.xml")}
        Assert.Equal("-1", bl.FnRecValdtn("k", Req("N"))(0))
        Assert.Equal("0", bl.FnRecValdtn("k", Req("N", brId:=""))(0))
        Assert.Equal("0", bl.FnRecValdtn("k", Req("V"))(0))
        Assert.Equal("1", bl.FnRecValdtn("k", Req("M", "1"))(0))
        Dim missing() As String = bl.FnRecValdtn("k", Req("M", "9"))
        Assert.Equal("-1", missing(0))
        Assert.Contains("P019", MsgIds(missing(1)))
        Assert.Equal("0", bl.FnRecValdtn("k", Req("N", acctId:=""), "TXTACCTID", "TextChanged")(0))
        Assert.Equal("-1", bl.FnRecValdtn("k", Req("N", acctId:="999"), "TXTACCTID", "TextChanged")(0))
    End Sub

    <Fact>
    Public Sub BusinessRule_NeedsAnInsuredAccountWithAPolicyPlan()
        ' The rule takes the menu, a DETAIL fragment, the tag, a key and a language. Account 1001
        ' passes and 999 fails. Once the plans are deleted, 1001 also fails with V269, so an
        ' insured account and a plan row are both needed.
        Dim br As New ClsBRValidation
        Dim screen As String = "<DETAIL><INS_tClaimDetails><BrID>01</BrID><PrdID>69</PrdID><AcctID>{0}</AcctID><ClaimID>1</ClaimID></INS_tClaimDetails></DETAIL>"
        Assert.Equal("-1", br.FnBrValidation("INSCLM", String.Format(screen, "1001"), "NC", "k", "en-US")(0))
        Assert.Equal("0", br.FnBrValidation("INSCLM", String.Format(screen, "999"), "NC", "k", "en-US")(0))
        Sql("DELETE FROM INS_tPolicyPlanEnt")
        Dim res() As String = br.FnBrValidation("INSCLM", String.Format(screen, "1001"), "NC", "k", "en-US")
        Assert.Equal("0", res(0))
        Assert.Contains("V269", MsgIds(res(1)))
    End Sub

End Class
