Imports System.Xml.Linq
Imports WELNONO.BL_INSUR

''' <summary>The jobs of the arrears details screen, run as the example runs them, on a database
''' with branch 01, product LIFE (the menu's), plan PN-77 of both and account 1 of both.</summary>
Public Class OM_INSArrearsDetlsTests
    Inherits TestDb

    ''' <summary>
    ''' The names seeded here are the ones the screen's lookups are expected to return: BrName "Main
    ''' Branch" and DPrdID "Life cover" in the view test, and the GL head GL100 that Req sends by
    ''' default.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO SAM_tBrMst VALUES ('01', 'Main Branch'); INSERT INTO INS_tPrdMst VALUES ('LIFE', 'Life cover'); INSERT INTO SAM_tGLHead VALUES ('GL100', 'Premium income')")
        ' The plan row holds the values FetchNew is expected to copy into TBLCONTROL, which are
        ' PN-77, Endowment, 500000, 2500 and M. Its PolicyID is 1, and the arrears request never
        ' sends a PolicyID.
        Sql("INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID, GLHeadId, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq) VALUES ('1', '01', 'LIFE', 'GL100', 'PN-77', 'Endowment', '500000', '2500', 'M')")
        ' Account 1 is the only row in INS_tInstEnt, so Req's default account "1" passes the
        ' account checks and "9" fails them. Pointing the INSARR menu at LIFE is what InitPage
        ' reports back as PrdID.
        Sql("INSERT INTO INS_tInstEnt (BrID, PrdID, AcctID, CusID) VALUES ('01', 'LIFE', '1', 'C100'); UPDATE SYS_tMenu SET PrdID = 'LIFE' WHERE MnuId = 'INSARR'")
    End Sub

    ''' <summary>
    ''' Each call builds a new screen object, so a test carries nothing from one call to the next
    ''' except the database and any response XML it posts back.
    ''' </summary>
    Private Shared Function NewOM() As OM_INSArrearsDetls
        Return New OM_INSArrearsDetls With {.ScrXmlSchema = ScreenFile("OM_INSArrearsDetls.xsd"), .ScrXmlCaption = ScreenFile("OM_INSArrearsDetls.captions.xml")}
    End Function

    ''' <summary>
    ''' The values are joined into the XML as raw text, so an argument holding &lt;, &gt; or &amp;
    ''' would break the message. Session branch 01, product LIFE, PolicyNo PN-77 and PendAmt 300 are
    ''' fixed. The hdu argument fills HDU_PK_ID, which the checker's "U" fetch reads as the queued
    ''' change's UnAuthID.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal acct As String = "1", Optional ByVal refPol As String = "PR-1", Optional ByVal amt As String = "1200",
                                Optional ByVal user As String = "U7", Optional ByVal hdu As String = "", Optional ByVal glHead As String = "GL100") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSARR</evMnuId><evScrId>OM_INSArrearsDetls</evScrId>" &
            "<evDateTime>20261215100000</evDateTime><evLogDt>15-12-2026 10:00:00</evLogDt><evBrId>01</evBrId>" &
            "<evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tArrearDetails><GLHeadId>" & glHead & "</GLHeadId><BrID>01</BrID><BrName/><PrdID>LIFE</PrdID><DPrdID/><AcctID>" & acct & "</AcctID>" &
            "<RefPolID>" & refPol & "</RefPolID><PolicyNo>PN-77</PolicyNo><OverDueAmt>" & amt & "</OverDueAmt><PendAmt>300</PendAmt></INS_tArrearDetails>" &
            "<TBLCONTROL><PolicyDescr/><SumAssured/><PremAmount/><PremFreq/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>
    ''' With AuthReq set to Y, the tests below expect a modify to go to SYS_tUnAuth, leaving the
    ''' stored row unchanged with SendToEdit Y.
    ''' </summary>
    Private Shared Sub NeedChecker()
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSARR'")
    End Sub

    Private Shared Function Entry(ByVal column As String, Optional ByVal refPol As String = "PR-1") As String
        Return Scalar("SELECT " & column & " FROM INS_tArrearDetails WHERE BrID = '01' AND PrdID = 'LIFE' AND AcctID = '1' AND RefPolID = @p0", refPol)
    End Function

    ''' <summary>
    ''' InitPage gets an empty operation tag. It is expected to take BrID from the session branch,
    ''' PrdID from the menu, and DPrdID from the product master.
    ''' </summary>
    <Fact>
    Public Sub InitPage_FillsTheBranchAndTheMenusProduct()
        Dim res() As String = NewOM().FnInitPage(Req(""), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("01|LIFE|Life cover", Field(res(1), "BrID") & "|" & Field(res(1), "PrdID") & "|" & Field(res(1), "DPrdID"))
    End Sub

    <Fact>
    Public Sub FetchNew_FillsThePolicy_AndAnUnknownAccountIsRefused()
        Dim res() As String = NewOM().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("PN-77|Endowment|500000|2500|M", String.Join("|", {"PolicyNo", "PolicyDescr", "SumAssured", "PremAmount", "PremFreq"}.Select(Function(n) Field(res(1), n))))
        ' Account 9 has no INS_tInstEnt row, so the fetch answers "0" with V025 as its only
        ' message.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("N", "9"), False)
        Assert.Equal("0", unknown(0))
        Assert.Equal({"V025"}, MsgIds(unknown(1)))
    End Sub

    ''' <summary>
    ''' AuthReq N gives one history row and AuthReq Y gives none. In both cases a new entry is
    ''' stored at once with SendToEdit N.
    ''' </summary>
    <Theory>
    <InlineData("N", "1")>
    <InlineData("Y", "0")>
    Public Sub SaveNew_StoresTheEntry_WithHistoryWhenNoCheckerIsNeeded(ByVal authReq As String, ByVal history As String)
        Sql("UPDATE SYS_tMenu SET AuthReq = @p0 WHERE MnuId = 'INSARR'", authReq)
        ' The save is fed exactly what the fetch returned. Only the operation tag changes from N
        ' to NC, and matching ">N</evOprtnTag>" keeps the replace from touching any other N, such
        ' as PremFreq.
        Dim res() As String = NewOM().FnSetToDB(NewOM().FnFetchFrmDB(Req("N"), False)(1).Replace(">N</evOprtnTag>", ">NC</evOprtnTag>"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P006", MsgIds(res(1)))
        Assert.Equal("PN-77|1200|N|U7", Entry("PolicyNo || '|' || OverDueAmt || '|' || SendToEdit || '|' || CrtdBy"))
        Assert.Equal(history, Scalar("SELECT COUNT(*) FROM INS_tArrearDetails_H"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowTheStoredEntry_SaveTheChange_AndStopOnAnUnknownReferenceOrAccount()
        ' The entry is stored before any checker is required, so the later modify applies
        ' directly.
        NewOM().FnSetToDB(Req("NC"), False)
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V"), False)
        Assert.Equal("-1", view(0))
        Assert.Equal("Main Branch|Life cover|N", Field(view(1), "BrName") & "|" & Field(view(1), "DPrdID") & "|" & Field(view(1), "SendtoEdit"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M"), False)
        Assert.Equal("-1", modify(0))
        ' Replacing ">1200<" changes only OverDueAmt, because no other value in the response is
        ' exactly 1200: PendAmt is 300, PremAmount 2500 and SumAssured 500000.
        Dim saved() As String = NewOM().FnSetToDB(modify(1).Replace(">M</evOprtnTag>", ">MC</evOprtnTag>").Replace(">1200<", ">1500<"), False)
        Assert.Contains("P001", MsgIds(saved(1)))
        Assert.Equal("1500|N|U7", Entry("OverDueAmt || '|' || SendToEdit || '|' || LstModBy"))

        ' The account exists but reference PR-9 has no entry, so the fetch stops with P019 alone.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", refPol:="PR-9"), False)
        Assert.Equal("0", unknown(0))
        Assert.Equal({"P019"}, MsgIds(unknown(1)))

        ' A modify save for account 9 is refused with V002 only, before any stored row is touched.
        Dim badSave() As String = NewOM().FnSetToDB(Req("MC", "9", amt:="1900"), False)
        Assert.Equal("0|V002", badSave(0) & "|" & String.Join(",", MsgIds(badSave(1))))
        ' Giving account 9 an arrears entry lets the fetches below get past the reference lookup.
        ' V and M still answer V002, so the account is checked even when the entry exists.
        Sql("INSERT INTO INS_tArrearDetails (BrID, PrdID, AcctID, RefPolID) VALUES ('01', 'LIFE', '9', 'PR-9')")
        For Each tag As String In {"V", "M"}
            Dim badFetch() As String = NewOM().FnFetchFrmDB(Req(tag, "9", "PR-9"), False)
            Assert.Equal("0|V002", badFetch(0) & "|" & String.Join(",", MsgIds(badFetch(1))))
        Next
    End Sub

    <Fact>
    Public Sub Checker_PendingChangeIsShownToNewAndModify_ThenApprovedOrRejected()
        ' The entry is stored before the checker is switched on, so only the 1800 modify is queued
        ' and the row keeps 1200.
        NewOM().FnSetToDB(Req("NC"), False)
        NeedChecker()
        NewOM().FnSetToDB(Req("MC", amt:="1800"), False)
        Assert.Equal("1200|Y", Entry("OverDueAmt || '|' || SendToEdit"))
        ' Another branch's rejected change of the same entry is not this branch's status.
        Sql("INSERT INTO SYS_tUnAuth (MnuId, KeyVal, BrId, XmlStr, Status) VALUES ('INSARR', '01|LIFE|1', '00', '', 'R')")
        ' N and M both show the queued 1800 rather than the stored 1200. They are marked
        ' evRecStatus P and evRecModifiedStatus Y, and the branch 00 'R' row inserted above does
        ' not change that.
        For Each tag As String In {"N", "M"}
            Dim fetched() As String = NewOM().FnFetchFrmDB(Req(tag), False)
            Assert.Equal("1800|P|Y", Field(fetched(1), "OverDueAmt") & "|" & Field(fetched(1), "evRecStatus") & "|" & Field(fetched(1), "evRecModifiedStatus"))
        Next
        ' After this only the branch 01 queue row is left, so the Scalar below reads the UnAuthID
        ' of the change made above.
        Sql("DELETE FROM SYS_tUnAuth WHERE BrId = '00'")
        Dim hdu As String = Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE MnuId = 'INSARR'")
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", user:="U8", hdu:=hdu), False)
        Assert.Equal("1800", Field(pending(1), "OverDueAmt"))
        ' The approval reposts the opened pending copy under tag A, still as user U8.
        Dim approve As String = pending(1).Replace(">U</evOprtnTag>", ">A</evOprtnTag>")
        ' Approving as U7, the user who queued the change, answers P007. The next approval as U8
        ' still succeeds, so the refused attempt left the queue row in place.
        Assert.Contains("P007", MsgIds(NewOM().FnSetToDB(approve.Replace(">U8<", ">U7<"), False)(1)))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(approve, False)(1)))
        ' Once approved, the queue row is gone, and opening the same UnAuthID again answers P019.
        Assert.Contains("P019", MsgIds(NewOM().FnFetchFrmDB(Req("U", user:="U8", hdu:=hdu), False)(1)))
        Assert.Equal("1800|N|U7|U8", Entry("OverDueAmt || '|' || SendToEdit || '|' || LstModBy || '|' || LstApprvdBy"))

        ' A second change of 2100 is queued and then rejected. The row keeps 1800, its SendToEdit
        ' becomes R, and the queue row is removed.
        NewOM().FnSetToDB(Req("MC", amt:="2100"), False)
        Dim reject() As String = NewOM().FnSetToDB(Req("R", user:="U8"), False)
        Assert.Contains("P004", MsgIds(reject(1)))
        Assert.Equal("1800|R", Entry("OverDueAmt || '|' || SendToEdit"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSARR'"))

        ' The arrears rows are deleted under a queued change, so the approval finds nothing to
        ' apply. It answers E014 and keeps the queue row.
        NewOM().FnSetToDB(Req("MC", amt:="2100"), False)
        Sql("DELETE FROM INS_tArrearDetails")
        Assert.Contains("E014", MsgIds(NewOM().FnSetToDB(Req("A", user:="U8"), False)(1)))
        Assert.NotNull(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSARR'"))
    End Sub

    ''' <summary>
    ''' The checker is on and a change is queued. One delete is expected to clear both the stored
    ''' entry and its SYS_tUnAuth row.
    ''' </summary>
    <Fact>
    Public Sub Delete_RemovesTheEntryAndItsPendingChange()
        NewOM().FnSetToDB(Req("NC"), False)
        NeedChecker()
        NewOM().FnSetToDB(Req("MC", amt:="1800"), False)
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Entry("1"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSARR'"))
    End Sub

    ''' <summary>
    ''' The event re-reads GLHeadId from the request: GL100 is in SAM_tGLHead, while GL999 answers
    ''' V025 alone.
    ''' </summary>
    <Fact>
    Public Sub GLHeadEvent_LooksUpTheScreensGLHead()
        Assert.Equal("-1", NewOM().FnCallFrmUIEvent(Req(""), "TXTGLHeadId", "TextChanged")(0))
        Dim unknown() As String = NewOM().FnCallFrmUIEvent(Req("", glHead:="GL999"), "TXTGLHeadId", "TextChanged")
        Assert.Equal("0", unknown(0))
        Assert.Equal({"V025"}, MsgIds(unknown(1)))
    End Sub

    ''' <summary>
    ''' The list root holds one element named after the menu id, and its RefPolID is the reference
    ''' just saved.
    ''' </summary>
    <Fact>
    Public Sub List_HoldsTheEntriesOfTheBranchAndTheMenusProduct()
        NewOM().FnSetToDB(Req("NC"), False)
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSARR", Req("")))
        Assert.Equal("PR-1", list.Root.Element("INSARR").Element("RefPolID").Value)
    End Sub

    <Fact>
    Public Sub SaveNew_OfAReferenceThatHasAnEntry_OrOfAnUnknownAccount_IsRefused()
        ' With ParentMnuId and ParentXML set, the save also writes an INSGRP queue row whose
        ' XmlStr is ParentXML. One INSARR queue row sits beside it.
        Dim om As OM_INSArrearsDetls = NewOM()
        om.ParentMnuId = "INSGRP" : om.ParentXML = "<DETAIL/>"
        om.FnSetToDB(Req("NC"), False)
        Assert.Equal("<DETAIL/>|1", Scalar("SELECT XmlStr || '|' || (SELECT COUNT(*) FROM SYS_tUnAuth WHERE MnuId = 'INSARR') FROM SYS_tUnAuth WHERE MnuId = 'INSGRP'"))
        ' A second new save of the same reference is refused with V110, and the stored 1200 is
        ' left as it was.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", amt:="9999"), False)
        Assert.Equal("0", res(0))
        Assert.Equal({"V110"}, MsgIds(res(1)))
        Assert.Equal("1200", Entry("OverDueAmt"))
        ' A new reference on unknown account 9 is refused with V002, and nothing is stored.
        Dim unknown() As String = NewOM().FnSetToDB(Req("NC", "9", "PR-9"), False)
        Assert.Equal("0|V002", unknown(0) & "|" & String.Join(",", MsgIds(unknown(1))))
        Assert.Null(Scalar("SELECT 1 FROM INS_tArrearDetails WHERE AcctID = '9'"))
    End Sub

    <Fact>
    Public Sub AppenMsgSet_WithoutAButton_LeavesTheMessagesWhole()
        ' With no button type the message string comes back unchanged.
        Dim msgs As String = "<ERRMSG><MSG><MSGID>P019</MSGID></MSG></ERRMSG>"
        NewOM().FnAppenMsgSet(msgs, "", "", "")
        Assert.Equal("<ERRMSG><MSG><MSGID>P019</MSGID></MSG></ERRMSG>", msgs)
    End Sub

    <Fact>
    Public Sub Checks_AccountBranchProductAndPolicyReference()
        ' The business class is built with only the captions file, and Nothing is passed as the
        ' first argument of each check. Refusals come back as caption text such as "Account not
        ' found".
        Dim bl As New clsBL_INSArrearsDetls With {.ScrXmlCaption = ScreenFile("OM_INSArrearsDetls.captions.xml")}
        Const e As String = "<ERRMSG></ERRMSG>"
        Assert.Equal("-1", bl.FnChkAcctIdExst(Nothing, "1", "en-US", e)(0))
        Assert.Contains("Account not found", bl.FnChkAcctIdExst(Nothing, "9", "en-US", e)(1))
        ' The last argument of FnChk_BrdPrdAcct picks what the value is checked as: 1 for branch,
        ' 2 for product, 3 for account. Account 9 therefore fails only as a 3.
        Assert.Equal("-1|-1|-1", String.Join("|", bl.FnChk_BrdPrdAcct(Nothing, "01", e, "en-US", 1)(0), bl.FnChk_BrdPrdAcct(Nothing, "LIFE", e, "en-US", 2)(0), bl.FnChk_BrdPrdAcct(Nothing, "1", e, "en-US", 3)(0)))
        Assert.Contains("Branch is invalid", bl.FnChk_BrdPrdAcct(Nothing, "09", e, "en-US", 1)(1))
        Assert.Contains("Product is invalid", bl.FnChk_BrdPrdAcct(Nothing, "CAR", e, "en-US", 2)(1))
        Assert.Equal("0", bl.FnChk_BrdPrdAcct(Nothing, "9", e, "en-US", 3)(0))
        ' FnChkPolcyNo answers P019 while no arrears entry holds the reference, and "-1" once the
        ' row inserted next exists.
        Assert.Equal({"P019"}, MsgIds(bl.FnChkPolcyNo(Nothing, "PR-1", e, "en-US")(1)))
        Sql("INSERT INTO INS_tArrearDetails (BrID, PrdID, AcctID, RefPolID) VALUES ('01', 'LIFE', '1', 'PR-1')")
        Assert.Equal("-1", bl.FnChkPolcyNo(Nothing, "PR-1", e, "en-US")(0))
    End Sub

End Class
