#Region "Imports"
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_Insurance
Imports WELNONO.DAL_Insurance
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation
#End Region

Namespace OM_Insurance
''' <summary>
''' Server-side handler for a claim-details screen. Each public entry point takes the screen's XML
''' message. All of them except FnInitPage unpack it through FnAssgnEvToStr into the shared fields
''' below, open a connection keyed by strunqid and branch on the operation tag in strmode. Results
''' go back as a string array: slot 0 is a status code, where "-1" usually means success, and slot 1
''' is the rebuilt screen XML carrying the accumulated messages. Per-call state lives in fields, so
''' two calls on one instance overwrite each other's keys, mode and messages.
''' </summary>
Public Class OM_ClaimDetls
#Region "Global Declarations"

    ''' <summary>
    ''' Message envelope that every FuncAppendMessage call extends. No method in this class resets
    ''' it, so messages from an earlier call on the same instance stay in the reply of the next one.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema and caption XML, supplied through the properties. They are copied into objbl
    ''' or objdal before each validation or write, and they are read when the incoming XML is
    ''' parsed.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strscreenxml is the whole parsed screen DataSet serialised again by FnAssgnEvToStr. strunqid
    ''' is the key that objDATxn, the validators and the DAL calls use to find the open connection
    ''' and transaction.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Shared result array for FnSetToDB. It is declared with upper bound 2, so slots 0 to 2 exist,
    ''' but only 0 and 1 are read. Some modes replace the array with the one returned by a helper.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    ''' <summary>
    ''' Scratch result of the latest helper call. Most helpers return a fresh array that replaces
    ''' this one, so slot 1 holds whatever that helper put there until it is overwritten.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strchanges As String
    ''' <summary>
    ''' strScrMVal holds the record key "BrID|PrdID|ClaimID". It identifies the record in the
    ''' unauthorised queue, the draft store and the status lookups.
    ''' </summary>
    Private struniqueid, strmode, strCrtdBy, strScrChangXML, strScrMVal, strBrnchID As String
    ''' <summary>
    ''' strPKID is the HDU_PK_ID from TBLCONTROLDEF. It picks a single queued, draft or history row.
    ''' </summary>
    Private strVendrID, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid As String
    Private strMsgID, strlinkid, strdoccode, strtxnflag As String
    Private strMnuID, strXmlVal, stropbrid, strDtTime, strdispfld As String
    ''' <summary>
    ''' Environment-variable collection filled when the message is parsed. It is read back with
    ''' FnRtnEntColValue and changed with FnChngEntColValues before each reply is serialised.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private colln As Collection
    Private strBrID, strPrdID, strAcctID, strClaimID As String
    Private StrStatus(2) As String
    Private dss As DataSet
    Private DsMst, objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft As New DataSet
    Private dsom, ds, dsDocType, dsHis, dssel, ds1, dssupd As New DataSet
    ''' <summary>
    ''' TxnFlag is True while FnSetToDB has a transaction open. Its Finally block rolls back when
    ''' the flag is still set, so every normal path clears it right after a commit or rollback.
    ''' </summary>
    Private TxnFlag, tranmode1, tranmode2 As Boolean
    Private StrMsgParam, strerrmsg1 As String
    ''' <summary>
    ''' Parent menu id and parent XML. When the parent menu id is set, a non-auto-approved new
    ''' commit also queues the parent's XML under the parent menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private objdal As New DAL_ClaimDetls
    Private objxmlmsg As New clsXMLMessage
    Private objsys As New clsWELNONO
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New DAL_Draft
    Private objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager. Connections are addressed by the strunqid string, so the
    ''' key used to create a connection must match the one used to commit, roll back and close it.
    ''' </summary>
    Private objDATxn As New DAComCon
    Private objthedll As New StrManip
    Private objconfig As New CBS_Config
    Private objbl As New BL_ClaimDetls
    ''' <summary>
    ''' Sequence source for claim numbers: FuncGenDocCode reads the next value and FuncGenDocCodeChk
    ''' checks a proposed value.
    ''' </summary>
    Private objSeqGen As New DAComCon_SeqCreator
    Private strLang As String
    Private objbr As New ClsBRValidation
#End Region
#Region "Insert and update Function"
    ''' <summary>
    ''' Loads a claim for display, chosen by strmode. N validates a new entry and assigns a claim
    ''' number. M shows a pending unauthorised change if one exists, otherwise the stored record. U
    ''' loads a queued record by primary key. V views the stored record, H loads history and G loads
    ''' a draft. The connection opened here is closed in Finally whether the call returns or throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strBrchId, strAccId, strProdId, strClmId, strClaimDt As String
            Dim strActBrId, StrActPrdId, strActClaimId As String
            Dim Str(2) As String
            ' Must run first: it replaces dsobj and sets strTblName, strmode, strunqid, strconn,
            ' strScrMVal and strPKID, which every branch below reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' Key fields come from row 0 of the main screen table, so the incoming XML must carry
            ' at least one data row, or these lookups throw.
            strBrchId = dsobj.Tables(strTblName).Rows(0)("BrID")
            strProdId = dsobj.Tables(strTblName).Rows(0)("PrdID")
            strAccId = dsobj.Tables(strTblName).Rows(0)("AcctID")
            strClmId = dsobj.Tables(strTblName).Rows(0)("ClaimID")
            strClaimDt = dsobj.Tables(strTblName).Rows(0)("ClaimDt")

            strActBrId = dsobj.Tables(strTblName).Rows(0)("BrID")
            StrActPrdId = dsobj.Tables(strTblName).Rows(0)("PrdID")
            strActClaimId = dsobj.Tables(strTblName).Rows(0)("ClaimID")
            ' Opens the connection under the key built by FnAssgnEvToStr. Every helper below
            ' receives strunqid so it works on this same connection.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption
            Select Case strmode
                Case "N"
                    ' In new mode a validator status of "0" means failure. Its message replaces
                    ' StrErrMsg and the claim number is left as entered.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        Str(0) = "0"
                    Else
                        ' On a pass, the claim number is replaced by the next value of the "CLAIM"
                        ' sequence. FuncGenDocCode returns Nothing when the sequence reply has no
                        ' rows.
                        dsobj.Tables(strTblName).Rows(0)("ClaimID") = FuncGenDocCode(strunqid, "CLAIM")
                        Str(0) = "-1"
                    End If
                    ' The screen is rebuilt from dsobj on both branches, so the client gets either
                    ' the new number with status "-1" or the errors with status "0".
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Str(1) = XMLStr
                Case "M"
                    Dim dss, DsUnAuth As New DataSet
                    Dim strdraft As String
                    ' Modify mode works on a separate DataSet parsed back from the serialised
                    ' screen, so dsobj keeps its control tables for the stored-record path below.
                    dss = objthedll.FnXMLToDS(strscreenxml)
                    'Validating against Schema
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Here the validator's "-1" ends the call: its message is returned with status
                    ' "1" and nothing is fetched.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "1" Then

                        Dim DsMst As New DataSet
                        ' Looks for a pending change to this record in the unauthorised queue. A
                        ' status of "6" adds message P009 and returns the screen. "0" means
                        ' nothing is pending and falls to the stored-record path. Any other status
                        ' means a queued copy exists and is shown instead.
                        Str = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If Str(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                        ElseIf Str(0) <> "0" Then
                            DsUnAuth = objthedll.FnXMLToDS(Str(1))
                            ' The first cell of the queue reply's first row holds the queued
                            ' screen's own XML, so it is parsed a second time to get the screen
                            ' DataSet.
                            dss = objthedll.FnXMLToDS(DsUnAuth.Tables(0).Rows(0)(0))

                            ' When the parsed copy has no rows, execution leaves the Select and
                            ' returns Str as the queue call left it, with the raw queue XML still
                            ' in slot 1.
                            If dss.Tables(0).Rows.Count > 0 Then

                                ' Loads the record-status environment values. The queued path
                                ' passes "N" as the first flag, whereas the stored-record paths
                                ' pass "Y".
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsRecStat As New DataSet
                                ' Status "1" means a status row was found. Its SendToEdit,
                                ' LstModBy and LstModDt values are copied into the environment so
                                ' the client shows who last changed the record and whether it was
                                ' sent back for edit. Each display branch repeats this block.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strBrchId, strProdId, strClmId)
                                If StrLclRet(0) = "1" Then
                                    dsRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                                End If
                                Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                                Return Str
                            End If
                        Else
                            Dim Str1() As String
                            Dim dsmain As DataSet
                            Dim dsmodify, dsclonedset As DataSet

                            ' Reads the stored claim and its policy data. A status of "1" is
                            ' treated as not found and produces message V017.
                            Str1 = objdal.Fngetdata(strScrID, strunqid, strScrMVal, strBrchId, strProdId, strAccId, strClmId, strClaimDt)

                            dsclonedset = New DataSet
                            dsmodify = New DataSet
                            dsmain = New DataSet
                            ' The reply DataSet is named "DETAIL" and assembled from two sources.
                            ' The claim table comes from the database, and the three control
                            ' tables come from the incoming screen, so the screen's control
                            ' metadata survives.
                            dsmodify.DataSetName = "DETAIL"
                            Dim tbltable As New DataTable

                            If Not Str1(0) = "1" Then
                                dsclonedset = objthedll.FnXMLToDS(Str1(1))
                                ' Copy is needed because an ADO.NET DataTable can belong to only
                                ' one DataSet. Adding the original table would throw an
                                ' ArgumentException.
                                tbltable = dsclonedset.Tables("INS_tClaimDetails").Copy
                                dsmodify.Tables.Add(tbltable)
                                tbltable = dsobj.Tables("TBLCONTROL").Copy
                                dsmodify.Tables.Add(tbltable)
                                tbltable = dsobj.Tables("TBLCONTROLDEF").Copy
                                dsmodify.Tables.Add(tbltable)
                                tbltable = dsobj.Tables("TBLOMTASK").Copy
                                dsmodify.Tables.Add(tbltable)
                                ' Label fields for the policy come from row 0 of INS_tInstEnt in
                                ' the stored-record reply, so that table must hold a row for the
                                ' claim's account.
                                dsmodify.Tables("TBLCONTROL").Rows(0)("PolicyNo") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PolicyNo")
                                dsmodify.Tables("TBLCONTROL").Rows(0)("PolicyDescr") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PolicyDescr")
                                dsmodify.Tables("TBLCONTROL").Rows(0)("SumAssured") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("SumAssured")
                                dsmodify.Tables("TBLCONTROL").Rows(0)("PremAmount") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PremAmount")
                                dsmodify.Tables("TBLCONTROL").Rows(0)("PremFreq") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PremFreq")

                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                Dim dsRecStat As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strBrchId, strProdId, strClmId)
                                If StrLclRet(0) = "1" Then
                                    dsRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                                End If
                                Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmodify, StrErrMsg)
                                Str(0) = "-1"
                                Return Str
                            Else
                                Str(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                                Return Str
                            End If
                        End If


                    Else
                        ' Any validator status other than "-1" or "1" copies the validator message
                        ' and returns status "1" with the screen.
                        StrErrMsg = StrLclRet(1)
                        Str(0) = "1"
                        Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dss, StrErrMsg)
                    End If
                Case "U"
                    ' Queue mode: HDU_PK_ID selects one queued record. A queue status of "0" means
                    ' none was found, so message P019 is added and status "0" is returned.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim StrUnAuthRet As String()
                    StrUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    If StrUnAuthRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        Str(0) = "0" : Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return Str
                    End If
                    dsobj = objthedll.FnXMLToDS(StrUnAuthRet(1))
                    Dim dsTemp = New DataSet()
                    ' The first cell of the queue row holds the queued screen XML, and that XML is
                    ' parsed into the DataSet returned to the client.
                    dsTemp = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    ' The key is rebuilt from the queued record rather than the incoming screen,
                    ' so the status lookups target what is queued. For example, BrID "001", PrdID
                    ' "69" and ClaimID "C100" give "001|69|C100".
                    strScrMVal = dsTemp.Tables(0).Rows(0)("BrID") + "|" + dsTemp.Tables(0).Rows(0)("PrdID") + "|" + dsTemp.Tables(0).Rows(0)("ClaimID")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strBrchId = dsTemp.Tables("INS_tClaimDetails").Rows(0)("BrID")
                    strProdId = dsTemp.Tables("INS_tClaimDetails").Rows(0)("PrdID")
                    strAccId = dsTemp.Tables("INS_tClaimDetails").Rows(0)("AcctID")
                    strClmId = dsTemp.Tables("INS_tClaimDetails").Rows(0)("ClaimID")
                    Dim dsRecStat As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strBrchId, strProdId, strClmId)
                    If StrLclRet(0) = "1" Then
                        dsRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                    End If

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsTemp, StrErrMsg)
                    Str(0) = "-1"
                    Str(1) = XMLStr
                Case "V"
                    Dim dsmodify, dsclonedset As New DataSet
                    Dim strdraft As String
                    dsmodify.DataSetName = "DETAIL"

                    Dim tbltable As New DataTable
                    'Validating against Schema
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' View mode validates the incoming screen first. Status "0" returns the
                    ' messages with status "0", and any other status goes on to read the stored
                    ' record.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        Str(0) = "0"
                        Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        Dim Str1() As String

                        Str1 = objdal.Fngetdata(strScrID, strunqid, strScrMVal, strBrchId, strProdId, strAccId, strClmId, strClaimDt)

                        If Not Str1(0) = "1" Then
                            dsclonedset = objthedll.FnXMLToDS(Str1(1))
                            tbltable = dsclonedset.Tables("INS_tClaimDetails").Copy
                            dsmodify.Tables.Add(tbltable)
                            tbltable = dsobj.Tables("TBLCONTROL").Copy
                            dsmodify.Tables.Add(tbltable)
                            tbltable = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsmodify.Tables.Add(tbltable)
                            tbltable = dsobj.Tables("TBLOMTASK").Copy
                            dsmodify.Tables.Add(tbltable)
                            dsmodify.Tables("TBLCONTROL").Rows(0)("PolicyNo") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PolicyNo")
                            dsmodify.Tables("TBLCONTROL").Rows(0)("PolicyDescr") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PolicyDescr")
                            dsmodify.Tables("TBLCONTROL").Rows(0)("SumAssured") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("SumAssured")
                            dsmodify.Tables("TBLCONTROL").Rows(0)("PremAmount") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PremAmount")
                            dsmodify.Tables("TBLCONTROL").Rows(0)("PremFreq") = dsclonedset.Tables("INS_tInstEnt").Rows(0)("PremFreq")

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsRecStat As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strBrchId, strProdId, strClmId)
                            If StrLclRet(0) = "1" Then
                                dsRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmodify, StrErrMsg)
                            ' Assigning the integer -1 to a String element stores "-1" through
                            ' implicit conversion, so callers see the same text as the other
                            ' success paths.
                            Str(0) = -1
                            Return Str
                        Else
                            ' When the stored record is not found, message P019 is added and
                            ' status "1" is returned with the incoming screen.
                            Str(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If
                        Return Str
                    End If
                Case "H"
                    Dim DsOld As New DataSet
                    Dim tbltable As New DataTable
                    'Validating against Schema
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' History mode: a validator status of "-1" produces message V002, built with
                    ' the DocCode caption, and returns status "1". Any other status loads the
                    ' history rows by primary key.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        Dim strMsgVal As String
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "DocCode")
                        strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                        strMsgVal = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgVal)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    Else
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        Dim StrHist() As String
                        Dim dshiss As DataSet
                        ' FnGetHist status "1" is treated as not found and produces V017.
                        ' Otherwise its XML becomes the reply DataSet.
                        StrHist = objdal.FnGetHist(strunqid, strPKID)
                        If Not StrHist(0) = "1" Then
                            'fetching the Complete Set of Dataset
                            DsOld = objthedll.FnXMLToDS(StrHist(1))

                            ' TBLCONTROLDEF from the screen is added to the history DataSet so the
                            ' primary-key id travels back with the history rows.
                            tbltable = dsobj.Tables("TBLCONTROLDEF").Copy
                            DsOld.Tables.Add(tbltable)

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsRecStat As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strBrchId, strProdId, strClmId)
                            If StrLclRet(0) = "1" Then
                                dsRecStat = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))
                            End If

                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsOld, StrErrMsg)
                            Str(0) = -1
                            Return Str
                        Else
                            Str(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return Str
                        End If
                    End If
                ' Draft mode: the draft is located by HDU_PK_ID. A draft status of "0" means none
                ' was found and returns P019 with status "0".
                Case "G"
                    Dim dsDraftRec, dsDraftScr As New DataSet
                    Dim StrDraftRet() As String
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    If StrDraftRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        Str(0) = "0" : Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return Str
                    End If
                    dsDraftRec = objthedll.FnXMLToDS(StrDraftRet(1))
                    ' The draft row's first cell holds the saved screen XML, and it is parsed into
                    ' the screen DataSet.
                    dsDraftScr = objthedll.FnXMLToDS(dsDraftRec.Tables(0).Rows(0)(0))
                    ' The primary-key id is written back into the draft screen so a later draft
                    ' update or draft commit can find the same draft.
                    dsDraftScr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftScr, StrErrMsg)
                    Str(0) = -1

            End Select
            ' A mode not listed above returns an array whose slots are still Nothing.
            Return Str
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection on every exit, including the early returns and exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Writes the screen to the database, chosen by strmode. NC and GC commit a new claim, GC
    ''' coming from a draft. MC commits a modification, A authorises a queued change and R rejects
    ''' it. NF saves a new draft and GF updates an existing one. Each write mode runs inside one
    ''' read-committed transaction, commits only when every step reports "-1" and rolls back
    ''' otherwise.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsStudent, dsnew As New DataSet
            Dim strKyFldVal, strpar, strSeq, StrRespnceKyVal, strRecXML, strinsertchanges As String
            Dim strInsOutPut, stractcode As String
            ' strpar stays "-1" while every step succeeds. The first failing step sets it to "0",
            ' which selects rollback.
            strpar = "-1"
            ' Status preset to success. Only some failure paths set it to "0", so callers should
            ' also check the messages in slot 1.
            StrRet(0) = "-1"

            ' Sets the mode, keys and strscreenxml from the message before the connection is
            ' opened with the derived key.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "NC", "GC" 'is mode new commit
                    Dim strAppValue As String
                    Dim strAppOptions As String
                    strAppOptions = "N"
                    strAppValue = "Y"
                    Dim dsschema, dsMain As New DataSet
                    Dim ClaimID As String
                    ' The claim number as submitted, kept so the sequence check can compare it
                    ' with the number that is actually free.
                    ClaimID = dsobj.Tables(0).Rows(0)("ClaimID")
                    dsschema = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsschema, StrErrMsg)

                    'Schema Validations
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The status is preset so the commit block below runs. The schema validator is
                    ' not called in these modes.
                    StrLclRet(0) = "-1"

                    If StrLclRet(0) = "-1" Then
                        ' The transaction starts before business-rule validation, so any later
                        ' failure can undo the number reservation and the inserts together.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                        TxnFlag = True
                        ' To assign the value to the temp control header required
                        Dim dsv As New DataSet
                        ' Validation runs on a copy without the task and control-definition
                        ' tables, so dsschema keeps them for the insert. Remove throws an
                        ' ArgumentException if either table is absent.
                        dsv = dsschema.Copy
                        dsv.Tables.Remove("TBLOMTASK")
                        dsv.Tables.Remove("TBLCONTROLDEF")

                        ' Business-rule status "-1" passes. "0" returns the validator's own
                        ' messages, and any other value returns V002 built with the VendorID
                        ' caption.
                        StrLclRet = objbr.FnBrValidation(strMnuID, objthedll.FnDSToXML(dsv), strmode, strunqid, strLang)

                        If StrLclRet(0) = "-1" Then
                            Dim strCodev As String
                            ' Asks the sequence whether the submitted number is still available.
                            ' For example, if "C100" was taken meanwhile and the check returns
                            ' "C101", both the screen and dsobj get "C101", the serialised screen
                            ' and key are rebuilt, and message P010 reports the new number.
                            strCodev = FuncGenDocCodeChk(strunqid, ClaimID, "CLAIM")
                            If dsschema.Tables(0).Rows(0)("ClaimID") <> strCodev Then
                                dsschema.Tables(0).Rows(0)("ClaimID") = strCodev
                                dsobj.Tables(0).Rows(0)("ClaimID") = strCodev
                                strscreenxml = objthedll.FnDSToXML(dsschema)
                                ' The key must be rebuilt after renumbering, because the queue and
                                ' draft entries below are stored under it.
                                strScrMVal = dsschema.Tables(0).Rows(0)("BrID") + "|" + dsschema.Tables(0).Rows(0)("PrdID") + "|" + dsschema.Tables(0).Rows(0)("ClaimID")
                                Dim stmp As String
                                stmp = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "ClaimID")
                                stmp = clsXMLMessage.FnAssgnMsgParam(stmp & "|" & stmp, objthedll.FNReadResource("P010", strLang, "MSG")) 'Document no already changed for  Document no :
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", stmp & " : " & strCodev)
                            End If
                            ' An approval status of "0" takes the auto-approve path, which inserts
                            ' the record as already approved. Any other status inserts it and then
                            ' places it in the unauthorised queue for a second user.
                            StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                            If StrRet(0) = "0" Then
                                'For Auto Approve
                                objdal.ScrXmlSchema = _ScrXmlSchema
                                ' Adds approval columns to the first table before the insert.
                                ' FnAssignToDS throws if a column of that name already exists.
                                FnAssignToDS(dsschema, "LSTAPPRVDBY", "Auto")
                                FnAssignToDS(dsschema, "LSTAPPRVDDT", strDtTime)
                                strAppOptions = "Y"
                                strAppValue = "N"
                                strRecXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsschema, StrErrMsg)
                                ' Auto-approve inserts with options "Y" and "N" and flag 1, using
                                ' the DataSet that now carries the approval columns. A result of
                                ' "-1" adds P020, and anything else forces rollback.
                                StrLclRet = objdal.FnInsertVendorEnt(strunqid, strMnuID, objthedll.FnDSToXML(dsschema), strDtTime, strUsrID, strAppOptions, strAppValue, 1, AllowOverride, strmode, strLang, strScrMVal)

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                                    StrRet(0) = "-1"
                                Else
                                    strpar = "0"
                                    StrErrMsg = StrLclRet(1)
                                End If
                            Else
                                TxnFlag = True
                                objdal.ScrXmlSchema = _ScrXmlSchema

                                strRecXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsschema, StrErrMsg)
                                ' Without auto-approve, the insert uses the serialised screen,
                                ' options "N" and "Y" and flag 0. P006 is added on success.
                                StrLclRet = objdal.FnInsertVendorEnt(strunqid, strMnuID, strscreenxml, strDtTime, strUsrID, strAppOptions, strAppValue, 0, AllowOverride, strmode, strLang, strScrMVal)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                                    StrRet(0) = "-1"
                                Else
                                    strpar = "0"
                                    StrErrMsg = StrLclRet(1)
                                End If
                                ' In VB, a Nothing string equals "", so an unset parent menu
                                ' counts as empty here. With a parent menu, its record is queued
                                ' first when it is not already pending. The child record is queued
                                ' only if that first insert succeeds, and a failed parent insert
                                ' forces rollback.
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                    If StrLclRet(0) = "0" Then
                                        'Record Not In the UnAuth
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then
                                                strpar = "0"
                                            End If
                                        Else
                                            strpar = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If Not StrLclRet(0) = "-1" Then
                                            strpar = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If Not StrLclRet(0) = "-1" Then
                                        strpar = "0"
                                    End If
                                End If
                            End If
                            If strmode = "GC" Then
                                ' A commit from a draft deletes the draft by primary key inside
                                ' the same transaction. A failure adds P027 and rolls everything
                                ' back.
                                StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID) 'Delete the Draft Rec if the Record Confirmed From Draft
                                If Not StrLclRet(0) = "-1" Then
                                    strpar = "0"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"))
                                End If
                            End If

                            If strpar = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                StrRet(0) = "-1"
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                ' Rollback marks the returned local status "0". The new-commit
                                ' path returns StrLclRet, not StrRet.
                                StrLclRet(0) = "0"
                                TxnFlag = False
                            End If
                        Else
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = 1
                            Else
                                Dim strMsgVal As String
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "VendorID")
                                strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                                strMsgVal = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgVal)
                                StrLclRet(0) = "1"
                            End If
                        End If

                        ' The reply is built from dsobj, which holds the renumbered claim if the
                        ' number changed. Exit Function still runs Finally, which closes the
                        ' connection.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnSetToDB = StrLclRet
                        Exit Function
                    End If
                    FnSetToDB = StrLclRet
                    Exit Function
                Case "MC" 'modify commot
                    Dim msgcode As String
                    Dim strchanges As String
                    Dim rollflag As Integer = 0
                    Dim schemamod As String
                    Dim dschema As New DataSet
                    Dim tpsl As String
                    ' Modify commit passes change flag "Y" and roll flag 0 to the update.
                    ' Authorise uses "N" and 1, and reject uses "R" and 0.
                    strchanges = "Y"
                    dschema = objthedll.FnXMLToDS(strscreenxml)

                    schemamod = objxmlmsg.FuncSetXMLString(colnEntVar, dschema, StrErrMsg)

                    'Validating Against The Schema
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim strVldStatus(), tmp As String

                    strVldStatus = objbl.FnRecValdtn(strunqid, schemamod)
                    ' The validator result is overwritten with "1", so the update path is always
                    ' taken and the message branch further down is not reached.
                    strVldStatus(0) = "1"

                    If strVldStatus(0) = "1" Then
                        ' Refreshes the connection string. The connection itself was opened
                        ' earlier under strunqid and stays in use.
                        strconn = objsys.GetCnStr
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                        TxnFlag = True

                        strVldStatus = objuna.FnChkApprv(strunqid, strMnuID)

                        schemamod = objthedll.FnDSToXML(dschema)
                        ' With approval status "0", the change is applied straight away after
                        ' stamping LSTMODBY and LSTMODDT. Otherwise, if no change is pending, the
                        ' record is updated and queued; if a change is already pending, only the
                        ' queued copy is replaced.
                        If strVldStatus(0) = "0" Then
                            FnAssignToDS(dschema, "LSTMODBY", strUsrID)
                            FnAssignToDS(dschema, "LSTMODDT", strDtTime)
                            schemamod = objthedll.FnDSToXML(dschema)
                            StrLclRet = objdal.FnUpdClaimDetlsEnt(strMnuID, strunqid, schemamod, strDtTime, strUsrID, AllowOverride, strchanges, rollflag, strmode, strLang, strScrMVal)
                            If Not StrLclRet(0) = "-1" Then
                                strpar = "0"
                            End If
                        Else
                            Dim TmpStr() As String

                            TmpStr = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If TmpStr(0) = "0" Then
                                StrLclRet = objdal.FnUpdClaimDetlsEnt(strMnuID, strunqid, schemamod, strDtTime, strUsrID, AllowOverride, strchanges, rollflag, strmode, strLang, strScrMVal)
                                If Not StrLclRet(0) = "-1" Then
                                    strpar = "0"
                                End If
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If Not StrLclRet(0) = "-1" Then
                                    strpar = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                If Not StrLclRet(0) = "-1" Then
                                    strpar = "0"

                                End If

                            End If
                        End If
                        ' Success adds P001 and commits. Failure rolls back, sets the returned
                        ' status to "0" and adds E001.
                        If strpar = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
                        End If
                        ' Only a placeholder. The shared code after the Select rebuilds this slot
                        ' from dsobj.
                        StrLclRet(1) = StrErrMsg
                    Else
                        If strVldStatus(0) = "0" Then
                            StrErrMsg = strVldStatus(1)
                            StrLclRet(0) = 1

                        Else
                            Dim strMsgVal As String
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "VendorID")
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            strMsgVal = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgVal)
                            StrLclRet(0) = "1"
                        End If
                    End If
                Case "A" 'is mode authorise
                    Dim msgcode As String
                    Dim strchanges As String
                    Dim rollflag As Integer
                    Dim StrApprv() As String
                    strchanges = "N"
                    rollflag = 1
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                    TxnFlag = True
                    ' FnApprove status "1" returns the queued record. "2" is reported with P014
                    ' and still committed. "3", "4" and "5" map to P007, V040 and P008 and roll
                    ' back. Any other code leaves msgcode unset and rolls back.
                    StrApprv = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrApprv(0) = "1" Then
                        dsom = objthedll.FnXMLToDS(StrApprv(1))
                        'assigning the dataset - dsom to dsnew
                        dsnew = objthedll.FnXMLToDS(dsom.Tables(0).Rows(0)(0))
                        'Creating the dataset Structure
                        ds = dsnew.Copy
                        Dim i As Integer
                        ' Columns from index 1 onward of the queue row are appended to the data
                        ' row. For example, a queue row with three columns adds columns 1 and 2
                        ' with their values, so the update also writes those audit fields.
                        For i = 1 To dsom.Tables(0).Columns.Count - 1

                            'Adding the remaining column value in the dataset for updation
                            FnAssignToDS(ds, dsom.Tables(0).Columns(i).ToString, dsom.Tables(0).Rows(0)(i))

                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strRecXML = objthedll.FnDSToXML(ds)

                        StrLclRet = objdal.FnUpdClaimDetlsEnt(strMnuID, strunqid, strRecXML, strDtTime, strUsrID, AllowOverride, strchanges, rollflag, strmode, strLang, strScrMVal)

                        If StrLclRet(0) = "-1" Then
                            ' The queue entry is deleted only after the main update succeeds. If
                            ' either step fails, the result selects E014 and rollback.
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If

                        If StrLclRet(0) = "-1" Then
                            msgcode = "P003"
                        Else
                            msgcode = "E014"
                        End If

                    Else
                        StrLclRet(0) = "0"
                        If StrApprv(0) = "2" Then
                            msgcode = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrApprv(0) = "3" Then
                            msgcode = "P007"
                        ElseIf StrApprv(0) = "4" Then
                            msgcode = "V040"
                        ElseIf StrApprv(0) = "5" Then
                            msgcode = "P008"
                        End If
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, msgcode, "PROCESS", objthedll.FNReadResource(msgcode, strLang, "MSG"))
                    ' For statuses other than "1", ds keeps whatever it held before. In every case
                    ' the shared code after the Select overwrites this slot.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                Case "NF" 'New form
                    Dim dsdraft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                    TxnFlag = True
                    ' Saves the whole screen as a new draft under the record key. "-1" adds P005
                    ' and commits, and any other status adds P026 and rolls back. StrRet becomes
                    ' the draft call's own array.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        ' Slot 1 is rebuilt from the empty local DataSet and is then replaced
                        ' again after the Select.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "GF" 'Draft Submission.
                    ds = New DataSet
                    ' Draft update locates the draft by primary key and replaces its display field
                    ' and screen XML. Success and failure are handled as in the new-draft mode.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "R"
                    Dim myPh() As String
                    Dim strchanges As String = "R"
                    Dim rollflag As Integer = 0
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
                    TxnFlag = True
                    ' Rejection removes the pending entry first. The main record is then updated
                    ' with change flag "R" only if that succeeds, and both steps commit or roll
                    ' back together.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdClaimDetlsEnt(strMnuID, strunqid, strscreenxml, strDtTime, strUsrID, AllowOverride, strchanges, rollflag, strmode, strLang, strScrMVal)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' Every mode except the new-commit modes ends here. The reply is rebuilt from dsobj
            ' with all messages gathered during the call, and StrRet carries the status.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back when an exception leaves a transaction open. Normal paths clear TxnFlag
            ' first, so a finished transaction is not rolled back twice.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Delete Function"

    ''' <summary>
    ''' Deletes a claim when the mode tag is "D". With no As clause, the function returns Object,
    ''' which here is the two-slot status array.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strKeyVal, StrQuery, strauthusrid, strauthdatetime, strAccId As String
            Dim strBrchId, strAcctType, strProdId, strClmId, strClaimDt As String
            Dim dsSIH, dsdsm As DataSet
            Dim Str_tmp(2) As String

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' Parses the message again into dsom with the schema. dsom supplies the key fields and
            ' the XML passed to the delete.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsom, StrErrMsg, _ScrXmlSchema)
            Dim labels() As String

            Dim strmain As String
            Dim stuKey, strAudit As String
            Dim stud, rol, strStart, strEnd, s As Integer
            Dim TblRef, With1 As String
            rol = 0
            'Addded on 02 Dec 2010 --master tbles only sent to edit & audit trail
            strAudit = "Y"
            ' The user, mode, menu, time, language and branch are read back from the environment
            ' collection that FnAssgnEvToStr just filled.
            strScrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            TblRef = "INS_tClaimDetails"
            strBrchId = dsom.Tables(strTblName).Rows(0)("BrID")
            strProdId = dsom.Tables(strTblName).Rows(0)("PrdID")
            strAccId = dsom.Tables(strTblName).Rows(0)("AcctID")
            strClmId = dsom.Tables(strTblName).Rows(0)("ClaimID")
            strClaimDt = dsom.Tables(strTblName).Rows(0)("ClaimDt")

            ' The connection key is rebuilt here from user, menu and time, replacing the user,
            ' screen and time key from FnAssgnEvToStr. All later calls in this method use the new
            ' key.
            strunqid = strUsrID & strMnuID & strDtTime

            strconn = objconfig.GetCnStr()
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The transaction opens before the mode check. Only the "D" branch commits or rolls it
            ' back explicitly.
            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.dtlReadCommitted)
            strKeyVal = strBrchId & "|" & strProdId & "|" & strClmId
            strScrMVal = strKeyVal
            strStart = s
            strEnd = stud
            strXML = strKeyVal
            Select Case strmode
                Case "D"
                    ' FnCodeApprvdChk status "-1" allows deletion at once: pending queue entries
                    ' for the key go first, then the claim itself. Otherwise
                    ' FnAcctEntSendToEditChk decides. If it also refuses, V099 is added and the
                    ' check result drives rollback.
                    Str_tmp(0) = objdal.FnCodeApprvdChk(strunqid, strBrchId, strProdId, strAccId, strClmId, strClaimDt)

                    If Str_tmp(0) = "-1" Then
                        ' When clearing the queue fails, the claim is not deleted and its non "-1"
                        ' status leads to rollback.
                        Str_tmp = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If Str_tmp(0) = "-1" Then
                            Str_tmp = objdal.FnDeleteClaimDetlsEnt(strMnuID, strmode, strLang, strunqid, objthedll.FnDSToXML(dsom), strBrchId, strProdId, strAccId, strClmId, strClaimDt, strmode)
                            If Str_tmp(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"))
                                Str_tmp(1) = StrErrMsg
                            Else
                                StrErrMsg = Str_tmp(1)
                                ' A failed delete keeps the DAL message and sets status "0", so
                                ' the transaction is rolled back below.
                                Str_tmp(0) = "0"
                            End If
                        End If
                    Else
                        Str_tmp(0) = objdal.FnAcctEntSendToEditChk(strunqid, strBrchId, strProdId, strAccId, strClmId, strClaimDt)
                        If Str_tmp(0) = "-1" Then
                            Str_tmp = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If Str_tmp(0) = "-1" Then
                                Str_tmp = objdal.FnDeleteClaimDetlsEnt(strMnuID, strmode, strLang, strunqid, objthedll.FnDSToXML(dsom), strBrchId, strProdId, strAccId, strClmId, strClaimDt, strmode)
                                If Str_tmp(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"))

                                Else
                                    StrErrMsg = Str_tmp(1)
                                    Str_tmp(0) = "0"
                                End If
                            End If

                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If
                    If Str_tmp(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)

                    End If
            End Select
            ' Slot 1 is always the screen rebuilt from dsom with the messages, replacing the plain
            ' message text set above.
            Str_tmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsom, StrErrMsg)
            Return Str_tmp
        Catch ex As Exception
            ' Rolls back before rethrowing. Finally then closes the connection under the same key.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw

        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Assign Data To DataSet"
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. A column name that already
    ''' exists throws DuplicateNameException, and a Nothing value throws on ToString. The function
    ''' returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Must be set before any entry point, because message parsing and the validators read this
    ''' schema.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes a non-auto-approved new commit also queue ParentXML under this menu
    ''' id.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get

        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen XML queued under the parent menu when the parent record is not already pending.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#Region "Code Created"
    ''' <summary>
    ''' Parses the incoming message twice. The first parse, against the schema, fills the
    ''' environment collection and the screen DataSet. The second fills a one-row table of
    ''' environment values, from which the mode, user, menu, language, time and branch are read. It
    ''' then derives the connection key, the record key, the serialised screen and the primary-key
    ''' id that later steps rely on.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSet As DataSet)

        Try
            Dim ds1 As New DataSet
            ' DSet is ByRef, so the caller's variable now refers to this new DataSet and any
            ' earlier content is dropped.
            DSet = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, ds1, DSet, StrErrMsg)

            strScrID = ds1.Tables(0).Rows(0)("evScrId")
            strUsrID = ds1.Tables(0).Rows(0)("evUsrId")
            strmode = ds1.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0)("evMnuId")
            strLang = ds1.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = ds1.Tables(0).Rows(0)("evDateTime")
            stropbrid = ds1.Tables(0).Rows(0)("evBrId")
            ' The first table of the parsed screen is taken as the main table, and every later
            ' lookup by strTblName depends on that order.
            strTblName = DSet.Tables(0).TableName
            ' For example, user "U1", screen "S7" and time "T1" give the key "U1S7T1". The
            ' connection and transaction calls find each other through this string.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' "+" joins the strings, so BrID "001", PrdID "69" and ClaimID "C100" give
            ' "001|69|C100". The same value serves as queue key, draft key and display field.
            strKyFlds = DSet.Tables(0).Rows(0)("BrID") + "|" + DSet.Tables(0).Rows(0)("PrdID") + "|" + DSet.Tables(0).Rows(0)("ClaimID")
            strBrnchID = DSet.Tables(0).Rows(0)("BrID")
            strScrMVal = strKyFlds
            strdispfld = strKyFlds
            strscreenxml = objthedll.FnDSToXML(DSet)
            ' Every message must include TBLCONTROLDEF with one row, otherwise this throws and the
            ' entry point fails before any branch runs.
            strPKID = DSet.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function


#Region "Generate Document No"
    ''' <summary>
    ''' Reads the next sequence value for the purpose from its XML reply and returns the Value of
    ''' the first row. With no tables or rows, the function ends without a Return and yields
    ''' Nothing. The strunqid parameter shadows the field of the same name.
    ''' </summary>
    Public Function FuncGenDocCode(ByVal strunqid As String, ByVal strpurpose As String) As String

        Try
            Dim tmpstr() As String
            Dim dstmp As New DataSet
            Dim dssep1 As New DataSet
            dstmp = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strpurpose, ""))

            If dstmp.Tables.Count > 0 Then
                If dstmp.Tables(0).Rows.Count > 0 Then
                    Return dstmp.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FuncGenDocCodeChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String

        Try
            Dim dstmp As New DataSet
            Dim dscode As New DataSet
            Dim strCode As String

            ' Offers the current number to the sequence. When Changed is not "0", the reply's
            ' Value replaces it. For example, "C100" with Changed "1" and Value "C101" returns
            ' "C101", and with Changed "0" it returns "C100".
            dscode = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strCurVal, strpurpose, "", ""))
            If dscode.Tables(0).Rows(0)("Changed") <> "0" Then
                strCode = dscode.Tables(0).Rows(0)("Value")
            Else
                strCode = strCurVal
            End If
            Return strCode
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "OneMak Framework related functions"
    'Purpose             : "Fn_InitPage" Function is called from the framework before displaying the Add Forms for the IN Mode.
    '                       Put all the Default Value Settings Related code here. This function is called from the Init Event of the ASPX Page
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            'Put all the Default Value Settings Related code here

            'Purpose             : Store all the common Values in the Dataset objds
            Dim objds As New DataSet
            Dim StrRet(2) As String
            objds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, objds, StrErrMsg, _ScrXmlSchema)
            ' Defaults come from the environment: the operating branch and business date for both
            ' the control row and the claim row. The claim's product id is fixed at "69".
            objds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            objds.Tables("INS_tClaimDetails").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            objds.Tables("INS_tClaimDetails").Rows(0)("PrdID") = "69"
            objds.Tables("INS_tClaimDetails").Rows(0)("ClaimDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            objds.Tables("TBLCONTROL").Rows(0)("BusnDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            StrRet(0) = "-1"
            ' Status "-1" together with the defaulted screen serialised with the environment
            ' values.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, objds, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "Call from UIEvent"
    'Purpose             : This Function is called from the Client function Called from the OM Events (eg)Onblur,OnFocus etc
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim stracctbrid, strAccId, strProdId, strAcctType, strClmId, strClaimDt As String
            Dim Str(2), strval As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            stracctbrid = dsobj.Tables(strTblName).Rows(0)("BrID")
            strProdId = dsobj.Tables(strTblName).Rows(0)("PrdID")
            strAccId = dsobj.Tables(strTblName).Rows(0)("AcctID")
            strClmId = dsobj.Tables(strTblName).Rows(0)("ClaimID")
            strClaimDt = dsobj.Tables(strTblName).Rows(0)("ClaimDt")
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption

            ' Hidden Button for field level validation
            If UCase(Ctrl) = "BTNHIDDEN" And EventName = "ServerClick" Then
                Str(0) = "-1"
                Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            End If

            Select Case strmode
                Case "N"
                    Dim strkey As String
                    ' Field-level validation receives the control and event names. Status "0"
                    ' keeps the message and returns status "0" without touching the labels.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, Ctrl, EventName)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        Str(0) = "0"
                    Else
                        Dim labels() As String
                        ' FnSelLabelValues status "-1" means the policy was found, and its first
                        ' INS_tInstEnt row fills the label fields. Otherwise V269 is added and
                        ' status "0" is returned.
                        labels = objdal.FnSelLabelValues(strunqid, stracctbrid, strProdId, strAccId)
                        If labels(0) = "-1" Then
                            'Pick the data from the table and assign to label
                            Dim dslabelflds As New DataSet
                            dslabelflds = objthedll.FnXMLToDS(labels(1))
                            dsobj.Tables("TBLCONTROL").Rows(0)("PolicyNo") = dslabelflds.Tables("INS_tInstEnt").Rows(0)("PolicyNo")
                            dsobj.Tables("TBLCONTROL").Rows(0)("PolicyDescr") = dslabelflds.Tables("INS_tInstEnt").Rows(0)("PolicyDescr")
                            dsobj.Tables("TBLCONTROL").Rows(0)("SumAssured") = dslabelflds.Tables("INS_tInstEnt").Rows(0)("SumAssured")
                            dsobj.Tables("TBLCONTROL").Rows(0)("PremAmount") = dslabelflds.Tables("INS_tInstEnt").Rows(0)("PremAmount")
                            dsobj.Tables("TBLCONTROL").Rows(0)("PremFreq") = dslabelflds.Tables("INS_tInstEnt").Rows(0)("PremFreq")
                            Str(0) = "-1"
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V269", "VALIDATION", objthedll.FNReadResource("V269", strLang, "MSG"))
                            Str(0) = "0"
                            Str(1) = StrErrMsg
                            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If
                    End If
                    ' Slot 1 is rebuilt from dsobj after either branch, so it holds the labels or
                    ' the messages.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Str(1) = XMLStr
            End Select
            Return Str
        Catch ex As Exception
            Dim s As String = Err.Description
            Throw
        Finally
            ' Closes the connection opened under strunqid, even when validation throws.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region
#End Region
End Class
End Namespace
