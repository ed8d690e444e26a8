Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

''' <summary>
''' INS_tInstEnt, keyed by BrID, PrdID and AcctID, with its nominees (DEP_tApplntNomneeDetl)
''' linked through DEP_tAcctNominLnk; also the customer master and the menu's product. The writes
''' take the screen's envelope XML, whose nominee grid is TBLCONTROL.NomineeDetails_GrdXml, and
''' answer {status, the envelope's messages, AcctID}.
''' </summary>
Public Class clsDAL_INSInstanceEnt

    Private Const InstCols As String = "BrID, InsStDt, CusID, CusBrID, AcctID, AcctLName, PrdID"
    Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2"

    Private Shared Function FnXml(ByVal ParamArray tables() As DataTable) As String
        Dim ds As New DataSet("NewDataSet")
        ds.Tables.AddRange(tables)
        Return New StrManip().FnDSToXML(ds)
    End Function

    Private Shared Function FnFound(ByVal dt As DataTable, ByVal strTable As String) As String()
        If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
        dt.TableName = strTable
        Return New String() {"-1", FnXml(dt), ""}
    End Function

    Private Shared Function FnParse(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef strErrMsg As String) As DataSet
        Dim ds As DataSet = Nothing
        Call New clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
        Return ds
    End Function

    ''' <summary>Stores the grid's nominees (a known NominID is updated, a new one inserted) and
    ''' makes them the account's nominees.</summary>
    Private Shared Sub FnSaveNominees(ByVal strUnqID As String, ByVal ds As DataSet, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String)
        DAComCon.FnExecute(strUnqID, "DELETE FROM DEP_tAcctNominLnk" & KeyWhere, strBrID, strPrdID, strAcctID)
        Dim dsGrid As DataSet = New StrManip().FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml")), "")
        If dsGrid.Tables.Count = 0 Then Return
        For Each row As DataRow In dsGrid.Tables(0).Rows
            If DAComCon.FnUpdateRow(strUnqID, "DEP_tApplntNomneeDetl", row, "NominID") = 0 Then
                DAComCon.FnInsertRow(strUnqID, "DEP_tApplntNomneeDetl", row)
            End If
            DAComCon.FnExecute(strUnqID, "INSERT INTO DEP_tAcctNominLnk (BrID, PrdID, AcctID, NominID) VALUES (@p0, @p1, @p2, @p3)",
                strBrID, strPrdID, strAcctID, row("NominID"))
        Next
    End Sub

    ''' <summary>The customer's branch, or "0" when the branch has no such customer.</summary>
    Public Function FnChkCusID(ByVal strUnqID As String, ByVal strCusBrID As String, ByVal strCusID As String) As String
        Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT CusBrID FROM SAM_tCusMst WHERE CusBrID = @p0 AND CusID = @p1", strCusBrID, strCusID)
        Return If(dt.Rows.Count = 0, "0", CStr(dt.Rows(0)(0)))
    End Function

    Public Function FnSelFrmCustmr(ByVal strUnqID As String, ByVal strCusBrID As String, ByVal strCusID As String) As String()
        Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT CusBrID, CusID, Title, Initial, LName FROM SAM_tCusMst WHERE CusBrID = @p0 AND CusID = @p1",
            strCusBrID, strCusID), "SAM_tCusMst")
    End Function

    Public Function FnSelFrmNominee(ByVal strUnqID As String, ByVal strNominID As String) As String()
        Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT NominID, Title, Initial, ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = @p0",
            strNominID), "DEP_tApplntNomneeDetl")
    End Function

    ''' <summary>The product of the menu (SYS_tMenu.PrdID).</summary>
    Public Function FnGetPrdID(ByVal strUnqID As String, ByVal strMnuID As String) As String()
        Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT PrdID FROM SYS_tMenu WHERE MnuId = @p0", strMnuID), "SYS_tMenu")
    End Function

    ''' <summary>
    ''' The account as table INS_tInstEnt and, when it has any, its nominees as table
    ''' DEP_tApplntNomneeDetl with IfExist "Y". The customer ID and screen do not narrow it.
    ''' </summary>
    Public Function SelectEnty(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCusID As String, ByVal strScrId As String) As String()
        Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT " & InstCols & " FROM INS_tInstEnt" & KeyWhere, strBrID, strPrdID, strAcctID)
        If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
        dt.TableName = "INS_tInstEnt"
        Dim dtNomin As DataTable = DAComCon.FnQuery(strUnqID, "SELECT n.NominID, n.BrId_SAM_tBrMst, n.Title, n.Initial, n.ApplnLName, 'Y' AS IfExist, '' AS GrdRecStatus " &
            "FROM DEP_tAcctNominLnk l JOIN DEP_tApplntNomneeDetl n ON n.NominID = l.NominID " &
            "WHERE l.BrID = @p0 AND l.PrdID = @p1 AND l.AcctID = @p2 ORDER BY CAST(n.NominID AS INTEGER)", strBrID, strPrdID, strAcctID)
        dtNomin.TableName = "DEP_tApplntNomneeDetl"
        Return New String() {"-1", FnXml(dt, dtNomin), ""}
    End Function

    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return FnFound(DAComCon.FnQuery(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM INS_tInstEnt" & KeyWhere, strBrID, strPrdID, strAcctID), "RECSTATUS")
    End Function

    ''' <summary>Element 1 is "-1" when the nominee is stored, else "0".</summary>
    Public Function chkNomneID(ByVal strUnqID As String, ByVal strNominID As String) As String()
        Dim dt As DataTable = DAComCon.FnQuery(strUnqID, "SELECT 1 FROM DEP_tApplntNomneeDetl WHERE NominID = @p0", strNominID)
        Return New String() {"-1", If(dt.Rows.Count > 0, "-1", "0"), ""}
    End Function

    ''' <summary>Inserts the account, with the audit columns it carries, and its nominees; P006.</summary>
    Public Function FnsInsINSInstanceEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strCusID As String, ByVal strBrID As String, ByVal strPrdID As String,
                                         ByVal strAcctID As String, ByVal strScrId As String, ByVal strTableName As String, ByVal blnAllowOverride As Boolean, ByVal strCusBrID As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim strErrMsg As String = Nothing
        Dim ds As DataSet = FnParse(strXml, ColnEntVar, strErrMsg)
        DAComCon.FnInsertRow(strUnqID, "INS_tInstEnt", ds.Tables("INS_tInstEnt").Rows(0))
        FnSaveNominees(strUnqID, ds, strBrID, strPrdID, strAcctID)
        Return New String() {"-1", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P006", "PROCESS"), strAcctID}
    End Function

    ''' <summary>
    ''' By the operation tag: "R" marks the account rejected; "D" deletes it with its nominee
    ''' links; "A" writes the approved account and nominees and marks it approved; "MC" writes the
    ''' modified account and nominees with P001, or, when the menu needs a checker, only marks the
    ''' account changed. "0" and P019 when there is no such account. Reject and
    ''' delete pass their override flag where the others pass the customer's branch.
    ''' </summary>
    Public Function FnsUpdINSInstanceEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strCusID As String, ByVal strBrID As String, ByVal strPrdID As String,
                                         ByVal strAcctID As String, ByVal strScrId As String, ByVal strTableName As String, ByVal strCusBrID As String, ByVal blnAllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim strErrMsg As String = Nothing
        Dim ds As DataSet = FnParse(strXml, ColnEntVar, strErrMsg)
        Dim strOprtn As String = New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        Dim n As Integer
        Select Case strOprtn
            Case "R"
                n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tInstEnt SET Reject = 'Y'" & KeyWhere, strBrID, strPrdID, strAcctID)
            Case "D"
                DAComCon.FnExecute(strUnqID, "DELETE FROM DEP_tAcctNominLnk" & KeyWhere, strBrID, strPrdID, strAcctID)
                n = DAComCon.FnExecute(strUnqID, "DELETE FROM INS_tInstEnt" & KeyWhere, strBrID, strPrdID, strAcctID)
            Case Else
                If DAL_WELNONO.clsWELNONO.FnMCWaitsForChecker(strUnqID, ColnEntVar) Then
                    Dim row As DataRow = ds.Tables("INS_tInstEnt").Rows(0)
                    n = DAComCon.FnExecute(strUnqID, "UPDATE INS_tInstEnt SET SendToEdit = 'Y', LstModBy = @p3, LstModDt = @p4" & KeyWhere,
                        strBrID, strPrdID, strAcctID, row("LSTMODBY"), row("LSTMODDT"))
                    Exit Select
                End If
                n = DAComCon.FnUpdateRow(strUnqID, "INS_tInstEnt", ds.Tables("INS_tInstEnt").Rows(0), "BrID", "PrdID", "AcctID")
                If n > 0 Then FnSaveNominees(strUnqID, ds, strBrID, strPrdID, strAcctID)
                If strOprtn = "A" Then
                    DAComCon.FnExecute(strUnqID, "UPDATE INS_tInstEnt SET Approve = 'Y', Reject = 'N'" & KeyWhere, strBrID, strPrdID, strAcctID)
                End If
        End Select
        If n = 0 Then Return New String() {"0", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P019", "VALIDATION"), strAcctID}
        Return New String() {"-1", If(strOprtn = "MC", DAL_WELNONO.clsWELNONO.FnMessage(strErrMsg, ColnEntVar, "P001", "PROCESS"), strErrMsg), strAcctID}
    End Function

End Class
