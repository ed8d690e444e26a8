Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_Insurance

    ''' <summary>
    ''' INS_tClaimDetails, keyed by BrID, PrdID and ClaimID, with the approved versions that
    ''' approvals replace in INS_tClaimDetails_H. The policy labels of a claim's account are those
    ''' of the policy plan of the account's branch and product. The writes take the screen's
    ''' DETAIL XML and answer {status, messages, ""}.
    ''' </summary>
    Public Class DAL_ClaimDetls

        Public Property ScrXmlSchema As String

        Private Const ClaimCols As String = "BrID, PrdID, AcctID, ClaimID, ClaimDt"
        Private Const AllCols As String = ClaimCols & ", Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
        Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND ClaimID = @p2"

        Private Shared Function FnClaimRow(ByVal strXml As String) As DataRow
            Return New StrManip().FnXMLToDS(strXml, "").Tables("INS_tClaimDetails").Rows(0)
        End Function

        Private Shared Function FnXml(ByVal ParamArray tables() As DataTable) As String
            Dim ds As New DataSet("DETAIL")
            ds.Tables.AddRange(tables)
            Return New StrManip().FnDSToXML(ds)
        End Function

        Private Shared Function FnFailed(ByVal strMsgId As String, ByVal strLang As String, Optional ByVal strParams As String = "") As String()
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam(strParams, New StrManip().FNReadResource(strMsgId, strLang, "MSG"))
            Return New String() {"0", New clsXMLMessage().FuncAppendMessage(Nothing, strMsgId, "VALIDATION", strText), ""}
        End Function

        Private Shared Function FnClaim(ByVal strKey As String, ByVal strCols As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strClaimID As Object) As DataTable
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT " & strCols & " FROM INS_tClaimDetails" & KeyWhere, strBrID, strPrdID, strClaimID)
            dt.TableName = "INS_tClaimDetails"
            Return dt
        End Function

        ''' <summary>The policy labels of the account: those of the plan (the first by PolicyID) of
        ''' the account's branch and product; no row when there is no such account or plan. With
        ''' blnAlways, one empty row then.</summary>
        Private Shared Function FnLabels(ByVal strKey As String, ByVal strTable As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object,
                                         Optional ByVal blnAlways As Boolean = False) As DataTable
            Dim dt As DataTable = DAComCon.FnQuery(strKey,
                "SELECT p.PolicyNo, p.PolicyDescr, p.SumAssured, p.PremAmount, p.PremFreq FROM INS_tInstEnt i " &
                "JOIN INS_tPolicyPlanEnt p ON p.BrID = i.BrID AND p.PrdID = i.PrdID " &
                "WHERE i.BrID = @p0 AND i.PrdID = @p1 AND i.AcctID = @p2 ORDER BY CAST(p.PolicyID AS INTEGER) LIMIT 1", strBrID, strPrdID, strAcctID)
            dt.TableName = strTable
            If blnAlways AndAlso dt.Rows.Count = 0 Then dt.Rows.Add(dt.NewRow())
            Return dt
        End Function

        ''' <summary>The policy labels of the account as table INS_tInstEnt: "-1" and the XML, else
        ''' "0".</summary>
        Public Function FnSelLabelValues(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dt As DataTable = FnLabels(strKey, "INS_tInstEnt", strBrID, strPrdID, strAcctID)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXml(dt), ""}
        End Function

        ''' <summary>The claim of the branch, product and ClaimID with its account's policy labels
        ''' (table INS_tInstEnt); "1" when there is no such claim.</summary>
        Public Function Fngetdata(ByVal strScrID As String, ByVal strKey As String, ByVal strScrMVal As String, ByVal strBrID As String, ByVal strPrdID As String,
                                  ByVal strAcctID As String, ByVal strClaimID As String, ByVal strClaimDt As String) As String()
            Dim dt As DataTable = FnClaim(strKey, ClaimCols, strBrID, strPrdID, strClaimID)
            If dt.Rows.Count = 0 Then Return New String() {"1", "", ""}
            Return New String() {"-1", FnXml(dt, FnLabels(strKey, "INS_tInstEnt", strBrID, strPrdID, dt.Rows(0)("AcctID"), True)), ""}
        End Function

        ''' <summary>The version kept under the history id, with its account's policy labels in
        ''' TBLCONTROL; "1" when there is none.</summary>
        Public Function FnGetHist(ByVal strKey As String, ByVal strHistID As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT " & ClaimCols & " FROM INS_tClaimDetails_H WHERE HistID = @p0", strHistID)
            If dt.Rows.Count = 0 Then Return New String() {"1", "", ""}
            dt.TableName = "INS_tClaimDetails"
            Dim row As DataRow = dt.Rows(0)
            Return New String() {"-1", FnXml(dt, FnLabels(strKey, "TBLCONTROL", row("BrID"), row("PrdID"), row("AcctID"), True)), ""}
        End Function

        ''' <summary>"1" and SendToEdit, LstModBy and LstModDt of the claim, else "0".</summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strClaimID As String) As String()
            Dim dt As DataTable = FnClaim(strKey, "SendToEdit, LstModBy, LstModDt", strBrID, strPrdID, strClaimID)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"1", FnXml(dt), ""}
        End Function

        ''' <summary>
        ''' Inserts the claim of the screen XML with Approve strAppOptions and SendToEdit
        ''' strAppValue, its creator, and with intAutoApprv 1 approved by "Auto". "0" and V110 when
        ''' its key is taken.
        ''' </summary>
        Public Function FnInsertVendorEnt(ByVal strKey As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDt As String, ByVal strUsrID As String,
                                          ByVal strAppOptions As String, ByVal strAppValue As String, ByVal intAutoApprv As Integer, ByVal AllowOverride As String,
                                          ByVal strOprtn As String, ByVal strLang As String, ByVal strScrMVal As String) As String()
            Dim row As DataRow = FnClaimRow(strXml)
            If FnClaim(strKey, "1", row("BrID"), row("PrdID"), row("ClaimID")).Rows.Count > 0 Then Return FnFailed("V110", strLang, "Claim|" & CStr(row("ClaimID")))
            DAComCon.FnInsertRow(strKey, "INS_tClaimDetails", row)
            DAComCon.FnExecute(strKey, "UPDATE INS_tClaimDetails SET Approve = @p3, SendToEdit = @p4, Reject = 'N', CrtdBy = @p5, CrtdDt = @p6" &
                               If(intAutoApprv = 1, ", LstApprvdBy = 'Auto', LstApprvdDt = @p6", "") & KeyWhere,
                               row("BrID"), row("PrdID"), row("ClaimID"), strAppOptions, strAppValue, strUsrID, strDt)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' By strChanges: "R" marks the claim rejected. "Y" without LstModBy in the XML marks a
        ''' change that waits for a checker and keeps the data. Otherwise (the approval "N", or "Y"
        ''' with LstModBy) the claim is written from the XML and marked approved; with intRollFlag 1
        ''' the approved version it replaces is kept in the history first. "0" and P019 when there
        ''' is no such claim.
        ''' </summary>
        Public Function FnUpdClaimDetlsEnt(ByVal strMnuID As String, ByVal strKey As String, ByVal strXml As String, ByVal strDt As String, ByVal strUsrID As String,
                                           ByVal AllowOverride As String, ByVal strChanges As String, ByVal intRollFlag As Integer, ByVal strOprtn As String,
                                           ByVal strLang As String, ByVal strScrMVal As String) As String()
            Dim row As DataRow = FnClaimRow(strXml)
            If FnClaim(strKey, "1", row("BrID"), row("PrdID"), row("ClaimID")).Rows.Count = 0 Then Return FnFailed("P019", strLang)
            If intRollFlag = 1 Then
                DAComCon.FnExecute(strKey, "INSERT INTO INS_tClaimDetails_H (" & AllCols & ") SELECT " & AllCols & " FROM INS_tClaimDetails" & KeyWhere & " AND Approve = 'Y'",
                                   row("BrID"), row("PrdID"), row("ClaimID"))
            End If
            Dim strSet As String = "Approve = 'Y', SendToEdit = 'N', Reject = 'N'"
            If strChanges = "R" Then
                strSet = "Reject = 'Y', SendToEdit = 'N'"
            ElseIf strChanges = "Y" AndAlso Not row.Table.Columns.Contains("LstModBy") Then
                strSet = "SendToEdit = 'Y', LstModBy = @p3, LstModDt = @p4"
            Else
                DAComCon.FnUpdateRow(strKey, "INS_tClaimDetails", row, "BrID", "PrdID", "ClaimID")
            End If
            DAComCon.FnExecute(strKey, "UPDATE INS_tClaimDetails SET " & strSet & KeyWhere, row("BrID"), row("PrdID"), row("ClaimID"), strUsrID, strDt)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" when the claim is approved, else "0".</summary>
        Public Function FnCodeApprvdChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                        ByVal strClaimID As String, ByVal strClaimDt As String) As String
            Return If(FnClaim(strKey, "Approve", strBrID, strPrdID, strClaimID).Select("Approve = 'Y'").Length > 0, "-1", "0")
        End Function

        ''' <summary>"0" when the claim waits for a checker, else "-1".</summary>
        Public Function FnAcctEntSendToEditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                               ByVal strClaimID As String, ByVal strClaimDt As String) As String
            Return If(FnClaim(strKey, "SendToEdit", strBrID, strPrdID, strClaimID).Select("SendToEdit = 'Y'").Length > 0, "0", "-1")
        End Function

        ''' <summary>Deletes the claim: "-1", or "0" and P019 when there is none.</summary>
        Public Function FnDeleteClaimDetlsEnt(ByVal strMnuID As String, ByVal strOprtn As String, ByVal strLang As String, ByVal strKey As String, ByVal strXml As String,
                                              ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strClaimID As String,
                                              ByVal strClaimDt As String, ByVal strMode As String) As String()
            If DAComCon.FnExecute(strKey, "DELETE FROM INS_tClaimDetails" & KeyWhere, strBrID, strPrdID, strClaimID) = 0 Then Return FnFailed("P019", strLang)
            Return New String() {"-1", "", ""}
        End Function

    End Class

End Namespace
