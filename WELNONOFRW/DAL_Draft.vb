Imports WELNONOFRW.FRW.TTDeveloper

Namespace FRW.TTDraft

    ''' <summary>
    ''' Drafts of screens, kept in SYS_tDraft by menu, record key and branch; the generated DraftID
    ''' is the HDU_PK_ID that opens one. Each member answers {status, XML or message, id}: "-1"
    ''' when it did its work, "0" when not.
    ''' </summary>
    Public Class DAL_Draft

        Private Shared Function FnStatus(ByVal blnDone As Boolean, Optional ByVal strXml As String = "", Optional ByVal strId As String = "") As String()
            Return New String() {If(blnDone, "-1", "0"), strXml, strId}
        End Function

        Public Function FnInsertDraft(ByVal strKey As String, ByVal strMnuId As String, ByVal strKeyVal As String, ByVal strBrId As String, ByVal strDescr As String, ByVal strXml As String, ByVal strUsrId As String, ByVal strDt As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "INSERT INTO SYS_tDraft (MnuId, KeyVal, BrId, Descr, relatedata, CrtdBy, CrtdDt) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING DraftID", strMnuId, strKeyVal, strBrId, strDescr, strXml, strUsrId, strDt)
            Return FnStatus(True, "", CStr(dt.Rows(0)(0)))
        End Function

        Public Function FnUpdateDraft(ByVal strKey As String, ByVal strDraftId As String, ByVal strDescr As String, ByVal strXml As String, ByVal strUsrId As String, ByVal strDt As String) As String()
            Return FnStatus(DAComCon.FnExecute(strKey, "UPDATE SYS_tDraft SET Descr = @p1, relatedata = @p2, LstModBy = @p3, LstModDt = @p4 WHERE DraftID = @p0",
                strDraftId, strDescr, strXml, strUsrId, strDt) > 0, "", strDraftId)
        End Function

        ''' <summary>"-1" and XML whose first cell, relatedata, is the stored screen XML.</summary>
        Public Function FnGetDraft(ByVal strKey As String, ByVal strDraftId As String) As String()
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT relatedata, MnuId, KeyVal, BrId, Descr FROM SYS_tDraft WHERE DraftID = @p0", strDraftId)
            If dt.Rows.Count = 0 Then Return FnStatus(False)
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return FnStatus(True, New StrManip().FnDSToXML(ds), strDraftId)
        End Function

        Public Function FnDeleteDraft(ByVal strKey As String, ByVal strDraftId As String) As String()
            Return FnStatus(DAComCon.FnExecute(strKey, "DELETE FROM SYS_tDraft WHERE DraftID = @p0", strDraftId) > 0, "", strDraftId)
        End Function

    End Class

End Namespace
