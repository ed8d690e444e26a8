Imports System.Xml.Linq
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_INSUR

''' <summary>The jobs of the premium collection screen, run as the example runs them, on a database
''' holding a policy plan for branch 01, product LIFE and GL head GL100.</summary>
Public Class OM_INSPremColnDetlsTests
    Inherits TestDb

    Public Sub New()
        ' The seeded data gives branch 01, product LIFE, and two GL heads, but only GL100 has a
        ' policy plan. GL200 is there so a fetch can reach a real GL head with no plan, which
        ' answers V269. The plan's values (PN-77, Endowment, 500000, 2500, M) are what the "N"
        ' fetch is expected to copy onto the screen.
        Sql("INSERT INTO SAM_tBrMst VALUES ('01', 'Main Branch'); INSERT INTO INS_tPrdMst VALUES ('LIFE', 'Life cover'); " &
            "INSERT INTO SAM_tGLHead VALUES ('GL100', 'Premium income'); INSERT INTO SAM_tGLHead VALUES ('GL200', 'Other income'); " &
            "INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID, GLHeadId, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq, SendToEdit) " &
            "VALUES ('1', '01', 'LIFE', 'GL100', 'PN-77', 'Endowment', '500000', '2500', 'M', 'N')")
    End Sub

    Private Shared Function NewOM() As OM_INSPremColnDetls
        Return New OM_INSPremColnDetls With {.ScrXmlSchema = ScreenFile("OM_INSPremColnDetls.xsd"), .ScrXmlCaption = ScreenFile("OM_INSPremColnDetls.captions.xml")}
    End Function

    ''' <summary>
    ''' Builds the screen request. The defaults name the seeded plan, so Req(tag) alone is a valid
    ''' collection. evBrId stays 01 whatever brId is, so brId only changes the record's own BrID.
    ''' The name fields and TBLCONTROL fields are left empty for the screen to fill. hdu goes into
    ''' HDU_PK_ID, which the checker's "U" fetch uses to find the queued change.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal amount As String = "2500", Optional ByVal user As String = "U7", Optional ByVal hdu As String = "",
                                Optional ByVal brId As String = "01", Optional ByVal prdId As String = "LIFE", Optional ByVal glHead As String = "GL100",
                                Optional ByVal dt As String = "15-12-2026") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSPRM</evMnuId><evScrId>OM_INSPremColnDetls</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>01</evBrId><evBusnsDt>15-12-2026</evBusnsDt>" &
            "<evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tPremCollDet><BrName/><BrID>" & brId & "</BrID><PrdName/><PrdID>" & prdId & "</PrdID><GLHeadName/><GLHeadId>" & glHead & "</GLHeadId>" &
            "<BusnsDt>" & dt & "</BusnsDt><PolicyNo>PN-77</PolicyNo><ReceiptNo>R-1</ReceiptNo><DueDt>10-12-2026</DueDt><CollAmt>" & amount & "</CollAmt>" &
            "<LateFee>0</LateFee><PayMode>CASH</PayMode><InstrNo/><InstrDt/><Remarks/></INS_tPremCollDet>" &
            "<TBLCONTROL><HdnBusnsDt/><PolicyDescr/><SumAssured/><PremAmount/><PremFreq/></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>
    ''' Sets AuthReq on the INSPRM menu row. "Y" makes later saves of an existing collection wait
    ''' for a checker, and the tests call it only after the first plain save.
    ''' </summary>
    Private Shared Sub Menu(ByVal authReq As String)
        Sql("UPDATE SYS_tMenu SET AuthReq = @p0 WHERE MnuId = 'INSPRM'", authReq)
    End Sub

    ''' <summary>
    ''' The column text is pasted into the SQL, so callers pass concatenations such as CollAmt ||
    ''' '|' || SendToEdit to check several columns at once. The key is the one collection all
    ''' default requests write. When no row matches, the result is Nothing, which Coll("1") uses as
    ''' an existence test.
    ''' </summary>
    Private Shared Function Coll(ByVal column As String) As String
        Return Scalar("SELECT " & column & " FROM INS_tPremCollDet WHERE BrID = '01' AND PrdID = 'LIFE' AND GLHeadId = 'GL100' AND BusnsDt = '15-12-2026'")
    End Function

    <Fact>
    Public Sub InitPage_FillsTheBranchTheBusinessDateAndTheMenusProduct()
        ' Gives the menu a product so the empty PrdID in the request can be filled from the menu.
        Sql("UPDATE SYS_tMenu SET PrdID = 'LIFE' WHERE MnuId = 'INSPRM'")
        ' Branch, product and date are blanked so the asserted values can only come from the
        ' screen's own filling.
        Dim res() As String = NewOM().FnInitPage(Req("", brId:="", prdId:="", dt:=""), False)
        ' The key is the menu id, user and evDateTime joined: "INSPRM" & "U7" & "20261215093000".
        ' The test expects that connection to be closed already when the call returns.
        Assert.False(New DAComCon().FuncCloseConnection("INSPRMU720261215093000"))   ' the screen closed it
        Assert.Equal("-1", res(0))
        Assert.Equal("01|LIFE|15-12-2026|15-12-2026", Field(res(1), "BrID") & "|" & Field(res(1), "PrdID") & "|" & Field(res(1), "BusnsDt") & "|" & Field(res(1), "HdnBusnsDt"))
    End Sub

    <Fact>
    Public Sub FetchNew_FillsThePolicy_AndAGLHeadWithoutPlanAnswersV269()
        Dim res() As String = NewOM().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("PN-77|Endowment|500000|2500|M", String.Join("|", {"PolicyNo", "PolicyDescr", "SumAssured", "PremAmount", "PremFreq"}.Select(Function(f) Field(res(1), f))))
        ' GL200 is a valid head but has no plan, so the fetch answers "0" with V269 as its only
        ' message.
        Dim none() As String = NewOM().FnFetchFrmDB(Req("N", glHead:="GL200"), False)
        Assert.Equal("0", none(0))
        Assert.Equal({"V269"}, MsgIds(none(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_StoresTheCollectionWithHistory()
        Dim om As OM_INSPremColnDetls = NewOM()
        ' With a parent menu set, the save is expected to queue the parent's XML under INSGRP as
        ' well as one row under INSPRM.
        om.ParentMnuId = "INSGRP" : om.ParentXML = "<DETAIL/>"
        Dim res() As String = om.FnSetToDB(Req("NC"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P006", MsgIds(res(1)))
        Assert.Equal("2500|N|U7", Coll("CollAmt || '|' || SendToEdit || '|' || CrtdBy"))
        Assert.Equal("<DETAIL/>|1", Scalar("SELECT XmlStr || '|' || (SELECT COUNT(*) FROM SYS_tUnAuth WHERE MnuId = 'INSPRM') FROM SYS_tUnAuth WHERE MnuId = 'INSGRP'"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INS_tPremCollDet_H"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredWithoutHistory()
        ' With the checker on and no stored collection yet, the new collection is still stored
        ' directly with SendToEdit N. The test expects no history row in this case, unlike the
        ' save without a checker.
        Menu("Y")
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC"), False)(0))
        Assert.Equal("N", Coll("SendToEdit"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INS_tPremCollDet_H"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowTheStoredCollection_AndSaveTheChange()
        NewOM().FnSetToDB(Req("NC"), False)
        ' The amount is blanked so the 2500 that comes back can only be the stored value.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", ""), False)
        Assert.Equal("-1", view(0))
        Assert.Equal("2500|Endowment", Field(view(1), "CollAmt") & "|" & Field(view(1), "PolicyDescr"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", ""), False)
        Assert.Equal("-1", modify(0))
        Assert.Equal("CASH|M", Field(modify(1), "PayMode") & "|" & Field(modify(1), "PremFreq"))
        ' The modify response is sent back as the next request. The Replace patterns end at "<" so
        ' they match only the exact tag and value.
        Dim saved() As String = NewOM().FnSetToDB(modify(1).Replace("<evOprtnTag>M<", "<evOprtnTag>MC<").Replace("<CollAmt>2500<", "<CollAmt>3000<"), False)
        Assert.Contains("P001", MsgIds(saved(1)))
        Assert.Equal("3000|N|U7", Coll("CollAmt || '|' || SendToEdit || '|' || LstModBy"))
    End Sub

    <Fact>
    Public Sub Checker_OpensApprovesAndRejectsAPendingChange()
        ' Saved before the checker is switched on, so this first save is stored directly.
        NewOM().FnSetToDB(Req("NC"), False)
        Menu("Y")
        NewOM().FnSetToDB(Req("MC", "3500"), False)
        ' Under the checker the change is held back: the stored amount stays 2500, and SendToEdit
        ' Y marks a pending change.
        Assert.Equal("2500|Y", Coll("CollAmt || '|' || SendToEdit"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", ""), False)
        ' A maker's "M" fetch shows the pending 3500, not the stored 2500, and flags it as
        ' modified and pending.
        Assert.Equal("3500|Y|P", Field(modify(1), "CollAmt") & "|" & Field(modify(1), "evRecModifiedStatus") & "|" & Field(modify(1), "evRecStatus"))

        Dim hdu As String = Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE MnuId = 'INSPRM'")
        ' A different user opens the queued change by its UnAuthID.
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", "", user:="U8", hdu:=hdu), False)
        Assert.Equal("3500", Field(pending(1), "CollAmt"))
        Dim approve() As String = NewOM().FnSetToDB(pending(1).Replace("<evOprtnTag>U</evOprtnTag>", "<evOprtnTag>A</evOprtnTag>"), False)
        Assert.Contains("P003", MsgIds(approve(1)))
        Assert.Equal("3500|N|U8", Coll("CollAmt || '|' || SendToEdit || '|' || LstApprvdBy"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPRM'"))
        ' Once the change is approved its queue row is gone, so opening the same UnAuthID again
        ' answers P019.
        Assert.Contains("P019", MsgIds(NewOM().FnFetchFrmDB(Req("U", "", user:="U8", hdu:=hdu), False)(1)))

        NewOM().FnSetToDB(Req("MC", "4000"), False)
        Dim reject() As String = NewOM().FnSetToDB(Req("R", "4000", user:="U8"), False)
        Assert.Contains("P004", MsgIds(reject(1)))
        ' Rejecting keeps the last approved amount (3500), sets SendToEdit to R and clears the
        ' queue.
        Assert.Equal("3500|R", Coll("CollAmt || '|' || SendToEdit"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPRM'"))

        NewOM().FnSetToDB(Req("MC", "4500"), False)
        ' The stored collection is removed under a pending change. Approving then fails with E014,
        ' and the queue row must survive.
        Sql("DELETE FROM INS_tPremCollDet")
        Assert.Contains("E014", MsgIds(NewOM().FnSetToDB(Req("A", "4500", user:="U8"), False)(1)))
        Assert.NotNull(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPRM'"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheCollectionAndItsPendingChange()
        NewOM().FnSetToDB(Req("NC"), False)
        Menu("Y")
        NewOM().FnSetToDB(Req("MC", "3500"), False)
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D"), False)
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Coll("1"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE MnuId = 'INSPRM'"))
        ' A second delete finds nothing and answers "0" with P019 alone.
        Dim again() As String = NewOM().FnDeleteFrmDB(Req("D"), False)
        Assert.Equal("0", again(0))
        Assert.Equal({"P019"}, MsgIds(again(1)))
    End Sub

    <Fact>
    Public Sub GLHeadEvent_LooksUpTheScreensGLHead()
        Dim found() As String = NewOM().FnCallFrmUIEvent(Req(""), "TXTGLHeadId", "TextChanged")
        Assert.Equal("-1", found(0))
        Assert.Equal("Premium income", Field(found(1), "GLHeadName"))
        ' GL999 is not a GL head, so the lookup answers "0" with V025.
        Dim unknown() As String = NewOM().FnCallFrmUIEvent(Req("", glHead:="GL999"), "TXTGLHeadId", "TextChanged")
        Assert.Equal("0", unknown(0))
        Assert.Equal({"V025"}, MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub List_HoldsTheBranchsCollections()
        NewOM().FnSetToDB(Req("NC"), False)
        ' The list is asked for the INSPRM menu. Its root holds an INSPRM element carrying the
        ' saved collection's fields.
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSPRM", Req("")))
        Assert.Equal("15-12-2026|PN-77", list.Root.Element("INSPRM").Element("BusnsDt").Value & "|" & list.Root.Element("INSPRM").Element("PolicyNo").Value)
    End Sub

    <Theory>
    <InlineData("09", "LIFE", "GL100", "15-12-2026", "V002")>
    <InlineData("01", "CAR", "GL100", "15-12-2026", "V002")>
    <InlineData("01", "LIFE", "GL999", "15-12-2026", "V002")>
    <InlineData("01", "LIFE", "GL100", "01-12-2026", "V110")>
    Public Sub FetchAndSaveNew_RefusedByACheck_StopWithItsMessage(ByVal brId As String, ByVal prdId As String, ByVal glHead As String, ByVal dt As String, ByVal msgId As String)
        NewOM().FnSetToDB(Req("NC", dt:="01-12-2026"), False)
        For Each tag As String In {"N", "NC"}
            Dim r As String = Req(tag, "9999", brId:=brId, prdId:=prdId, glHead:=glHead, dt:=dt)
            Dim res() As String = If(tag = "N", NewOM().FnFetchFrmDB(r, False), NewOM().FnSetToDB(r, False))
            Assert.Equal("0", res(0))
            Assert.Equal({msgId}, MsgIds(res(1)))
        Next
        ' The amount 9999 marks anything the refused saves could have written, and none is
        ' expected.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INS_tPremCollDet WHERE CollAmt = '9999'"))
    End Sub

    <Fact>
    Public Sub ModifyAndView_OfAnUnknownCollection_AnswerP019()
        For Each tag As String In {"M", "V"}
            Dim res() As String = NewOM().FnFetchFrmDB(Req(tag), False)
            Assert.Equal("0", res(0))
            Assert.Equal({"P019"}, MsgIds(res(1)))
        Next
        ' Saving a change to a collection that does not exist answers "0" and creates no row.
        Dim saved() As String = NewOM().FnSetToDB(Req("MC"), False)
        Assert.Equal("0", saved(0))
        Assert.Null(Coll("1"))
    End Sub

    <Fact>
    Public Sub ModifyAndView_OfACollectionWhoseBranchIsNoLongerValid_StopWithV002()
        NewOM().FnSetToDB(Req("NC"), False)
        ' Removing the branch master after the save makes opening the stored collection fail its
        ' branch check.
        Sql("DELETE FROM SAM_tBrMst")
        For Each tag As String In {"M", "V"}
            Dim res() As String = NewOM().FnFetchFrmDB(Req(tag, ""), False)
            Assert.Equal("0", res(0))
            Assert.Equal({"V002"}, MsgIds(res(1)))
        Next
    End Sub

    <Fact>
    Public Sub AppenMsgSet_WithoutAButtonLeavesTheMessagesWhole()
        Dim msgs As String = "<ERRMSG><MSG><MSGID>P019</MSGID></MSG></ERRMSG>"
        ' Empty button arguments are expected to leave the given message XML readable, with its
        ' P019 still in place.
        NewOM().FnAppenMsgSet(msgs, "", "", "")
        Assert.Equal("P019", XElement.Parse(msgs).Element("MSG").Element("MSGID").Value)
    End Sub

    <Fact>
    Public Sub Checks_TypesNameBranchProductAndGLHead_AndTheDateCheckAnswersExists()
        NewOM().FnSetToDB(Req("NC"), False)
        Dim bl As New clsBL_INSPremColnDetls With {.ScrXmlCaption = ScreenFile("OM_INSPremColnDetls.captions.xml")}
        ' Type numbers 1 and 11 both accept branch 01 and reject LIFE as a branch code.
        For Each t As Integer In {1, 11}
            Assert.Equal("-1|0", bl.FnChk_BrdPrdAcct(Nothing, "01", "", "en-US", t)(0) & "|" & bl.FnChk_BrdPrdAcct(Nothing, "LIFE", "", "en-US", t)(0))
        Next
        Assert.Contains("Product is invalid", bl.FnChk_BrdPrdAcct(Nothing, "01", "", "en-US", 22)(1))
        ' Type 3 accepts GL100, and type 33 rejects "01".
        Assert.Equal("-1|0", bl.FnChk_BrdPrdAcct(Nothing, "GL100", "", "en-US", 3)(0) & "|" & bl.FnChk_BrdPrdAcct(Nothing, "01", "", "en-US", 33)(0))
        ' Because a collection is stored for 01/LIFE/GL100 on 15-12-2026, the date check answers
        ' "-1" with an "already exists" message naming the date. For GL200 with mode "M" it
        ' answers "0".
        Dim found() As String = bl.FnChkBusnDt(Nothing, "01", "LIFE", "GL100", "15-12-2026", "", "en-US", Nothing)
        Assert.Equal("-1", found(0))
        Assert.Contains("Collection Date 15-12-2026 already exists", found(1))
        Assert.Equal("0", bl.FnChkBusnDt(Nothing, "01", "LIFE", "GL200", "15-12-2026", "", "en-US", "M")(0))
    End Sub

End Class
