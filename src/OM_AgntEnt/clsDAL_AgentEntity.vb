Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace DAL_AgntEnt

    ''' <summary>
    ''' INS_tAgentEnt, keyed by BrId and AgentID, and the customers it names. The writes take the
    ''' screen's envelope XML and answer {status, the envelope's messages, ""}.
    ''' </summary>
    Public Class clsDAL_AgentEntity

        Private Const RecStatSql As String = "SELECT SendToEdit, LstModBy, LstModDt FROM INS_tAgentEnt WHERE BrId = @p0 AND AgentID = @p1"

        Public Property ScrXmlSchema As String

        Private Function FnParse(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef strErrMsg As String) As DataSet
            Dim ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
            Return ds
        End Function

        Private Shared Function FnXml(ByVal ParamArray tables() As DataTable) As String
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.AddRange(tables)
            Return New StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>Inserts the first table's row, with the audit columns it carries, as approved
        ''' ("Y") or not ("N"), created by the session's user; P006.</summary>
        Public Function FuncINS_AgentInsert(ByVal strXml As String, ByVal strApprove As String, ByVal strUnqID As String, ByVal strAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim row As DataRow = FnParse(strXml, ColnEntVar, strErrMsg).Tables(0).Rows(0)
            Dim objGen As New clsWELNONOGEN
            DAComCon.FnInsertRow(strUnqID, "INS_tAgentEnt", row)
            DAComCon.FnExecute(strUnqID, "UPDATE INS_tAgentEnt SET Approve = @p2, Reject = 'N', CrtdBy = @p3, CrtdDt = @p4 WHERE BrId = @p0 AND AgentID = @p1",
                row("BrId"), row("AgentID"), strApprove, objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Return New String() {"-1", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P006", "PROCESS"), ""}
        End Function

        ''' <summary>
        ''' By the operation tag strMode (the two flags are not used): "R" marks the agent rejected;
        ''' "A" writes the approved copy with its approval columns and marks it approved; any other
        ''' writes the modified agent, or, for MC when the menu needs a checker, only marks it
        ''' changed. "0" and P019 when there is no such agent.
        ''' </summary>
        Public Function FuncINS_SAgentUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String, ByVal strFlag1 As String, ByVal strFlag2 As String, ByVal strMode As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim row As DataRow = FnParse(strXml, ColnEntVar, strErrMsg).Tables(0).Rows(0)
            Dim n As Integer
            If strMode = "R" Then
                n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tAgentEnt SET Reject = 'Y' WHERE BrId = @p0 AND AgentID = @p1", row("BrId"), row("AgentID"))
            ElseIf DAL_WELNONO.clsWELNONO.FnMCWaitsForChecker(strUnqID, ColnEntVar) Then
                n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tAgentEnt SET SendToEdit = 'Y', LstModBy = @p2, LstModDt = @p3 WHERE BrId = @p0 AND AgentID = @p1",
                    row("BrId"), row("AgentID"), row("LSTMODBY"), row("LSTMODDT"))
            Else
                n = DAComCon.FnUpdateRow(strUnqID, "INS_tAgentEnt", row, "BrId", "AgentID")
                If strMode = "A" Then
                    DAComCon.FnExecute(strUnqID, "UPDATE INS_tAgentEnt SET Approve = 'Y', Reject = 'N' WHERE BrId = @p0 AND AgentID = @p1", row("BrId"), row("AgentID"))
                End If
            End If
            If n > 0 Then Return New String() {"-1", strErrMsg, ""}
            Return New String() {"0", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P019", "VALIDATION"), ""}
        End Function

        ''' <summary>
        ''' "-1" and XML of the agent (INS_tAgentEnt) and its customer's addresses (SAM_tAddDetl,
        ''' one empty row when there are none, so the table is there); "1" when there is no such
        ''' agent.
        ''' </summary>
        Public Function FuncSel_sAgent(ByVal strUnqID As String, ByVal strAgentID As String, ByVal strBrId As String) As String()
            Dim dtAgent As DataTable = DAComCon.FnQuery(strUnqID, "SELECT BrId, AgentLName, AgentID, CusID FROM INS_tAgentEnt WHERE AgentID = @p0 AND BrId = @p1", strAgentID, strBrId)
            If dtAgent.Rows.Count = 0 Then Return New String() {"1", "", ""}
            dtAgent.TableName = "INS_tAgentEnt"
            Dim dtAdd As DataTable = DAComCon.FnQuery(strUnqID, "SELECT PURPOSE, ID, SUBID, STATUS, ADDR1, ADDR2, CITY, PINCODE, PHONE FROM SAM_tAddDetl " &
                "WHERE PURPOSE = 'CUS' AND ID = @p0 ORDER BY SUBID", dtAgent.Rows(0)("CusID"))
            If dtAdd.Rows.Count = 0 Then dtAdd.Rows.Add(dtAdd.NewRow())
            dtAdd.TableName = "SAM_tAddDetl"
            Return New String() {"-1", FnXml(dtAgent, dtAdd), ""}
        End Function

        ''' <summary>"1" and XML of the agent's SendToEdit, LstModBy and LstModDt; "0" when there is
        ''' no such agent.</summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrId As String, ByVal strAgentID As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, RecStatSql, strBrId, strAgentID)
            Return New String() {If(dt.Rows.Count > 0, "1", "0"), FnXml(dt), ""}
        End Function

        ''' <summary>The same for an agent with a pending change, but "-1" when found.</summary>
        Public Function FnFetchUnRecStat(ByVal strUnqID As String, ByVal strBrId As String, ByVal strAgentID As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, RecStatSql, strBrId, strAgentID)
            Return New String() {If(dt.Rows.Count > 0, "-1", "0"), FnXml(dt), ""}
        End Function

        ''' <summary>
        ''' Deletes the agent of the screen's BrId and AgentID (the flags and the tag are not used)
        ''' and answers the screen's envelope: "-1" with P002, or "0" with P019 when there is no such
        ''' agent.
        ''' </summary>
        Public Function FnsDelAgentEnty(ByVal strUnqID As String, ByVal strXml As String, ByVal strArg As String, ByVal strActive As String, ByVal strApprv As String, ByVal strMode As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim ds As DataSet = FnParse(strXml, ColnEntVar, strErrMsg)
            Dim row As DataRow = ds.Tables("INS_tAgentEnt").Rows(0)
            Dim n As Integer = DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tAgentEnt WHERE BrId = @p0 AND AgentID = @p1", row("BrId"), row("AgentID"))
            strErrMsg = If(n > 0, DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P002", "PROCESS"), DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P019", "VALIDATION"))
            Return New String() {If(n > 0, "-1", "0"), New clsXMLMessage().FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

        ''' <summary>"1" when the customer of the branch is an agent already, else "0".</summary>
        Public Function FnIScusIDAnAgent(ByVal strUnqID As String, ByVal strCusID As String, ByVal strBrId As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT AgentID FROM INS_tAgentEnt WHERE CusID = @p0 AND BrId = @p1", strCusID, strBrId)
            Return New String() {If(dt.Rows.Count > 0, "1", "0"), "", ""}
        End Function

        ''' <summary>"1" and XML of the customer of the branch (SAM_tCusMst); "0" when there is no
        ''' such customer.</summary>
        Public Function FnFetchCusdet(ByVal strUnqID As String, ByVal strCusID As String, ByVal strBrId As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT CusBrID, CusID, Title, Initial, LName FROM SAM_tCusMst WHERE CusID = @p0 AND CusBrID = @p1", strCusID, strBrId)
            dt.TableName = "SAM_tCusMst"
            Return New String() {If(dt.Rows.Count > 0, "1", "0"), FnXml(dt), ""}
        End Function

    End Class

End Namespace
