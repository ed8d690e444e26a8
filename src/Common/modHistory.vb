Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Whether a screen keeps history: the HistReq setting of its menu in SYS_tMenu. The screens that
''' call FnIsHistory unqualified find it here, in the root namespace.
''' </summary>
Public Module modHistory

    ''' <summary>"Y" when the menu's HistReq is 'Y', else "N". strScrId is accepted and not
    ''' used.</summary>
    Public Function FnIsHistory(ByVal strKey As String, ByVal strScrId As String, ByVal strMnuId As String) As String
        Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT 1 FROM SYS_tMenu WHERE MnuId = @p0 AND HistReq = 'Y'", strMnuId)
        Return If(dt.Rows.Count > 0, "Y", "N")
    End Function

End Module
