Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_INSUR

    ''' <summary>Checks of the premium collection screen.</summary>
    Public Class clsBL_INSPremColnDetls

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Whether strValue is a known branch (types 1 and 11, SAM_tBrMst), product (2 and 22,
        ''' INS_tPrdMst) or GL head (3 and 33, SAM_tGLHead): "-1", else "0" and StrErrMsg with V002.
        ''' </summary>
        Public Function FnChk_BrdPrdAcct(ByVal strKey As String, ByVal strValue As String, ByVal StrErrMsg As String, ByVal StrLang As String,
                                         ByVal intType As Integer) As String()
            Dim strSql As String = "SELECT 1 FROM SAM_tGLHead WHERE GLHeadId = @p0"
            Dim strColumn As String = "GLHeadId"
            If intType Mod 10 = 1 Then strSql = "SELECT 1 FROM SAM_tBrMst WHERE BrID = @p0" : strColumn = "BrID"
            If intType Mod 10 = 2 Then strSql = "SELECT 1 FROM INS_tPrdMst WHERE PrdID = @p0" : strColumn = "PrdID"
            If DAComCon.FnQuery(strKey, strSql, strValue).Rows.Count > 0 Then Return New String() {"-1", StrErrMsg, ""}
            Return New String() {"0", FnAppend(StrErrMsg, "V002", FnCaption(strColumn), StrLang), ""}
        End Function

        ''' <summary>
        ''' Whether the collection of the branch, product and GL head on the date strDt exists: "-1"
        ''' and V110, else "0" and P019. A new collection stops on the first, a modify or view on
        ''' the second. strOprtn is accepted and not used.
        ''' </summary>
        Public Function FnChkBusnDt(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strGLHeadId As String,
                                    ByVal strDt As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal strOprtn As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tPremCollDet WHERE BrID = @p0 AND PrdID = @p1 AND GLHeadId = @p2 AND BusnsDt = @p3",
                                                   strBrID, strPrdID, strGLHeadId, strDt)
            If dt.Rows.Count > 0 Then Return New String() {"-1", FnAppend(StrErrMsg, "V110", FnCaption("BusnsDt") & "|" & strDt, StrLang), ""}
            Return New String() {"0", FnAppend(StrErrMsg, "P019", "", StrLang), ""}
        End Function

        Private Shared Function FnAppend(ByVal StrErrMsg As String, ByVal strMsgId As String, ByVal strParams As String, ByVal StrLang As String) As String
            Return New clsXMLMessage().FuncAppendMessage(StrErrMsg, strMsgId, "VALIDATION",
                clsXMLMessage.FnAssgnMsgParam(strParams, New StrManip().FNReadResource(strMsgId, StrLang, "MSG")), "")
        End Function

        Private Function FnCaption(ByVal strColumn As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tPremCollDet", strColumn)
        End Function

    End Class

End Namespace
