Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace BL_INS

    ''' <summary>Checks of the target entry screen.</summary>
    Public Class clsBL_INSTargetEnt

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' For a new target ("N") there is nothing to check yet. Any other operation needs the
        ''' target of the screen's TargetID and BrID to exist, else "0" and P019. Element 1 is the
        ''' screen's response XML.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim objGen As New clsWELNONOGEN
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim strStatus As String = "-1"
            If objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "N" Then
                Dim row As DataRow = ds.Tables("INS_tTargetEnt").Rows(0)
                If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tTargetEnt WHERE TargetID = @p0 AND BrID = @p1", row("TargetID"), row("BrID")).Rows.Count = 0 Then
                    strStatus = "0"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "VALIDATION",
                        New StrManip().FNReadResource("P019", objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")
                End If
            End If
            Return New String() {strStatus, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

    End Class

End Namespace
