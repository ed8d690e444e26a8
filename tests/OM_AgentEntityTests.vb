Imports System.Xml.Linq
Imports WELNONO.OM_AgntEnt

''' <summary>The jobs of the agent master screen, run as the example runs them, on a database
''' holding branch 01 and the customers C100 and C200 with their addresses.</summary>
Public Class OM_AgentEntityTests
    Inherits TestDb

    ''' <summary>
    ''' Each test starts from this seed: branch 01 and customers C100 and C200, each with one CUS
    ''' address.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO SAM_tBrMst (BrID, BrName) VALUES ('01', 'Main')")
        Sql("INSERT INTO SAM_tCusMst (CusBrID, CusID, LName) VALUES ('01', 'C100', 'Perera'), ('01', 'C200', 'Silva')")
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDR1) VALUES ('CUS', 'C100', '1', '12 Hill Road'), ('CUS', 'C200', '1', '7 Temple Street')")
    End Sub

    ''' <summary>
    ''' A fresh screen object for each call, so no state carries between calls except what is in the
    ''' database.
    ''' </summary>
    Private Shared Function NewOM() As OM_AgentEntity
        Return New OM_AgentEntity With {.ScrXmlSchema = ScreenFile("OM_AgentEntity.xsd"), .ScrXmlCaption = ScreenFile("OM_AgentEntity.captions.xml")}
    End Function

    ''' <summary>
    ''' Builds a request for menu INSAGT. hdu goes into HDU_PK_ID, which the tests use for draft ids
    ''' and queue ids. An empty agentId leaves the screen to choose the code.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal agentId As String = "", Optional ByVal cusId As String = "C100",
                                Optional ByVal name As String = "Perera", Optional ByVal hdu As String = "", Optional ByVal user As String = "U7",
                                Optional ByVal brId As String = "01") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSAGT</evMnuId><evScrId>OM_AgentEntity</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>" & brId & "</evBrId>" &
            "<evBusnsDt>15-12-2026</evBusnsDt><evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tAgentEnt><BrId>" & brId & "</BrId><AgentLName>" & name & "</AgentLName><AgentID>" & agentId & "</AgentID>" &
            "<CusID>" & cusId & "</CusID></INS_tAgentEnt><TBLCONTROL/><TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF>" &
            "</DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>A response posted again as the next request, with another tag and user.</summary>
    Private Shared Function Repost(ByVal response As String, ByVal tag As String, Optional ByVal user As String = "U7") As String
        ' Turns a reply into the next request by changing only the operation tag and the user, so
        ' fields the screen filled in (such as evRecStatus) travel back unchanged.
        Dim doc As XDocument = XDocument.Parse(response)
        doc.Descendants("evOprtnTag").First().Value = tag
        doc.Descendants("evUsrId").First().Value = user
        Return doc.ToString()
    End Function

    ''' <summary>
    ''' Defaults to the customer field's TextChanged event. The reply comes back as Object and is
    ''' cast to a string array.
    ''' </summary>
    Private Shared Function UIEvent(ByVal request As String, Optional ByVal ctrl As String = "TXTCusID", Optional ByVal evt As String = "TextChanged") As String()
        Return CType(NewOM().FnCallFrmUIEvent(request, ctrl, evt, False), String())
    End Function

    ''' <summary>
    ''' Makes INSAGT need a checker, so saves go to SYS_tUnAuth.
    ''' </summary>
    Private Shared Sub NeedChecker()
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSAGT'")
    End Sub

    <Fact>
    Public Sub InitPage_TakesBranchAndBusinessDateFromTheSession()
        ' BrId is blanked in DETAIL, so init must fill it from evBrId, and the business date from
        ' evBusnsDt.
        Dim res() As String = NewOM().FnInitPage(Req("").Replace("<BrId>01</BrId>", "<BrId/>"), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "BrId"))
        Assert.Equal("15-12-2026", Field(res(1), "BusinessDate"))
    End Sub

    <Fact>
    Public Sub FetchNew_ProposesTheNextCode_AndAnUnknownBranchIsInvalid()
        ' A new entry proposes agent code "1". Branch 99 is not in the seed, so it is refused with
        ' "0" and V002.
        Dim res() As String = NewOM().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("-1", res(0))
        Assert.Equal("1", Field(res(1), "AgentID"))
        Dim bad() As String = NewOM().FnFetchFrmDB(Req("N", brId:="99"), False)
        Assert.Equal("0", bad(0))
        Assert.Equal({"V002"}, MsgIds(bad(1)))
    End Sub

    <Fact>
    Public Sub AgentCodes_ArePeekedUntilTaken_AndATakenCodeIsReplaced()
        Dim om As OM_AgentEntity = NewOM()
        ' Generating only peeks, so it answers "1" twice. Checking "1" keeps it and takes it, a
        ' second check of "1" answers "2", and generating afterwards answers "3".
        Assert.Equal("1", om.FuncGenAgentCode("K1", "AGENTID"))
        Assert.Equal("1", om.FuncGenAgentCode("K1", "AGENTID"))
        Assert.Equal("1", om.FuncAgentIDChk("K1", "1", "AGENTID"))
        Assert.Equal("2", om.FuncAgentIDChk("K1", "1", "AGENTID"))
        Assert.Equal("3", om.FuncGenAgentCode("K1", "AGENTID"))
    End Sub

    <Fact>
    Public Sub CustomerEvent_ShowsAddresses_RefusesUnknownCustomersAndAgents()
        ' A known customer's addresses come back in HdnControl with HdnReadOnly "Y". An unknown or
        ' empty customer id gives V025.
        Dim res() As String = UIEvent(Req(""))
        Assert.Equal("-1", res(0))
        Assert.Contains("12 Hill Road", Field(res(1), "HdnControl"))
        Assert.Equal("Y", Field(res(1), "HdnReadOnly"))

        Assert.Equal({"V025"}, MsgIds(UIEvent(Req("", cusId:="C999"))(1)))
        Assert.Equal({"V025"}, MsgIds(UIEvent(Req("", cusId:=""))(1)))

        ' Once C100 is an agent, the same event answers "1" with V023. The hidden button's
        ' ServerClick answers "-1" without messages.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Dim agent() As String = UIEvent(Req(""))
        Assert.Equal("1", agent(0))
        Assert.Equal({"V023"}, MsgIds(agent(1)))
        Dim hidden() As String = UIEvent(Req(""), "btnHidden", "ServerClick")
        Assert.Equal("-1", hidden(0))
        Assert.Empty(MsgIds(hidden(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_IsStoredApprovedAndNotQueued()
        ' With no checker, the agent is stored approved with LstApprvdBy "AUTO" and the maker as
        ' CrtdBy, and nothing is queued.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal({"P006"}, MsgIds(res(1)))
        Assert.Equal("C100|Y|AUTO|U7", Scalar("SELECT CusID || '|' || Approve || '|' || LstApprvdBy || '|' || CrtdBy FROM INS_tAgentEnt WHERE BrId = '01' AND AgentID = '1'"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredUnapprovedAndQueued()
        ' With a checker, the agent is stored unapproved with no approver. It is queued as "P"
        ' under KeyVal branch|agent, with the last name as Descr.
        NeedChecker()
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC", "1"), "false")(0))
        Assert.Equal("N|", Scalar("SELECT Approve || '|' || IFNULL(LstApprvdBy, '') FROM INS_tAgentEnt WHERE AgentID = '1'"))
        Assert.Equal("P|Perera", Scalar("SELECT Status || '|' || Descr FROM SYS_tUnAuth WHERE MnuId = 'INSAGT' AND KeyVal = '01|1'"))
    End Sub

    <Fact>
    Public Sub SaveNew_CustomerAlreadyAnAgent_IsRefusedWithNothingWritten()
        ' The refused save leaves one agent and the sequence at 2, so it took no code.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "2"), "false")
        Assert.Equal("1", res(0))
        Assert.Equal({"V023"}, MsgIds(res(1)))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INS_tAgentEnt"))
        Assert.Equal("2", Scalar("SELECT NextValue FROM SYS_tSequence WHERE Purpose = 'AGENTID'"))
    End Sub

    <Fact>
    Public Sub SaveNew_CodeTakenMeanwhile_IsSavedUnderTheNextCodeNamedByP010()
        ' The second save also asks for code 1. It is stored under 2, with P010 ahead of P006 and
        ' the message text ending in the new code.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", "C200", "Silva"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal("2", Field(res(1), "AgentID"))
        Assert.Equal({"P010", "P006"}, MsgIds(res(1)))
        Assert.EndsWith(": 2", XDocument.Parse(res(1)).Descendants("MSGDESC").First().Value)
        Assert.Equal("C200", Scalar("SELECT CusID FROM INS_tAgentEnt WHERE AgentID = '2'"))
    End Sub

    <Fact>
    Public Sub Drafts_AreSavedUpdatedAndSavedAsAnAgent()
        ' NF saves a draft under KeyVal 01|1 with a shortened name. GF with that draft id updates
        ' it to the default name, while an unknown id answers "0". GC saves the agent and removes
        ' the draft.
        Assert.Equal({"P005"}, MsgIds(NewOM().FnSetToDB(Req("NF", "1", name:="Per"), "false")(1)))
        Dim draftId As String = Scalar("SELECT DraftID FROM SYS_tDraft WHERE KeyVal = '01|1'")
        Assert.Equal("-1", NewOM().FnSetToDB(Req("GF", "1", hdu:=draftId), "false")(0))
        Assert.Equal("Perera", Scalar("SELECT Descr FROM SYS_tDraft"))
        Assert.Equal("0", NewOM().FnSetToDB(Req("GF", "1", hdu:="77"), "false")(0))

        Assert.Equal("-1", NewOM().FnSetToDB(Req("GC", "1", hdu:=draftId), "false")(0))
        Assert.Equal("Perera", Scalar("SELECT AgentLName FROM INS_tAgentEnt WHERE AgentID = '1'"))
        Assert.Null(Scalar("SELECT DraftID FROM SYS_tDraft"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowsTheAgentWithAddresses_UpdatesIt_AndAnUnknownOneIsNotFound()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' Viewing with an empty customer id still returns the stored CusID and its addresses.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", "1", ""), False)
        Assert.Equal("-1", view(0))
        Assert.Equal("C100", Field(view(1), "CusID"))
        Assert.Contains("12 Hill Road", Field(view(1), "HdnControl"))

        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1", ""), False)
        Assert.Equal("-1", modify(0))
        ' The modify reply marks the record "A". Reposting it as MC with a changed name saves it
        ' with P001 and records the maker in LstModBy.
        Assert.Equal("A", Field(modify(1), "evRecStatus"))
        Dim changed As String = Repost(modify(1), "MC").Replace("<AgentLName>Perera</AgentLName>", "<AgentLName>Perera-Silva</AgentLName>")
        Dim save() As String = NewOM().FnSetToDB(changed, "false")
        Assert.Equal({"P001"}, MsgIds(save(1)))
        Assert.Equal("Perera-Silva|U7", Scalar("SELECT AgentLName || '|' || LstModBy FROM INS_tAgentEnt WHERE AgentID = '1'"))

        ' An unknown agent answers "1" with P019.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", "99"), False)
        Assert.Equal("1", unknown(0))
        Assert.Equal({"P019"}, MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_FetchesApprovesAndRejectsPendingChanges()
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NewOM().FnSetToDB(Req("NC", "2", "C200", "Silva"), "false")
        ' U fetches the queued change named by its UnAuthID, and the reply marks it "P".
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", "1", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE KeyVal = '01|1'"), user:="U8"), False)
        Assert.Equal("-1", pending(0))
        Assert.Equal("P", Field(pending(1), "evRecStatus"))
        Assert.Equal("C100", Field(pending(1), "CusID"))

        ' Repost keeps U7, the maker, so approving answers P007. U8's approval gives P003, marks
        ' the agent approved and removes the queue entry.
        Assert.Equal({"P007"}, MsgIds(NewOM().FnSetToDB(Repost(pending(1), "A"), "false")(1)))
        Dim approve() As String = NewOM().FnSetToDB(Repost(pending(1), "A", "U8"), "false")
        Assert.Equal("-1", approve(0))
        Assert.Equal({"P003"}, MsgIds(approve(1)))
        Assert.Equal("Y|U8", Scalar("SELECT Approve || '|' || LstApprvdBy FROM INS_tAgentEnt WHERE AgentID = '1'"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE KeyVal = '01|1'"))
        Assert.Equal({"P019"}, MsgIds(NewOM().FnFetchFrmDB(Req("U", "1", hdu:="999", user:="U8"), False)(1)))

        ' Rejecting agent 2 gives P004 and sets Reject. A later approval gives P008, and modifying
        ' the rejected agent answers "6" with P010.
        Dim reject() As String = NewOM().FnSetToDB(Req("R", "2", "C200", "Silva", user:="U8"), "false")
        Assert.Equal({"P004"}, MsgIds(reject(1)))
        Assert.Equal("Y", Scalar("SELECT Reject FROM INS_tAgentEnt WHERE AgentID = '2'"))
        Assert.Equal({"P008"}, MsgIds(NewOM().FnSetToDB(Req("A", "2", "C200", "Silva", user:="U8"), "false")(1)))
        Dim reopened() As String = NewOM().FnFetchFrmDB(Req("M", "2", ""), False)
        Assert.Equal("6", reopened(0))
        Assert.Equal({"P010"}, MsgIds(reopened(1)))
    End Sub

    <Fact>
    Public Sub Checker_ModifyKeepsTheAgentUntilApproved_AndARejectedOneLeavesIt()
        ' The agent is saved before the checker is required, so it is already approved. The MC
        ' change then only sets SendToEdit "Y" and LstModBy, and the new name appears only after
        ' approval.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NeedChecker()
        NewOM().FnSetToDB(Req("MC", "1", name:="Perera-Silva", user:="U9"), "false")
        Assert.Equal("Perera|Y|U9", Scalar("SELECT AgentLName || '|' || SendToEdit || '|' || LstModBy FROM INS_tAgentEnt WHERE AgentID = '1'"))
        Assert.Equal({"P003"}, MsgIds(NewOM().FnSetToDB(Req("A", "1", user:="U8"), "false")(1)))
        Assert.Equal("Perera-Silva", Scalar("SELECT AgentLName FROM INS_tAgentEnt WHERE AgentID = '1'"))

        ' A rejected second change leaves the approved name and sets Reject.
        NewOM().FnSetToDB(Req("MC", "1", name:="Fernando", user:="U9"), "false")
        Assert.Equal({"P004"}, MsgIds(NewOM().FnSetToDB(Req("R", "1", user:="U8"), "false")(1)))
        Assert.Equal("Perera-Silva|Y", Scalar("SELECT AgentLName || '|' || Reject FROM INS_tAgentEnt WHERE AgentID = '1'"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheAgent_AndAnUnknownOneIsNotFound()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        ' Delete answers P002. Deleting again answers "0" with P019.
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal({"P002"}, MsgIds(res(1)))
        Assert.Null(Scalar("SELECT 1 FROM INS_tAgentEnt"))
        Dim again() As String = NewOM().FnDeleteFrmDB(Req("D", "1"), "false")
        Assert.Equal("0", again(0))
        Assert.Equal({"P019"}, MsgIds(again(1)))
    End Sub

    <Fact>
    Public Sub List_HoldsTheAgents()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NewOM().FnSetToDB(Req("NC", "2", "C200", "Silva"), "false")
        ' The list takes the menu id and a request, and returns the agents' codes in the order 1,
        ' 2.
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSAGT", Req("")))
        Assert.Equal({"1", "2"}, list.Descendants("AgentID").Select(Function(e) e.Value).ToArray())
    End Sub

End Class
