Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BL_INSUR

    ''' <summary>Checks of the policy plan screen.</summary>
    Public Class clsBL_INSPolcyPlan

        ''' <summary>
        ''' Runs one database check of a policy plan per call, chosen by intChk, and answers its
        ''' status with the caller's message XML plus at most one new message. The column captions
        ''' in those messages are read from ScrXmlCaption through FnCaption.
        ''' </summary>
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' One check of a plan; element 1 is StrErrMsg with the check's message added.
        ''' 1: the plan strPolicyID exists: "-1" and V110, else "0" and P019.
        ''' 2: branch strVal1 is in SAM_tBrMst: "-1", else "0" and V002.
        ''' 3: product strVal2 is in INS_tPrdMst: "-1", else "0" and V002.
        ''' 4: another plan has branch strVal1, product strVal2 and GL head strVal3: "-1" and V111,
        ''' else "0".
        ''' </summary>
        Public Function FnChkPolicyDet(ByVal strKey As String, ByVal strPolicyID As String, ByVal strVal1 As String, ByVal strVal2 As String,
                                       ByVal strVal3 As String, ByVal intChk As Integer, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            ' Every branch of the Select assigns strStatus, so it is always set by the time of the
            ' return.
            Dim strStatus As String
            ' strMsgId stays Nothing when a check passes quietly (checks 2 and 3 found, or no
            ' clash in the last check), and then nothing is appended.
            Dim strMsgId As String = Nothing
            Dim strParams As String = ""
            Select Case intChk
                Case 1
                    If DAComCon.FnQuery(strKey, "SELECT 1 FROM INS_tPolicyPlanEnt WHERE PolicyID = @p0", strPolicyID).Rows.Count > 0 Then
                        strStatus = "-1" : strMsgId = "V110" : strParams = FnCaption("PolicyID") & "|" & strPolicyID
                    Else
                        strStatus = "0" : strMsgId = "P019"
                    End If
                Case 2, 3
                    ' One branch serves checks 2 and 3: intChk 2 looks up strVal1 as a branch, and
                    ' 3 looks up strVal2 as a product.
                    Dim strSql As String = If(intChk = 2, "SELECT 1 FROM SAM_tBrMst WHERE BrID = @p0", "SELECT 1 FROM INS_tPrdMst WHERE PrdID = @p0")
                    If DAComCon.FnQuery(strKey, strSql, If(intChk = 2, strVal1, strVal2)).Rows.Count > 0 Then
                        strStatus = "-1"
                    Else
                        strStatus = "0" : strMsgId = "V002" : strParams = FnCaption(If(intChk = 2, "BrID", "PrdID"))
                    End If
                ' Any intChk other than 1, 2 or 3 runs this duplicate check, not only 4.
                Case Else
                    ' PolicyID <> @p3 leaves the plan itself out, so a plan being modified does
                    ' not clash with its own row.
                    Dim dt As DataTable = DAComCon.FnQuery(strKey, "SELECT PolicyID FROM INS_tPolicyPlanEnt WHERE BrID = @p0 AND PrdID = @p1 AND GLHeadId = @p2 AND PolicyID <> @p3",
                                                           strVal1, strVal2, strVal3, strPolicyID)
                    If dt.Rows.Count > 0 Then
                        strStatus = "-1" : strMsgId = "V111"
                        ' The parameters are joined by "|": the captions of the three columns,
                        ' then the PolicyID of the first clashing row found.
                        strParams = FnCaption("BrID") & "|" & FnCaption("PrdID") & "|" & FnCaption("GLHeadId") & "|" & CStr(dt.Rows(0)(0))
                    Else
                        strStatus = "0"
                    End If
            End Select
            ' The message text is read in StrLang and filled with strParams before being added to
            ' StrErrMsg.
            If strMsgId IsNot Nothing Then
                StrErrMsg = New clsXMLMessage().FuncAppendMessage(StrErrMsg, strMsgId, "VALIDATION",
                    clsXMLMessage.FnAssgnMsgParam(strParams, New StrManip().FNReadResource(strMsgId, StrLang, "MSG")), "")
            End If
            Return New String() {strStatus, StrErrMsg, ""}
        End Function

        Private Function FnCaption(ByVal strColumn As String) As String
            Return clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tPolicyPlanEnt", strColumn)
        End Function

    End Class

End Namespace
