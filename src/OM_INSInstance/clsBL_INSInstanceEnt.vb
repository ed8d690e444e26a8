Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

''' <summary>Checks of the insurance instance entry screen. Each answers {"-1" or "0", the screen's
''' response XML with any message, ""}.</summary>
Public Class clsBL_INSInstanceEnt

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>Runs the check on the screen's DataSet and operation tag; a failed one adds the
    ''' message.</summary>
    Private Function FnCheck(ByVal XMLStr As String, ByVal fnValid As Func(Of DataSet, String, Boolean), ByVal strMsgId As String, ByVal strParam As String) As String()
        Dim objXMLMsg As New clsXMLMessage
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim strErrMsg As String = Nothing
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
        If fnValid(ds, New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")) Then Return New String() {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        Dim strText As String = New StrManip().FNReadResource(strMsgId, New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgId, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(strParam, strText), "")
        Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
    End Function

    ''' <summary>
    ''' For a new account ("N") there is nothing to check yet. Any other operation needs the account
    ''' of the screen's BrID, PrdID and AcctID to exist, else "0" and P019.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Return FnCheck(XMLStr,
            Function(ds, strOprtn)
                If strOprtn = "N" Then Return True
                Dim row As DataRow = ds.Tables("INS_tInstEnt").Rows(0)
                Return DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2",
                    row("BrID"), row("PrdID"), row("AcctID")).Rows.Count > 0
            End Function, "P019", "")
    End Function

    ''' <summary>"-1" when DEP_tAcctNominLnk.NominID names a stored nominee, else "0" and V002.</summary>
    Public Function FnNomineeIDValdn(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Return FnCheck(XMLStr,
            Function(ds, strOprtn) DAComCon.FnQuery(strUnqID, "SELECT 1 FROM DEP_tApplntNomneeDetl WHERE NominID = @p0",
                ds.Tables("DEP_tAcctNominLnk").Rows(0)("NominID")).Rows.Count > 0,
            "V002", clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tApplntNomneeDetl", "NominID"))
    End Function

End Class
