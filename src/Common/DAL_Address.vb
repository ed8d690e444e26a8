Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' The address book of customers, nominees and agents: SAM_tAddDetl rows by purpose (CUS, NOM, ...,
''' without regard to case), owner ID and sub ID, and every saved version of a row in
''' SAM_tAddDetl_H. Members answer {status, XML, ""}: "-1" found or saved, "0" not.
''' </summary>
Public Class DAL_Address

    Private Const AddCols As String = "PURPOSE, ID, SUBID, STATUS, ADDR1, ADDR2, CITY, PINCODE, PHONE"

    Private Shared Function FnFound(ByVal dt As DataTable) As String()
        If dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
        dt.TableName = "SAM_tAddDetl"
        Dim ds As New DataSet("NewDataSet")
        ds.Tables.Add(dt)
        Return New String() {"-1", New StrManip().FnDSToXML(ds), ""}
    End Function

    ''' <summary>The owner's addresses of the purpose.</summary>
    Public Function FuncFetchAddDetail(ByVal strKey As String, ByVal strOwnerId As String, ByVal strPurpose As String, ByVal strSubId As String) As String()
        Return FnFound(DAComCon.FnQuery(strKey, "SELECT " & AddCols & " FROM SAM_tAddDetl WHERE ID = @p0 AND PURPOSE = @p1 ORDER BY SUBID", strOwnerId, strPurpose))
    End Function

    ''' <summary>Every saved version of the owner's addresses of the purpose, oldest first.</summary>
    Public Function FuncFetchAddDetail_H(ByVal strKey As String, ByVal strOwnerId As String, ByVal strPurpose As String, ByVal strSubId As String) As String()
        Return FnFound(DAComCon.FnQuery(strKey, "SELECT " & AddCols & " FROM SAM_tAddDetl_H WHERE ID = @p0 AND PURPOSE = @p1 ORDER BY HistID", strOwnerId, strPurpose))
    End Function

    ''' <summary>The one address of the owner, purpose and sub ID.</summary>
    Public Function FuncViewAddDetail(ByVal strKey As String, ByVal strOwnerId As String, ByVal strPurpose As String, ByVal strSubId As String) As String()
        Return FnFound(DAComCon.FnQuery(strKey, "SELECT " & AddCols & " FROM SAM_tAddDetl WHERE ID = @p0 AND PURPOSE = @p1 AND SUBID = @p2", strOwnerId, strPurpose, strSubId))
    End Function

    ''' <summary>
    ''' Saves each row of the attribute XML: a row without ID belongs to strOwnerId, one without
    ''' SUBID takes the owner's next; an existing address is updated, a new one inserted, and the
    ''' version is kept in the history.
    ''' </summary>
    Public Function FuncSetToDB(ByVal strKey As String, ByVal strXml As String, ByVal strOwnerId As String, ByVal strArg As String) As String()
        Dim ds As DataSet = New StrManip().FnXMLToDS(strXml, "")
        If ds.Tables.Count = 0 Then Return New String() {"-1", "", ""}
        Dim dt As DataTable = ds.Tables(0)
        For Each strCol As String In {"PURPOSE", "ID", "SUBID"}
            If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol, GetType(String))
        Next
        For Each row As DataRow In dt.Rows
            If IsDBNull(row("ID")) OrElse CStr(row("ID")) = "" Then row("ID") = strOwnerId
            If IsDBNull(row("SUBID")) OrElse CStr(row("SUBID")) = "" Then
                row("SUBID") = DAComCon.FnQuery(strKey, "SELECT IFNULL(MAX(CAST(SUBID AS INTEGER)), 0) + 1 FROM SAM_tAddDetl WHERE ID = @p0 AND PURPOSE = @p1", row("ID"), row("PURPOSE")).Rows(0)(0)
            End If
            If DAComCon.FnUpdateRow(strKey, "SAM_tAddDetl", row, "PURPOSE", "ID", "SUBID") = 0 Then
                DAComCon.FnInsertRow(strKey, "SAM_tAddDetl", row)
            End If
            DAComCon.FnInsertRow(strKey, "SAM_tAddDetl_H", row)
        Next
        Return New String() {"-1", "", ""}
    End Function

End Class
