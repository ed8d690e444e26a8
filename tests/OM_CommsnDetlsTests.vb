Imports System.Xml.Linq
Imports WELNONO.OM_Insurance

''' <summary>The jobs of the commission details screen, run as the example runs them.</summary>
Public Class OM_CommsnDetlsTests
    Inherits TestDb

    ''' <summary>
    ''' Two new slabs (grdrecstatus N). SlNo 1 spans years 0 to 5, amounts 0 to 100000, LPer 2 to
    ''' UPer 4. SlNo 2 spans years 5 to 10, amounts 100001 to 500000, LPer 4 to UPer 6. Later tests
    ''' edit rows by matching this exact attribute text, such as UPer="4" or UPer="6".
    ''' </summary>
    Private Const Grid As String = "<NewDataSet><ITEMDET SlNo=""1"" LYears=""0"" UYears=""5"" LAmt=""0"" UAmt=""100000"" LPer=""2"" UPer=""4"" grdrecstatus=""N"" />" &
        "<ITEMDET SlNo=""2"" LYears=""5"" UYears=""10"" LAmt=""100001"" UAmt=""500000"" LPer=""4"" UPer=""6"" grdrecstatus=""N"" /></NewDataSet>"

    ''' <summary>
    ''' Seeds companies 7 and 8, account 1001 for customer C100, and one plan. Company 99 and
    ''' account 999 are absent, and the unknown cases use them.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO INS_tInsCmpMst VALUES ('7', 'Star Life'), ('8', 'Other'); INSERT INTO INS_tInstEnt (BrID, PrdID, AcctID, CusID, AcctLName) VALUES ('01', '69', '1001', 'C100', 'Rao'); " &
            "INSERT INTO INS_tPolicyPlanEnt (PolicyID, BrID, PrdID, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq) VALUES ('1', '01', '69', 'PN-77', 'Endowment', '500000', '2500', 'M')")
    End Sub

    Private Shared Function NewOM() As OM_CommsnDetls
        Return New OM_CommsnDetls With {.ScrXmlSchema = ScreenFile("OM_CommsnDetls.xsd"), .ScrXmlCaption = ScreenFile("OM_CommsnDetls.captions.xml")}
    End Function

    ''' <summary>
    ''' Builds an INSCOMM request with business date 2026-12-15. Code is CM followed by the company
    ''' ID, so cmp 7 gives CM7. The grid is concatenated as raw markup, while Repost reads and
    ''' writes it as the element's text.
    ''' </summary>
    Private Shared Function Req(ByVal tag As String, Optional ByVal cmp As String = "7", Optional ByVal dt As String = "2026-12-15", Optional ByVal acct As String = "1001",
                                Optional ByVal grd As String = Grid, Optional ByVal hdu As String = "", Optional ByVal user As String = "U7") As String
        Return "<XMLMSG><ENTITYVAR><evUsrId>" & user & "</evUsrId><evMnuId>INSCOMM</evMnuId><evScrId>OM_CommsnDetls</evScrId><evDateTime>20261215093000</evDateTime>" &
            "<evBrId>01</evBrId><evBusnsDt>2026-12-15</evBusnsDt><evOprtnTag>" & tag & "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR>" &
            "<DETAIL><INS_tCommDetails><BrID>01</BrID><PrdID>69</PrdID><BusnsDt>" & dt & "</BusnsDt><InsCmpID>" & cmp & "</InsCmpID><DBrID>Main</DBrID>" &
            "<AcctID>" & acct & "</AcctID><Code>CM" & cmp & "</Code></INS_tCommDetails><TBLCONTROL><BusnsDate>2026-12-15</BusnsDate><PolicyNo/><PolicyDescr/>" &
            "<SumAssured/><PremAmount/><PremFreq/><OprBrID/><GrdCommsn_GrdXml>" & grd & "</GrdCommsn_GrdXml></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & hdu & "</HDU_PK_ID></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
    End Function

    ''' <summary>A response posted again as the next request, with another tag and user, its grid
    ''' text passed through edit.</summary>
    Private Shared Function Repost(ByVal response As String, ByVal tag As String, Optional ByVal user As String = "U7", Optional ByVal edit As Func(Of String, String) = Nothing) As String
        Dim doc As XDocument = XDocument.Parse(response)
        doc.Descendants("evOprtnTag").First().Value = tag
        doc.Descendants("evUsrId").First().Value = user
        ' Removing the ERRMSG content keeps the previous step's messages out of the next request.
        doc.Descendants("ERRMSG").First().RemoveNodes()
        ' edit receives the grid text and its result replaces it. A Replace whose text is not
        ' found leaves the grid unchanged.
        If edit IsNot Nothing Then doc.Descendants("GrdCommsn_GrdXml").First().Value = edit(doc.Descendants("GrdCommsn_GrdXml").First().Value)
        Return doc.ToString()
    End Function

    Private Shared Sub NeedChecker()
        ' Only saves made after this call go through the checker, which lets a test store an
        ' approved entry first.
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSCOMM'")
    End Sub

    Private Shared Function Entry(ByVal column As String, Optional ByVal cmp As String = "7") As String
        ' column is pasted into the SQL as an expression; the company ID, 7 by default, is bound
        ' as @p0.
        Return Scalar("SELECT " & column & " FROM INS_tCommDetails WHERE InsCmpID = @p0", cmp)
    End Function

    <Fact>
    Public Sub InitPage_PresetsBranchProductAndBusinessDate()
        ' The request's business date is empty, and the response presets product 69, BusnsDt
        ' 2026-12-15 and OprBrID 01.
        Dim res() As String = NewOM().FnInitPage(Req("", dt:=""))
        Assert.Equal("-1", res(0))
        Assert.Equal("69", Field(res(1), "PrdID"))
        Assert.Equal("2026-12-15", Field(res(1), "BusnsDt"))
        Assert.Equal("01", Field(res(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub FetchNew_ChecksTheCompanyTheBusinessDateAndTheKey()
        ' A new fetch on company 7 passes. Company 99 returns 0 with only V002. A date other than
        ' the business date returns 1 with only V072. After company 7 is saved, a new fetch on it
        ' returns 0 with V318.
        Assert.Equal("-1", NewOM().FnFetchFrmDB(Req("N"))(0))
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("N", cmp:="99"))
        Assert.Equal("0", unknown(0))
        Assert.Equal({"V002"}, MsgIds(unknown(1)))
        Dim otherDay() As String = NewOM().FnFetchFrmDB(Req("N", dt:="2026-12-14"))
        Assert.Equal("1", otherDay(0))
        Assert.Equal({"V072"}, MsgIds(otherDay(1)))
        NewOM().FnSetToDB(Req("NC"), False)
        Dim taken() As String = NewOM().FnFetchFrmDB(Req("N"))
        Assert.Equal("0", taken(0))
        Assert.Equal({"V318"}, MsgIds(taken(1)))
    End Sub

    <Fact>
    Public Sub FetchNew_ReadsDdMMyyyyDatesInTheExamplesCulture()
        ' The culture is restored in Finally so later tests keep theirs. Replace rewrites every
        ' 2026-12-15 in the request, so all dates are dd-MM-yyyy. A matching date passes, and
        ' 14-12-2026 still gives V072.
        Dim saved As CultureInfo = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = CultureInfo.GetCultureInfo("en-GB")
        Try
            Assert.Equal("-1", NewOM().FnFetchFrmDB(Req("N").Replace("2026-12-15", "15-12-2026"))(0))
            Assert.Equal({"V072"}, MsgIds(NewOM().FnFetchFrmDB(Req("N", dt:="14-12-2026").Replace("2026-12-15", "15-12-2026"))(1)))
        Finally
            CultureInfo.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub AccountEvent_FillsThePolicyLabels_AndAnUnknownAccountAnswersV002()
        ' The account event fills the plan number and premium in both N and M modes. The unknown
        ' account answers V002 here, not the claim screen's V269. The hidden button in V mode
        ' succeeds.
        For Each tag As String In {"N", "M"}
            Dim res() As String = NewOM().FnCallFrmUIEvent(Req(tag), "TXTACCTID", "TextChanged")
            Assert.Equal("-1", res(0))
            Assert.Equal("PN-77|2500", Field(res(1), "PolicyNo") & "|" & Field(res(1), "PremAmount"))
        Next
        Dim unknown() As String = NewOM().FnCallFrmUIEvent(Req("N", acct:="999"), "TXTACCTID", "TextChanged")
        Assert.Equal("0", unknown(0))
        Assert.Contains("V002", MsgIds(unknown(1)))
        Assert.Equal("-1", NewOM().FnCallFrmUIEvent(Req("V"), "BTNHIDDEN", "ServerClick")(0))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutChecker_StoresTheEntryApprovedWithItsSlabs()
        ' Without a checker, the entry is stored approved by Auto and created by U7. Both grid
        ' rows become slabs, and nothing is queued.
        Assert.Equal("-1", NewOM().FnSetToDB(Req("NC"), False)(0))
        Assert.Equal("Y|Auto|U7", Entry("Approve || '|' || LstApprvdBy || '|' || CrtdBy"))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM INS_tCommSlab"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ViewModify_ShowTheSlabs_AndModifyAppliesTheGridByRowStatus()
        NewOM().FnSetToDB(Req("NC"), False)
        ' V returns the stored slabs in the grid. In the modify response, rows carry an empty
        ' grdrecstatus, so the edit marks row 1 U with UPer 5 and appends row 3 as N. After MC,
        ' the slabs in SlNo order read 5,6,8: row 1 updated, row 2 untouched, row 3 inserted.
        Dim view() As String = NewOM().FnFetchFrmDB(Req("V", grd:=""))
        Assert.Equal("-1", view(0))
        Assert.Contains("UAmt=""500000""", Field(view(1), "GrdCommsn_GrdXml"))
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", grd:=""))
        Dim changed As String = Repost(modify(1), "MC", edit:=Function(g) g.Replace("UPer=""4"" grdrecstatus=""""", "UPer=""5"" grdrecstatus=""U""").
            Replace("</NewDataSet>", "<ITEMDET SlNo=""3"" LAmt=""500001"" UPer=""8"" grdrecstatus=""N"" /></NewDataSet>"))
        Assert.Equal("-1", NewOM().FnSetToDB(changed, False)(0))
        Assert.Equal("5,6,8", Scalar("SELECT group_concat(UPer) FROM (SELECT UPer FROM INS_tCommSlab ORDER BY SlNo)"))

        ' Viewing company 8, which has no entry, gives a null status with P019.
        Dim unknown() As String = NewOM().FnFetchFrmDB(Req("V", cmp:="8", grd:=""))
        Assert.Null(unknown(0))
        Assert.Contains("P019", MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub Checker_OpensApprovesAndRejectsNewEntries()
        ' With the checker on, both entries are stored unapproved with SendToEdit Y, yet company
        ' 7's two slabs are already written. U with the queue row whose KeyVal ends in |7 opens
        ' entry CM7.
        NeedChecker()
        NewOM().FnSetToDB(Req("NC"), False)
        NewOM().FnSetToDB(Req("NC", cmp:="8"), False)
        Assert.Equal("N|Y|2", Entry("Approve || '|' || SendToEdit || '|' || (SELECT COUNT(*) FROM INS_tCommSlab WHERE InsCmpID = '7')"))
        Dim pending() As String = NewOM().FnFetchFrmDB(Req("U", grd:="", hdu:=Scalar("SELECT UnAuthID FROM SYS_tUnAuth WHERE KeyVal LIKE '%|7'"), user:="U8"))
        Assert.Equal("-1", pending(0))
        Assert.Equal("CM7", Field(pending(1), "Code"))

        ' Approval by U8 sets Approve Y, clears SendToEdit and Reject, records U8 and removes that
        ' queue row.
        Dim approve() As String = NewOM().FnSetToDB(Repost(pending(1), "A", "U8"), False)
        Assert.Equal("-1", approve(0))
        Assert.Equal({"P003"}, MsgIds(approve(1)))
        Assert.Equal("Y|N|N|U8", Entry("Approve || '|' || SendToEdit || '|' || Reject || '|' || LstApprvdBy"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tUnAuth WHERE KeyVal LIKE '%|7'"))

        ' Rejecting company 8 gives P004, sets Reject Y and marks its queue row R. A later M fetch
        ' on it answers only P009.
        Dim reject() As String = NewOM().FnSetToDB(Req("R", cmp:="8", user:="U8"), False)
        Assert.Equal({"P004"}, MsgIds(reject(1)))
        Assert.Equal("Y", Entry("Reject", "8"))
        Assert.Equal("R", Scalar("SELECT Status FROM SYS_tUnAuth WHERE KeyVal LIKE '%|8'"))
        Assert.Equal({"P009"}, MsgIds(NewOM().FnFetchFrmDB(Req("M", cmp:="8", grd:=""))(1)))
    End Sub

    <Fact>
    Public Sub ModifyWithChecker_LeavesTheDataUntilApproval()
        ' The entry is stored approved, then the checker is enabled. The edit raises SlNo 2 from 6
        ' to 7 and marks row 1 D. After MC, the stored slab 2 still holds 6, the entry turns
        ' unapproved, and a new M fetch reports evRecStatus P.
        NewOM().FnSetToDB(Req("NC"), False)
        NeedChecker()
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", grd:=""))
        Assert.Equal("-1", NewOM().FnSetToDB(Repost(modify(1), "MC", edit:=Function(g) g.Replace("UPer=""6""", "UPer=""7""").
            Replace("UPer=""4"" grdrecstatus=""""", "UPer=""4"" grdrecstatus=""D""")), False)(0))
        Assert.Equal("N|Y|6", Entry("Approve || '|' || SendToEdit || '|' || (SELECT UPer FROM INS_tCommSlab WHERE SlNo = '2')"))
        Assert.Equal("P", Field(NewOM().FnFetchFrmDB(Req("M", grd:=""))(1), "evRecStatus"))

        ' Approval by U8, sent with an empty grid, applies the queued grid: slab 2 becomes 7 and
        ' slab 1 is deleted, leaving only SlNo 2.
        Assert.Equal("-1", NewOM().FnSetToDB(Req("A", grd:="", user:="U8"), False)(0))
        Assert.Equal("Y|N|7", Entry("Approve || '|' || SendToEdit || '|' || (SELECT UPer FROM INS_tCommSlab WHERE SlNo = '2')"))
        Assert.Equal("2", Scalar("SELECT group_concat(SlNo) FROM INS_tCommSlab"))
    End Sub

    <Fact>
    Public Sub Drafts_AreSavedUpdatedOpenedAndSavedAsEntries()
        ' Both FnSetToDB with NF (P005) and FnSetDraft succeed, and the test takes the lowest
        ' DraftID, whose KeyVal is the code CM7. GF rewrites it for account 1002. G opens it with
        ' an empty company and account, so the draft alone supplies them. GC stores the entry with
        ' both slabs and removes that draft.
        Assert.Equal({"P005"}, MsgIds(NewOM().FnSetToDB(Req("NF"), False)(1)))
        Assert.Equal("-1", NewOM().FnSetDraft(Req("NF"))(0))
        Dim draftId As String = Scalar("SELECT MIN(DraftID) FROM SYS_tDraft")
        Assert.Equal("CM7|INSCOMM", Scalar("SELECT KeyVal || '|' || MnuId FROM SYS_tDraft WHERE DraftID = @p0", draftId))
        Assert.Equal("-1", NewOM().FnSetToDB(Req("GF", acct:="1002", hdu:=draftId), False)(0))
        Dim opened() As String = NewOM().FnFetchFrmDB(Req("G", cmp:="", acct:="", grd:="", hdu:=draftId))
        Assert.Equal("1002", Field(opened(1), "AcctID"))
        Assert.Equal("-1", NewOM().FnSetToDB(Repost(opened(1), "GC"), False)(0))
        Assert.Equal("1002|2", Entry("AcctID || '|' || (SELECT COUNT(*) FROM INS_tCommSlab)"))
        Assert.Null(Scalar("SELECT 1 FROM SYS_tDraft WHERE DraftID = @p0", draftId))
    End Sub

    <Fact>
    Public Sub History_ShowsAStoredVersionWithItsSlabs()
        ' The change of slab 2 from 6 to 7 is made without a checker. H with HDU 1 then shows
        ' company 7 with the earlier UPer 6 and evRecModifiedStatus N, while HDU 9 answers only
        ' V017.
        NewOM().FnSetToDB(Req("NC"), False)
        Dim modify() As String = NewOM().FnFetchFrmDB(Req("M", grd:=""))
        NewOM().FnSetToDB(Repost(modify(1), "MC", edit:=Function(g) g.Replace("UPer=""6""", "UPer=""7""")), False)
        Dim res() As String = NewOM().FnFetchFrmDB(Req("H", cmp:="", grd:="", hdu:="1"))
        Assert.Equal("-1", res(0))
        Assert.Equal("7", Field(res(1), "InsCmpID"))
        Assert.Contains("UPer=""6""", Field(res(1), "GrdCommsn_GrdXml"))
        Assert.Equal("N", Field(res(1), "evRecModifiedStatus"))
        Assert.Equal({"V017"}, MsgIds(NewOM().FnFetchFrmDB(Req("H", grd:="", hdu:="9"))(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesApprovedAndPendingEntries_ElseV099()
        NewOM().FnSetToDB(Req("NC"), False)
        ' The Code is blanked, yet the entry and its slabs are deleted with P002. With the checker
        ' on, a pending entry is deleted along with its queue row. Company 8 has nothing to delete
        ' and gives 0 with V099.
        Dim res() As String = NewOM().FnDeleteFrmDB(Req("D", grd:="").Replace("<Code>CM7</Code>", "<Code/>"))
        Assert.Equal("-1", res(0))
        Assert.Equal({"P002"}, MsgIds(res(1)))
        Assert.Null(Scalar("SELECT 1 FROM INS_tCommDetails UNION SELECT 1 FROM INS_tCommSlab"))

        NeedChecker()
        NewOM().FnSetToDB(Req("NC"), False)
        Assert.Equal("-1", NewOM().FnDeleteFrmDB(Req("D", grd:=""))(0))
        Assert.Null(Scalar("SELECT 1 FROM INS_tCommDetails UNION SELECT 1 FROM SYS_tUnAuth"))

        Dim unknown() As String = NewOM().FnDeleteFrmDB(Req("D", cmp:="8", grd:=""))
        Assert.Equal("0", unknown(0))
        Assert.Equal({"V099"}, MsgIds(unknown(1)))
    End Sub

    <Fact>
    Public Sub List_HoldsTheEntries()
        NewOM().FnSetToDB(Req("NC"), False)
        ' The list for menu INSCOMM is parsed as XML, and the first INSCOMM element under the root
        ' carries the stored entry's Code CM7.
        Dim list As XDocument = XDocument.Parse(NewOM().FnRtnListItem("INSCOMM", Req("")))
        Assert.Equal("CM7", list.Root.Element("INSCOMM").Element("Code").Value)
    End Sub

End Class
