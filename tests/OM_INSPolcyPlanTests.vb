Imports System.Xml.Linq
Imports WELNONO.BL_INSUR

''' <summary>The jobs of the policy plan screen, run as the example runs them.</summary>
Public Class OM_INSPolcyPlanTests
    Inherits TestDb

    ''' <summary>
    ''' These seed rows make BrName "Main Branch", PrdName "Life cover" and GLHeadName "Premium
    ''' income" resolvable for every test.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO SAM_tBrMst VALUES ('01', 'Main Branch'); INSERT INTO INS_tPrdMst VALUES ('LIFE', 'Life cover'); INSERT INTO SAM_tGLHead VALUES ('GL100', 'Premium income')")
    End Sub

    ''' <summary>
    ''' Each call builds a new screen object, so calls share only the database and any response XML
    ''' that is posted back.
    ''' </summary>
    Private Shared Function NewOM() As OM_INSPolcyPlan
        Return New OM_INSPolcyPlan With {.ScrXmlSchema = ScreenFile("OM_INSPolcyPlan.xsd"), .ScrXmlCaption = ScreenFile("OM_INSPolcyPlan.captions.xml")}
    End Function

    Private Shared Function Req(ByVal tag As String, Optional ByVal policyId As String = "", Optional ByVal premium As String = "2500",
                                Optional ByVal user As String = "U7", Optional ByVal hdu As String = "", Optional ByVal brId As String = "01",
                                Optional ByVal prdId As String = "LIFE", Optional ByVal glHead As String = "GL100") As String
        ' Values are spliced in as raw text. PolicyNo, description, sum assured and frequency are
        ' fixed, and OprBrdID is sent empty so that InitPage can fill it.
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSPLN</evMnuId><evScrId>OM_INSPolcyPlan</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>01</evBrId>" &
            "<evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tPolicyPlanEnt><PolicyID>" & policyId & "</PolicyID><BrID>" & brId & "</BrID><BrName/><PrdID>" & prdId & "</PrdID><PrdName/>" &
            "<GLHeadId>" & glHead & "</GLHeadId><PolicyNo>PN-77</PolicyNo><PolicyDescr>Endowment</PolicyDescr><SumAssured>500000</SumAssured>" &
            "<PremAmount>" & premium & "</PremAmount><PremFreq>M</PremFreq></INS_tPolicyPlanEnt>" &
            "<TBLCONTROL><OprBrdID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>
    ''' AuthReq and HistReq are always set together, and HistReq defaults to Y.
    ''' </summary>
    Private Shared Sub Menu(ByVal authReq As String, Optional ByVal histReq As String = "Y")
        Sql("UPDATE SYS_tMenu SET AuthReq = @p0, HistReq = @p1 WHERE MnuId = 'INSPLN'", authReq, histReq)
    End Sub

    ''' <summary>
    ''' The column text is part of the SQL, so callers can join fields with `||`. The function
    ''' returns Nothing when the plan ID has no row.
    ''' </summary>
    Private Shared Function Plan(ByVal column As String, Optional ByVal policyId As String = "1") As String
        Return Scalar("SELECT " & column & " FROM INS_tPolicyPlanEnt WHERE PolicyID = @p0", policyId)
    End Function

    <Fact>
    Public Sub InitPage_TakesTheOperatorsBranch()
        ' OprBrdID is filled from the session branch 01.
        Dim res() As String = NewOM().FnInitPage(Req(""), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "OprBrdID"))
    End Sub

    <Fact>
    Public Sub FetchNew_ProposesTheNextId_AndAnswersP010WhenAPlanHoldsIt()
        ' The first new fetch proposes ID 1. Once a plan holds ID 1, the same fetch answers "0"
        ' with P010.
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N"), False)(1), "PolicyID"))
        Sql("INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID) VALUES ('1', '01', 'LIFE')")
        Dim res() As String = NewOM().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("0", res(0))
        Assert.Contains("P010", MsgIds(res(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_TakesTheIdAndKeepsHistory()
        ' Without a checker the save stores the plan, writes one history row and moves the
        ' POLCYPLN sequence on to 2.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P006", MsgIds(res(1)))
        Assert.Equal("U7|2500", Plan("CrtdBy || '|' || PremAmount"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INS_tPolicyPlanEnt_H"))
        Assert.Equal("2", Scalar("SELECT NextValue FROM SYS_tSequence WHERE Purpose = 'POLCYPLN'"))
        ' The queue row is keyed under the screen id, not the menu id INSPLN, and stays at status
        ' P although no checker is set. The parent-menu test relies on that key.
        Assert.Equal("P", Scalar("SELECT Status FROM SYS_tUnAuth WHERE MnuId = 'OM_INSPolcyPlan' AND KeyVal = '1'"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredWithoutHistory()
        ' With a checker the new plan is still stored at once with SendToEdit N, but no history
        ' row is written.
        Menu("Y")
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC", "1"), False)(0))
        Assert.Equal("N", Plan("SendToEdit"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INS_tPolicyPlanEnt_H"))
    End Sub

    <Fact>
    Public Sub SaveFromDraft_OnlyTakesTheShownId()
        ' A save from a draft under GC is accepted and advances the sequence from 1 to 2, yet no
        ' plan row is expected.
        Assert.Equal("-1", NewOM().FnSetToDB(Req("GC", "1"), False)(0))
        Assert.Equal("2", Scalar("SELECT NextValue FROM SYS_tSequence WHERE Purpose = 'POLCYPLN'"))
        Assert.Null(Plan("PolicyID"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowTheStoredPlan_SaveTheChange_AndAnUnknownIdIsNotFound()
        NewOM().FnSetToDB(Req("NC", "1"), False)
        ' The premium is sent blank, so the 2500 that is shown must come from the stored plan.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", "1", ""), False)
        Assert.Equal("-1", view(0))
        Assert.Equal("Main Branch|2500", Field(view(1), "BrName") & "|" & Field(view(1), "PremAmount"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", ""), False)
        Assert.Equal("-1", modify(0))
        Assert.Equal("Life cover", Field(modify(1), "PrdName"))
        ' Without a checker the premium change to 3000 is written straight away.
        Dim saved() As String = NewOM().FnSetToDB(Req("MC", "1", "3000"), False)
        Assert.Contains("P001", MsgIds(saved(1)))
        Assert.Equal("3000|N", Plan("PremAmount || '|' || SendToEdit"))

        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", "99"), False)
        Assert.Equal("0", unknown(0))
        Assert.Contains("P019", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_OpensApprovesAndRejectsAPendingChange()
        ' The plan is stored before the checker is on, so only the 3500 change is queued, under
        ' menu INSPLN and key 1.
        NewOM().FnSetToDB(Req("NC", "1"), False)
        Menu("Y")
        NewOM().FnSetToDB(Req("MC", "1", "3500"), False)
        Assert.Equal("2500|Y", Plan("PremAmount || '|' || SendToEdit"))
        Dim hdu As String = Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE MnuId = 'INSPLN' AND KeyVal = '1'")
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", "1", user:="U8", hdu:=hdu), False)
        Assert.Equal("3500", Field(pending(1), "PremAmount"))

        ' The pending response already names U8, so only the tag is changed. Approving applies
        ' 3500, records U8 as the approver and removes the queue row.
        Dim approve() As String = NewOM().FnSetToDB(pending(1).Replace("<evOprtnTag>U</evOprtnTag>", "<evOprtnTag>A</evOprtnTag>"), False)
        Assert.Contains("P003", MsgIds(approve(1)))
        Assert.Equal("3500|N|U8", Plan("PremAmount || '|' || SendToEdit || '|' || LstApprvdBy"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPLN'"))

        ' The rejected 4000 is never applied. The plan keeps 3500 with SendToEdit R, and the queue
        ' row is removed.
        NewOM().FnSetToDB(Req("MC", "1", "4000"), False)
        Dim reject() As String = NewOM().FnSetToDB(Req("R", "1", user:="U8"), False)
        Assert.Contains("P004", MsgIds(reject(1)))
        Assert.Equal("3500|R", Plan("PremAmount || '|' || SendToEdit"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPLN'"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesThePlanAndItsPendingChange()
        ' After one delete, neither the plan nor its queued 3500 change remains.
        NewOM().FnSetToDB(Req("NC", "1"), False)
        Menu("Y")
        NewOM().FnSetToDB(Req("MC", "1", "3500"), False)
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D", "1"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Plan("PolicyID"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPLN'"))

        ' ID 99 has no plan, so the delete answers "0" with P019 alone.
        Dim missing() As String = NewOM().FnDeleteFrmDB(Req("D", "99"), False)
        Assert.Equal("0", missing(0))
        Assert.Equal({"P019"}, MsgIds(missing(1)))
    End Sub

    <Fact>
    Public Sub Approval_KeepsAChangeWhosePlanIsGone_AndAnUnknownChangeIsNotFound()
        ' Branch 02 exists so that the delete below can run under session branch 02.
        Sql("INSERT INTO SAM_tBrMst VALUES ('02', 'Second Branch')")
        NewOM().FnSetToDB(Req("NC", "1"), False)
        Menu("Y")
        NewOM().FnSetToDB(Req("MC", "1", "3500"), False)
        NewOM().FnDeleteFrmDB(Req("D", "1").Replace("<evBrId>01</evBrId>", "<evBrId>02</evBrId>"), False)
        ' After that delete the approval answers E014, and the queue row still holds the 3500
        ' copy.
        Dim approve() As String = NewOM().FnSetToDB(Req("A", "1", user:="U8"), False)
        Assert.Contains("E014", MsgIds(approve(1)))
        Assert.Equal("3500", Field(Scalar("SELECT XmlStr FROM SYS_tUnAuth WHERE MnuId = 'INSPLN' AND KeyVal = '1'"), "PremAmount"))

        ' UnAuthID 999 matches no queue row, so the pending fetch answers P019 alone.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("U", "1", user:="U8", hdu:="999"), False)
        Assert.Equal("0", unknown(0))
        Assert.Equal({"P019"}, MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WritesTheParentMenusCopy_AndIsRefusedWhenItsCopyCannotBeWritten()
        Dim om As OM_INSPolcyPlan = NewOM()
        ' With ParentMnuId and ParentXML set, the save also writes an INSGRP queue row carrying
        ' ParentXML, next to its own INSPLN row.
        om.ParentMnuId = "INSGRP" : om.ParentXML = "<DETAIL/>"
        Assert.Equal("-1", om.FnSetToDB(Req("NC", "1"), False)(0))
        Assert.Equal("<DETAIL/>|1", Scalar("SELECT XmlStr || '|' || (SELECT COUNT(*) FROM SYS_tUnAuth WHERE MnuId = 'INSPLN') FROM SYS_tUnAuth WHERE MnuId = 'INSGRP'"))

        ' This pre-stored row has the screen-id key that a new save of plan 5 writes itself. The
        ' save is then refused with E001 alone, and plan 5 is not stored.
        Sql("INSERT INTO SYS_tUnAuth (MnuId, KeyVal, BrId, XmlStr) VALUES ('OM_INSPolcyPlan', '5', '01', '<DETAIL/>')")
        Dim refused() As String = NewOM().FnSetToDB(Req("NC", "5", glHead:="GL200"), False)
        Assert.Equal("0", refused(0))
        Assert.Equal({"E001"}, MsgIds(refused(1)))
        Assert.Null(Plan("PolicyID", "5"))
    End Sub

    <Fact>
    Public Sub GLHeadEvent_LooksUpTheScreensGLHead()
        ' The event fills GLHeadName from SAM_tGLHead for GL100. GL999 answers "0" with V025.
        Dim found() As String = NewOM().FnCallFrmUIEvent(Req(""), "TXTGLHeadId", "TextChanged")
        Assert.Equal("-1", found(0))
        Assert.Equal("Premium income", Field(found(1), "GLHeadName"))
        Dim unknown() As String = NewOM().FnCallFrmUIEvent(Req("", glHead:="GL999"), "TXTGLHeadId", "TextChanged")
        Assert.Equal("0", unknown(0))
        Assert.Contains("V025", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub List_HoldsTheBranchsPlans()
        NewOM().FnSetToDB(Req("NC", "1"), False)
        ' The list root holds one element named after the menu id, carrying the saved PolicyID.
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSPLN", Req("")))
        Assert.Equal("1", list.Root.Element("INSPLN").Element("PolicyID").Value)
    End Sub

    <Fact>
    Public Sub AppenMsgSet_PutsTheMessageBoxInsideTheMessages()
        Dim res As String = NewOM().FnFetchFrmDB(Req("V", "99"), False)(1)
        ' The ERRMSG block runs from the first "<ERRMSG>" to the end of the last "</ERRMSG>". The
        ' +9 is the length of that closing tag.
        Dim msgs As String = res.Substring(res.IndexOf("<ERRMSG>"), res.LastIndexOf("</ERRMSG>") + 9 - res.IndexOf("<ERRMSG>"))
        Dim noBox As String = msgs
        ' With no button type the P019 message stays as it was. With YESNO a MSGBOXSET is added
        ' beside it, so FnAppenMsgSet changes the string passed to it.
        NewOM().FnAppenMsgSet(noBox, "", "", "")
        Assert.Equal("P019", XElement.Parse(noBox).Element("MSG").Element("MSGID").Value)
        NewOM().FnAppenMsgSet(msgs, "YESNO", "btnOK", "OnConfirm")
        Dim el As XElement = XElement.Parse(msgs)
        Assert.Equal("P019", el.Element("MSG").Element("MSGID").Value)
        Assert.Equal("YESNO", el.Element("MSGBOXSET").Element("BTNTYPE").Value)
    End Sub

    ''' <summary>
    ''' Plan 1, saved first, holds 01/LIFE/GL100. Reusing ID 1 answers V110, branch 09 or product
    ''' XXX answers V002, and ID 2 with 01/LIFE/GL100 answers V111.
    ''' </summary>
    <Theory>
    <InlineData("1", "01", "LIFE", "GL100", "V110")>
    <InlineData("2", "09", "LIFE", "GL200", "V002")>
    <InlineData("2", "01", "XXX", "GL200", "V002")>
    <InlineData("2", "01", "LIFE", "GL100", "V111")>
    Public Sub SaveNew_RefusedByACheck_IsNotSavedAndAnswersItsMessage(ByVal id As String, ByVal brId As String, ByVal prdId As String, ByVal glHead As String, ByVal msgId As String)
        NewOM().FnSetToDB(Req("NC", "1"), False)
        ' The premium 9999 marks the refused save, so the count below can show that nothing from
        ' it was stored.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", id, "9999", brId:=brId, prdId:=prdId, glHead:=glHead), False)
        Assert.Equal("0", res(0))
        Assert.Equal({msgId}, MsgIds(res(1)))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INS_tPolicyPlanEnt WHERE PremAmount = '9999'"))
    End Sub

    <Fact>
    Public Sub PolicyChecks_ExistenceBranchProductAndDuplicate()
        Sql("INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID, GLHeadId) VALUES ('1', '01', 'LIFE', 'GL100')")
        Dim bl As New clsBL_INSPolcyPlan With {.ScrXmlCaption = ScreenFile("OM_INSPolcyPlan.captions.xml")}
        ' The number passed to FnChkPolicyDet picks the check. 1 checks that the ID exists, 2 the
        ' branch, 3 the product, and 4 the ID together with branch, product and GL head.
        Dim chk = Function(id As String, br As String, prd As String, gl As String, n As Integer) bl.FnChkPolicyDet(Nothing, id, br, prd, gl, n, "<ERRMSG></ERRMSG>", "en-US")
        Assert.Equal("-1", chk("1", "", "", "", 1)(0))
        Assert.Equal({"P019"}, MsgIds(chk("2", "", "", "", 1)(1)))
        Assert.Equal("-1", chk("2", "01", "", "", 2)(0))
        Assert.Equal("0", chk("2", "09", "", "", 2)(0))
        Assert.Equal("-1", chk("2", "", "LIFE", "", 3)(0))
        Assert.Contains("Product is invalid", chk("2", "", "CAR", "", 3)(1))
        ' In mode 4, ID 2 passes, while ID 1 is refused because plan 1 already holds
        ' 01/LIFE/GL100.
        Assert.Equal("-1", chk("2", "01", "LIFE", "GL100", 4)(0))
        Assert.Equal("0", chk("1", "01", "LIFE", "GL100", 4)(0))
    End Sub

    <Fact>
    Public Sub HistoryFlag_ComesFromTheMenusSetting()
        ' FnIsHistory answers Y under the starting menu row. It answers N once HistReq is set to
        ' N, and N for a menu id that has no row.
        Assert.Equal("Y", FnIsHistory(Nothing, "OM_INSPolcyPlan", "INSPLN"))
        Menu("N", "N")
        Assert.Equal("N", FnIsHistory(Nothing, "OM_INSPolcyPlan", "INSPLN"))
        Assert.Equal("N", FnIsHistory(Nothing, "OM_INSPolcyPlan", "NOMENU"))
    End Sub

End Class
