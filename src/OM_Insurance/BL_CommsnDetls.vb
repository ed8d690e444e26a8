Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace BL_Insurance

    ''' <summary>Checks of the commission details screen. Each answers {status, XML, ""}.</summary>
    Public Class BL_CommsnDetls

        ''' <summary>
        ''' Schema handed to FuncGetXMLString when each check parses the screen's envelope XML.
        ''' </summary>
        Public Property ScrXmlSchema As String
        ''' <summary>
        ''' Caption source used to name InsCmpID in the V002 message text.
        ''' </summary>
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" when the screen's InsCmpID is in INS_tInsCmpMst, else "0" with V002;
        ''' element 1 is the screen's response XML.</summary>
        Public Function FnIsCmpIDValid(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim strErrMsg As String = Nothing
            ' Fills ColnEntVar, ds and strErrMsg from the envelope; ds must carry an
            ' INS_tCommDetails table with at least one row for the lookup below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim strStatus As String = "-1"
            ' No matching company row means failure; the status starts at "-1" and only this
            ' branch lowers it to "0".
            If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tInsCmpMst WHERE InsCmpID = @p0", ds.Tables("INS_tCommDetails").Rows(0)("InsCmpID")).Rows.Count = 0 Then
                strStatus = "0"
                strErrMsg = FnAddMsg(objXMLMsg, strErrMsg, ColnEntVar, "V002", clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tCommDetails", "InsCmpID"))
            End If
            ' The response XML is rebuilt from the parsed envelope, DataSet and messages whether
            ' the check passed or failed.
            Return New String() {strStatus, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

        ''' <summary>
        ''' For a new entry ("N") the key BrID|PrdID|BusnsDt|InsCmpID must be neither stored nor
        ''' waiting for a checker: "-1", else "0" with V318. Other operations pass. Element 1 is the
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
            ' Only a new entry is checked; every other operation tag keeps "-1" and adds no
            ' message.
            If objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" Then
                Dim row As DataRow = ds.Tables("INS_tCommDetails").Rows(0)
                ' Joins the four key fields with "|" in this order, e.g. B, P, D and C give
                ' "B|P|D|C"; SYS_tUnAuth.KeyVal is matched against this exact string.
                Dim strKey As String = row("BrID") & "|" & row("PrdID") & "|" & row("BusnsDt") & "|" & row("InsCmpID")
                ' The UNION returns a row when the key is already stored or a pending entry of the
                ' same menu holds it, so either case fails the check.
                If DAComCon.FnQuery(strUnqID, "SELECT 1 FROM INS_tCommDetails WHERE BrID = @p0 AND PrdID = @p1 AND BusnsDt = @p2 AND InsCmpID = @p3 " &
                        "UNION SELECT 1 FROM SYS_tUnAuth WHERE MnuId = @p4 AND KeyVal = @p5",
                        row("BrID"), row("PrdID"), row("BusnsDt"), row("InsCmpID"), objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), strKey).Rows.Count > 0 Then
                    strStatus = "0"
                    ' V318 gets two parameters, company then business date, joined by "|".
                    strErrMsg = FnAddMsg(objXMLMsg, strErrMsg, ColnEntVar, "V318", row("InsCmpID") & "|" & row("BusnsDt"))
                End If
            End If
            Return New String() {strStatus, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

        ''' <summary>The account event has no check of its own: "-1" and no message.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
            ' Neither parses the XML nor touches data; element 1 is an empty ERRMSG element.
            Return New String() {"-1", "<ERRMSG></ERRMSG>", ""}
        End Function

        ''' <summary>
        ''' Reads the message text in the user's browser language, fills strParams into it, and
        ''' returns strErrMsg with it appended as a VALIDATION message.
        ''' </summary>
        Private Shared Function FnAddMsg(ByVal objXMLMsg As clsXMLMessage, ByVal strErrMsg As String, ByVal ColnEntVar() As Collection, ByVal strMsgId As String, ByVal strParams As String) As String
            Dim strLang As String = New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Return objXMLMsg.FuncAppendMessage(strErrMsg, strMsgId, "VALIDATION",
                clsXMLMessage.FnAssgnMsgParam(strParams, New StrManip().FNReadResource(strMsgId, strLang, "MSG")), "")
        End Function

    End Class

End Namespace
