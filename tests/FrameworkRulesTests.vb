Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

''' <summary>The framework rules that the screens' jobs rest on.</summary>
Public Class FrameworkRulesTests
    Inherits TestDb

    ''' <summary>
    ''' The one StrManip that every test here uses to move between reply XML and DataSets, both
    ''' through Cell and directly in the assertions.
    ''' </summary>
    Private ReadOnly objTDll As New StrManip

    ''' <summary>
    ''' Reads one column from the first row of the first table in a reply's XML. It throws when the
    ''' reply holds no table or row, so it is only handed replies that the test expects to carry
    ''' data.
    ''' </summary>
    Private Function Cell(ByVal xml As String, ByVal column As String) As String
        Return CStr(objTDll.FnXMLToDS(xml).Tables(0).Rows(0)(column))
    End Function

    <Fact>
    Public Sub Sequence_PeekTakesNothing_SetTakesTheShownValueOnlyWhileItIsNext()
        ' GetNextValue only peeks, so two calls in a row both answer "1". SetNextValue with the
        ' shown value "1" first answers Changed "0" and Value "1", because 1 was still next, and
        ' takes it. Repeating the call with 1 already taken answers Changed "1" and the
        ' replacement "2". A different last argument ("02") starts again at "1", so each value of
        ' that argument keeps a counter of its own.
        Dim seq As New DAComCon_SeqCreator
        Assert.Equal("1", Cell(seq.GetNextValue(Nothing, "TargetID", "01"), "Value"))
        Assert.Equal("1", Cell(seq.GetNextValue(Nothing, "TargetID", "01"), "Value"))
        Dim kept As String = seq.SetNextValue(Nothing, "1", "TargetID", "", "01")
        Assert.Equal("0|1", Cell(kept, "Changed") & "|" & Cell(kept, "Value"))
        Dim moved As String = seq.SetNextValue(Nothing, "1", "TargetID", "", "01")
        Assert.Equal("1|2", Cell(moved, "Changed") & "|" & Cell(moved, "Value"))
        Assert.Equal("1", Cell(seq.GetNextValue(Nothing, "TargetID", "02"), "Value"))
    End Sub

    <Fact>
    Public Sub Envelope_RoundTripKeepsVariablesTablesColumnsAndMessages()
        Dim objMsg As New clsXMLMessage
        Dim objGen As New clsWELNONOGEN
        ' The Address column holds escaped XML that must stay a string. Extra is a column the
        ' schema does not know, and Other is a table the schema does not know.
        Dim request As String = "<XMLMSG><ENTITYVAR><evBrId>01</evBrId></ENTITYVAR><DETAIL><TBLCONTROL><Address>&lt;NewDataSet&gt;&lt;ITEMDET a=""1"" /&gt;&lt;/NewDataSet&gt;</Address><Extra>x</Extra></TBLCONTROL>" &
            "<Other><a>1</a></Other></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
        Dim coln() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim msgs As String = Nothing
        ' Parsing against the schema shapes the DataSet after the schema. Only the schema's four
        ' tables come back, in the schema's order, so Other is dropped. INS_tTargetEnt gets a row
        ' with an empty TargetID although the request had no such table. TBLCONTROL keeps only
        ' Address.
        objMsg.FuncGetXMLString(request, coln, ds, msgs, ScreenFile("OM_INSTargetEnt.xsd"))
        Assert.Equal("01", objGen.FnRtnEntColValue(coln, "EVBRID"))
        Assert.Equal("INS_tTargetEnt|TBLCONTROL|TBLCONTROLDEF|DEP_tDDCEntity", String.Join("|", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName)))
        Assert.Equal("", CStr(ds.Tables("INS_tTargetEnt").Rows(0)("TargetID")))
        Assert.Equal("Address", String.Join("|", ds.Tables("TBLCONTROL").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))

        ' A DBNull entity variable is written out and comes back after the round trip as an empty
        ' string.
        objGen.FnChngEntColValues(coln, "evTASKNAME", DBNull.Value)
        msgs = objMsg.FuncAppendMessage(msgs, "P002", "Process", "Record deleted successfully", "")
        Dim response As String = objMsg.FuncSetXMLString(coln, ds, msgs)

        Dim coln2() As Collection = Nothing
        Dim ds2 As DataSet = Nothing
        Dim msgs2 As String = Nothing
        ' The second parse has no schema argument, yet it rebuilds the same DataSet, so the
        ' response carries its tables and columns itself.
        objMsg.FuncGetXMLString(response, coln2, ds2, msgs2)
        Assert.Equal("", objGen.FnRtnEntColValue(coln2, "evTASKNAME"))
        Assert.Equal(objTDll.FnDSToXML(ds), objTDll.FnDSToXML(ds2))
        ' The escaped grid in Address comes back unescaped as one string value, not as a nested
        ' table.
        Assert.Equal("<NewDataSet><ITEMDET a=""1"" /></NewDataSet>", CStr(ds2.Tables("TBLCONTROL").Rows(0)("Address")))
        Assert.Equal(msgs, msgs2)
        ' Serialising the reparsed envelope gives the identical response string, so repeated round
        ' trips are stable.
        Assert.Equal(response, objMsg.FuncSetXMLString(coln2, ds2, msgs2))
    End Sub

    ''' <summary>The policy plan's M reply carries no TBLCONTROLDEF; the commission's M reply of a
    ''' new entry waiting for a checker carries columns its schema does not declare.</summary>
    <Fact>
    Public Sub ModifyReplies_PostedAgainAsMC_SaveTheChange()
        ' AuthReq is set only for INSCOMM, so the plan screen writes straight to its table while
        ' the commission screen sends its changes through the checker queue.
        Sql("INSERT INTO SAM_tBrMst VALUES ('01', 'Main Branch'); INSERT INTO INS_tPrdMst VALUES ('LIFE', 'Life cover'); INSERT INTO SAM_tGLHead VALUES ('GL100', 'Premium income'); " &
            "INSERT INTO INS_tInsCmpMst VALUES ('7', 'Star Life'); UPDATE SYS_tMenu SET AuthReq = 'Y' WHERE MnuId = 'INSCOMM'")
        ' Builds a request envelope for a menu, screen, operation tag and DETAIL, always appending
        ' an empty TBLCONTROLDEF with HDU_PK_ID.
        Dim env = Function(mnu As String, scr As String, tag As String, detail As String) "<XMLMSG><ENTITYVAR><evUsrId>U7</evUsrId><evMnuId>" & mnu & "</evMnuId><evScrId>" & scr &
            "</evScrId><evDateTime>20261215093000</evDateTime><evLogDt>15-12-2026 09:30:00</evLogDt><evBrId>01</evBrId><evBusnsDt>15-12-2026</evBusnsDt><evOprtnTag>" & tag &
            "</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang></ENTITYVAR><DETAIL>" & detail & "<TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL><ERRMSG></ERRMSG></XMLMSG>"
        Dim plan = Function(tag As String) env("INSPLN", "OM_INSPolcyPlan", tag, "<INS_tPolicyPlanEnt><PolicyID>1</PolicyID><BrID>01</BrID><PrdID>LIFE</PrdID><GLHeadId>GL100</GLHeadId>" &
            "<PolicyNo>PN-77</PolicyNo><PremAmount>2500</PremAmount></INS_tPolicyPlanEnt><TBLCONTROL><OprBrdID/></TBLCONTROL>")
        Dim planOM = Function() New OM_INSPolcyPlan With {.ScrXmlSchema = ScreenFile("OM_INSPolcyPlan.xsd"), .ScrXmlCaption = ScreenFile("OM_INSPolcyPlan.captions.xml")}
        planOM().FnSetToDB(plan("NC"), False)
        ' Element 1 of the fetch answer is the reply XML for the plan, fetched in modify mode.
        Dim planM As String = planOM().FnFetchFrmDB(plan("M"), False)(1)
        ' The reply is posted back as it came, with only the tag switched from M to MC and the
        ' premium changed from 2500 to 3000.
        Dim planMC() As String = planOM().FnSetToDB(planM.Replace("<evOprtnTag>M<", "<evOprtnTag>MC<").Replace(">2500<", ">3000<"), False)
        ' Single throws unless exactly one message came back, so the save must answer -1 with P001
        ' alone.
        Assert.Equal({"-1", "P001"}, {planMC(0), MsgIds(planMC(1)).Single()})
        Assert.Equal("3000", Scalar("SELECT PremAmount FROM INS_tPolicyPlanEnt"))

        ' The grid is escaped XML inside TBLCONTROL, with one row whose grdrecstatus is "N".
        Dim comm = Function(tag As String) env("INSCOMM", "OM_CommsnDetls", tag, "<INS_tCommDetails><BrID>01</BrID><PrdID>69</PrdID><BusnsDt>15-12-2026</BusnsDt><InsCmpID>7</InsCmpID>" &
            "<DBrID>Main</DBrID><AcctID>1001</AcctID><Code>CM7</Code></INS_tCommDetails><TBLCONTROL><BusnsDate>15-12-2026</BusnsDate><GrdCommsn_GrdXml>&lt;NewDataSet&gt;&lt;ITEMDET SlNo=""1"" UPer=""4"" grdrecstatus=""N"" /&gt;&lt;/NewDataSet&gt;</GrdCommsn_GrdXml></TBLCONTROL>")
        Dim commOM = Function() New OM_Insurance.OM_CommsnDetls With {.ScrXmlSchema = ScreenFile("OM_CommsnDetls.xsd"), .ScrXmlCaption = ScreenFile("OM_CommsnDetls.captions.xml")}
        commOM().FnSetToDB(comm("NC"), False)
        Dim commM As String = commOM().FnFetchFrmDB(comm("M"))(1)
        ' Because INSCOMM needs a checker, the MC change is checked in the queued XmlStr of
        ' SYS_tUnAuth rather than in a commission table.
        Assert.Equal("-1", commOM().FnSetToDB(commM.Replace("<evOprtnTag>M<", "<evOprtnTag>MC<").Replace(">1001<", ">1002<"), False)(0))
        Assert.Contains("<AcctID>1002</AcctID>", Scalar("SELECT XmlStr FROM SYS_tUnAuth WHERE MnuId = 'INSCOMM'"))
    End Sub

    <Fact>
    Public Sub Messages_AreAppendedAsMsgChildrenAndFilledWithTheirValues()
        Dim objMsg As New clsXMLMessage
        ' The type passed as "Validation" comes out upper-cased, and the "<" in the description is
        ' escaped.
        Assert.Equal("<ERRMSG><MSG><MSGID>V002</MSGID><MSGTYPE>VALIDATION</MSGTYPE><MSGDESC>a &lt; b</MSGDESC></MSG></ERRMSG>",
                     objMsg.FuncAppendMessage("<ERRMSG />", "V002", "Validation", "a < b"))
        ' Each pipe-separated piece fills one place of the resource text, in order. Asking for
        ' "fr-FR" still gives the English text in this test database.
        Assert.Equal("Target ID was taken meanwhile; the record is saved under a new Target ID",
                     clsXMLMessage.FnAssgnMsgParam("Target ID|Target ID", objTDll.FNReadResource("P010", "fr-FR", "MSG")))
        ' A bar in the text marks where the parameter goes: "Nominee ID" replaces the leading "|".
        Assert.Equal("Nominee ID is : 105", clsXMLMessage.FnAssgnMsgParam("Nominee ID", "| is : 105"))
        ' The caption is found with no table name and with the column given in capitals.
        Assert.Equal("Target Amount", clsXMLMessage.FnReadCaption(ScreenFile("OM_INSTargetEnt.captions.xml"), Nothing, "TARGETAMT"))
    End Sub

    <Fact>
    Public Sub MakerChecker_AnswersTheCodesTheScreensTest()
        Dim una As New TTUnAuthorized
        ' FnChkApprv answers "0" while the menu needs no checker and "-1" once AuthReq is "Y".
        Assert.Equal("0", una.FnChkApprv(Nothing, "INSTGT")(0))
        Sql("UPDATE SYS_tMenu SET AuthReq = 'Y'")
        Assert.Equal("-1", una.FnChkApprv(Nothing, "INSTGT")(0))

        ' With nothing queued, the fetch answers "0" and the approval answers "2".
        Assert.Equal("0", una.FnFetchFrmUnAuth(Nothing, "INSTGT", "1", "01")(0))
        Assert.Equal("2", una.FnApprove(Nothing, "INSTGT", "1", "01", "U8", "d")(0))
        Assert.Equal("-1", una.FnInsertUnAuth(Nothing, "INSTGT", "1", "01", "", "U7", "d", "<DETAIL />")(0))
        Dim dup() As String = una.FnInsertUnAuth(Nothing, "INSTGT", "1", "01", "", "U7", "d", "<DETAIL />")
        ' Queuing the same menu, key and branch twice is refused with "0" and message E002.
        Assert.Equal("0", dup(0))
        Assert.Contains("E002", dup(1))
        ' An approval by the entry's own writer (U7) answers "3". Another user (U8) gets "1", with
        ' the queued XmlStr and the approver's name and date as the only columns.
        Assert.Equal("3", una.FnApprove(Nothing, "INSTGT", "1", "01", "U7", "d")(0))

        Dim ok() As String = una.FnApprove(Nothing, "INSTGT", "1", "01", "U8", "d2")
        Assert.Equal("1", ok(0))
        Assert.Equal("XmlStr|LstApprvdBy|LstApprvdDt", String.Join("|", objTDll.FnXMLToDS(ok(1)).Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        Assert.Equal("<DETAIL />", Cell(ok(1), "XmlStr"))

        ' The approved entry is still there to reject. A second reject answers "0".
        Assert.Equal("-1", una.FnReject(Nothing, "INSTGT", "1", "01")(0))
        Assert.Equal("0", una.FnReject(Nothing, "INSTGT", "1", "01")(0))
        ' After a rejection, the fetch answers "6" and an approval answers "5". Once U9 updates
        ' the entry it is fetchable again (-1), and U9, now its writer, gets "3" when approving
        ' it.
        Assert.Equal("6", una.FnFetchFrmUnAuth(Nothing, "INSTGT", "1", "01")(0))
        Assert.Equal("5", una.FnApprove(Nothing, "INSTGT", "1", "01", "U8", "d")(0))
        Assert.Equal("-1", una.FnUpdateUnAuth(Nothing, "INSTGT", "1", "01", "", "<DETAIL />", "U9", "d")(0))
        Assert.Equal("-1", una.FnFetchFrmUnAuth(Nothing, "INSTGT", "1", "01")(0))
        Assert.Equal("3", una.FnApprove(Nothing, "INSTGT", "1", "01", "U9", "d")(0))
    End Sub

    <Fact>
    Public Sub Drafts_DeletingAMissingDraftAnswersZero()
        Dim drafts As New DAL_Draft
        ' Element 2 of the insert answer is the new draft's id, and the draft's XML is read back
        ' from the relatedata column.
        Dim id As String = drafts.FnInsertDraft(Nothing, "INSTGT", "1", "01", "", "<DETAIL />", "U7", "d")(2)
        Assert.Equal("<DETAIL />", Cell(drafts.FnGetDraft(Nothing, id)(1), "relatedata"))
        Assert.Equal("-1", drafts.FnDeleteDraft(Nothing, id)(0))
        ' Deleting the same draft a second time answers "0", and fetching it afterwards answers
        ' "0".
        Assert.Equal("0", drafts.FnDeleteDraft(Nothing, id)(0))
        Assert.Equal("0", drafts.FnGetDraft(Nothing, id)(0))
    End Sub

    <Fact>
    Public Sub Connections_RepeatedCloseCommitAndRollbackDoNotThrow_AndCloseUndoesTheUncommitted()
        Dim con As New DAComCon
        ' The connection is registered under the key "K1". The shared FnExecute and FnQuery calls
        ' reach it and its transaction through that key.
        con.FuncCreateConnection("K1", Nothing)
        con.FuncBeginTransaction("K1", DAComCon.UdtTransactionLevel.ReadCommitted)
        DAComCon.FnExecute("K1", "INSERT INTO SYS_tMenu (MnuId) VALUES ('X')")
        Assert.Equal("1", CStr(DAComCon.FnQuery("K1", "SELECT COUNT(*) FROM SYS_tMenu WHERE MnuId = 'X'").Rows(0)(0)))
        ' Close answers True only the first time. Commit or rollback on a closed or Nothing key
        ' answers False rather than throwing. The row inserted inside the open transaction is gone
        ' once the connection is closed.
        Assert.True(con.FuncCloseConnection("K1"))
        Assert.False(con.FuncCloseConnection("K1"))
        Assert.False(con.FuncCommitTransaction("K1"))
        Assert.False(con.FuncRollbackTransaction(Nothing))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SYS_tMenu WHERE MnuId = 'X'"))

        ' A transaction is begun on "K2" without a FuncCreateConnection call first. Its commit
        ' answers True once and False after that, and the committed row survives the close.
        con.FuncBeginTransaction("K2", DAComCon.UdtTransactionLevel.RepeatableRead)
        DAComCon.FnExecute("K2", "INSERT INTO SYS_tMenu (MnuId) VALUES ('Y')")
        Assert.True(con.FuncCommitTransaction("K2"))
        Assert.False(con.FuncCommitTransaction("K2"))
        con.FuncCloseConnection("K2")
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM SYS_tMenu WHERE MnuId = 'Y'"))
    End Sub

    <Fact>
    Public Sub Lists_BindTheirValuesByTheNamesAtTheSamePosition()
        ' The stored SQL names its parameters @p_MnuID and @p_BrID. Values and names are paired by
        ' position in their two collections.
        Sql("INSERT INTO SYS_tListDef (Purpose, SqlText) VALUES ('T', 'SELECT @p_MnuID AS M, @p_BrID AS B')")
        Dim values As New Collection From {"INSTGT", "01"}
        Dim names As New Collection From {"p_MnuID", "p_BrID"}
        Dim ds As DataSet = New clsWELNONO().FnRtnListItem(Nothing, "T", values, names)
        Assert.Equal("INSTGT|01", CStr(ds.Tables(0).Rows(0)("M")) & "|" & CStr(ds.Tables(0).Rows(0)("B")))
        ' An unknown purpose, with Nothing for both collections, gives a DataSet with no tables
        ' rather than an error.
        Assert.Equal(0, New clsWELNONO().FnRtnListItem(Nothing, "NONE", Nothing, Nothing).Tables.Count)
    End Sub

    <Fact>
    Public Sub Addresses_AreUpdatedInPlaceAndEveryVersionIsKept()
        Dim adds As New WELNONO.DAL_Address
        ' The first save has no SUBID and creates the address. The second names SUBID "1" and
        ' changes that same address. The purpose is then matched as "nom" in lower case, and the
        ' history holds both versions.
        Assert.Equal("-1", adds.FuncSetToDB(Nothing, "<NewDataSet><ITEMDET PURPOSE=""NOM"" ADDR1=""Old"" /></NewDataSet>", "N1", "")(0))
        adds.FuncSetToDB(Nothing, "<NewDataSet><ITEMDET PURPOSE=""NOM"" SUBID=""1"" ADDR1=""New"" /></NewDataSet>", "N1", "")
        Assert.Equal("New", Cell(adds.FuncFetchAddDetail(Nothing, "N1", "nom", "")(1), "ADDR1"))
        Assert.Equal(2, objTDll.FnXMLToDS(adds.FuncFetchAddDetail_H(Nothing, "N1", "NOM", "")(1)).Tables(0).Rows.Count)
        Assert.Equal("0", adds.FuncFetchAddDetail(Nothing, "N2", "NOM", "")(0))
    End Sub

    <Fact>
    Public Sub XmlConversions_EmptyInputsGiveEmptyResults()
        ' Empty, Nothing or tableless inputs give empty results instead of throwing.
        Assert.Equal(0, objTDll.FnXMLToDS("").Tables.Count)
        Assert.Equal(0, objTDll.FnXMLToDS(Nothing).Tables.Count)
        Assert.Equal("", objTDll.FnXMLInAttrFrmt(New DataSet))
        Assert.Equal("", objTDll.FnDSToXML(Nothing))
    End Sub

End Class
