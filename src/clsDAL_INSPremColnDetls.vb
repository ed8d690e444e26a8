Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_INSUR

    ''' <summary>
    ''' INS_tPremCollDet, keyed by BrID, PrdID, GLHeadId and BusnsDt, with every version of a
    ''' collection in INS_tPremCollDet_H when the history tag is "Y". The writes take the screen's
    ''' DETAIL XML and answer {status, messages, ""}.
    ''' </summary>
    Public Class clsDAL_INSPremColnDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND GLHeadId = @p2 AND BusnsDt = @p3"
        Private Const CollCols As String = "BrID, PrdID, GLHeadId, BusnsDt, PolicyNo, ReceiptNo, DueDt, CollAmt, LateFee, PayMode, InstrNo, InstrDt, Remarks, " &
            "SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"

        Private Shared Function FnCollRow(ByVal strXml As String) As DataRow
            Return New StrManip().FnXMLToDS(strXml, "").Tables("INS_tPremCollDet").Rows(0)
        End Function

        Private Shared Function FnKey(ByVal row As DataRow) As Object()
            Return New Object() {row("BrID"), row("PrdID"), row("GLHeadId"), row("BusnsDt")}
        End Function

        Private Shared Function FnFound(ByVal dt As DataTable, ByVal strTable As String) As String()
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.TableName = strTable
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
        End Function

        Private Shared Sub FnKeepHistory(ByVal strKey As String, ByVal strHisTag As String, ByVal key() As Object)
            If strHisTag <> "Y" Then Return
            DAComCon.FnExecute(strKey, "INSERT INTO INS_tPremCollDet_H (" & CollCols & ") SELECT " & CollCols & " FROM INS_tPremCollDet" & KeyWhere, key)
        End Sub

        ''' <summary>The product of the menu (SYS_tMenu.PrdID): "-1" and its XML, else "0".</summary>
        Public Function FnGetPrdID_HB(ByVal strKey As String, ByVal strMnuId As String) As String()
            Return FnFound(DAComCon.FnQuery(strKey, "SELECT PrdID FROM SYS_tMenu WHERE MnuId = @p0", strMnuId), "SYS_tMenu")
        End Function

        ''' <summary>
        ''' The policy plan of the branch, product and GL head: PolicyID, PolicyNo, PolicyDescr,
        ''' SumAssured, PremAmount, PremFreq in that order; "-1" and the XML, else "0".
        ''' </summary>
        Public Function FnGetPolicyDet(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strGLHeadId As String) As String()
            Return FnFound(DAComCon.FnQuery(strKey, "SELECT PolicyID, PolicyNo, PolicyDescr, SumAssured, PremAmount, PremFreq FROM INS_tPolicyPlanEnt " &
                                            "WHERE BrID = @p0 AND PrdID = @p1 AND GLHeadId = @p2", strBrID, strPrdID, strGLHeadId), "INS_tPolicyPlanEnt")
        End Function

        ''' <summary>
        ''' The collection in the fixed order the screen reads it: BrID, PrdID, GLHeadId, PolicyNo,
        ''' the plan's PolicyDescr, SumAssured, PremAmount, PremFreq, then ReceiptNo, DueDt, CollAmt,
        ''' LateFee, PayMode, InstrNo, InstrDt, Remarks and SendtoEdit; with blnView also LstModBy and
        ''' LstModDt. "-1" and the XML, else "0".
        ''' </summary>
        Public Function FuncGetHeadStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strGLHeadId As String,
                                          ByVal strDt As String, ByVal blnView As Boolean) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey,
                "SELECT c.BrID, c.PrdID, c.GLHeadId, c.PolicyNo, p.PolicyDescr, p.SumAssured, p.PremAmount, p.PremFreq, c.ReceiptNo, c.DueDt, c.CollAmt, " &
                "c.LateFee, c.PayMode, c.InstrNo, c.InstrDt, c.Remarks, c.SendToEdit AS SendtoEdit" & If(blnView, ", c.LstModBy, c.LstModDt", "") &
                " FROM INS_tPremCollDet c LEFT JOIN INS_tPolicyPlanEnt p ON p.BrID = c.BrID AND p.PrdID = c.PrdID AND p.GLHeadId = c.GLHeadId" &
                " WHERE c.BrID = @p0 AND c.PrdID = @p1 AND c.GLHeadId = @p2 AND c.BusnsDt = @p3", strBrID, strPrdID, strGLHeadId, strDt)
            Return FnFound(dt, "INS_tPremCollDet")
        End Function

        ''' <summary>Inserts the collection with its creator; "0" when its key is taken.</summary>
        Public Function FnInsert(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String) As String()
            Dim row As DataRow = FnCollRow(strXml)
            If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tPremCollDet" & KeyWhere, FnKey(row)).Rows.Count > 0 Then Return New String() {"0", "", ""}
            DAComCon.FnInsertRow(strKey, "INS_tPremCollDet", row)
            DAComCon.FnExecute(strKey, "UPDATE INS_tPremCollDet SET SendToEdit = 'N', CrtdBy = @p4, CrtdDt = @p5" & KeyWhere,
                               row("BrID"), row("PrdID"), row("GLHeadId"), row("BusnsDt"), strCtdBy, strCtdDt)
            FnKeepHistory(strKey, strHisTag, FnKey(row))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' By strFlag, the new SendToEdit: "Y" marks a change that waits for a checker and keeps
        ''' the data; "N" writes the collection; "R" marks the change rejected. The user and date go
        ''' to LstApprvdBy/Dt for "A", to LstModBy/Dt for other operations but "R". "0" when there
        ''' is no such collection.
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String, ByVal strOprtn As String, ByVal strFlag As String) As String()
            Dim row As DataRow = FnCollRow(strXml)
            If strFlag = "N" Then DAComCon.FnUpdateRow(strKey, "INS_tPremCollDet", row, "BrID", "PrdID", "GLHeadId", "BusnsDt")
            Dim strWho As String = If(strOprtn = "A", ", LstApprvdBy = @p5, LstApprvdDt = @p6", If(strOprtn = "R", "", ", LstModBy = @p5, LstModDt = @p6"))
            Dim n As Integer = DAComCon.FnExecute(strKey, "UPDATE INS_tPremCollDet SET SendToEdit = @p4" & strWho & KeyWhere,
                                                  row("BrID"), row("PrdID"), row("GLHeadId"), row("BusnsDt"), strFlag, strCtdBy, strCtdDt)
            If n = 0 Then Return New String() {"0", "", ""}
            FnKeepHistory(strKey, strHisTag, FnKey(row))
            Return New String() {"-1", "", ""}
        End Function

        Public Function FnDelete(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strGLHeadId As String, ByVal strDt As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "DELETE FROM INS_tPremCollDet" & KeyWhere, strBrID, strPrdID, strGLHeadId, strDt)
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The GL head from SAM_tGLHead: "-1" and its XML, else "0" and StrErrMsg with
        ''' V025.</summary>
        Public Function FnGetHeadDetails(ByVal strKey As String, ByVal strHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return clsDAL_INSPolcyPlan.FnGLHead(strKey, strHeadId, StrErrMsg, StrLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tPremCollDet", "GLHeadId"))
        End Function

    End Class

End Namespace
