Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_Insurance

Namespace BRValidation

    ''' <summary>The business rule checked before a new claim is saved.</summary>
    Public Class ClsBRValidation

        ''' <summary>
        ''' Checks the screen's DataSet XML (no ev variables): the claim (INS_tClaimDetails) must be
        ''' on an insured account whose policy plan gives the policy labels, else "0" and V269.
        ''' "-1" when it is. The menu and operation are accepted and not used.
        ''' </summary>
        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXml As String, ByVal strOprtn As String, ByVal strUnqID As String, ByVal strLang As String) As String()
            Dim row As DataRow = New StrManip().FnXMLToDS(strXml).Tables("INS_tClaimDetails").Rows(0)
            If New DAL_ClaimDetls().FnSelLabelValues(strUnqID, CStr(row("BrID")), CStr(row("PrdID")), CStr(row("AcctID")))(0) = "-1" Then
                Return New String() {"-1", "", ""}
            End If
            Return New String() {"0", New clsXMLMessage().FuncAppendMessage(Nothing, "V269", "VALIDATION", New StrManip().FNReadResource("V269", strLang, "MSG")), ""}
        End Function

    End Class

End Namespace
