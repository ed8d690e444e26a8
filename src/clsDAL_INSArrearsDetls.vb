Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace DAL_INSUR

    ''' <summary>
    ''' INS_tArrearDetails, keyed by BrID, PrdID, AcctID and RefPolID, with every version of an
    ''' entry in INS_tArrearDetails_H when the history tag is "Y"; and the look-ups of the arrears
    ''' screen. The writes take the screen's DETAIL XML and answer {status, messages, ""}.
    ''' </summary>
    Public Class clsDAL_INSArrearsDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const ArrCols As String = "BrID, PrdID, AcctID, RefPolID, GLHeadId, PolicyNo, OverDueAmt, PendAmt, " &
            "SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
        Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND RefPolID = @p3"

        ''' <summary>Row 0 of the screen's entry, without the status columns that a fetched screen
        ''' carries back: the writes set those themselves.</summary>
        Private Shared Function FnArrRow(ByVal strXml As String) As DataRow
            Dim dt As DataTable = New StrManip().FnXMLToDS(strXml, "").Tables("INS_tArrearDetails")
            For Each strCol As String In {"SendToEdit", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt"}
                If dt.Columns.Contains(strCol) Then dt.Columns.Remove(strCol)
            Next
            Return dt.Rows(0)
        End Function

        Private Shared Function FnFound(ByVal dt As DataTable, ByVal strTable As String) As String()
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.TableName = strTable
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
        End Function

        Private Shared Function FnDataSet(ByVal dt As DataTable) As DataSet
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return ds
        End Function

        Private Shared Sub FnKeepHistory(ByVal strKey As String, ByVal strHisTag As String, ByVal row As DataRow)
            If strHisTag <> "Y" Then Return
            DAComCon.FnExecute(strKey, "INSERT INTO INS_tArrearDetails_H (" & ArrCols & ") SELECT " & ArrCols & " FROM INS_tArrearDetails" & KeyWhere,
                               row("BrID"), row("PrdID"), row("AcctID"), row("RefPolID"))
        End Sub

        ''' <summary>The product of the menu (SYS_tMenu.PrdID) and its name.</summary>
        Public Function FnGetPrdId(ByVal strKey As String, ByVal strMnuId As String) As DataSet
            Return FnDataSet(DAComCon.FnQuery(strKey, "SELECT m.PrdID, p.PrdName FROM SYS_tMenu m LEFT JOIN INS_tPrdMst p ON p.PrdID = m.PrdID WHERE m.MnuId = @p0", strMnuId))
        End Function

        ''' <summary>The policy plans of the account's branch and product, lowest PolicyID first,
        ''' under the names the screen reads; no rows when the branch, product and account name no
        ''' account.</summary>
        Public Function FnGetPolicyDet(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As DataSet
            Return FnDataSet(DAComCon.FnQuery(strKey,
                "SELECT p.PolicyNo AS ""Policy No."", p.PolicyDescr AS ""Policy Description"", p.SumAssured AS ""Sum Assured"", " &
                "p.PremAmount AS ""Premimum Amount"", p.PremFreq AS ""Premimum Frequency"" FROM INS_tPolicyPlanEnt p " &
                "JOIN INS_tInstEnt a ON a.BrID = p.BrID AND a.PrdID = p.PrdID WHERE a.BrID = @p0 AND a.PrdID = @p1 AND a.AcctID = @p2 " &
                "ORDER BY CAST(p.PolicyID AS INTEGER)", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>
        ''' The entry in the screen's column order with BrName and the product's name (DPrdID) from
        ''' the masters, then SendtoEdit, LSTMODBY and LSTMODDT: "-1" and the XML, else "0".
        ''' blnView is accepted and not used: the new-entry and modify fetches read LstModBy and
        ''' LstModDt as the view does, and the fetch of a pending change adds its own LstModBy and
        ''' LstModDt beside them, which the names' other case allows.
        ''' </summary>
        Public Function FuncGetHeadStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                          ByVal strRefPolID As String, ByVal blnView As Boolean) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey,
                "SELECT a.GLHeadId, a.BrID, b.BrName, a.PrdID, r.PrdName AS DPrdID, a.AcctID, a.RefPolID, a.PolicyNo, a.OverDueAmt, a.PendAmt, " &
                "a.SendToEdit AS SendtoEdit, a.LstModBy AS LSTMODBY, a.LstModDt AS LSTMODDT FROM INS_tArrearDetails a LEFT JOIN SAM_tBrMst b ON b.BrID = a.BrID " &
                "LEFT JOIN INS_tPrdMst r ON r.PrdID = a.PrdID WHERE a.BrID = @p0 AND a.PrdID = @p1 AND a.AcctID = @p2 AND a.RefPolID = @p3",
                strBrID, strPrdID, strAcctID, strRefPolID)
            Return FnFound(dt, "INS_tArrearDetails")
        End Function

        ''' <summary>The stored entry: "-1" and its XML, else "0".</summary>
        Public Function FnSelectArrearsDet(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefPolID As String) As String()
            Return FnFound(DAComCon.FnQuery(strKey, "SELECT " & ArrCols & " FROM INS_tArrearDetails" & KeyWhere, strBrID, strPrdID, strAcctID, strRefPolID), "INS_tArrearDetails")
        End Function

        ''' <summary>Inserts the entry with its creator; "0" when its key is taken.</summary>
        Public Function FnInsert(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String) As String()
            Dim row As DataRow = FnArrRow(strXml)
            If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tArrearDetails" & KeyWhere, row("BrID"), row("PrdID"), row("AcctID"), row("RefPolID")).Rows.Count > 0 Then
                Return New String() {"0", "", ""}
            End If
            DAComCon.FnInsertRow(strKey, "INS_tArrearDetails", row)
            DAComCon.FnExecute(strKey, "UPDATE INS_tArrearDetails SET SendToEdit = 'N', CrtdBy = @p4, CrtdDt = @p5" & KeyWhere,
                               row("BrID"), row("PrdID"), row("AcctID"), row("RefPolID"), strCtdBy, strCtdDt)
            FnKeepHistory(strKey, strHisTag, row)
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' By strFlag, the new SendToEdit: "Y" marks a change that waits for a checker and keeps
        ''' the data; "N" writes the entry; "R" marks the change rejected. The user and date go to
        ''' LstApprvdBy/Dt for "A", to LstModBy/Dt for other operations but "R". "0" when there
        ''' is no such entry.
        ''' </summary>
        Public Function FnUpdate(ByVal strKey As String, ByVal strXml As String, ByVal strScrId As String, ByVal strHisTag As String,
                                 ByVal strCtdBy As String, ByVal strCtdDt As String, ByVal strOprtn As String, ByVal strFlag As String) As String()
            Dim row As DataRow = FnArrRow(strXml)
            If strFlag = "N" Then DAComCon.FnUpdateRow(strKey, "INS_tArrearDetails", row, "BrID", "PrdID", "AcctID", "RefPolID")
            Dim strWho As String = If(strOprtn = "A", ", LstApprvdBy = @p5, LstApprvdDt = @p6", If(strOprtn = "R", "", ", LstModBy = @p5, LstModDt = @p6"))
            Dim n As Integer = DAComCon.FnExecute(strKey, "UPDATE INS_tArrearDetails SET SendToEdit = @p4" & strWho & KeyWhere,
                                                  row("BrID"), row("PrdID"), row("AcctID"), row("RefPolID"), strFlag, strCtdBy, strCtdDt)
            If n = 0 Then Return New String() {"0", "", ""}
            FnKeepHistory(strKey, strHisTag, row)
            Return New String() {"-1", "", ""}
        End Function

        Public Function FnDelete(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strRefPolID As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "DELETE FROM INS_tArrearDetails" & KeyWhere, strBrID, strPrdID, strAcctID, strRefPolID)
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The GL head from SAM_tGLHead: "-1" and its XML, else "0" and StrErrMsg with
        ''' V025.</summary>
        Public Function FnGetHeadDetails(ByVal strKey As String, ByVal strHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return clsDAL_INSPolcyPlan.FnGLHead(strKey, strHeadId, StrErrMsg, StrLang, clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tArrearDetails", "GLHeadId"))
        End Function

    End Class

End Namespace
