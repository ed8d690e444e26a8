Imports WELNONOFRW.FRW.TTDeveloper

Namespace FRW.TTSeqCreator

    ''' <summary>
    ''' Number sequences by purpose and branch ("" is one sequence for all branches), kept in
    ''' SYS_tSequence and started at 1 on first use. Both members answer XML whose first table's
    ''' row holds Value (and Changed).
    ''' </summary>
    Public Class DAComCon_SeqCreator

        Private Shared Function FnNext(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrId As String) As Long
            Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT NextValue FROM SYS_tSequence WHERE Purpose = @p0 AND BrId = @p1", strPurpose, If(strBrId, ""))
            If dt.Rows.Count = 0 Then Return 1
            Return CLng(dt.Rows(0)(0))
        End Function

        Private Shared Function FnResult(ByVal ParamArray cells() As String) As String
            Dim dt As New DataTable("SEQ")
            For i As Integer = 0 To cells.Length - 1 Step 2
                dt.Columns.Add(cells(i), GetType(String))
            Next
            Dim row As DataRow = dt.NewRow()
            For i As Integer = 0 To cells.Length - 1 Step 2
                row(cells(i)) = cells(i + 1)
            Next
            dt.Rows.Add(row)
            Dim ds As New DataSet("NewDataSet")
            ds.Tables.Add(dt)
            Return New StrManip().FnDSToXML(ds)
        End Function

        ''' <summary>The next value of the sequence, read without taking it.</summary>
        Public Function GetNextValue(ByVal strKey As String, ByVal strPurpose As String, ByVal strBrId As String) As String
            Return FnResult("Value", CStr(FnNext(strKey, strPurpose, strBrId)))
        End Function

        ''' <summary>
        ''' Takes a value: the shown strCurVal when it is still the next one (Changed "0"), else the
        ''' next one (Changed "1"). strFormat is accepted and not used.
        ''' </summary>
        Public Function SetNextValue(ByVal strKey As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strFormat As String, ByVal strBrId As String) As String
            Dim lngNext As Long = FnNext(strKey, strPurpose, strBrId)
            DAComCon.FnExecute(strKey, "INSERT INTO SYS_tSequence (Purpose, BrId, NextValue) VALUES (@p0, @p1, @p2) " &
                "ON CONFLICT (Purpose, BrId) DO UPDATE SET NextValue = excluded.NextValue", strPurpose, If(strBrId, ""), lngNext + 1)
            If strCurVal = CStr(lngNext) Then Return FnResult("Changed", "0", "Value", strCurVal)
            Return FnResult("Changed", "1", "Value", CStr(lngNext))
        End Function

    End Class

End Namespace
