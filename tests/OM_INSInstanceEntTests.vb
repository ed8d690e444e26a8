Imports System.Security
Imports System.Xml.Linq
Imports WELNONO

''' <summary>The jobs of the insurance instance entry screen, run as the example runs them, on a
''' database with customer C100 (branch 01, one address) and the menu mapped to product 20.</summary>
Public Class OM_INSInstanceEntTests
    Inherits TestDb

    ''' <summary>
    ''' Product 20 is the menu's product that InitPage and the list expect. C100 has one address,
    ''' with STATUS A and SUBID 1, which the customer views and events show as "12 Hill Road".
    ''' </summary>
    Public Sub New()
        Sql("UPDATE SYS_tMenu SET PrdID = '20' WHERE MnuId = 'INSINST'")
        Sql("INSERT INTO SAM_tCusMst (CusBrID, CusID, Title, Initial, LName) VALUES ('01', 'C100', 'Mr', 'R', 'Rao')")
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, STATUS, ADDR1) VALUES ('CUS', 'C100', '1', 'A', '12 Hill Road')")
    End Sub

    ''' <summary>
    ''' Each call builds a new screen object, so state passes between calls only through the
    ''' database or a reposted response.
    ''' </summary>
    Private Shared Function NewOM() As OM_INSInstanceEnt
        Return New OM_INSInstanceEnt With {.ScrXmlSchema = ScreenFile("OM_INSInstanceEnt.xsd"), .ScrXmlCaption = ScreenFile("OM_INSInstanceEnt.captions.xml")}
    End Function

    ''' <summary>A nominee row of the grid; a blank or typed ID with IfExist "N" is a new one.</summary>
    Private Shared Function Nom(ByVal id As String, ByVal name As String, Optional ByVal ifExist As String = "N") As XElement
        ' The nominee's address is its own NewDataSet with a blank STATUS and ADDR1 set to "<name>
        ' Street". It is serialised on one line into the NomAdd attribute, so the grid carries XML
        ' text inside an attribute, and XAttribute escapes it.
        Dim addr As New XElement("NewDataSet", New XElement("ITEMDET", New XAttribute("STATUS", ""), New XAttribute("ADDR1", name & " Street")))
        ' Every row gets branch 01, title Ms, initial A and a blank GrdRecStatus. Only the ID,
        ' last name and IfExist change from row to row.
        Return New XElement("ITEMDET", New XAttribute("NominID", id), New XAttribute("BrId_SAM_tBrMst", "01"), New XAttribute("Title", "Ms"),
            New XAttribute("Initial", "A"), New XAttribute("ApplnLName", name), New XAttribute("IfExist", ifExist), New XAttribute("GrdRecStatus", ""),
            New XAttribute("NomAdd", addr.ToString(SaveOptions.DisableFormatting)))
    End Function

    Private Shared Function Grid(ByVal ParamArray noms() As XElement) As String
        ' With no rows the grid cell is sent empty, not as an empty NewDataSet. Repost's addNom
        ' therefore needs a response whose grid already holds a row, because parsing an empty cell
        ' throws.
        Return If(noms.Length = 0, "", New XElement("NewDataSet", noms).ToString(SaveOptions.DisableFormatting))
    End Function

    ''' <summary>
    ''' BrID and PrdID can be set apart from the session branch, which stays 01 in evBrId. That is
    ''' how the tests get numbers and lists per branch and product. The nomId argument fills
    ''' DEP_tAcctNominLnk for the nominee event.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal acct As String = "", Optional ByVal grid As String = "", Optional ByVal cus As String = "C100",
                                Optional ByVal hdu As String = "", Optional ByVal user As String = "U7", Optional ByVal prd As String = "20",
                                Optional ByVal br As String = "01", Optional ByVal nomId As String = "") As String
        ' Only the grid is escaped with SecurityElement.Escape, because it is XML text placed
        ' inside an element. Every other argument is spliced in raw.
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSINST</evMnuId><evScrId>OM_INSInstanceEnt</evScrId>" &
            "<evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>01</evBrId>" &
            "<evBusnsDt>15-12-2026</evBusnsDt><evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tInstEnt><BrID>" & br & "</BrID><InsStDt/><CusID>" & cus & "</CusID><CusBrID>01</CusBrID><AcctID>" & acct & "</AcctID>" &
            "<AcctLName>Rao Cover</AcctLName><PrdID>" & prd & "</PrdID></INS_tInstEnt>" &
            "<TBLCONTROL><HdnBusnsDt/><HdnRead/><CusAdd/><Address/><HDNAdrDet/><NomineeDetails_GrdXml>" & SecurityElement.Escape(grid) & "</NomineeDetails_GrdXml></TBLCONTROL>" &
            "<SAM_tAddDetl><ADDRESS/><NomineeAdd/></SAM_tAddDetl><DEP_tAcctNominLnk><NominID>" & nomId & "</NominID></DEP_tAcctNominLnk>" &
            "<DEP_tApplntNomneeDetl><Title/><Initial/><ApplnLName/><NominID/></DEP_tApplntNomneeDetl>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>A response posted again as the next request, with another tag and user, the
    ''' TBLCONTROLDEF the screen keeps, and any nominees added to its grid.</summary>
    Private Shared Function Repost(ByVal response As String, ByVal tag As String, Optional ByVal user As String = "U7", Optional ByVal addNom As XElement = Nothing) As String
        Dim doc As XDocument = XDocument.Parse(response)
        ' Only the first evOprtnTag and evUsrId are rewritten. The rest of the response, including
        ' any values the screen filled, is posted back as it came.
        doc.Descendants("evOprtnTag").First().Value = tag
        doc.Descendants("evUsrId").First().Value = user
        ' A missing TBLCONTROLDEF is added with an empty HDU_PK_ID, so the reposted request has
        ' the same shape as the ones Req builds.
        If Not doc.Descendants("TBLCONTROLDEF").Any() Then doc.Descendants("DETAIL").First().Add(New XElement("TBLCONTROLDEF", New XElement("HDU_PK_ID")))
        If addNom IsNot Nothing Then
            Dim cell As XElement = doc.Descendants("NomineeDetails_GrdXml").First()
            ' Reading Value gives the grid's unescaped XML text, which is parsed, extended and
            ' written back. LINQ to XML escapes it again when the document is serialised.
            Dim grid As XElement = XElement.Parse(cell.Value)
            grid.Add(addNom)
            cell.Value = grid.ToString(SaveOptions.DisableFormatting)
        End If
        Return doc.ToString()
    End Function

    Private Shared Sub NeedChecker()
        ' With AuthReq set to Y, new and modified accounts get a SYS_tUnAuth row. The stored
        ' account keeps its old values until a different user approves.
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSINST'")
    End Sub

    Private Shared Function Links(ByVal acct As String) As String
        ' The inner query sorts on CAST(NominID AS INTEGER), so the links read "1,2,3" and an ID
        ' such as 88 sorts after 9 rather than as text.
        Return Scalar("SELECT group_concat(NominID, ',') FROM (SELECT NominID FROM DEP_tAcctNominLnk WHERE AcctID = @p0 ORDER BY CAST(NominID AS INTEGER))", acct)
    End Function

    ''' <summary>
    ''' Branch and product are sent blank. The session branch gives 01, evBusnsDt gives the start
    ''' date 15-12-2026, and the menu's mapping gives product 20.
    ''' </summary>
    <Fact>
    Public Sub InitPage_FillsBranchStartDateAndTheMenusProduct()
        Dim res() As String = NewOM().FnInitPage(Req("", prd:="", br:=""))
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "BrID"))
        Assert.Equal("15-12-2026", Field(res(1), "InsStDt"))
        Assert.Equal("20", Field(res(1), "PrdID"))
    End Sub

    ''' <summary>
    ''' The proposed AcctID counts separately for each product and branch. The first fetch offers 1,
    ''' and after account 1 is saved the same pair offers 2, while product 30 or branch 02 start
    ''' again at 1.
    ''' </summary>
    <Fact>
    Public Sub FetchNew_NumbersRunPerProductAndBranch()
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N"), "false")(1), "AcctID"))
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Assert.Equal("2", Field(NewOM().FnFetchFrmDB(Req("N"), "false")(1), "AcctID"))
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N", prd:="30"), "false")(1), "AcctID"))
        Assert.Equal("1", Field(NewOM().FnFetchFrmDB(Req("N", br:="02"), "false")(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_NumbersAndStoresTheNomineesWithAddresses()
        ' Both nominee rows have a blank ID and are numbered 1 and 2 in order. The response names
        ' each number in a "Nominee ID is : n" line.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"), Nom("", "Ravi"))), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P006", MsgIds(res(1)))
        Assert.Contains("Nominee ID is : 1", res(1))
        Assert.Contains("Nominee ID is : 2", res(1))
        ' With no checker the account is marked as approved by "Auto" and no queue row is written.
        Assert.Equal("Auto", Scalar("SELECT LstApprvdBy FROM INS_tInstEnt WHERE BrID = '01' AND PrdID = '20' AND AcctID = '1'"))
        Assert.Equal("1,2", Links("1"))
        Assert.Equal("Ravi", Scalar("SELECT ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = '2'"))
        Assert.Equal("Sita Street|I", Scalar("SELECT ADDR1 || '|' || STATUS FROM SAM_tAddDetl WHERE PURPOSE = 'NOM' AND ID = '1'"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
    End Sub

    ''' <summary>
    ''' With a checker the account and its nominee links are still written at once, but LstApprvdBy
    ''' stays empty. The queue row is keyed "branch|product|account" with status P, and its Descr is
    ''' the account's AcctLName.
    ''' </summary>
    <Fact>
    Public Sub SaveNew_WithChecker_IsStoredAndQueued()
        NeedChecker()
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"), Nom("", "Ravi"))), "false")(0))
        Assert.Equal("", Scalar("SELECT LstApprvdBy FROM INS_tInstEnt WHERE AcctID = '1'"))
        Assert.Equal("1,2", Links("1"))
        Assert.Equal("P|Rao Cover", Scalar("SELECT Status || '|' || Descr FROM SYS_tUnAuth WHERE MnuId = 'INSINST' AND KeyVal = '01|20|1'"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowsTheAccountAndAddsANominee_AndAnUnknownOneIsNotFound()
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"), Nom("", "Ravi"))), "false")
        ' CusID is sent blank so that the expected C100 must come from the stored account. CusAdd
        ' and the grid are rebuilt from the address and nominee tables.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", "1", cus:=""), "false")
        Assert.Equal("-1", view(0))
        Assert.Equal("C100", Field(view(1), "CusID"))
        Assert.Contains("12 Hill Road", Field(view(1), "CusAdd"))
        Assert.Contains("Ravi Street", Field(view(1), "NomineeDetails_GrdXml"))

        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1"), "false")
        ' Gita is added to the modify response with a blank ID and gets number 3, the next one
        ' after the two nominees saved first.
        Dim res() As String = NewOM().FnSetToDB(Repost(modify(1), "MC", addNom:=Nom("", "Gita")), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P001", MsgIds(res(1)))
        Assert.Contains("Nominee ID is : 3", res(1))
        Assert.Equal("1,2,3", Links("1"))
        Assert.Equal("Gita Street", Scalar("SELECT ADDR1 FROM SAM_tAddDetl WHERE PURPOSE = 'NOM' AND ID = '3'"))

        ' Account 99 was never saved, so the view answers "0" with P019.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", "99"), "false")
        Assert.Equal("0", unknown(0))
        Assert.Contains("P019", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_OpensApprovesAndRejectsPendingCopies()
        NeedChecker()
        ' Two accounts are queued, account 1 with a nominee and account 2 without. The pending
        ' fetch takes account 1's UnAuthID from its KeyVal.
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"))), "false")
        NewOM().FnSetToDB(Req("NC", "2"), "false")
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", "1", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE KeyVal = '01|20|1'"), user:="U8"), "false")
        Assert.Equal("-1", pending(0))
        Assert.Contains("Sita", Field(pending(1), "NomineeDetails_GrdXml"))

        ' The opened copy is reposted as an approval by U8. LstApprvdBy becomes U8, Approve
        ' becomes Y, and the queue row is removed.
        Dim approve() As String = NewOM().FnSetToDB(Repost(pending(1), "A", "U8"), "false")
        Assert.Contains("P003", MsgIds(approve(1)))
        Assert.Equal("U8|Y", Scalar("SELECT LstApprvdBy || '|' || Approve FROM INS_tInstEnt WHERE AcctID = '1'"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE KeyVal = '01|20|1'"))

        ' The rejection needs no opened copy. It marks account 2 with Reject Y and keeps its queue
        ' row with status R.
        Dim reject() As String = NewOM().FnSetToDB(Req("R", "2", user:="U8"), "false")
        Assert.Contains("P004", MsgIds(reject(1)))
        Assert.Equal("Y", Scalar("SELECT Reject FROM INS_tInstEnt WHERE AcctID = '2'"))
        Assert.Equal("R", Scalar("SELECT Status FROM SYS_tUnAuth WHERE KeyVal = '01|20|2'"))
    End Sub

    <Fact>
    Public Sub Checker_ModifyKeepsTheAccountUntilApproved_AndARejectedOneLeavesIt()
        ' The account is saved before the checker is on, so the modify below is the only change
        ' that gets queued.
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"))), "false")
        NeedChecker()
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1"), "false")
        ' The Replace works on the whole reposted text and renames every "Rao Cover" to "Rao
        ' Plus". The test expects the stored AcctLName to stay "Rao Cover" while SendToEdit
        ' becomes Y and LstModBy becomes U9, and the added nominee not to be linked yet.
        NewOM().FnSetToDB(Repost(modify(1), "MC", "U9", Nom("", "Ravi")).Replace("Rao Cover", "Rao Plus"), "false")
        Assert.Equal("Rao Cover|Y|U9", Scalar("SELECT AcctLName || '|' || SendToEdit || '|' || LstModBy FROM INS_tInstEnt WHERE AcctID = '1'"))
        Assert.Equal("1", Links("1"))
        ' After the rejection the name and the single link are unchanged, and Reject is Y.
        Assert.Contains("P004", MsgIds(NewOM().FnSetToDB(Req("R", "1", user:="U8"), "false")(1)))
        Assert.Equal("Rao Cover|Y", Scalar("SELECT AcctLName || '|' || Reject FROM INS_tInstEnt WHERE AcctID = '1'"))
        Assert.Equal("1", Links("1"))
    End Sub

    <Fact>
    Public Sub Draft_IsOpenedAndSavedWithAConfirmedNumberAndNumberedNominees()
        ' The draft is the DETAIL of an NC request, holding two blank-ID nominees, stored with
        ' KeyVal "01|20|1".
        Dim draft As String = XDocument.Parse(Req("NC", "1", Grid(Nom("", "Sita"), Nom("", "Ravi")))).Descendants("DETAIL").First().ToString()
        Sql("INSERT INTO SYS_tDraft (MnuId, KeyVal, BrId, relatedata) VALUES ('INSINST', '01|20|1', '01', @p0)", draft)
        ' "1" is sent as HDU_PK_ID to open the only draft row in SYS_tDraft, and the opened screen
        ' is expected to show account 1.
        Dim opened() As String = NewOM().FnFetchFrmDB(Req("G", hdu:="1"), "false")
        Assert.Equal("1", Field(opened(1), "AcctID"))
        ' Saving under GC numbers both nominees and deletes the draft. The next new fetch then
        ' offers account 2, so the draft's number is taken.
        Dim res() As String = NewOM().FnSetToDB(Repost(opened(1), "GC"), "false")
        Assert.Equal("-1", res(0))
        Assert.Equal("1,2", Links("1"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tDraft"))
        Assert.Equal("2", Field(NewOM().FnFetchFrmDB(Req("N"), "false")(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub History_ShowsTheAccountWithItsCustomersAddresses()
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        Sql("INSERT INTO SAM_tAddDetl_H (PURPOSE, ID, SUBID, ADDR1) VALUES ('CUS', 'C100', '1', '12 Hill Road')")
        ' The history view is opened with HDU_PK_ID 1 after one save. It is expected to return one
        ' DEP_tDDCEntity element and to take the address from SAM_tAddDetl_H.
        Dim res() As String = NewOM().FnFetchFrmDB(Req("H", "1", hdu:="1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Single(XDocument.Parse(res(1)).Descendants("DEP_tDDCEntity"))
        Assert.Equal("1", Field(res(1), "AcctID"))
        Assert.Contains("12 Hill Road", Field(res(1), "Address"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheAccountItsLinksAndPendingCopy()
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"))), "false")
        ' The account was queued with a nominee. One delete is expected to clear the account row,
        ' its nominee links and its queue row.
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D", "1"), "false")
        Assert.Equal("-1", res(0))
        Assert.Contains("P002", MsgIds(res(1)))
        Assert.Null(Scalar("SELECT 1 FROM INS_tInstEnt"))
        Assert.Equal("", Links("1"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CustomerEvent_ShowsAKnownCustomersAddress_AndRejectsAnUnknownOne()
        ' This screen's event method is cast to String(). A known customer sets HdnRead to Y and
        ' fills ADDRESS, while C999 answers "0" with the caption "Customer ID is invalid".
        Dim known() As String = CType(NewOM().FnCallFrmUIEvent(Req(""), "TXTCusID", "TextChanged", "false"), String())
        Assert.Equal("-1", known(0))
        Assert.Equal("Y", Field(known(1), "HdnRead"))
        Assert.Contains("12 Hill Road", Field(known(1), "ADDRESS"))
        Dim unknown() As String = CType(NewOM().FnCallFrmUIEvent(Req("", cus:="C999"), "TXTCusID", "TextChanged", "false"), String())
        Assert.Equal("0", unknown(0))
        Assert.Equal("Customer ID is invalid", Field(unknown(1), "MSGDESC"))
    End Sub

    <Fact>
    Public Sub NomineeEvent_ShowsAStoredNomineeAndItsAddress()
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"))), "false")
        ' Nominee 1 comes from the save just above. The response carries its name, its address,
        ' and exactly three non-empty CTLID elements.
        Dim res() As String = CType(NewOM().FnCallFrmUIEvent(Req("", nomId:="1"), "TXTNominID", "TextChanged", "false"), String())
        Assert.Equal("-1", res(0))
        Assert.Equal("Sita", Field(res(1), "ApplnLName"))
        Assert.Contains("Sita Street", Field(res(1), "NomineeAdd"))
        Assert.Equal(3, XDocument.Parse(res(1)).Descendants("CTLID").Count(Function(e) e.Value <> ""))
    End Sub

    <Fact>
    Public Sub HiddenButton_AnswersTheScreenWithTheSessionsBranch()
        ' BrID 09 is sent, but the hidden button answers with the session branch 01.
        Dim res() As String = CType(NewOM().FnCallFrmUIEvent(Req("", br:="09"), "BTNHIDDEN", "ServerClick", "false"), String())
        Assert.Equal("-1", res(0))
        Assert.Equal("01", Field(res(1), "BrID"))
    End Sub

    <Fact>
    Public Sub List_HoldsTheBranchsAccountsOfTheMenusProduct()
        ' Three accounts numbered 1 differ only in product or branch. The list is expected to hold
        ' just the one with branch 01 and product 20.
        NewOM().FnSetToDB(Req("NC", "1"), "false")
        NewOM().FnSetToDB(Req("NC", "1", prd:="30"), "false")
        NewOM().FnSetToDB(Req("NC", "1", br:="02"), "false")
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSINST", Req("")))
        Assert.Equal(1, list.Root.Elements().Count())
    End Sub

    ' Rules the jobs rest on ------------------------------------------------------------------

    <Fact>
    Public Sub NomineeNumbers_NewSaveRenumbersEveryNewRow_ModifyOnlyBlankOnes()
        ' A new save renumbers a row that carries ID 77 and IfExist N, so the first link is 1.
        Dim res() As String = NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("77", "Sita"))), "false")
        Assert.Equal("1", Links("1"))
        ' On modify, a new row keeps its typed ID 88. The NOM sequence stays at 2, so that row
        ' took no number.
        NewOM().FnSetToDB(Repost(res(1), "MC", addNom:=Nom("88", "Ravi")), "false")
        Assert.Equal("1,88", Links("1"))
        Assert.Equal("2", Scalar("SELECT NextValue FROM SYS_tSequence WHERE Purpose = 'NOM'"))
    End Sub

    ''' <summary>
    ''' The checker is on, and a modify that adds Ravi is queued. The link table is then emptied, so
    ''' that only the approval can write the links.
    ''' </summary>
    <Fact>
    Public Sub Approval_WritesTheSnapshotsNominees_OnlyForAnotherUser_AndWithoutNominees()
        NeedChecker()
        NewOM().FnSetToDB(Req("NC", "1", Grid(Nom("", "Sita"))), "false")
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", "1"), "false")
        NewOM().FnSetToDB(Repost(modify(1), "MC", addNom:=Nom("", "Ravi")), "false")
        Sql("DELETE FROM DEP_tAcctNominLnk")
        ' Req's default user U7 is the user who made the change, so the approval answers P007.
        ' U8's approval then answers P003.
        Assert.Contains("P007", MsgIds(NewOM().FnSetToDB(Req("A", "1"), "false")(1)))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(Req("A", "1", user:="U8"), "false")(1)))
        ' The approval request's grid is empty, so the links "1,2" are rebuilt from the queued
        ' copy.
        Assert.Equal("1,2", Links("1"))

        ' An account saved with no nominees can still be opened and approved by another user.
        NewOM().FnSetToDB(Req("NC", "2"), "false")
        Assert.Equal("-1", NewOM().FnFetchFrmDB(Req("U", "2", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE KeyVal = '01|20|2'"), user:="U8"), "false")(0))
        Assert.Contains("P003", MsgIds(NewOM().FnSetToDB(Req("A", "2", user:="U8"), "false")(1)))
    End Sub

End Class
