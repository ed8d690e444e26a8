Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace BL_Insurance

    ''' <summary>Checks of the claim details screen.</summary>
    Public Class BL_ClaimDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Checks the claim of the screen's envelope XML; element 1 is the envelope's messages
        ''' with the check's message added. A control event (strCtrl given) checks its own field
        ''' only: TXTACCTID needs the account, else "0" and V002; then "-1". Otherwise the branch
        ''' and product, and for every operation but "N" the ClaimID, must be given, else "0" and
        ''' V002; then "1" when the claim exists, "-1" and P019 when it does not.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal XMLStr As String, Optional ByVal strCtrl As String = "", Optional ByVal strEventName As String = "") As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim objGen As New clsWELNONOGEN
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim row As DataRow = ds.Tables("INS_tClaimDetails").Rows(0)
            Dim strLang As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strCols() As String = {"BrID", "PrdID", "ClaimID"}
            If strCtrl <> "" Then
                strCols = If(UCase(strCtrl) = "TXTACCTID", {"AcctID"}, New String() {})
            ElseIf objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" Then
                strCols = {"BrID", "PrdID"}
            End If
            For Each strCol As String In strCols
                If CStr(row(strCol)) = "" Then
                    Dim strText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tClaimDetails", strCol),
                                                                          New StrManip().FNReadResource("V002", strLang, "MSG"))
                    Return New String() {"0", objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", strText), ""}
                End If
            Next
            If strCtrl <> "" Then Return New String() {"-1", strErrMsg, ""}
            If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tClaimDetails WHERE BrID = @p0 AND PrdID = @p1 AND ClaimID = @p2",
                                row("BrID"), row("PrdID"), row("ClaimID")).Rows.Count > 0 Then
                Return New String() {"1", strErrMsg, ""}
            End If
            Return New String() {"-1", objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "VALIDATION", New StrManip().FNReadResource("P019", strLang, "MSG")), ""}
        End Function

    End Class

End Namespace
