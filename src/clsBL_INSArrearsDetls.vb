Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_INSUR

    ''' <summary>Checks of the arrears details screen. Each answers {status, StrErrMsg with the
    ''' check's message added, ""}.</summary>
    Public Class clsBL_INSArrearsDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The account strAcctId is in INS_tInstEnt: "-1", else "0" and V025.</summary>
        Public Function FnChkAcctIdExst(ByVal strKey As String, ByVal strAcctId As String, ByVal StrLang As String, ByVal StrErrMsg As String) As String()
            If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tInstEnt WHERE AcctID = @p0", strAcctId).Rows.Count > 0 Then
                Return New String() {"-1", StrErrMsg, ""}
            End If
            Return New String() {"0", FnAppend(StrErrMsg, "V025", FnCaption("AcctID"), StrLang), ""}
        End Function

        ''' <summary>
        ''' strValue is a branch of SAM_tBrMst (intType 1), a product of INS_tPrdMst (2) or an
        ''' account of INS_tInstEnt (3): "-1", else "0" and V002.
        ''' </summary>
        Public Function FnChk_BrdPrdAcct(ByVal strKey As String, ByVal strValue As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal intType As Integer) As String()
            Dim strSql As String = "SELECT 1 FROM INS_tInstEnt WHERE AcctID = @p0"
            Dim strColumn As String = "AcctID"
            If intType = 1 Then
                strSql = "SELECT 1 FROM SAM_tBrMst WHERE BrID = @p0" : strColumn = "BrID"
            ElseIf intType = 2 Then
                strSql = "SELECT 1 FROM INS_tPrdMst WHERE PrdID = @p0" : strColumn = "PrdID"
            End If
            If DAComCon.FnQuery(strKey, strSql, strValue).Rows.Count > 0 Then Return New String() {"-1", StrErrMsg, ""}
            Return New String() {"0", FnAppend(StrErrMsg, "V002", FnCaption(strColumn), StrLang), ""}
        End Function

        ''' <summary>
        ''' An arrears entry for the policy reference strRefPolId exists: "-1" and V110 (new entries
        ''' stop on it), else "0" and P019 (modify and view stop on it).
        ''' </summary>
        Public Function FnChkPolcyNo(ByVal strKey As String, ByVal strRefPolId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tArrearDetails WHERE RefPolID = @p0", strRefPolId).Rows.Count > 0 Then
                Return New String() {"-1", FnAppend(StrErrMsg, "V110", FnCaption("RefPolID") & "|" & strRefPolId, StrLang), ""}
            End If
            Return New String() {"0", FnAppend(StrErrMsg, "P019", "", StrLang), ""}
        End Function

        Private Shared Function FnAppend(ByVal StrErrMsg As String, ByVal strMsgId As String, ByVal strParams As String, ByVal StrLang As String) As String
            Return New clsXMLMessage().FuncAppendMessage(StrErrMsg, strMsgId, "VALIDATION",
                clsXMLMessage.FnAssgnMsgParam(strParams, New StrManip().FNReadResource(strMsgId, StrLang, "MSG")), "")
        End Function

        Private Function FnCaption(ByVal strColumn As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tArrearDetails", strColumn)
        End Function

    End Class

End Namespace
