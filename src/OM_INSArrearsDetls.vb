Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports System.Data
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONO.DAL_THEMES
Imports WELNONO.BL_THEMES
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTSeqCreator

Partial Public Class OM_INSArrearsDetls


    'Variables declarations for implementation of error handling / Messaging
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Backing field for ScrXmlSchema; every FuncGetXMLString call in this class passes it as the
    ''' schema, and it is copied onto ObjBL before the business checks, so it must be set before any
    ''' Fn method is called.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Read by FnInsert: when it is not empty, a pending copy of the parent record (from
    ''' _ParentXML) is stored under this menu before the child record is stored under StrMnuId.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Set by FnReject and FnApprove to choose the message code that is then resolved through
    ''' FNReadResource and appended to StrErrMsg; the value stays on the instance between calls.
    ''' </summary>
    Private StrMsgId As String

    ''' <summary>
    ''' Class-level key value that FnSetToDB fills from TBLCONTROLDEF.HDU_PK_ID; FnFetchFrmDB
    ''' declares a local of the same name, so its "U" case reads the local, not this field.
    ''' </summary>
    Dim strPKID As String
    Dim StrMnuId As String
    Dim StrScrId As String
    Dim StrCtdBy As String
    ''' <summary>
    ''' Filled by FnSetToDB from evLogDt and passed as the created-date argument by FnInsert,
    ''' FnUpdate and FnApprove; the fetch, delete and UI-event methods declare locals with this name
    ''' that hide it.
    ''' </summary>
    Dim StrCtdDt As String
    Dim StrBrId As String
    ''' <summary>
    ''' Operation tag saved by FnSetToDB; FnUpdate, FnReject and FnApprove forward it to
    ''' objDAL.FnUpdate, so those helpers depend on FnSetToDB having set it first.
    ''' </summary>
    Dim Operation As String
    ''' <summary>
    ''' Connection and transaction key built in FnSetToDB as screen id + user + datetime; FnInsert,
    ''' FnUpdate, FnReject and FnApprove run all their database calls under it, so they work only
    ''' inside an FnSetToDB call that opened this key.
    ''' </summary>
    Dim UniqueId As String
    Dim ConStr As String
    Dim StrLang As String
    Dim XMLString As String
    ''' <summary>
    ''' Declared as String but given the numbers 0 and 1; VB converts them. FnSetToDB resets it to
    ''' 0, FnInsert sets it to 1 when the DAL insert reports "0", and FnSetToDB commits only while
    ''' it still compares equal to 0.
    ''' </summary>
    Dim ErrorFlag As String
    ''' <summary>
    ''' Three-slot reply used by FnSetToDB: slot 0 is the status ("-1" success, "0" failure) and
    ''' slot 1 the reply XML built from HeaderCol and Detailds.
    ''' </summary>
    Dim ReturnString(2) As String
    Dim ds As DataSet
    Dim dsobj As DataSet
    Dim dsRtn As DataSet
    ''' <summary>
    ''' Detail dataset that FnSetToDB parses from the request; FnInsert, FnUpdate, FnReject and
    ''' FnApprove read the same instance, so it is shared state across one save request.
    ''' </summary>
    Dim Detailds As New DataSet
    ''' <summary>
    ''' Header entity collections filled by FuncGetXMLString and read through FnRtnEntColValue;
    ''' FnFetchFrmDB fills both from the same message and uses HeaderCol for most replies.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim HeaderCol() As Collection
    ''' <summary>
    ''' Reply array returned by FnInitPage and by FnFetchFrmDB when the operation tag matches none
    ''' of its cases.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strTblName As String
    ''' <summary>
    ''' Key composed in FnRtnListItem as user + menu + datetime (a different order from the other
    ''' keys); FnFetchFrmDB and FnSetToDB open and close objDATxn connections under whatever value
    ''' it holds.
    ''' </summary>
    Dim strUnqID As String
    Dim strConn As String
    Dim strOPRTN As String
    Dim strLclRet(2) As String
    Dim Ret(2) As String
    Dim _XMLSchema As String
    Dim dsOM As DataSet
    Dim strScrMVal As String
    ''' <summary>
    ''' Class-level copies written by FnRtnListItem; the other methods that need a user id or log
    ''' date declare their own locals with these names.
    ''' </summary>
    Dim strUsrID As String
    Dim strLogDt As String

    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage  'To Gen XML Str
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon                     'To open DB Connection
    Dim ObjBL As New WELNONO.BL_INSUR.clsBL_INSArrearsDetls                           'To Call Class in BL
    ''' <summary>
    ''' Main connection holder: FnFetchFrmDB, FnSetToDB, FnInitPage and FnCallFrmUIEvent open it
    ''' under a string key and pass that same key to every BL, DAL and unauthorised-store call, then
    ''' close it by that key in Finally.
    ''' </summary>
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon                       'To Open DB connect
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN               'To Call GEN DLL

    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO                 'TO Call DALayer
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config                   'TO Read DB Config & Cache Configurations
    Dim objDAL As New WELNONO.DAL_INSUR.clsDAL_INSArrearsDetls                          'To call Dall in DAL Layer
    Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized       'To Call UnAuthorized
    Dim objBLValdn As New clsDALBusnValidation                                      'To validation

    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip                    'To Call Other(Date String) Functions
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized        'To Unauth COde
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator  'To Sequence Generator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized     'To UnAuthorised 
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Screen XML schema used for every parse and passed to objDAL and ObjBL; callers assign it
    ''' before invoking the Fn methods.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Screen caption passed on to ObjBL and objDAL before their calls.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    '--------------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Fetch record from DB for given key fields and available record status
    ''' </summary>
    ''' <param name="strXmlMsg">XML String with key fields present for fetching record from Database</param>
    ''' <param name="blnAllowOverride">If a function is to be considered as overridden provide as True, Else False</param>
    ''' <returns>1.Record Status as -1 if record found else 0 and extension with succesful record
    ''' 2. 0 and Error Message in case of problem with passed key values or other problem in execution
    ''' </returns>
    ''' <remarks></remarks>

    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' Many of these locals shadow class fields of the same name, so values set here are not
        ' seen by FnInsert, FnUpdate or the other helpers.
        Dim detailds As New DataSet
        Dim con As String
        Dim objBSyGen1 As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim Ret(2) As String
        Dim StrGLHeadID, StrSGLHeadId, StrPrdFB As String
        Dim RecId() As String = New String(2) {}
        Dim ValRet() As String = New String(2) {}
        Dim AuthRet() As String = New String(2) {}
        Dim RetArry() As String = New String(2) {}
        Dim Ret1() As String = New String(2) {}
        Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objDALInsur As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim dsT As New DataSet

        Dim RetFnGetheadStatus(2) As String
        Dim strRefPolid As String
        Dim strAcctDetFinal As String
        Dim ds_pol As New DataSet

        Dim StrMnuId As String
        Dim strUsrID As String
        Dim strLogDt As String
        Dim StrBrId As String
        Dim StrCtdDt As String
        Dim strPKID As String
        Dim strUniqueKey As String

        Try

            ' First parse fills ColnEntVar and dsRtn to read the operation tag; the message is
            ' parsed again below into HeaderCol and ds, and replies are mostly built from
            ' HeaderCol while the "M" and "V" branches write modified-status values into
            ' ColnEntVar.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            ' The tag selects the case below: "N", "M", "U" or "V"; any other tag skips the Select
            ' and returns StrRet built from ColnEntVar and dsRtn.
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")


            ' This connection is opened under the class field strUnqID and closed under the same
            ' key in Finally.
            objDATxn.FuncCreateConnection(strUnqID, con)

            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' Primary key of the pending row; only the "U" case uses it, to fetch that row from
            ' the unauthorised store.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            con = objBConfg.GetCnStr

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Menu + user + datetime, e.g. "M01" + "U07" + "X9" gives "M01U07X9"; every DAL, BL
            ' and unauthorised-store call below and the Finally close use this same key.
            strUniqueKey = StrMnuId & strUsrID & StrCtdDt
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")


            ObjDB.FuncCreateConnection(strUniqueKey, con)

            objAuth.FuncInitComp()
            ' Composite record key from detail columns 1, 3 and 5 joined with "|", e.g.
            ' "G1|P2|S3"; it identifies the record in the unauthorised store, and because columns
            ' are taken by position, the schema's column order must not change.
            strAcctDetFinal = ds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + ds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + ds.Tables("INS_tArrearDetails").Rows(0).Item(5)

            StrGLHeadID = ds.Tables("INS_tArrearDetails").Rows(0).Item(1)
            StrPrdFB = ds.Tables("INS_tArrearDetails").Rows(0).Item(3)
            StrSGLHeadId = ds.Tables("INS_tArrearDetails").Rows(0).Item(5)
            ' Column 6 is the reference policy id used by the policy checks and by the head-status
            ' and select calls.
            strRefPolid = ds.Tables("INS_tArrearDetails").Rows(0).Item(6)

            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            ' Looks up policy details for the three ids; when no row comes back, the request
            ' dataset is left unchanged.
            ds_pol = objDAL.FnGetPolicyDet(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId)

            If ds_pol.Tables(0).Rows.Count <> 0 Then

                ' Copies the first policy row into the detail and TBLCONTROL rows; the source
                ' column names, spaces included, must match what FnGetPolicyDet returns.
                ds.Tables("INS_tArrearDetails").Rows(0)("PolicyNo") = ds_pol.Tables(0).Rows(0)("Policy No.")
                ds.Tables("TBLCONTROL").Rows(0)("PolicyDescr") = ds_pol.Tables(0).Rows(0)("Policy Description")
                ds.Tables("TBLCONTROL").Rows(0)("SumAssured") = ds_pol.Tables(0).Rows(0)("Sum Assured")
                ds.Tables("TBLCONTROL").Rows(0)("PremAmount") = ds_pol.Tables(0).Rows(0)("Premimum Amount")
                ds.Tables("TBLCONTROL").Rows(0)("PremFreq") = ds_pol.Tables(0).Rows(0)("Premimum Frequency")

                ' Marks the copied values as unchanged before the dataset is serialized with
                ' ColnEntVar.
                ds.AcceptChanges()
                objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If

            Select Case strOPRTN
                Case "N"

                    ' "N" case: the SGLHead account must exist first; a "0" from the BL check is
                    ' returned at once, with its message placed inside the reply XML.
                    RetArry = ObjBL.FnChkAcctIdExst(strUniqueKey, StrSGLHeadId, StrLang, StrErrMsg)
                    If RetArry(0) = "0" Then
                        StrErrMsg = RetArry(1)
                        RetArry(0) = "0"
                        RetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        Return RetArry
                    End If

                    ' Looks for a pending (unauthorised) copy of this record by menu, composite
                    ' key and branch; "6" means the record is locked for this action, any other
                    ' non-"0" status means a pending copy was found, and "0" means none exists.
                    AuthRet = objAuth.FnFetchFrmUnAuth(strUniqueKey, StrMnuId, strAcctDetFinal, StrBrId)
                    ' On "6" the status stays "6" and only the P010 message is returned with the
                    ' request data.
                    If AuthRet(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", StrLang, "MSG"), "")

                        AuthRet(1) = StrErrMsg
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    ElseIf AuthRet(0) <> "0" Then

                        ' With a pending copy found, the head status (flag False) supplies
                        ' SendToEdit, LstModBy and LstModDt, which are written into the header so
                        ' the screen shows who last changed the record.
                        RetFnGetheadStatus = objDAL.FuncGetHeadStatus(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid, False)

                        If RetFnGetheadStatus(0) = "-1" Then
                            dsT = objthedll.FnXMLToDS(RetFnGetheadStatus(1), "")
                            objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", dsT.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", dsT.Tables(0).Rows(0).Item("LstModBy"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", dsT.Tables(0).Rows(0).Item("LstModDt"))
                            dsT = Nothing
                        End If

                        ' The unauthorised row carries the record as XML in its XmlStr column, so
                        ' it is parsed twice: first the row, then the stored record, which becomes
                        ' the reply dataset.
                        ds = objthedll.FnXMLToDS(AuthRet(1), "")
                        ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")

                        ' Sets the record-status entries in HeaderCol for this operation before
                        ' the reply is serialized.
                        objDALBSy.FnReturnRecStatusEnt(strUniqueKey, StrLang, StrMnuId, strAcctDetFinal, HeaderCol, strOPRTN, StrBrId, "N", "N")


                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else

                        ' No pending copy: the committed record is selected, and the reply carries
                        ' status "-1" with the request dataset ds serialized under the header.
                        AuthRet = objDAL.FnSelectArrearsDet(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid)
                        AuthRet(0) = "-1"

                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If

                    Return AuthRet


                ' "M" case: checks run in a fixed order (GL head as kind 1, PrdFB as kind 2,
                ' SGLHead as kind 3, then the policy number), and the first one that returns "0"
                ' ends the call with its message.
                Case "M"

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrGLHeadID, StrErrMsg, StrLang, 1)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrPrdFB, StrErrMsg, StrLang, 2)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrSGLHeadId, StrErrMsg, StrLang, 3)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChkPolcyNo(strUniqueKey, strRefPolid, StrErrMsg, StrLang)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else

                        ' Once all checks pass, the pending-copy lookup decides the reply: "6"
                        ' gives message P009, another non-"0" loads the pending copy, and "0"
                        ' falls through to the committed record.
                        AuthRet = objAuth.FnFetchFrmUnAuth(strUniqueKey, StrMnuId, strAcctDetFinal, StrBrId)

                        If AuthRet(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang, "MSG"), "")

                            AuthRet(1) = StrErrMsg
                            AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        ElseIf AuthRet(0) <> "0" Then

                            RetFnGetheadStatus = objDAL.FuncGetHeadStatus(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid, False)

                            If RetFnGetheadStatus(0) = "-1" Then
                                dsT = objthedll.FnXMLToDS(RetFnGetheadStatus(1), "")
                                ' The current user and log date are added as LstModBy and LstModDt
                                ' columns before being copied into the header, so the reply shows
                                ' the user now editing.
                                FnAssignToDS(dsT, "LstModBy", strUsrID)
                                FnAssignToDS(dsT, "LstModDt", strLogDt)
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", dsT.Tables(0).Rows(0).Item("SendtoEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", dsT.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", dsT.Tables(0).Rows(0).Item("LstModDt"))
                                dsT = Nothing
                            End If

                            ds = objthedll.FnXMLToDS(AuthRet(1), "")
                            ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                            objDALBSy.FnReturnRecStatusEnt(strUniqueKey, StrLang, StrMnuId, strAcctDetFinal, HeaderCol, strOPRTN, StrBrId, "N", "N")


                            AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            ' No pending copy: the committed head status is read; on "-1" its XML
                            ' is renamed to the DETAIL/INS_tArrearDetails shape the serializer
                            ' expects and given a copy of TBLCONTROLDEF so the key control travels
                            ' back with it.
                            RetFnGetheadStatus = objDAL.FuncGetHeadStatus(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid, False)
                            If RetFnGetheadStatus(0) = "-1" Then
                                dsT = objTTDepr.FnXMLToDS(RetFnGetheadStatus(1), "")
                                dsT.DataSetName = "DETAIL"
                                dsT.Tables(0).TableName = "INS_tArrearDetails"
                                Dim dstemp1 As DataTable
                                dstemp1 = ds.Tables("TBLCONTROLDEF").Copy
                                dsT.Tables.Add(dstemp1)
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsT.Tables(0).Rows(0).Item("SendtoEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsT.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsT.Tables(0).Rows(0).Item("LstModDt"))
                                AuthRet(0) = "-1"
                                AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsT, StrErrMsg)
                            Else
                                ' No committed record either: message P019 is returned with status
                                ' "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                                AuthRet(0) = "0"
                                AuthRet(1) = StrErrMsg
                                AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                            End If
                        End If
                    End If

                    Return AuthRet
                ' "U" case: the pending row is fetched directly by strPKID; a "0" returns P019,
                ' otherwise the stored XmlStr is unwrapped into the reply as in the other cases.
                Case "U"

                    AuthRet = objAuth.FnGETUnAuth(strUniqueKey, strPKID)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    ds = objthedll.FnXMLToDS(AuthRet(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                    objDALBSy.FnReturnRecStatusEnt(strUniqueKey, StrLang, StrMnuId, strAcctDetFinal, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return AuthRet
                ' "V" case: the same four checks as "M" in the same order, but it skips the
                ' pending-copy lookup and reads the head status with flag True.
                Case "V"

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrGLHeadID, StrErrMsg, StrLang, 1)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrPrdFB, StrErrMsg, StrLang, 2)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChk_BrdPrdAcct(strUniqueKey, StrSGLHeadId, StrErrMsg, StrLang, 3)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return AuthRet
                    End If

                    AuthRet = ObjBL.FnChkPolcyNo(strUniqueKey, strRefPolid, StrErrMsg, StrLang)
                    If AuthRet(0) = "0" Then
                        StrErrMsg = AuthRet(1)
                        AuthRet(0) = "0"
                        AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        RetFnGetheadStatus = objDAL.FuncGetHeadStatus(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid, True)

                        ' On success the reply status is left as FnChkPolcyNo returned it; on
                        ' failure it becomes "0" with message P019.
                        If RetFnGetheadStatus(0) = "-1" Then
                            dsT = objTTDepr.FnXMLToDS(RetFnGetheadStatus(1), "")
                            dsT.DataSetName = "DETAIL"
                            dsT.Tables(0).TableName = "INS_tArrearDetails"
                            Dim dstemp2 As DataTable
                            dstemp2 = ds.Tables("TBLCONTROLDEF").Copy
                            dsT.Tables.Add(dstemp2)
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsT.Tables(0).Rows(0).Item("SendtoEdit"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsT.Tables(0).Rows(0).Item("LstModBy"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsT.Tables(0).Rows(0).Item("LstModDt"))
                            AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsT, StrErrMsg)
                        Else

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                            AuthRet(0) = "0"
                            AuthRet(1) = StrErrMsg
                            AuthRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    End If

                    Return AuthRet
            End Select
            ' Reached only when the tag matched no case, since every case returns.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            Return StrRet
        Catch
            Throw
        Finally
            ObjDB.FuncCloseConnection(strUniqueKey)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Delete record from DB for given key fields
    ''' </summary>
    ''' <param name="strXmlMsg">XML String with key fields present for Deleting record from Database</param>
    ''' <param name="blnAllowOverride">If a function is to be considered as overridden provide as True, Else False</param>
    ''' <returns>1.Record Status as -1 and extension if record deletion is successful
    ''' 2. 0 and Error Message in case of problem with passed key values or other problem in execution
    ''' </returns>
    ''' <remarks></remarks>

    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' Header collection for this call only; unlike the shared HeaderCol, it is not seen by
        ' other methods.
        Dim strCtlDetails() As Collection
        Dim Detailds As New DataSet
        Dim Con As String
        Dim objDACon As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Dim StrPrdFB As String
        Dim StrSGLHeadId As String
        Dim StrGLHeadID As String
        Dim strUniqueKey As String
        Dim strRefPolid As String
        Dim strAcctDetFinal As String

        Dim StrMnuId As String
        Dim strUsrID As String
        Dim strLogDt As String
        Dim StrBrId As String
        Dim StrCtdDt As String


        Try

            Dim AuthRet(2) As String

            ' Parses into the class field ds, replacing whatever an earlier call left there.
            objXMLMsg.FuncGetXMLString(strXmlMsg, strCtlDetails, ds, StrErrMsg, _ScrXmlSchema)                'This Function Convers XML to DataSet

            strOPRTN = objBSyGen.FnRtnEntColValue(strCtlDetails, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(strCtlDetails, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(strCtlDetails, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(strCtlDetails, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(strCtlDetails, "evBrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(strCtlDetails, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(strCtlDetails, "evScrId")
            ' Menu + user + datetime key used for the connection, the transaction and all calls
            ' below.
            strUniqueKey = StrMnuId & strUsrID & StrCtdDt

            StrLang = objBSyGen.FnRtnEntColValue(strCtlDetails, "evUsrBrwLang")

            ' The composite key reads the named table while the ids below read Tables(0), so
            ' INS_tArrearDetails must be the first table for both to describe the same row.
            strAcctDetFinal = ds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + ds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + ds.Tables("INS_tArrearDetails").Rows(0).Item(5)
            StrGLHeadID = ds.Tables(0).Rows(0).Item(1)
            StrPrdFB = ds.Tables(0).Rows(0).Item(3)
            StrSGLHeadId = ds.Tables(0).Rows(0).Item(5)
            strRefPolid = ds.Tables(0).Rows(0).Item(6)


            ' Uses a local DAComCon, so this transaction is independent of ObjDB; a commit-only
            ' transaction groups the pending-record delete and the committed delete.
            objDACon.FuncCreateConnection(strUniqueKey, Con)                                                        'To Create Connection
            objDACon.FuncBeginTransaction(strUniqueKey, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UL_COMMITONLY)    'TO Begin Transaction
            objDAL.ScrXmlSchema = ScrXmlSchema
            ' Pending copies for this record are removed first; only when that reports "-1" is the
            ' committed row deleted and message P002 added.
            AuthRet = objAuth.FnDelUnAuthRecs(strUniqueKey, StrMnuId, strAcctDetFinal, StrBrId)

            If AuthRet(0) = "-1" Then
                objDAL.FnDelete(strUniqueKey, StrGLHeadID, StrPrdFB, StrSGLHeadId, strRefPolid)
                AuthRet(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"), "")
                AuthRet(1) = objXMLMsg.FuncSetXMLString(strCtlDetails, ds, StrErrMsg)
            Else
                ' Any other status is reported as "0", with the unauthorised store's text used as
                ' the message.
                AuthRet(0) = "0"                                   'Status is Unsuccessful
                StrErrMsg = AuthRet(1)
                AuthRet(1) = objXMLMsg.FuncSetXMLString(strCtlDetails, ds, StrErrMsg)
            End If

            ' The commit runs on both branches; only an exception triggers the rollback below.
            objDACon.FuncCommitTransaction(strUniqueKey)                                                'To Commit Transaction
            ' The result is assigned to the function name, so Finally still closes the connection
            ' before the caller gets it.
            FnDeleteFrmDB = AuthRet

        Catch e As Exception                                                                'Catch Exceptions

            objDACon.FuncRollbackTransaction(strUniqueKey)                                              'To Roll back
            Throw
        Finally

            objDACon.FuncCloseConnection(strUniqueKey)
        End Try

    End Function

    '--------------------------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Set values into DB for given record
    ''' </summary>
    ''' <param name="strXmlMsg">XML String with XML Values to be set for the passed key</param>
    ''' <param name="blnAllowOverride">If a function is to be considered as overridden provide as True, Else False</param>
    ''' <returns>1.Record Status as -1 with extension string if record inset/update is successful
    ''' 2. 0 and Error Message in case of problem with passed key values or other problem in execution
    ''' </returns>
    ''' <remarks></remarks>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim strPrdFB As String
        Dim strSGLHeadId As String
        Dim strgheadId As String
        Dim strCurrDate As String
        Dim s As DataSet
        Dim strRefPolid As String
        Dim strAcctDetFinal As String
        Dim lstrlanguage As String

        Try
            s = New DataSet

            ' ErrorFlag and the status slots are reset on every call because they are class fields
            ' that persist between calls on the same instance.
            StrRet(0) = "-1"
            lstrlanguage = "-1"
            ErrorFlag = 0
            ' Header and details go into the shared HeaderCol and Detailds, which FnInsert,
            ' FnUpdate, FnReject and FnApprove read later in this call.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)      'Gets Details and Header XML
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")                             'Collects Menu Id from Header
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")                             'Collects Screen Id from header
            ' Creator and created date for inserts and updates come from the user id and login
            ' date, not from evDateTime.
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")                             'Collects Login Id from header
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")                             'Collects Login date time fromm header
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")                               'Collects Login branch from header
            strCurrDate = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")                       'Collects Datetime string from header
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")                         'Collects operation tag from header
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")


            ' Composite key built from Tables(0) columns 1, 3 and 5; the helpers rebuild it from
            ' the named table, so INS_tArrearDetails must be the first table.
            strAcctDetFinal = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3) + "|" + Detailds.Tables(0).Rows(0).Item(5)
            strgheadId = Detailds.Tables(0).Rows(0).Item(1)
            strPrdFB = Detailds.Tables(0).Rows(0).Item(3)
            strSGLHeadId = Detailds.Tables(0).Rows(0).Item(5)
            strRefPolid = Detailds.Tables(0).Rows(0).Item(6)


            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Screen id + user + datetime (unlike the menu-based keys elsewhere); this key names
            ' the connection and transaction that every helper below runs in.
            UniqueId = StrScrId & StrCtdBy & strCurrDate      ''Creates unique id with Lgin dt time
            ConStr = objBConfg.GetCnStr                                  'Gets Connection string
            ObjDB.FuncCreateConnection(UniqueId, ConStr)                  'To open Connection    
            ' All inserts, updates and unauthorised-store writes made by the helpers run in this
            ' one transaction, which is committed or rolled back after the Select.
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UL_COMMITONLY)               'Begin Transaction

            ReturnString(0) = "-1"                                  'Initiates Return String


            ObjBL.ScrXmlCaption = _ScrXmlCaption                              'Passing Screen xml caption
            ObjBL.ScrXmlSchema = _ScrXmlSchema                                  'Passing the xml Schema

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            'To take action based on operation tag, menu access and business function outcome

            Select Case Operation
                ' "NC" (new) case: checks only the SGLHead account (kind 3) and then the policy
                ' number.
                Case "NC"

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strSGLHeadId, StrErrMsg, StrLang, 3)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChkPolcyNo(UniqueId, strRefPolid, StrErrMsg, StrLang)
                    ' Unlike the "MC" case, here a "-1" from FnChkPolcyNo stops the insert, and
                    ' its text is returned with status "0".
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ' May set ErrorFlag to 1 when the DAL insert reports "0", which makes the
                    ' transaction roll back below.
                    FnInsert()                                                                                      'Insert Procedure

                    ReturnString(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                ' "MC" (modify) case: runs the same ordered four checks as the fetch "M" case,
                ' then updates through FnUpdate and adds message P001.
                Case "MC"

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strgheadId, StrErrMsg, StrLang, 1)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strPrdFB, StrErrMsg, StrLang, 2)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, strSGLHeadId, StrErrMsg, StrLang, 3)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    ReturnString = ObjBL.FnChkPolcyNo(UniqueId, strRefPolid, StrErrMsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If

                    If ReturnString(0) = "-1" Then
                        FnUpdate()                                                                                      'Update function call
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"
                    End If
                ' Reject and approve set their own message through StrMsgId; ReturnString(0) keeps
                ' the "-1" set before the Select.
                Case "R"
                    FnReject()
                Case "A"
                    FnApprove()

            End Select

            'This validation is for both user authorable and master maintainable screens
            If ErrorFlag = 0 Then

                ObjDB.FuncCommitTransaction(UniqueId)                                       'Commit Transaction
            Else

                ObjDB.FuncRollbackTransaction(UniqueId)                                       'RollBack Transaction
            End If

            ' Reply built from the shared header and details, with every message appended during
            ' the call.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString
        Catch ex As Exception
            ' Any exception from the checks or helpers undoes the whole transaction before it is
            ' rethrown.
            ObjDB.FuncRollbackTransaction(UniqueId)                                             'RollBack Transaction
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()

        Dim obj As New WELNONO.DAL_INSUR.clsDAL_INSArrearsDetls
        Dim s As DataSet
        Dim strUniqueKey As String
        Dim StrMnuId As String
        Dim strUsrID As String
        Dim StrCtdDt As String

        Try
            s = New DataSet
            ' Parses into the class field dsobj; the BrID default on the next line comes from the
            ' header branch.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)      'To get Column Entity XML
            'To fill General Values
            dsobj.Tables("INS_tArrearDetails").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUniqueKey = StrMnuId & strUsrID & StrCtdDt     'create unique id with login dt time
            ConStr = objBConfg.GetCnStr           'Get Connection string
            ObjDB.FuncCreateConnection(strUniqueKey, ConStr)      'TO open Connection
            ' Looks up product ids by menu; when no row comes back, PrdID and DPrdID keep the
            ' values they had in the request.
            s = obj.FnGetPrdId(strUniqueKey, StrMnuId)
            If s.Tables(0).Rows.Count <> 0 Then
                ' Column 0 of the first row goes to PrdID and column 1 to DPrdID.
                dsobj.Tables("INS_tArrearDetails").Rows(0)("PrdID") = s.Tables(0).Rows(0).Item(0)
                dsobj.Tables("INS_tArrearDetails").Rows(0)("DPrdID") = s.Tables(0).Rows(0).Item(1)
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch e As Exception

            Throw
        Finally
            ObjDB.FuncCloseConnection(strUniqueKey)
        End Try

    End Function

    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String

        Dim dsTmpMain As DataSet
        Dim colTmp As Collection
        Dim colTmp1 As Collection

        Try
            dsTmpMain = New DataSet
            colTmp = New Collection
            colTmp1 = New Collection

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsTmpMain, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key here is user + menu + datetime, a different order from the menu-first keys
            ' in the other methods.
            strUnqID = strUsrID & StrMnuId & strLogDt

            ' The values and parameter names are paired by position: the menu id goes to p_MnuID
            ' and the branch id to p_BrID, so both collections must be filled in the same order.
            colTmp.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"), Nothing, Nothing, Nothing)
            colTmp.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"), Nothing, Nothing, Nothing)
            colTmp1.Add("p_MnuID", Nothing, Nothing, Nothing)
            colTmp1.Add("p_BrID", Nothing, Nothing, Nothing)
            objDALBSy.FuncInitComp()
            ' strPurpose selects the list on the DAL side; the resulting dataset is returned as
            ' XML.
            dsTmpMain = objDALBSy.FnRtnListItem(strUnqID, strPurpose, colTmp, colTmp1)
            FnRtnListItem = objthedll.FnDSToXML(dsTmpMain)

        Catch
            Throw
        End Try

    End Function
    '------------------------------------------------------------------------------------------------------------------------------
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)

        Try
            If StrBtnType <> "" Then
                ' Replace removes every "</ERRMSG>", and the values are joined in as they are,
                ' without XML escaping.
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE><DEFFOCUS>" & StrDefFocus & "</DEFFOCUS><DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Merges the current appropriation rows into the TBLCONTROL PendingApp and ActualApp XML
    ''' fields: PendingApp gets a default one-record template when empty, and ActualApp gains the
    ''' rows of ds unless a row for the same account, product and branch is already present.
    ''' </summary>
    Private Function FnFetchAppropDet() As String

        Try

            Dim ds As New DataSet
            Dim ds1 As New DataSet
            Dim dv1 As DataView
            Dim ds_final As New DataSet
            Dim app As String
            Dim strOldXML As String
            Dim strNewXML As String

            strOldXML = ds_final.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strNewXML = ds_final.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If strOldXML = "" Then
                strOldXML = "<Apprptn><ApprRec GLHeadName=" & """ " & "OverDueAmt=" & """ " & "PendAmt=" & """ " & "/>" & "</Apprptn>"
            End If


            If strNewXML <> "" Then
                ds1 = objthedll.FnXMLToDS(strNewXML, "")
                dv1 = New DataView(ds1.Tables(0))
                ' The filter is set on the table's DefaultView and the count is read from that
                ' same view, so the match test uses AcctID, PrdID and BrID from the first row of
                ' the first table.
                dv1.Table.DefaultView.RowFilter = "AcctID='" & ds_final.Tables(0).Rows(0).Item("AcctNo") & "' and PrdID='" & ds_final.Tables(0).Rows(0).Item("PrdID") & "' and BrID='" & ds_final.Tables(0).Rows(0).Item("BrID") & "'"

                If dv1.Table.DefaultView.Count = 0 Then
                    If strNewXML = "" Then

                        strNewXML = strNewXML & objthedll.FnXMLInAttrFrmt(ds)
                    Else
                        ' Appends by splicing: the new fragment loses its opening <Apprptn> and
                        ' replaces the existing closing tag, e.g. "<Apprptn><A/></Apprptn>" plus
                        ' "<B/></Apprptn>" gives "<Apprptn><A/><B/></Apprptn>".
                        app = objthedll.FnXMLInAttrFrmt(ds).Replace("<Apprptn>", "")
                        strNewXML = strNewXML.Replace("</Apprptn>", app)
                    End If
                End If

            Else
                ' With no existing ActualApp, it is filled only when ds has a table with at least
                ' one row.
                If ds.Tables.Count <> 0 Then

                    If ds.Tables(0).Rows.Count <> 0 Then
                        strNewXML = objthedll.FnXMLInAttrFrmt(ds)

                    End If

                End If
            End If

            ds_final.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strOldXML
            ds_final.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strNewXML

        Catch
            Throw
        End Try

    End Function
    '------------------------------------------------------------------------------------------------------------------------------
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                    Optional ByVal yRnEnable As Char = Nothing, _
                    Optional ByVal yRnVisible As Char = Nothing, _
                    Optional ByVal yRnReadOnly As Char = Nothing, _
                    Optional ByVal yRnRowHide As Char = Nothing, _
                    Optional ByVal yRnClearCtl As Char = Nothing, _
                    Optional ByVal FocusToCtlID As String = Nothing, _
                    Optional ByVal IsNewDataRow As Boolean = False)

        Try

            ' Targets the last TBLOMTASK row by default; on an empty table with IsNewDataRow False
            ' the index is -1 and the row access throws.
            Dim yrIdx As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim yrDR As DataRow

            'Case when New row need to be added
            If IsNewDataRow = True Then
                yrIdx = yrIdx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= yrIdx Then
                    yrDR = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(yrDR)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("CTLID") = CtlID

            ' A Char left at Nothing is Chr(0), so an omitted flag writes "" rather than a
            ' character; e.g. calling with CtlID "TXT1" and only yRnEnable "Y" writes ENABLE "Y"
            ' and empty strings to the other flags of that row.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("CLEARCTL") = ""
            End If

            ' VB treats an empty string as equal to Nothing, so both "" and an omitted
            ' FocusToCtlID write "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(yrIdx).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row; Columns.Add throws
    ''' when that name already exists, so each name can be assigned only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    '------------------------------------------------------------------------------------------------------------------------------

    Public Property ParentScrId() As String               'To set parent Scr Id- Wizard Only
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String               'To set parent Mnu ID- Wizard Only
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String                 'Set parent XML,Parent form name and Parent FOrm values- Wizard Only
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Serves screen events: only a TextChanged on TXTGLHeadId is handled, by validating the
    ''' entered GL head; any other control or event returns the request XML unchanged with status
    ''' "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim StrUnqKy As String
        Dim dsT As New DataSet
        Dim StrMnuId As String
        Dim strUsrID As String
        Dim strLogDt As String
        Dim StrCtdDt As String

        Try

            Dim strRetval() As String = New String(2) {}
            Dim strHeadId As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)       'Gets Details and Header XML
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr                 'Get Connection string
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Menu + user + datetime key; the connection opened under it is closed in Finally even
            ' when the lookup throws.
            StrUnqKy = StrMnuId & strUsrID & StrCtdDt    'create unique id with login dt time
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ObjDB.FuncCreateConnection(StrUnqKy, strConn)       'TO open Connection
            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                strHeadId = ds.Tables("INS_tArrearDetails").Rows(0)("GLHeadId")
                ' Looks up the head typed into GLHeadId; the reply is built from the request
                ' dataset ds, not from the parsed dsT.
                strRetval = objDAL.FnGetHeadDetails(StrUnqKy, strHeadId, StrErrMsg, StrLang)

                If strRetval(0) = "-1" Then

                    dsT = objthedll.FnXMLToDS(strRetval(1), "")
                    strRetval(0) = "-1"
                    strRetval(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                Else

                    ' A failed lookup on an empty head id counts as success, so clearing the field
                    ' shows no error; a non-empty id that fails returns "0" with the lookup's
                    ' message.
                    If Len(strHeadId) = 0 Then
                        strRetval(0) = "-1"
                        strRetval(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else

                        strRetval(0) = "0"
                        StrErrMsg = strRetval(1)
                        strRetval(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    End If

                End If

            Else

                strRetval(0) = "-1"
                strRetval(1) = strXmlMsg

            End If

            Return strRetval

        Catch e As Exception

            Throw

        Finally

            ObjDB.FuncCloseConnection(StrUnqKy)

        End Try

    End Function

    ''' <summary>
    ''' Insert step of FnSetToDB: it relies on Detailds, UniqueId, StrMnuId, StrScrId, StrCtdBy,
    ''' StrCtdDt and StrBrId set there and runs inside its transaction.
    ''' </summary>
    Public Function FnInsert() As String
        Dim Ret() As String
        Dim xmlString As String
        Dim RetDT() As String
        Dim strRetArr() As String
        Dim StrHisALw As String
        Dim status As String
        Dim strAcctDetFinal As String
        Try

            ReDim Ret(3)
            ReDim RetDT(2)
            ReDim strRetArr(2)
            xmlString = objthedll.FnDSToXML(Detailds)
            strAcctDetFinal = Detailds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(5)

            ' A "0" from the approval check leads to the history-maintenance check; any other
            ' answer turns history off for this insert.
            Ret = objAuth.FnChkApprv(UniqueId, StrMnuId)

            If Ret(0) = "0" Then                                'Checks Menu is auth enabled

                StrHisALw = FnIsHistory(UniqueId, StrScrId, StrMnuId)       'Checks If History maintainance enabled

            Else
                StrHisALw = "N"
            End If

            RetDT = objDAL.FnInsert(UniqueId, xmlString, StrScrId, StrHisALw, StrCtdBy, StrCtdDt)

            ' A "0" from the DAL insert sets ErrorFlag, which makes FnSetToDB roll back instead of
            ' commit.
            If RetDT(0) = "0" Then

                ErrorFlag = 1

            Else

                ' After a successful insert, a pending copy is recorded under the screen id with
                ' the full detail XML.
                objAuth.FnInsertUnAuth(UniqueId, StrScrId, strAcctDetFinal, StrBrId, "", StrCtdBy, StrCtdDt, xmlString)   'Records unauthorised record for the changes

                ' In a wizard flow, the parent record is stored first when it has no pending copy
                ' yet, and the child record under StrMnuId is stored only if that parent insert
                ' reports "-1".
                If _ParentMnuId <> "" Then

                    strRetArr = objAuth.FnFetchFrmUnAuth(UniqueId, _ParentMnuId, strAcctDetFinal, StrBrId)
                    If strRetArr(0) = "0" Then

                        strRetArr = objAuth.FnInsertUnAuth(UniqueId, _ParentMnuId, strAcctDetFinal, StrBrId, "", StrCtdBy, StrCtdDt, _ParentXML)

                        If strRetArr(0) = "-1" Then

                            strRetArr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId, "", StrCtdBy, StrCtdDt, xmlString)

                            If strRetArr(0) <> "-1" Then

                                status = "0"

                            End If

                        Else

                            status = "0"

                        End If

                    Else

                        ' Parent already pending: only the child record is stored under StrMnuId.
                        strRetArr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId, "", StrCtdBy, StrCtdDt, xmlString)

                        If strRetArr(0) <> "-1" Then

                            status = "0"

                        End If
                    End If
                ElseIf strRetArr(0) <> "-1" Then

                    status = "0"

                End If

            End If

        Catch ex As Exception

            Throw

        End Try

    End Function
    ''' <summary>
    ''' Update step of FnSetToDB, run in its transaction with the shared Detailds and keys.
    ''' </summary>
    Public Function FnUpdate() As String
        Dim Ret() As String
        Dim HisAlw As String
        Dim xmlString As String
        Dim strAcctDetFinal As String
        Dim AuthRet() As String

        Try

            ReDim Ret(3)

            HisAlw = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            xmlString = objthedll.FnDSToXML(Detailds)
            strAcctDetFinal = Detailds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(5)
            Ret = objAuth.FnChkApprv(UniqueId, StrMnuId)

            ' Here a non-"0" from FnChkApprv takes the pending-copy path, while in FnInsert a "0"
            ' leads to the history check.
            If Ret(0) <> "0" Then


                ' Upsert of the pending copy: insert when none exists ("0"), otherwise update the
                ' existing one with the new XML.
                AuthRet = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId)

                If AuthRet(0) = "0" Then

                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId, "", StrCtdBy, StrCtdDt, xmlString)

                Else

                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId, "", xmlString, StrCtdBy, StrCtdDt)

                End If

                ' History is turned off on the pending path, and the DAL update is passed "Y"
                ' instead of "N".
                HisAlw = "N"

                objDAL.FnUpdate(UniqueId, xmlString, StrScrId, HisAlw, StrCtdBy, StrCtdDt, Operation, "Y")


            Else

                objDAL.FnUpdate(UniqueId, xmlString, StrScrId, HisAlw, StrCtdBy, StrCtdDt, Operation, "N")

            End If

        Catch ex As Exception

            Throw

        End Try


    End Function
    ''' <summary>
    ''' Reject step of FnSetToDB: it calls the unauthorised store's reject, writes the current
    ''' details through the DAL with flag "R", and deletes the pending copy whatever the result; it
    ''' has no Try, so an exception reaches FnSetToDB's rollback.
    ''' </summary>
    Public Function FnReject() As String

        Dim strAcctDetFinal As String
        Dim HisAlw As String
        Dim Retarr(3) As String

        strAcctDetFinal = Detailds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(5)

        HisAlw = FnIsHistory(UniqueId, StrScrId, StrMnuId)

        Retarr = objAuth.FnReject(UniqueId, StrMnuId, strAcctDetFinal, StrBrId)

        Retarr = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, HisAlw, StrCtdBy, StrCtdDt, Operation, "R")

        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId)

        ' The message depends only on the DAL update result: "-1" gives P004, anything else E001.
        If Retarr(0) = "-1" Then

            StrMsgId = "P004"

        Else

            StrMsgId = "E001"

        End If

        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")

    End Function

    ''' <summary>
    ''' Approve step of FnSetToDB: the unauthorised store's status code selects what happens and
    ''' which message is added.
    ''' </summary>
    Public Function FnApprove() As String

        Dim strAcctDetFinal As String
        Dim HisAlw As String
        Dim AppArray(3) As String

        Try

            strAcctDetFinal = Detailds.Tables("INS_tArrearDetails").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tArrearDetails").Rows(0).Item(5)

            HisAlw = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            AppArray = objAuth.FnApprove(UniqueId, StrMnuId, strAcctDetFinal, StrBrId, StrCtdBy, StrCtdDt)

            ' Code "1": the approved record is nested XML (the first row's first column holds it),
            ' so it is parsed twice, then written through the DAL; only a "-1" from that write
            ' removes the pending copy and gives P003, otherwise E014.
            If AppArray(0) = "1" Then

                ds = objthedll.FnXMLToDS(AppArray(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                AppArray = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, HisAlw, StrCtdBy, StrCtdDt, Operation, "N")
                If AppArray(0) = "-1" Then
                    objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strAcctDetFinal, StrBrId)
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf AppArray(0) = "2" Then
                StrMsgId = "P003"
                AppArray(0) = "-1"
            ElseIf AppArray(0) = "3" Then
                StrMsgId = "P007"
            ElseIf AppArray(0) = "4" Then
                StrMsgId = "P008"
            ElseIf AppArray(0) = "5" Then
                StrMsgId = "P007"
            End If

            ' Any other status code leaves StrMsgId as it was from an earlier call on this
            ' instance, so that message is appended.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")

        Catch e As Exception
            Throw
        End Try

    End Function


End Class
