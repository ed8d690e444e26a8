Imports WELNONOFRW.FRW.TTDeveloper

Namespace FRW.TTUnAuthorized

    ''' <summary>
    ''' The maker-checker store. A change that waits for a checker is one row of SYS_tUnAuth, found
    ''' by menu, record key and branch (UnAuthID, the HDU_PK_ID, names it too), holding the screen XML in
    ''' XmlStr with status "P" (pending) or "R" (rejected). Whether a menu needs a checker is the
    ''' AuthReq setting of SYS_tMenu. Members answer {status, XML or ERRMSG, ...}.
    ''' </summary>
    Public Class TTUnAuthorized

        Private Shared Function FnRet(ByVal strStatus As String, Optional ByVal strXml As String = "") As String()
            Return New String() {strStatus, strXml, ""}
        End Function

        Private Shared Function FnXml(ByVal dt As DataTable) As String
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New StrManip().FnDSToXML(ds)
        End Function

        Private Const KeyWhere As String = " WHERE MnuId = @p0 AND KeyVal = @p1 AND BrId = @p2"

        Private Shared Function FnFind(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String) As DataTable
            Return DAComCon.FnQuery(strKey, "SELECT XmlStr, Status, UnAuthID, CrtdBy, LstModBy FROM SYS_tUnAuth" & KeyWhere, strMnuId, strKeyVal, If(strBrId, ""))
        End Function

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>"-1" when the menu needs a checker, "0" when not.</summary>
        Public Function FnChkApprv(ByVal strKey As String, ByVal strMnuId As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT 1 FROM SYS_tMenu WHERE MnuId = @p0 AND AuthReq = 'Y'", strMnuId)
            Return FnRet(If(dt.Rows.Count > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" and XML whose first cell, XmlStr, is the pending screen XML; "6" when the
        ''' change was rejected; "0" when there is none.</summary>
        Public Function FnFetchFrmUnAuth(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String) As String()
            Dim dt As DataTable = FnFind(strKey, strMnuId, strKeyVal, strBrId)
            If dt.Rows.Count = 0 Then Return FnRet("0")
            If CStr(dt.Rows(0)("Status")) = "R" Then Return FnRet("6")
            Return FnRet("-1", FnXml(dt))
        End Function

        ''' <summary>The same, found by its UnAuthID.</summary>
        Public Function FnGETUnAuth(ByVal strKey As String, ByVal strUnAuthId As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT XmlStr, MnuId, KeyVal, BrId, Status FROM SYS_tUnAuth WHERE UnAuthID = @p0", strUnAuthId)
            If dt.Rows.Count = 0 Then Return FnRet("0")
            Return FnRet("-1", FnXml(dt))
        End Function

        ''' <summary>"-1" when stored; "0" with E002 when the menu, key and branch have a change
        ''' already.</summary>
        Public Function FnInsertUnAuth(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String, ByVal strDescr As String, ByVal strUsrId As String, ByVal strDt As String, ByVal strXml As String) As String()
            If FnFind(strKey, strMnuId, strKeyVal, strBrId).Rows.Count > 0 Then Return FnFailed("E002")
            DAComCon.FnExecute(strKey, "INSERT INTO SYS_tUnAuth (MnuId, KeyVal, BrId, Descr, XmlStr, Status, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, 'P', @p5, @p6)",
                strMnuId, strKeyVal, If(strBrId, ""), strDescr, strXml, strUsrId, strDt)
            Return FnRet("-1")
        End Function

        ''' <summary>Replaces the change's XML and makes it pending again.</summary>
        Public Function FnUpdateUnAuth(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String, ByVal strDescr As String, ByVal strXml As String, ByVal strModBy As String, ByVal strModDt As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "UPDATE SYS_tUnAuth SET Descr = @p3, XmlStr = @p4, Status = 'P', LstModBy = @p5, LstModDt = @p6" & KeyWhere,
                strMnuId, strKeyVal, If(strBrId, ""), strDescr, strXml, strModBy, strModDt)
            Return If(n > 0, FnRet("-1"), FnFailed("E002"))
        End Function

        ''' <summary>
        ''' "1" and XML of XmlStr, LstApprvdBy and LstApprvdDt when the checker may approve; "2" when
        ''' nothing is pending, "3" when the checker made the change, "5" when it was rejected. The
        ''' entry stays until FnDeleteUnAuth.
        ''' </summary>
        Public Function FnApprove(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String, ByVal strUsrId As String, ByVal strDt As String) As String()
            Dim dt As DataTable = FnFind(strKey, strMnuId, strKeyVal, strBrId)
            If dt.Rows.Count = 0 Then Return FnRet("2")
            Dim row As DataRow = dt.Rows(0)
            If CStr(row("Status")) = "R" Then Return FnRet("5")
            Dim strMaker As String = If(CStr(row("LstModBy")) <> "", CStr(row("LstModBy")), CStr(row("CrtdBy")))
            If String.Equals(strMaker, strUsrId, StringComparison.OrdinalIgnoreCase) Then Return FnRet("3")
            Return FnRet("1", FnXml(DAComCon.FnQuery(strKey, "SELECT XmlStr, @p1 AS LstApprvdBy, @p2 AS LstApprvdDt FROM SYS_tUnAuth WHERE UnAuthID = @p0",
                row("UnAuthID"), strUsrId, strDt)))
        End Function

        ''' <summary>Marks the pending change rejected: "-1", or "0" when nothing is pending.</summary>
        Public Function FnReject(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "UPDATE SYS_tUnAuth SET Status = 'R'" & KeyWhere & " AND Status = 'P'", strMnuId, strKeyVal, If(strBrId, ""))
            Return FnRet(If(n > 0, "-1", "0"))
        End Function

        ''' <summary>Removes the change: "-1", or "0" when there was none.</summary>
        Public Function FnDeleteUnAuth(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String) As String()
            Dim n As Integer = DAComCon.FnExecute(strKey, "DELETE FROM SYS_tUnAuth" & KeyWhere, strMnuId, strKeyVal, If(strBrId, ""))
            Return FnRet(If(n > 0, "-1", "0"))
        End Function

        ''' <summary>Removes every change of the menu and key before the record is deleted; "-1"
        ''' also when there was none. The fourth argument is a language or a branch; a branch of
        ''' SAM_tBrMst narrows it to that branch's changes.</summary>
        Public Function FnDelUnAuthRecs(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strLangOrBr As String) As String()
            DAComCon.FnExecute(strKey, "DELETE FROM SYS_tUnAuth WHERE MnuId = @p0 AND KeyVal = @p1 AND (BrId = @p2 OR @p2 NOT IN (SELECT BrID FROM SAM_tBrMst))",
                strMnuId, strKeyVal, If(strLangOrBr, ""))
            Return FnRet("-1")
        End Function

        Private Shared Function FnFailed(ByVal strMsgId As String) As String()
            Dim objMsg As New FRW.TTXMLMessage.clsXMLMessage
            Return FnRet("0", objMsg.FuncAppendMessage(Nothing, strMsgId, "ERROR", New StrManip().FNReadResource(strMsgId, "en-US", "MSG")))
        End Function

    End Class

End Namespace
