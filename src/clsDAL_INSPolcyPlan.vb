Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_INSUR

    ''' <summary>
    ''' INS_tPolicyPlanEnt, keyed by PolicyID, with every version of a plan in INS_tPolicyPlanEnt_H
    ''' when the history tag is "Y". The writes take the screen's DETAIL XML and answer {status,
    ''' messages, ""}.
    ''' </summary>
    Public Class clsDAL_INSPolcyPlan

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const PlanCols As String = "PolicyID, BrID, PrdID, GLHeadId, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq, " &
            "SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"

        Private Shared Function FnPlanRow(ByVal strXml As String) As DataRow
            Return New StrManip().FnXMLToDS(strXml, "").Tables("INS_tPolicyPlanEnt").Rows(0)
        End Function

        Private Shared Function FnFound(ByVal dt As DataTable, ByVal strTable As String) As String()
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.TableName = strTable
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
        End Function

        Private Shared Sub FnKeepHistory(ByVal strKey As String, ByVal strHisTag As String, ByVal strPolicyID As Object)
            If strHisTag <> "Y" Then Return
            DAComCon.FnExecute(strKey, "INSERT INTO INS_tPolicyPlanEnt_H (" & PlanCols & ") SELECT " & PlanCols & " FROM INS_tPolicyPlanEnt WHERE PolicyID = @p0", strPolicyID)
        End Sub

        ''' <summary>
        ''' The plan in the screen's column order with BrName and PrdName from the masters, and
        ''' SendtoEdit; with blnView also LstModBy and LstModDt. "-1" and the XML, else "0".
        ''' </summary>
        Public Function FuncGetHeadStatus(ByVal strKey As String, ByVal strPolicyID As String, ByVal blnView As Boolean) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey,
                "SELECT p.PolicyID, p.BrID, b.BrName, p.PrdID, r.PrdName, p.GLHeadId, p.PolicyNo, p.PolicyDescr, p.SumAssured, p.PremAmount, p.PremFreq, " &
                "p.SendToEdit AS SendtoEdit" & If(blnView, ", p.LstModBy, p.LstModDt", "") &
                " FROM INS_tPolicyPlanEnt p LEFT JOIN SAM_tBrMst b ON b.BrID = p.BrID LEFT JOIN INS_tPrdMst r ON r.PrdID = p.PrdID WHERE p.PolicyID = @p0", strPolicyID)
            Return FnFound(dt, "INS_tPolicyPlanEnt")
        End Function

        ''' <summary>Inserts the plan with its creator; "0" when its PolicyID is taken.</summary>
        Public Function FnInsert(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String) As String()
            Dim row As DataRow = FnPlanRow(strXml)
            If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tPolicyPlanEnt WHERE PolicyID = @p0", row("PolicyID")).Rows.Count > 0 Then
                Return New String() {"0", "", ""}
            End If
            DAComCon.FnInsertRow(strKey, "INS_tPolicyPlanEnt", row)
            DAComCon.FnExecute(strKey, "UPDATE INS_tPolicyPlanEnt SET SendToEdit = 'N', CrtdBy = @p1, CrtdDt = @p2 WHERE PolicyID = @p0", row("PolicyID"), strCtdBy, strCtdDt)
            FnKeepHistory(strKey, strHisTag, row("PolicyID"))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' By strFlag, the new SendToEdit: "Y" marks a change that waits for a checker and keeps
        ''' the data; "N" writes the plan; "R" marks the change rejected. The user and date go to
        ''' LstApprvdBy/Dt for "A", to LstModBy/Dt for other operations but "R". "0" when there
        ''' is no such plan.
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String, ByVal strOprtn As String, ByVal strFlag As String) As String()
            Dim row As DataRow = FnPlanRow(strXml)
            If strFlag = "N" Then DAComCon.FnUpdateRow(strKey, "INS_tPolicyPlanEnt", row, "PolicyID")
            Dim strWho As String = If(strOprtn = "A", ", LstApprvdBy = @p2, LstApprvdDt = @p3", If(strOprtn = "R", "", ", LstModBy = @p2, LstModDt = @p3"))
            Dim n As Integer = DAComCon.FnExecute(strKey, "UPDATE INS_tPolicyPlanEnt SET SendToEdit = @p1" & strWho & " WHERE PolicyID = @p0",
                                                  row("PolicyID"), strFlag, strCtdBy, strCtdDt)
            If n = 0 Then Return New String() {"0", "", ""}
            FnKeepHistory(strKey, strHisTag, row("PolicyID"))
            Return New String() {"-1", "", ""}
        End Function

        Public Function FnDelete(ByVal strKey As String, ByVal strPolicyID As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "DELETE FROM INS_tPolicyPlanEnt WHERE PolicyID = @p0", strPolicyID)
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The GL head from SAM_tGLHead: "-1" and its XML, else "0" and StrErrMsg with
        ''' V025.</summary>
        Public Function FnGetHeadDetails(ByVal strKey As String, ByVal strHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnGLHead(strKey, strHeadId, StrErrMsg, StrLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tPolicyPlanEnt", "GLHeadId"))
        End Function

        ''' <summary>The GL head from SAM_tGLHead, as the three screens of this template look it
        ''' up: "-1" and its XML, else "0" and StrErrMsg with V025 on the caption given.</summary>
        Friend Shared Function FnGLHead(ByVal strKey As String, ByVal strHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal strCaption As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT GLHeadId, GLHeadName FROM SAM_tGLHead WHERE GLHeadId = @p0", strHeadId)
            If dt.Rows.Count = 0 Then
                Dim strText As String = clsXMLMessage.FnAssgnMsgParam(strCaption, New StrManip().FNReadResource("V025", StrLang, "MSG"))
                Return New String() {"0", New clsXMLMessage().FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strText, ""), ""}
            End If
            Return FnFound(dt, "SAM_tGLHead")
        End Function

    End Class

End Namespace
