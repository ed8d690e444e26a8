Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace BL_INS

    ''' <summary>
    ''' INS_tTargetEnt, keyed by BrID and TargetID. The writes take the screen's envelope XML and
    ''' answer {status, the envelope's messages, ""}.
    ''' </summary>
    Public Class clsDAL_INSTargetEnt

        Private Const TargetCols As String = "TargetID, BrID, BusnsDt, Month, Year, CusID, TargetAmt"

        Private Shared Function FnParse(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef strErrMsg As String) As DataRow
            Dim ds As DataSet = Nothing
            Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
            Return ds.Tables(0).Rows(0)
        End Function

        Private Shared Function FnFound(ByVal dt As DataTable, ByVal strTable As String) As String()
            If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.TableName = strTable
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
        End Function

        ''' <summary>Inserts the first table's row with the audit columns it carries; P006.</summary>
        Public Function FnsInsTargetEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            DAComCon.FnInsertRow(strUnqID, "INS_tTargetEnt", FnParse(strXml, ColnEntVar, strErrMsg))
            Return New String() {"-1", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P006", "PROCESS"), ""}
        End Function

        ''' <summary>
        ''' By the operation tag: "R" marks the target rejected; "A" writes the approved record with
        ''' its approval columns and marks it approved; "MC" writes the modified record with P001,
        ''' or, when the menu needs a checker, only marks it changed. "0" and P019 when there is no
        ''' such target.
        ''' </summary>
        Public Function FnsUpdInsTargetEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = Nothing
            Dim row As DataRow = FnParse(strXml, ColnEntVar, strErrMsg)
            Dim strOprtn As String = New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim n As Integer
            If strOprtn = "R" Then
                n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tTargetEnt SET Reject = 'Y' WHERE TargetID = @p0 AND BrID = @p1", row("TargetID"), row("BrID"))
            ElseIf DAL_WELNONO.clsWELNONO.FnMCWaitsForChecker(strUnqID, ColnEntVar) Then
                n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tTargetEnt SET SendToEdit = 'Y', LstModBy = @p2, LstModDt = @p3 WHERE TargetID = @p0 AND BrID = @p1",
                    row("TargetID"), row("BrID"), row("LSTMODBY"), row("LSTMODDT"))
            Else
                n = DAComCon.FnUpdateRow(strUnqID, "INS_tTargetEnt", row, "TargetID", "BrID")
                If strOprtn = "A" Then
                    DAComCon.FnExecute(strUnqID, "UPDATE INS_tTargetEnt SET Approve = 'Y', Reject = 'N' WHERE TargetID = @p0 AND BrID = @p1", row("TargetID"), row("BrID"))
                End If
            End If
            If n = 0 Then Return New String() {"0", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P019", "VALIDATION"), ""}
            Return New String() {"-1", If(strOprtn = "MC", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P001", "PROCESS"), strErrMsg), ""}
        End Function

        ''' <summary>Deletes the target of the branch.</summary>
        Public Function FnDelete(ByVal strUnqID As String, ByVal strTargetID As String, ByVal strBrID As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tTargetEnt WHERE TargetID = @p0 AND BrID = @p1", strTargetID, strBrID)
            Return New String() {If(n > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The target by TargetID and branch; business date, month and year do not narrow
        ''' it, as the screen resets the business date to today's.</summary>
        Public Function SelectEnty(ByVal strUnqID As String, ByVal strTargetID As String, ByVal strBrID As String, ByVal strBusnsDt As String, ByVal strMonth As String, ByVal strYear As String) As String()
            Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT " & TargetCols & " FROM INS_tTargetEnt WHERE TargetID = @p0 AND BrID = @p1", strTargetID, strBrID), "INS_tTargetEnt")
        End Function

        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strTargetID As String, ByVal strBrID As String, ByVal strBusnsDt As String, ByVal strMonth As String, ByVal strYear As String) As String()
            Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM INS_tTargetEnt WHERE TargetID = @p0 AND BrID = @p1", strTargetID, strBrID), "RECSTATUS")
        End Function

    End Class

End Namespace
