' Serves a policy plan screen. The main entry points parse an XML request into a header collection
' and a DataSet, open a connection keyed by header values, and work through the business layer,
' the data layer and the unauthorized-copy component. They return a string array with a status
' code in slot 0 and reply XML in slot 1. FnFetchFrmDB loads data by operation tag, FnDeleteFrmDB
' deletes inside one transaction, and FnSetToDB runs saves, rejects and approvals inside one
' transaction by handing off to FnInsert, FnUpdate, FnReject or FnApprove. Those four read
' instance fields that FnSetToDB sets first, such as UniqueId, Detailds and the user, menu, screen
' and branch IDs, so on an instance they must only run after it. Messages build up in StrErrMsg,
' which all methods share.
Option Strict Off

Imports System
Imports WELNONO.WELNONOGEN
Imports WELNONO.BL_INSUR
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_INSUR
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataTypes
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataDef
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator


Partial Public Class OM_INSPolcyPlan

#Region "Variables"

    ''' <summary>
    ''' Reply message text shared by every method on this instance. It starts as an empty ERRMSG
    ''' element and is only ever appended to with FuncAppendMessage or replaced by text taken from a
    ''' returned slot 1. Nothing here resets it, so a reused instance keeps earlier messages unless
    ''' a path replaces them.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private StrMsgId As String
    Private strPKID As String
    Private StrMnuId As String
    Private StrScrId As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private StrBrId As String
    Private Operation As String
    Private UniqueId As String
    Private ConStr As String
    Private StrLang As String
    Private XMLString As String
    Private ErrorFlag As String
    ''' <summary>
    ''' Result array of FnSetToDB, indexes 0 to 2: slot 0 holds the status code and slot 1 the reply
    ''' XML. Each FnChkPolicyDet call replaces the whole array with the array it returns.
    ''' </summary>
    Private ReturnString() As String = New String(2) {}
    Dim ds As DataSet
    Dim dsobj As DataSet
    Dim dsRtn As DataSet
    Private Detailds As New DataSet
    Private ColnEntVar() As Collection
    Private HeaderCol() As Collection
    ''' <summary>
    ''' Returned by FnInitPage and by the Case Else of FnFetchFrmDB. The Case Else sets only slot 1,
    ''' so slot 0 is whatever FnInitPage or FnSetToDB last stored on this instance (both store
    ''' "-1"), or Nothing if neither ran.
    ''' </summary>
    Private StrRet() As String = New String(2) {}
    ''' <summary>
    ''' Key of the connection used for sequence lookups in FnFetchFrmDB and FnSetToDB. In this class
    ''' it is assigned only by FnRtnListItem, from user ID, menu ID and date-time in that order.
    ''' </summary>
    Private strUnqID As String
    Private strConn As String
    Private strOPRTN As String
    Private strLclRet() As String = New String(2) {}
    Dim _XMLSchema As String
    Private dsOM As DataSet
    Private strScrMVal As String
    Private strPolicyID As String
    Private strUsrID As String
    Private strLogDt As String
#End Region

#Region "Declarations"
    ''' <summary>
    ''' FuncGetXMLString parses a request into a header collection plus a DataSet, and
    ''' FuncSetXMLString serializes a collection, a DataSet and the message text back into reply
    ''' XML.
    ''' </summary>
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private ObjBL As New BL_INSUR.clsBL_INSPolcyPlan
    Private ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New DAL_WELNONO.clsWELNONO
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objDAL As New DAL_INSUR.clsDAL_INSPolcyPlan
    Private objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objthedll and objTTDepr are both StrManip instances; both convert XML to DataSets here, and
    ''' objthedll also serializes DataSets and reads resource messages.
    ''' </summary>
    Private objthedll As New StrManip
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#End Region

#Region "Properties"

    Public Property ScrXmlSchema() As String
        Get
            Return (_ScrXmlSchema)
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return (_ScrXmlCaption)
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

#End Region

#Region "Public Functions"

    'Function to fetch data from Database
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' Serves the screen's fetches by operation tag. N prepares a new record with a fresh ID,
        ' and M loads a record for modification, preferring a pending unauthorized copy. U loads
        ' the unauthorized copy, and V loads the saved record for viewing. Most error paths return
        ' "0" in slot 0 with the message inside the reply XML.
        Dim objclsBSy As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim dsAL As New DataSet
        Dim ObjTrx As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim ObjDATxn1 As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim ReturnStringA(2) As String
        Dim strPrimaryKey As String
        Dim strMenuID As String
        Dim strUserID As String
        Dim strLoginDt As String
        Dim strDate As String
        Dim strBranchID As String
        Dim strConStr As String
        Dim strPKValue As String
        Dim strUniqueID As String
        Dim ArrStrPK() As String = New String(2) {}
        Dim ArrStrPK2() As String = New String(2) {}
        Dim ReturnStringTT() As String = New String(2) {}


        Try
            ' The message is parsed twice. This parse fills ColnEntVar and dsRtn, which only the
            ' Case Else reply uses; the second parse fills HeaderCol and ds, which every other
            ' case works on.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strConStr = objBConfg.GetCnStr
            ' Opens the connection keyed by strUnqID that FnGenID uses in case "N"; the Finally
            ' closes it along with the main one.
            objDATxn.FuncCreateConnection(strUnqID, strConStr)
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' HDU_PK_ID from TBLCONTROLDEF is read only by case "U", as the key passed to
            ' FnGETUnAuth.
            strPKValue = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strMenuID = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUserID = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLoginDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            strBranchID = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            strDate = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Connection key: menu ID, user ID and date-time concatenated. For menu "M10", user
            ' "ADMIN" and date-time "T5" it is "M10ADMINT5". FnDeleteFrmDB and FnCallFrmUIEvent
            ' build it in the same order, while FnSetToDB starts with the screen ID.
            strUniqueID = strMenuID & strUserID & strDate
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(strUniqueID, strConStr)
            ' objAuth is initialised here, before the FnFetchFrmUnAuth and FnGETUnAuth calls
            ' below.
            objAuth.FuncInitComp()
            ' Column 0 of the first plan row is the record key; strPrimaryKey and strPolicyID both
            ' start from it.
            strPrimaryKey = ds.Tables("INS_tPolicyPlanEnt").Rows(0)(0)
            strPolicyID = ds.Tables("INS_tPolicyPlanEnt").Rows(0)(0)
            ' The header branch ID goes into TBLCONTROL, so replies built from this ds, or from a
            ' copy of its TBLCONTROL, carry it.
            ds.Tables("TBLCONTROL").Rows(0)("OprBrdID") = strBranchID

            ' The business object needs the caption and schema before FnChkPolicyDet runs in cases
            ' M and V.
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            Select Case strOPRTN
                Case "N"
                    ' A new value from the POLCYPLN sequence replaces PolicyID and becomes the key
                    ' for the status lookup. On save, FnSetToDB compares PolicyID with the
                    ' sequence again and only then claims the value through FnSetID.
                    strPolicyID = FnGenID(strUnqID, "POLCYPLN")
                    ds.Tables("INS_tPolicyPlanEnt").Rows(0)("PolicyID") = strPolicyID
                    strPrimaryKey = strPolicyID
                    ' If the lookup returns "-1" and its XML holds rows, the result is status "0"
                    ' with message P010, so an existing record counts as the error here. A lookup
                    ' returning "-1" with no rows, or any other code, gives status "-1".
                    ArrStrPK = objDAL.FuncGetHeadStatus(strUniqueID, strPrimaryKey, False)
                    If ArrStrPK(0) = "-1" Then
                        ' ds is replaced by the lookup result, so in both inner branches the reply
                        ' is built from that result rather than the incoming message. Only the
                        ' outer Else replies with the incoming data.
                        ds = objthedll.FnXMLToDS(ArrStrPK(1), "")
                        If (ds.Tables(0).Rows.Count) <> 0 Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", StrLang, "MSG"), "")
                            ReturnStringTT(1) = StrErrMsg
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                            ReturnStringTT(0) = "0"
                        Else
                            ReturnStringTT(0) = "-1"
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    Else
                        ReturnStringTT(0) = "-1"
                        ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                    Return ReturnStringTT

                Case "M"
                    ' Mode 1 check on columns 1 to 3 of the first plan row. A "0" answer stops the
                    ' fetch, and its slot 1 becomes the message; case V runs the same check.
                    ReturnStringTT = ObjBL.FnChkPolicyDet(strUniqueID, strPrimaryKey, ds.Tables("INS_tPolicyPlanEnt").Rows(0)(1), _
                                                          ds.Tables("INS_tPolicyPlanEnt").Rows(0)(2), _
                                                          ds.Tables("INS_tPolicyPlanEnt").Rows(0)(3), 1, StrErrMsg, StrLang)

                    If ReturnStringTT(0) = "0" Then
                        StrErrMsg = ReturnStringTT(1)
                        ReturnStringTT(0) = "0"
                        ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    Else
                        ' The whole result array is replaced by the unauthorized-copy lookup, so
                        ' its code drives the branches below. "6" gives message P009 and is
                        ' returned as the status, any code other than "0" means a copy exists and
                        ' is loaded, and "0" falls back to the saved record.
                        ReturnStringTT = objAuth.FnFetchFrmUnAuth(strUniqueID, strMenuID, strPrimaryKey, strBranchID)
                        If ReturnStringTT(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang, "MSG"), "")
                            ReturnStringTT(1) = StrErrMsg
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        ElseIf ReturnStringTT(0) <> "0" Then
                            ' Audit values from the saved record are copied into the header before
                            ' the reply is built from the unauthorized copy. LstModBy and LstModDt
                            ' are first added as new columns holding the current user and login
                            ' date.
                            ArrStrPK = objDAL.FuncGetHeadStatus(strUniqueID, strPrimaryKey, False)
                            If ArrStrPK(0) = "-1" Then
                                dsAL = objthedll.FnXMLToDS(ArrStrPK(1), "")
                                FnAssignToDS(dsAL, "LstModBy", strUserID)
                                FnAssignToDS(dsAL, "LstModDt", strLoginDt)
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", dsAL.Tables(0).Rows(0)("SendtoEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", dsAL.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", dsAL.Tables(0).Rows(0)("LstModDt"))
                                ' dsAL is needed only for these header values and is dropped
                                ' before ds is replaced.
                                dsAL = Nothing
                            End If
                            ' The copy comes back wrapped: the XmlStr column of the outer XML's
                            ' first row holds the record XML, so it is parsed a second time.
                            ds = objthedll.FnXMLToDS(ReturnStringTT(1), "")
                            ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")
                            ' FnReturnRecStatusEnt receives HeaderCol before the reply is
                            ' serialized from that same collection.
                            objclsBSy.FnReturnRecStatusEnt(strUniqueID, StrLang, strMenuID, strPrimaryKey, HeaderCol, strOPRTN, strBranchID, "N", "N")
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            ArrStrPK = objDAL.FuncGetHeadStatus(strUniqueID, strPrimaryKey, False)
                            If ArrStrPK(0) = "-1" Then
                                dsAL = objTTDepr.FnXMLToDS(ArrStrPK(1), "")

                                ''Code added on 16 Apr 2008 to change the tablename
                                dsAL.DataSetName = "DETAIL"
                                dsAL.Tables(0).TableName = "INS_tPolicyPlanEnt"

                                Dim COTblObj As DataTable
                                ' The copy is needed because a DataTable can belong to only one
                                ' DataSet; adding ds's own TBLCONTROL to dsAL would throw.
                                COTblObj = ds.Tables("TBLCONTROL").Copy
                                dsAL.Tables.Add(COTblObj)

                                FnAssignToDS(dsAL, "LstModBy", strUserID)
                                FnAssignToDS(dsAL, "LstModDt", strLoginDt)
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsAL.Tables(0).Rows(0)("SendtoEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsAL.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsAL.Tables(0).Rows(0)("LstModDt"))

                                ' Status "-1", and the reply is the saved record together with the
                                ' current TBLCONTROL row.
                                ReturnStringTT(0) = "-1"
                                ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsAL, StrErrMsg)

                            Else
                                ' Neither an unauthorized copy nor a saved record was found, so
                                ' the result is status "0" with message P019.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                                ReturnStringTT(0) = "0"
                                ReturnStringTT(1) = StrErrMsg
                                ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                            End If
                        End If
                    End If

                    Return ReturnStringTT
                Case "U"
                    ' Unlike case M, the copy is looked up by the HDU_PK_ID value, not by the plan
                    ' row key. A "0" answer returns at once with message P019 and status "0".
                    ReturnStringTT = objAuth.FnGETUnAuth(strUniqueID, strPKValue)
                    If ReturnStringTT(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                        ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return ReturnStringTT
                    End If
                    ds = objthedll.FnXMLToDS(ReturnStringTT(1), "")
                    ' Same wrapped format as in case M: the record XML sits in the XmlStr column
                    ' of the outer row.
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")
                    objclsBSy.FnReturnRecStatusEnt(strUniqueID, StrLang, strMenuID, strPrimaryKey, HeaderCol, strOPRTN, strBranchID, "N", "N")
                    ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return ReturnStringTT
                Case "V"
                    ' The same mode 1 check as case M. The saved record is then read with the last
                    ' argument True instead of False, and no LstModBy or LstModDt columns are
                    ' added.
                    ReturnStringTT = ObjBL.FnChkPolicyDet(strUniqueID, strPrimaryKey, ds.Tables("INS_tPolicyPlanEnt").Rows(0)(1), _
                                                          ds.Tables("INS_tPolicyPlanEnt").Rows(0)(2), _
                                                          ds.Tables("INS_tPolicyPlanEnt").Rows(0)(3), 1, StrErrMsg, StrLang)

                    If ReturnStringTT(0) = "0" Then
                        StrErrMsg = ReturnStringTT(1)
                        ReturnStringTT(0) = "0"
                        ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else

                        ArrStrPK = objDAL.FuncGetHeadStatus(strUniqueID, strPrimaryKey, True)
                        If ArrStrPK(0) = "-1" Then
                            dsAL = objTTDepr.FnXMLToDS(ArrStrPK(1), "")

                            ''Code added on 16 Apr 2008 to change the tablename
                            dsAL.DataSetName = "DETAIL"
                            dsAL.Tables(0).TableName = "INS_tPolicyPlanEnt"

                            Dim COTblObj As DataTable
                            COTblObj = ds.Tables("TBLCONTROL").Copy
                            dsAL.Tables.Add(COTblObj)

                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsAL.Tables(0).Rows(0)("SendtoEdit"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsAL.Tables(0).Rows(0)("LstModBy"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsAL.Tables(0).Rows(0)("LstModDt"))
                            ' Only slot 1 is set, so slot 0 keeps the non-"0" code that
                            ' FnChkPolicyDet returned.
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsAL, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                            ReturnStringTT(0) = "0"
                            ReturnStringTT(1) = StrErrMsg
                            ReturnStringTT(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    End If

                    Return ReturnStringTT
                Case Else
                    ' Unknown tags get the first parse's collection and DataSet back unchanged.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Both connections are closed on every exit, including after a rethrown exception.
            ObjDB.FuncCloseConnection(strUniqueID)
            ObjDB.FuncCloseConnection(strUnqID)
        End Try

    End Function

    'Function to Delete data from the Database
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsAL As New DataSet
        Dim parColCollOut() As Collection
        Dim strPrimaryKey As String
        Dim strMenuID As String
        Dim strUserID As String
        Dim strLoginDt As String
        Dim strDate As String
        Dim strBranchID As String
        Dim strConStr As String
        Dim strUniqueID As String
        Dim ObjDATxn2 As New DAComCon
        Try
            Dim StrResult(2) As String
            ' This parse fills parColCollOut with the header collection. ds is the shared field,
            ' so later methods on this instance see this message's data.
            objXMLMsg.FuncGetXMLString(strXmlMsg, parColCollOut, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(parColCollOut, "evOprtnTag")
            strMenuID = objBSyGen.FnRtnEntColValue(parColCollOut, "evMnuId")
            strUserID = objBSyGen.FnRtnEntColValue(parColCollOut, "evUsrId")
            strLoginDt = objBSyGen.FnRtnEntColValue(parColCollOut, "evLogDt")
            strBranchID = objBSyGen.FnRtnEntColValue(parColCollOut, "evBrId")
            strDate = objBSyGen.FnRtnEntColValue(parColCollOut, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(parColCollOut, "evScrId")
            'Code for common fields
            strUniqueID = strMenuID & strUserID & strDate
            '--Code for setting the Language Code 
            StrLang = objBSyGen.FnRtnEntColValue(parColCollOut, "evUsrBrwLang")

            ' ''Code for Application Specific
            strPrimaryKey = ds.Tables(0).Rows(0)(0)
            strConStr = objBConfg.GetCnStr
            ObjDATxn2.FuncCreateConnection(strUniqueID, strConStr)
            ' Unauthorized copies are removed first, and the main record is deleted only when that
            ' step returns "-1". Both run in one ReadCommitted transaction, which is committed only
            ' when the record was deleted; otherwise, or on an exception, both are rolled back.
            ObjDATxn2.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' objDAL gets the schema before FnDelete runs.
            objDAL.ScrXmlSchema = ScrXmlSchema
            StrResult = objAuth.FnDelUnAuthRecs(strUniqueID, strMenuID, strPrimaryKey, strBranchID)
            If StrResult(0) = "-1" Then
                ' A "-1" from the delete gives message P002. Any other code gives P019 and stays
                ' in slot 0, which leads to the rollback below.
                StrResult = objDAL.FnDelete(strUniqueID, strPrimaryKey)
                If StrResult(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                End If
                StrResult(1) = objXMLMsg.FuncSetXMLString(parColCollOut, ds, StrErrMsg)
            Else
                ' When removing the unauthorized copies fails, slot 0 is forced to "0" and that
                ' step's slot 1 text becomes the message.
                StrResult(0) = "0"
                StrErrMsg = StrResult(1)
                StrResult(1) = objXMLMsg.FuncSetXMLString(parColCollOut, ds, StrErrMsg)
            End If

            If StrResult(0) = "-1" Then
                ObjDATxn2.FuncCommitTransaction(strUniqueID)
            Else
                ObjDATxn2.FuncRollbackTransaction(strUniqueID)
            End If
            Return StrResult
        Catch ex As Exception
            ObjDATxn2.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            ObjDATxn2.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Saves a new (NC) or modified (MC) record, or rejects (R) or approves (A) one, inside one
    ''' transaction on ObjDB keyed by UniqueId. It fills the fields that FnInsert, FnUpdate,
    ''' FnReject and FnApprove read before calling any of them.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsTemp As DataSet
        Dim strStatus As String
        Dim strPrimaryKey As String
        Dim ID As String
        Dim strDate As String

        Try
            dsTemp = New DataSet

            StrRet(0) = "-1"
            strStatus = "-1"
            ' ErrorFlag is declared String; with Option Strict Off it takes 0 and 1 and compares
            ' with them numerically.
            ErrorFlag = 0
            ' Detailds and HeaderCol are instance fields rather than locals because the handlers
            ' called below read them.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            strDate = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            'Added on 22 NOV 07 to get the Primary Key Field Value
            strPrimaryKey = Detailds.Tables(0).Rows(0)(0)
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            'Getting Unique Id
            UniqueId = StrScrId & StrCtdBy & strDate

            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ' This second connection is keyed by strUnqID, the key passed to FnGenID below. FnSetID
            ' takes the sequence value under UniqueId, inside this save's transaction.
            objDATxn.FuncCreateConnection(strUnqID, ConStr)
            Select Case Operation
                Case "NC", "GC"

                    ' The PolicyID in the message is compared with the next POLCYPLN value, and
                    ' only a match calls FnSetID with the key read from column 0 earlier. For
                    ' example, if PolicyID "P100" matches and FnSetID reports Changed "1" with
                    ' Value "P101", PolicyID becomes "P101"; a mismatch leaves it as sent. "GC"
                    ' takes part only in this step, because the next Select has no GC branch.
                    If Detailds.Tables("INS_tPolicyPlanEnt").Rows(0)("PolicyID") = FnGenID(strUnqID, "POLCYPLN") Then
                        ID = FnSetID(UniqueId, strPrimaryKey, "POLCYPLN")
                        Detailds.Tables("INS_tPolicyPlanEnt").Rows(0)("PolicyID") = ID
                    End If
            End Select
            Select Case Operation

                Case "NC"
                    ' Four checks gate the insert, using columns 1, 3 and 5 of the first table.
                    ' Modes 1 and 4 fail on "-1", and modes 2 and 3 fail on "0"; each failure
                    ' returns status "0" with its slot 1 text as the message. For example, answers
                    ' "0", "-1", "-1", "0" for modes 1 to 4 reach FnInsert.
                    ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 1, StrErrMsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    Else
                        ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 2, StrErrMsg, StrLang)

                        If ReturnString(0) = "0" Then
                            StrErrMsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                            Return ReturnString
                        Else
                            ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 3, StrErrMsg, StrLang)

                            If ReturnString(0) = "0" Then
                                StrErrMsg = ReturnString(1)
                                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                                Return ReturnString
                            Else
                                ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 4, StrErrMsg, StrLang)

                                If ReturnString(0) = "-1" Then
                                    ReturnString(0) = "0"
                                    StrErrMsg = ReturnString(1)
                                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                                    Return ReturnString
                                Else
                                    ' FnInsert reports only through ErrorFlag. 0 gives status "-1"
                                    ' and message P006; 1 gives status "0", message E001 and the
                                    ' rollback below.
                                    FnInsert()
                                    If ErrorFlag = 0 Then
                                        ReturnString(0) = "-1"
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                                    Else
                                        ReturnString(0) = "0"
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                                    End If
                                End If
                            End If
                        End If

                    End If

                Case "MC"
                    ' Modify runs checks 1 to 3, each failing on "0". A mode 3 code other than "0"
                    ' or "-1" skips the update and leaves that code in slot 0 with no message
                    ' added.
                    ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 1, StrErrMsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    Else
                        ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 2, StrErrMsg, StrLang)
                        If ReturnString(0) = "0" Then
                            ReturnString(0) = "0"
                            StrErrMsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                            Return ReturnString
                        Else
                            ReturnString = ObjBL.FnChkPolicyDet(UniqueId, strPrimaryKey, Detailds.Tables(0).Rows(0)(1), Detailds.Tables(0).Rows(0)(3), Detailds.Tables(0).Rows(0)(5), 3, StrErrMsg, StrLang)
                            If ReturnString(0) = "0" Then
                                ReturnString(0) = "0"
                                StrErrMsg = ReturnString(1)
                                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                                Return ReturnString
                            Else
                                If ReturnString(0) = "-1" Then
                                    ' FnUpdate's outcomes are not checked; P001 is appended and
                                    ' the save commits once FnUpdate returns without an exception.
                                    FnUpdate()
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                                    ReturnString(0) = "-1"
                                End If

                            End If
                        End If
                    End If

                Case "R"
                    FnReject()
                Case "A"
                    FnApprove()
            End Select


            ' Only FnInsert sets ErrorFlag to 1, when the data layer insert returns "0" or an
            ' unauthorized copy cannot be inserted; every other path commits. For "R" and "A",
            ' slot 0 keeps the "-1" set before the Select, so their outcome shows only in the
            ' message text.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If
            ' The reply is built from Detailds, so after "A" it shows the incoming data, not the
            ' approved data FnApprove loaded into ds.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

            Return ReturnString

        Catch ex As Exception
            ' The transaction is rolled back and the exception rethrown, as in the other public
            ' methods.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
            ' The sequence lookup connection opened under strUnqID is closed here as well.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    'FUNCTION FOR INITPAGE FROM BSY
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' Returns the incoming screen data with the header branch ID written into
        ' TBLCONTROL.OprBrdID and status "-1". Only the first, schema-based parse feeds the reply.
        Try
            Dim dsXML As New DataSet

            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsXML, ds, StrErrMsg)

            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrdID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''''Function for getting Item value
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        ' Looks up list items for strPurpose through objDALBSy and returns them as XML.
        Try
            Dim dsAL As New DataSet
            Dim ColCollInp As New Collection
            Dim ColCollOut As New Collection
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAL, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' User ID, then menu ID, then date-time; this is the only assignment of strUnqID,
            ' which FnFetchFrmDB and FnSetToDB later use as their sequence connection key.
            strUnqID = strUsrID & StrMnuId & strLogDt
            ' The two input values pair by position with the two output names: menu ID goes with
            ' p_MnuID and branch ID with p_BrID, so the order of the Add calls matters.
            ColCollInp.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ColCollInp.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            ColCollOut.Add("p_MnuID")
            ColCollOut.Add("p_BrID")
            ' objDALBSy is initialised before its lookup runs.
            objDALBSy.FuncInitComp()
            dsAL = objDALBSy.FnRtnListItem(strUnqID, strPurpose, ColCollInp, ColCollOut)
            Return objthedll.FnDSToXML(dsAL)

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''Function for Constructing Message Description
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        ' StrXML is ByRef, so the caller's string changes, and the function's own return value is
        ' Nothing. Every closing ERRMSG tag is removed, the message box settings are added when a
        ' button type is given, and one closing tag is put back. For example,
        ' "<ERRMSG><M/></ERRMSG>" with "OK", "B1", "E1" becomes
        ' "<ERRMSG><M/><MSGBOXSET><BTNTYPE>OK</BTNTYPE><DEFFOCUS>B1</DEFFOCUS><DEFEVENT>E1</DEFEVENT></MSGBOXSET></ERRMSG>".
        Try
            StrXML = Replace(StrXML, "</ERRMSG>", "")
            If StrBtnType <> "" Then
                StrXML &= "<MSGBOXSET>" & "<BTNTYPE>" & StrBtnType & "</BTNTYPE>" & "<DEFFOCUS>" & StrDefFocus & "</DEFFOCUS>" & "<DEFEVENT>" & StrDefEvent & "</DEFEVENT>" & "</MSGBOXSET>"
            End If
            StrXML &= "</ERRMSG>"
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Private Functions"


    Private Function FnFetchAppropDet() As String
        Try


            Dim dsAppN As New DataSet
            Dim dsAppLv As New DataSet
            Dim dsMain As New DataSet
            Dim strPendApp As String
            Dim strActual As String
            Dim xmlstr As String
            Dim dvAppLvl As DataView
            Dim iAppRecs As Integer

            strPendApp = dsMain.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActual = dsMain.Tables("TBLCONTROL").Rows(0)("ActualApp")


            If strPendApp = "" Then
                strPendApp = "<Apprptn><ApprRec GLHeadName=" & """ OverDueAmt=" & """ PendAmt=" & """ /></Apprptn>"
            End If

            If strActual <> "" Then
                dsAppLv = objthedll.FnXMLToDS(strActual, "")
                dvAppLvl = New DataView(dsAppLv.Tables(0))
                ' The filter matches the account, product and branch of the first row of dsMain's
                ' first table, with each value in single quotes. It is set on the table's
                ' DefaultView, and the count below reads that same view.
                dvAppLvl.Table.DefaultView.RowFilter = "AcctID='" & dsMain.Tables(0).Rows(0)("AcctNo") & "' and PrdID='" & dsMain.Tables(0).Rows(0)("PrdID") & "' and BrID='" & dsMain.Tables(0).Rows(0)("BrID") & "'"
                iAppRecs = dvAppLvl.Table.DefaultView.Count
                ' New records are added only when no existing row matches that account, product
                ' and branch.
                If iAppRecs = 0 Then

                    If strActual = "" Then
                        strActual += objthedll.FnXMLInAttrFrmt(dsAppN)
                    Else
                        'Retrieved This way as in case of parent only one row exists and therefore error occurs
                        'while copying parents xml. It needs to be caught.
                        xmlstr = objthedll.FnXMLInAttrFrmt(dsAppN).Replace("<Apprptn>", "")
                        ' The new XML loses its opening tag and replaces the old closing tag, so
                        ' both sets of records end up under one root. For example,
                        ' "<Apprptn><A/></Apprptn>" plus "<Apprptn><B/></Apprptn>" gives
                        ' "<Apprptn><A/><B/></Apprptn>".
                        strActual = strActual.Replace("</Apprptn>", xmlstr)
                    End If
                End If
            Else
                ' With no actual XML yet, the new data is used only when it has a table with rows.
                If Not dsAppN.Tables.Count = 0 Then
                    If Not dsAppN.Tables(0).Rows.Count = 0 Then
                        strActual = objthedll.FnXMLInAttrFrmt(dsAppN)
                    End If
                End If
            End If

            dsMain.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendApp
            dsMain.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActual
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                        Optional ByVal yRnEnable As Char = Nothing, _
                                        Optional ByVal yRnVisible As Char = Nothing, _
                                        Optional ByVal yRnReadOnly As Char = Nothing, _
                                        Optional ByVal yRnRowHide As Char = Nothing, _
                                        Optional ByVal yRnClearCtl As Char = Nothing, _
                                        Optional ByVal FocusToCtlID As String = Nothing, _
                                        Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' Fills one TBLOMTASK row for control CtlID. By default it overwrites the last row;
            ' with IsNewDataRow it targets one past the last and adds a row. With 3 rows, index 2
            ' is rewritten, or with IsNewDataRow a fourth row at index 3 is added. With no rows
            ' and IsNewDataRow False the index is -1 and the row access throws.
            Dim intCNT As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                intCNT += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intCNT Then
                    Dim drow As DataRow
                    drow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intCNT)("CTLID") = CtlID
            ' A Char compared with Nothing is compared with ChrW(0), so passing that character is
            ' the same as omitting the argument. Each omitted flag is stored as an empty string,
            ' so a flag is never left at its previous value.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("CLEARCTL") = ""
            End If

            ' For Strings, Nothing and "" compare equal, so an empty FocusToCtlID is stored as ""
            ' too.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCNT)("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a new string column to the first table and sets it on row 0; other rows hold
    ''' DBNull in it. The column must not exist yet, because DataColumnCollection.Add throws on a
    ''' duplicate name, and the table must have a row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Property ParentScrId() As String
        Get
            Return (_ParentScrId)
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnInsert reads ParentMnuId and ParentXML. A non-empty ParentMnuId makes it store ParentXML
    ''' as the parent menu's unauthorized copy, so both must be set before FnSetToDB runs.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return (_ParentMnuId)
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return (_ParentXML)
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim xds As New DataSet
        ' These locals hide the fields StrMnuId and strLogDt, so this method leaves those fields
        ' unchanged. StrBrId, StrLang, strOPRTN and strConn are fields and are overwritten.
        Dim StrMnuId As String
        Dim strUserID As String
        Dim strLogDt As String
        Dim strDate As String
        Dim StrPrimaryKey As String
        Dim strUniqueID As String
        Try
            Dim ReturnStr(2) As String

            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUserID = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")

            strDate = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")

            strUniqueID = StrMnuId & strUserID & strDate


            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(strUniqueID, strConn)

            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema
            ' Only the TextChanged event of TXTGLHeadId does work: the head details for GLHeadId
            ' are merged into ds. A failed lookup with an empty GLHeadId still returns "-1", so
            ' clearing the field is not an error. With a value, it returns "0" and the lookup's
            ' slot 1 becomes the message.
            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                StrPrimaryKey = ds.Tables("INS_tPolicyPlanEnt").Rows(0)("GLHeadId")
                ReturnStr = objDAL.FnGetHeadDetails(strUniqueID, StrPrimaryKey, StrErrMsg, StrLang)
                If ReturnStr(0) = "-1" Then
                    xds = objthedll.FnXMLToDS(ReturnStr(1), "")
                    ds.Merge(xds)
                    ReturnStr(0) = "-1"
                    ReturnStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    If Len(StrPrimaryKey) = 0 Then
                        ReturnStr(0) = "-1"
                        ReturnStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        ReturnStr(0) = "0"
                        StrErrMsg = ReturnStr(1)
                        ReturnStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                End If
            Else
                ReturnStr(0) = "-1"
                ' Other controls and events get the incoming message back unchanged with status
                ' "-1".
                ReturnStr(1) = strXmlMsg
            End If
            Return ReturnStr
        Catch ex As Exception
            Throw
        Finally
            ' Only this method's connection is closed; no transaction is opened here.
            ObjDB.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    Public Function FnInsert() As String
        Dim StrRetVals(3) As String
        Dim StrScrValue(2) As String
        Dim StrStatus As String
        Dim strPrimaryKey As String
        Dim StrUnauth(2) As String
        Dim strRowBrID As String


        Try

            Dim Str_Xml_Msg As String
            ' The whole Detailds is serialized once, and the same XML is stored by the data layer
            ' and in each unauthorized copy.
            Str_Xml_Msg = objthedll.FnDSToXML(Detailds)
            strPrimaryKey = Detailds.Tables(0).Rows(0)(0)
            strRowBrID = Detailds.Tables(0).Rows(0)(1)


            ' When FnChkApprv returns "0", the history status comes from FnIsHistory; otherwise
            ' the record is inserted with status "N".
            StrRetVals = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrRetVals(0) = "0" Then
                StrStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrStatus = "N"
            End If
            StrScrValue = objDAL.FnInsert(UniqueId, Str_Xml_Msg, StrScrId, StrStatus, StrCtdBy, StrCtdDt)
            ' A "0" from the data layer, or an unauthorized copy that cannot be inserted, sets
            ' ErrorFlag, which makes FnSetToDB roll back. The unauthorized copies are written only
            ' after the insert succeeds.
            If StrScrValue(0) = "0" Then
                ErrorFlag = 1
            Else

                ' The first unauthorized copy is keyed by screen ID. When a parent menu is set, the
                ' parent menu gets a copy of ParentXML unless it has one, and then a copy is keyed
                ' by menu ID.
                StrUnauth = objAuth.FnInsertUnAuth(UniqueId, StrScrId, strPrimaryKey, StrBrId, strRowBrID, StrCtdBy, StrCtdDt, Str_Xml_Msg)


                ' When ParentMnuId is empty, the screen-ID copy's result decides ErrorFlag. When
                ' it is set, StrUnauth is replaced by the parent lookup before any check, so only
                ' the later inserts decide it. A "0" from FnFetchFrmUnAuth is taken to mean the
                ' parent has no copy yet.
                If Not _ParentMnuId = "" Then
                    StrUnauth = objAuth.FnFetchFrmUnAuth(UniqueId, _ParentMnuId, strPrimaryKey, StrBrId)
                    If StrUnauth(0) = "0" Then
                        StrUnauth = objAuth.FnInsertUnAuth(UniqueId, _ParentMnuId, strPrimaryKey, StrBrId, strRowBrID, StrCtdBy, StrCtdDt, _ParentXML)
                        If StrUnauth(0) = "-1" Then
                            StrUnauth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strPrimaryKey, StrBrId, strRowBrID, StrCtdBy, StrCtdDt, Str_Xml_Msg)

                            If Not StrUnauth(0) = "-1" Then
                                ErrorFlag = 1
                            End If

                        Else
                            ErrorFlag = 1
                        End If
                    Else
                        StrUnauth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strPrimaryKey, StrBrId, strRowBrID, StrCtdBy, StrCtdDt, Str_Xml_Msg)
                        If Not StrUnauth(0) = "-1" Then
                            ErrorFlag = 1
                        End If
                    End If
                Else
                    If Not StrUnauth(0) = "-1" Then
                        ErrorFlag = 1
                    End If
                End If

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnUpdate() As String
        Dim strActCode As String
        Dim strXMLMsg As String
        Dim strHisTag As String
        Dim StrScrValue(3) As String
        Dim StrUnauth() As String
        Try


            ' The history tag is used only on the direct update path; the approval path passes "N"
            ' instead.
            strHisTag = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            strXMLMsg = objthedll.FnDSToXML(Detailds)
            strActCode = Detailds.Tables(0).Rows(0)(0)

            StrScrValue = objAuth.FnChkApprv(UniqueId, StrMnuId)
            ' Any FnChkApprv result other than "0" keeps the change as an unauthorized copy keyed
            ' by menu ID, inserted when FnFetchFrmUnAuth returns "0" and updated otherwise. The
            ' main record is then updated with flag "Y", while a "0" updates it directly with flag
            ' "N". No result is checked and ErrorFlag is never set, so FnSetToDB commits unless an
            ' exception is thrown.
            If Not StrScrValue(0) = "0" Then
                StrUnauth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strActCode, StrBrId)
                If StrUnauth(0) = "0" Then
                    ' The row branch is passed empty here, whereas FnInsert passes column 1 of the
                    ' row.
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strActCode, StrBrId, "", StrCtdBy, StrCtdDt, strXMLMsg)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, strActCode, StrBrId, "", strXMLMsg, StrCtdBy, StrCtdDt)
                End If
                strHisTag = "N"
                objDAL.FnUpdate(UniqueId, strXMLMsg, StrScrId, strHisTag, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                objDAL.FnUpdate(UniqueId, strXMLMsg, StrScrId, strHisTag, StrCtdBy, StrCtdDt, Operation, "N")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here; an exception goes straight to FnSetToDB's Catch, which rolls back the
    ''' whole transaction.
    ''' </summary>
    Public Function FnReject() As String
        Dim StrResult(3) As String
        Dim strCode As String
        Dim strHisTag As String


        strCode = Detailds.Tables(0).Rows(0)(0)

        strHisTag = FnIsHistory(UniqueId, StrScrId, StrMnuId)

        ' The unauthorized copy is rejected, the main record is updated with flag "R", and the
        ' copy is deleted whatever the update returned. Messages are read in StrLang.
        StrResult = objAuth.FnReject(UniqueId, StrMnuId, strCode, StrBrId)

        ''Call DAL for the Reject function.
        StrResult = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, strHisTag, StrCtdBy, StrCtdDt, Operation, "R")

        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strCode, StrBrId)

        ' StrMsgId is an instance field chosen from FnUpdate's result: "-1" gives P004, anything
        ' else E001.
        If StrResult(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")

    End Function

    Public Function FnApprove() As String
        Dim strCode As String
        Dim strHisTag As String
        Dim StrResult(3) As String
        Try


            strCode = Detailds.Tables(0).Rows(0)(0)

            strHisTag = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            StrResult = objAuth.FnApprove(UniqueId, StrMnuId, strCode, StrBrId, StrCtdBy, StrCtdDt)

            ' With code "1" the approved data comes back wrapped: the outer XML holds the record
            ' XML in its first column, which is parsed again. The record is then written to the
            ' main table with flag "N", and the copy is deleted only when that write succeeds.
            If StrResult(0) = "1" Then
                ds = objthedll.FnXMLToDS(StrResult(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)(0), "")

                ' The write uses the approved data now in ds, not Detailds, and the shared ds
                ' field is overwritten along the way.
                StrResult = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, strHisTag, StrCtdBy, StrCtdDt, Operation, "N")

                If StrResult(0) = "-1" Then
                    objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strCode, StrBrId)
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            Else
                ' Codes "2" gives P003, "3" and "5" give P007, and "4" gives P008. Any other code
                ' leaves StrMsgId as an earlier FnReject or FnApprove on this instance set it.
                If StrResult(0) = "2" Then
                    StrMsgId = "P003"
                    StrResult(0) = "-1"
                ElseIf StrResult(0) = "3" Then
                    StrMsgId = "P007"
                ElseIf StrResult(0) = "4" Then
                    StrMsgId = "P008"
                ElseIf StrResult(0) = "5" Then
                    StrMsgId = "P007"
                End If
            End If
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Asks the sequence generator for the next value of strPurpose, optionally per branch, and
    ''' returns the Value column of the first row. When the reply has no table or no rows, the
    ''' function ends without a Return and gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim DSCBS As DataSet
        Dim dsComp As DataSet
        Try
            DSCBS = New DataSet
            dsComp = New DataSet

            With objSeqGen
                DSCBS = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If (DSCBS.Tables.Count > 0) Then
                    If DSCBS.Tables(0).Rows.Count > 0 Then
                        Return DSCBS.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes strCurVal for strPurpose to SetNextValue under strUniqueID, with an empty fourth
    ''' argument. If the reply's Changed column is anything but "0", the returned Value is used:
    ''' Changed "1" with Value "P101" gives "P101", while Changed "0" keeps strCurVal. The reply
    ''' must contain a table with a row, or the lookup throws.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim DSCBS As DataSet
        Dim dsComp As DataSet
        Dim strCompID As String

        Try
            DSCBS = New DataSet
            dsComp = New DataSet
            With objSeqGen
                dsComp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsComp.Tables(0).Rows(0)("Changed") <> "0" Then
                    strCompID = dsComp.Tables(0).Rows(0)("Value")
                Else
                    strCompID = strCurVal
                End If
                Return strCompID
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
