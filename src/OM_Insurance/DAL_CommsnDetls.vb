Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace DAL_Insurance

    ''' <summary>
    ''' INS_tCommDetails, keyed by BrID, PrdID, BusnsDt and InsCmpID, with its slabs in
    ''' INS_tCommSlab (the grid TBLCONTROL.GrdCommsn_GrdXml) and every stored version in
    ''' INS_tCommDetails_H and INS_tCommSlab_H. The writes take the screen's envelope XML and answer
    ''' {status, the envelope's messages, ""}.
    ''' </summary>
    Public Class DAL_CommsnDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND BusnsDt = @p2 AND InsCmpID = @p3"
        Private Const HeadCols As String = "BrID, PrdID, BusnsDt, InsCmpID, DBrID, AcctID, Code"
        Private Const SlabCols As String = "SlNo, LYears, LMon, LDay, UYears, UMon, UDay, LAmt, UAmt, LPer, UPer"
        Private Const SlabOrder As String = " ORDER BY CAST(SlNo AS INTEGER)"

        Private Shared Function FnXml(ByVal ParamArray tables() As DataTable) As String
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.AddRange(tables)
            Return New StrManip().FnDSToXML(ds)
        End Function

        Private Shared Function FnKey(ByVal row As DataRow) As Object()
            Return New Object() {row("BrID"), row("PrdID"), row("BusnsDt"), row("InsCmpID")}
        End Function

        ''' <summary>
        ''' The slabs of the entry: "-1" and table Table of the grid rows with an empty
        ''' grdrecstatus, else "0". For "H" the version strHistID instead: table Table of the entry
        ''' and Table1 of its slabs.
        ''' </summary>
        Public Function FnInsCommsnSEL(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String,
                                       ByVal strBusnsDt As String, ByVal strInsCmpID As String, ByVal strHistID As String) As String()
            If strOprtn = "H" Then
                Dim dtHead As DataTable = DAComCon.FnQuery(strUnqID, "SELECT " & HeadCols & " FROM INS_tCommDetails_H WHERE HistID = @p0", strHistID)
                If dtHead.Rows.Count = 0 Then Return New String() {"0", "", ""}
                Dim dtHist As DataTable = DAComCon.FnQuery(strUnqID, "SELECT " & SlabCols & ", '' AS grdrecstatus FROM INS_tCommSlab_H WHERE HistID = @p0" & SlabOrder, strHistID)
                dtHist.TableName = "Table1"
                Return New String() {"-1", FnXml(dtHead, dtHist), ""}
            End If
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT " & SlabCols & ", '' AS grdrecstatus FROM INS_tCommSlab" & KeyWhere & SlabOrder,
                                                   strBrID, strPrdID, strBusnsDt, strInsCmpID)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXml(dt), ""}
        End Function

        ''' <summary>Inserts the entry (with the flags its first table carries) and its slabs;
        ''' "0" with V318 when the key is taken.</summary>
        Public Function FnSAM_sGeneral_Ins(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim ds As DataSet = FnParse(strXml, ColnEntVar, strErrMsg)
            Dim row As DataRow = ds.Tables(0).Rows(0)
            If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tCommDetails" & KeyWhere, FnKey(row)).Rows.Count > 0 Then
                Return New String() {"0", FnMsg(strErrMsg, ColnEntVar, "V318", row("InsCmpID") & "|" & row("BusnsDt")), ""}
            End If
            DAComCon.FnInsertRow(strUnqID, "INS_tCommDetails", row)
            FnSaveSlabs(strUnqID, ds, row)
            FnKeepHistory(strUnqID, row)
            Return New String() {"-1", strErrMsg, ""}
        End Function

        ''' <summary>
        ''' By the operation tag: "MC" writes the entry and its slabs when APPROVE is "Y", else only
        ''' the flags and modifier, leaving the data to the checker; "A" writes the approved copy
        ''' and marks it approved by strUsr at strDt; "R" marks the entry rejected; "D" deletes it
        ''' with its slabs. "0" with P019 when there is no such entry.
        ''' </summary>
        Public Function FnSAM_sGeneral_UPD(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean, ByVal strUsr As String, ByVal strDt As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim ds As DataSet = FnParse(strXml, ColnEntVar, strErrMsg)
            Dim row As DataRow = ds.Tables(0).Rows(0)
            Dim key() As Object = FnKey(row)
            Dim n As Integer
            Dim blnData As Boolean = True
            Select Case New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                Case "R"
                    blnData = False
                    n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tCommDetails SET Reject = 'Y', LstModBy = @p4, LstModDt = @p5" & KeyWhere, key(0), key(1), key(2), key(3), strUsr, strDt)
                Case "D"
                    blnData = False
                    DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tCommSlab" & KeyWhere, key)
                    n = DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tCommDetails" & KeyWhere, key)
                Case "A"
                    n = DAComCon.FnUpdateRow(strUnqID, "INS_tCommDetails", row, "BrID", "PrdID", "BusnsDt", "InsCmpID")
                    DAComCon.FnExecute(strUnqID, "UPDATE INS_tCommDetails SET Approve = 'Y', SendToEdit = 'N', Reject = 'N', LstApprvdBy = @p4, LstApprvdDt = @p5" & KeyWhere,
                                       key(0), key(1), key(2), key(3), strUsr, strDt)
                Case Else
                    If CStr(row("APPROVE")) = "Y" Then
                        n = DAComCon.FnUpdateRow(strUnqID, "INS_tCommDetails", row, "BrID", "PrdID", "BusnsDt", "InsCmpID")
                    Else
                        blnData = False
                        n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tCommDetails SET Approve = @p4, SendToEdit = @p5, Reject = @p6, LstModBy = @p7, LstModDt = @p8" & KeyWhere,
                                               key(0), key(1), key(2), key(3), row("APPROVE"), row("SENDTOEDIT"), row("REJECT"), row("LSTMODBY"), row("LSTMODDT"))
                    End If
            End Select
            If n = 0 Then Return New String() {"0", FnMsg(strErrMsg, ColnEntVar, "P019", ""), ""}
            If blnData Then
                FnSaveSlabs(strUnqID, ds, row)
                FnKeepHistory(strUnqID, row)
            End If
            Return New String() {"-1", strErrMsg, ""}
        End Function

        ''' <summary>"-1" when the entry of the key BrID|PrdID|BusnsDt|InsCmpID is approved, else
        ''' "0".</summary>
        Public Function FnCodeApprvdChk(ByVal strUnqID As String, ByVal strKeyVal As String) As String
            Return If(DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tCommDetails WHERE BrID || '|' || PrdID || '|' || BusnsDt || '|' || InsCmpID = @p0 AND Approve = 'Y'",
                                       strKeyVal).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>"-1" when an entry of the branch, shown as strDBrID, waits for a checker
        ''' (SendToEdit "Y"), else "0".</summary>
        Public Function FnAcctEntSendToEditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strDBrID As String) As String
            Return If(DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tCommDetails WHERE BrID = @p0 AND DBrID = @p1 AND SendToEdit = 'Y'", strBrID, strDBrID).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>The policy of the insured account (INS_tInstEnt): the plan of its branch and
        ''' product as table INS_tInstEnt with PolicyNo, PolicyDescr, SumAssured, PremAmount and
        ''' PremFreq ("" without a plan); "-1", or "0" when there is no such account.</summary>
        Public Function FnSelLabelValues(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT p.PolicyNo, p.PolicyDescr, p.SumAssured, p.PremAmount, p.PremFreq FROM INS_tInstEnt i " &
                "LEFT JOIN INS_tPolicyPlanEnt p ON p.BrID = i.BrID AND p.PrdID = i.PrdID WHERE i.BrID = @p0 AND i.PrdID = @p1 AND i.AcctID = @p2 " &
                "ORDER BY CAST(p.PolicyID AS INTEGER) LIMIT 1", strBrID, strPrdID, strAcctID)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.TableName = "INS_tInstEnt"
            Return New String() {"-1", FnXml(dt), ""}
        End Function

        ''' <summary>SendToEdit, LstModBy and LstModDt of the version strHistID: "-1" and their XML,
        ''' else "0".</summary>
        Public Function Func_SAM_sGeneralStat(ByVal strUnqID As String, ByVal strHistID As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM INS_tCommDetails_H WHERE HistID = @p0", strHistID)
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXml(dt), ""}
        End Function

        Private Shared Function FnParse(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef strErrMsg As String) As DataSet
            Dim ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
            Return ds
        End Function

        Private Function FnMsg(ByVal strErrMsg As String, ByVal ColnEntVar() As Collection, ByVal strMsgId As String, ByVal strParams As String) As String
            Dim strText As String = New StrManip().FNReadResource(strMsgId, New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            Return New clsXMLMessage().FuncAppendMessage(strErrMsg, strMsgId, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(strParams, strText), "")
        End Function

        ''' <summary>Applies the grid rows by grdrecstatus: "D" deletes the slab, "N" inserts it, any
        ''' other updates it or inserts it when missing.</summary>
        Private Shared Sub FnSaveSlabs(ByVal strUnqID As String, ByVal ds As DataSet, ByVal head As DataRow)
            Dim dsGrid As DataSet = New StrManip().FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("GrdCommsn_GrdXml")), "")
            If dsGrid.Tables.Count = 0 Then Return
            Dim dt As DataTable = dsGrid.Tables(0)
            For Each col As String In {"BrID", "PrdID", "BusnsDt", "InsCmpID"}
                If Not dt.Columns.Contains(col) Then dt.Columns.Add(col, GetType(String))
            Next
            For Each row As DataRow In dt.Rows
                For Each col As String In {"BrID", "PrdID", "BusnsDt", "InsCmpID"}
                    row(col) = head(col)
                Next
                Dim strStatus As String = If(dt.Columns.Contains("grdrecstatus"), CStr(row("grdrecstatus")), "")
                If strStatus = "D" Then
                    DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tCommSlab" & KeyWhere & " AND SlNo = @p4", head("BrID"), head("PrdID"), head("BusnsDt"), head("InsCmpID"), row("SlNo"))
                ElseIf strStatus = "N" OrElse DAComCon.FnUpdateRow(strUnqID, "INS_tCommSlab", row, "BrID", "PrdID", "BusnsDt", "InsCmpID", "SlNo") = 0 Then
                    DAComCon.FnInsertRow(strUnqID, "INS_tCommSlab", row)
                End If
            Next
        End Sub

        ''' <summary>Stores the entry as it now stands, with its slabs, as a new version.</summary>
        Private Shared Sub FnKeepHistory(ByVal strUnqID As String, ByVal head As DataRow)
            Dim strCols As String = HeadCols & ", Approve, SendToEdit, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
            Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "INSERT INTO INS_tCommDetails_H (" & strCols & ") SELECT " & strCols & " FROM INS_tCommDetails" & KeyWhere & " RETURNING HistID", FnKey(head))
            DAComCon.FnExecute(strUnqID, "INSERT INTO INS_tCommSlab_H (HistID, " & SlabCols & ") SELECT @p4, " & SlabCols & " FROM INS_tCommSlab" & KeyWhere,
                               head("BrID"), head("PrdID"), head("BusnsDt"), head("InsCmpID"), dt.Rows(0)(0))
        End Sub

    End Class

End Namespace
