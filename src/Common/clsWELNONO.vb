Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN

Namespace DAL_WELNONO

    ''' <summary>
    ''' Business support of every screen: the lists that SYS_tListDef defines by purpose, the
    ''' record status of a screen's record, the connection string, and for the DALs the message
    ''' texts and whether an MC waits for a checker.
    ''' </summary>
    Public Class clsWELNONO

        Public Sub FuncInitComp()
        End Sub

        Public Function GetCnStr() As String
            Return DAComCon.GetCnStr()
        End Function

        ''' <summary>
        ''' Runs the list query of the purpose, with each value bound to the parameter that names
        ''' holds at the same position (p_MnuID gives @p_MnuID). An unknown purpose gives an empty
        ''' DataSet.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strKey As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colNames As Collection) As DataSet
            Dim ds As New DataSet("NewDataSet")
            Dim dtDef As DataTable = DAComCon.FnQuery(strKey, "SELECT SqlText FROM SYS_tListDef WHERE Purpose = @p0", strPurpose)
            If dtDef.Rows.Count = 0 Then Return ds
            Dim names As New List(Of String)
            Dim values As New List(Of Object)
            If colNames IsNot Nothing Then
                For i As Integer = 1 To colNames.Count
                    names.Add("@" & CStr(colNames(i)))
                    values.Add(colValues(i))
                Next
            End If
            Dim dt As DataTable = DAComCon.FnQueryNamed(strKey, CStr(dtDef.Rows(0)(0)), names, values)
            dt.TableName = strPurpose
            ds.Tables.Add(dt)
            Return ds
        End Function

        ''' <summary>
        ''' Sets evRecStatus for the record of the menu and key: "R" when its change was rejected,
        ''' "P" while one waits for a checker, "D" for a draft, else "A". A strBrId of SAM_tBrMst
        ''' narrows it to that branch's changes. blnFrmTbl and blnModTbl are accepted and not used.
        ''' </summary>
        Public Sub FnReturnRecStatusEnt(ByVal strKey As String, ByVal strLang As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByRef ColnEntVar() As Collection,
                                        ByVal strOprtn As String, ByVal strBrId As String, ByVal blnFrmTbl As String, ByVal blnModTbl As String)
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT Status FROM SYS_tUnAuth WHERE MnuId = @p0 AND KeyVal = @p1 " &
                "AND (BrId = @p2 OR @p2 NOT IN (SELECT BrID FROM SAM_tBrMst))", strMnuId, strKeyVal, If(strBrId, ""))
            Dim strStatus As String = "A"
            If dt.Rows.Count > 0 Then
                strStatus = CStr(dt.Rows(0)(0))
            ElseIf strOprtn = "G" Then
                strStatus = "D"
            End If
            Dim objGen As New clsWELNONOGEN
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", strStatus)
        End Sub

        ''' <summary>Adds the message of the id, in the session's language, to the messages.</summary>
        Public Shared Function FnMessage(ByVal strErrMsg As String, ByVal ColnEntVar() As Collection, ByVal strMsgId As String, ByVal strType As String) As String
            Return New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strErrMsg, strMsgId, strType,
                New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource(strMsgId, New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")
        End Function

        ''' <summary>
        ''' True for MC on a menu that needs a checker (SYS_tMenu.AuthReq): the DAL then keeps the
        ''' record's data and marks it changed (SendToEdit "Y", LstModBy, LstModDt), and A writes
        ''' the pending copy.
        ''' </summary>
        Public Shared Function FnMCWaitsForChecker(ByVal strKey As String, ByVal ColnEntVar() As Collection) As Boolean
            Dim objGen As New clsWELNONOGEN
            If objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "MC" Then Return False
            Return New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnChkApprv(strKey, objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "-1"
        End Function

    End Class

End Namespace
