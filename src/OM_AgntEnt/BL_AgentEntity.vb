Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace BL_AgntEnt

    ''' <summary>Checks of the agent master screen.</summary>
    Public Class BL_AgentEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The branch of the new agent (INS_tAgentEnt.BrId) must be in the branch master: "-1",
        ''' else "0" and V002 on the branch. Element 1 is the screen's messages, not XML.
        ''' </summary>
        Public Function FnChkBranch(ByVal XMLStr As String, ByVal strUnqID As String) As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM SAM_tBrMst WHERE BrID = @p0", ds.Tables("INS_tAgentEnt").Rows(0)("BrId")).Rows.Count > 0 Then
                Return New String() {"-1", strErrMsg, ""}
            End If
            Dim strText As String = New StrManip().FNReadResource("V002", New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION",
                clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tAgentEnt", "BrId"), strText), "")
            Return New String() {"0", strErrMsg, ""}
        End Function

    End Class

End Namespace
