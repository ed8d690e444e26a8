' Serves one agent-entity screen. Each public method takes the screen's XML and unpacks it with
' FuncGetXMLString into the shared ColnEntVar session values and the ds DataSet. It then works
' through the agent DAL and the unauthorized-record and draft helpers, and returns the screen XML
' rebuilt with FuncSetXMLString. FnSetToDB saves according to the operation tag, FnFetchFrmDB
' loads a record for a tag, FnDeleteFrmDB deletes, and FnCallFrmUIEvent validates a customer ID
' and loads its addresses. objtxn keeps connections and transactions under a string built from
' user, menu or screen, and login time, and every DAL call in a method passes that same key.
' Results are String arrays whose element 0 is a status code, with "-1" for success, and whose
' element 1 is the reply XML.
Imports System.data

Imports WELNONOFRW

Imports WELNONO.DAL_WELNONO
Imports WELNONO.OM_WELNONO
Imports TTDataAccess.FRW


Imports WELNONOFRW.FRW.TTDeveloper



Namespace OM_AgntEnt

    ''' <summary>
    ''' Most working values live in fields that every public method overwrites near its start. State
    ''' from an earlier call is therefore replaced rather than reset, and two calls running at once
    ''' on one instance would overwrite each other's values.
    ''' </summary>
    Public Class OM_AgentEntity

        ''' <summary>
        ''' Holds the arrays returned by the unauthorized and draft helpers in FnSetToDB, and is
        ''' itself the reply array in the M and V branches of FnFetchFrmDB. Its contents persist
        ''' between calls.
        ''' </summary>
        Private StrRet(2) As String 'Return type from this class and therefore is used only to send Function Results
        Private StrLRet(2) As String
        Private objBbkConfig As New FRW.CBS_Config.CBS_Config
        Dim objBL As New BL_AgntEnt.BL_AgentEntity
        Private objdal As New DAL_AgntEnt.clsDAL_AgentEntity
        Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objTDll As New FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' A second StrManip instance. objSys and objTDll are used interchangeably for converting
        ''' between XML and DataSets.
        ''' </summary>
        Private objSys As New FRW.TTDeveloper.StrManip
        Private objadd As New DAL_Address
        ''' <summary>
        ''' Every open, begin, commit, rollback and close names its connection by struniqueid. The
        ''' DAL and helper calls receive the same key, which lets them run inside that connection's
        ''' transaction.
        ''' </summary>
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        ''' <summary>
        ''' Sequence source behind FuncGenAgentCode (GetNextValue) and FuncAgentIDChk
        ''' (SetNextValue).
        ''' </summary>
        Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objBConfg As New FRW.CBS_Config.CBS_Config

        Dim Returnval As String
        Dim strFetch As String
        Dim strerrmsg As String
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Dim strconn As String

        ''' <summary>
        ''' Main status array of the save and fetch paths. It is usually replaced wholesale by the
        ''' array a DAL or helper call returns, so element 0 reflects the most recent call.
        ''' </summary>
        Private StrLclRet(2) As String
        Private StrLclRet1(2) As String
        Private strScreen As String
        Private LoginTime As String
        Private strCrtdBy As String
        Private strCrtdDt As String
        ''' <summary>
        ''' FnSetToDB, FnFetchFrmDB and FnRtnListItem build this as menu id &amp; user id &amp;
        ''' login time, so "MNU1", "USR1" and "T1" give "MNU1USR1T1". FnDeleteFrmDB and
        ''' FnCallFrmUIEvent put the user id first.
        ''' </summary>
        Private struniqueid As String
        ''' <summary>
        ''' Record key for unauthorized-table and draft lookups: branch id and agent id joined by a
        ''' pipe, so BrId "01" and AgentID "AG5" give "01|AG5".
        ''' </summary>
        Private strScrMnVal As String
        Private strmode As String
        Private strscreenxml As String
        Private strMsgID As String
        Private strlang As String
        Private passval As String
        Private strScrChangXML As String
        Private strapprove As String
        Private strPKID As String
        Private Mode As String
        Private strtxnflag As String
        Private strCrtdDtTm As String
        Private straddress1 As String
        Private straddress As String
        Private count As Integer
        Private tranmode1 As Boolean
        Private tranmode2 As Boolean
        Private _ParentMnuId As String
        Private strTblName As String
        Private resbol() As String
        Private StrMsgParam As String
        Private strerrmsg1 As String
        ''' <summary>
        ''' Starts as "N". FnDeleteFrmDB sets it to "Y" once its transaction is begun, and that
        ''' method's Catch rolls back only when it reads "Y".
        ''' </summary>
        Private strTxnFlg As String = "N"
        Private strAddXML As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strKeyID As String
        Private StringXml As String
        Private strKyFlds As String
        Private strScrMVal As String
        Private strDtTime As String
        Private stracctid As String
        Private strbusnsdt As String
        Private strdisplayFlds As String
        Private dsby As New DataSet
        Private ds1 As New DataSet
        Private dssupd As New DataSet
        Private dsdraft As New DataSet
        Private dss As New DataSet
        Private dssnew As New DataSet
        Private DsSel As New DataSet
        Private dsnew As New DataSet
        Private dt As New DataTable
        ''' <summary>
        ''' Unlike the other DataSets, this one starts as Nothing. Each public method relies on
        ''' FuncGetXMLString to fill it from the request XML before its tables are read.
        ''' </summary>
        Private ds As DataSet
        Private dsobj As New DataSet
        Private Dsparam As New DataSet
        Private dsxml As New DataSet
        Private dss1 As New DataSet

        Dim colparam As Collection
        ''' <summary>
        ''' Session values such as evBrId, evUsrId and evOprtnTag are unpacked here by
        ''' FuncGetXMLString, read with FnRtnEntColValue and changed with FnChngEntColValues.
        ''' FuncSetXMLString writes them back into each reply.
        ''' </summary>
        Private ColnEntVar() As Collection

        ''' <summary>
        ''' Prepares the empty screen. It parses the request, stamps the session branch into the
        ''' agent row and the control row, adds the business date, and returns "-1" with the rebuilt
        ''' XML. The request must carry INS_tAgentEnt and TBLCONTROL tables with at least one row
        ''' each, or the Rows(0) lookups throw and the exception is rethrown unchanged.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
            Try
                ' A local DataSet named DETAIL that shadows the dsxml field, so this method leaves
                ' the fields' DataSets untouched.
                Dim dsxml As New DataSet
                Dim strBrID As String
                Dim str(2) As String
                dsxml.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsxml, strerrmsg, _ScrXmlSchema)   'For Extracting XML element details to variable

                strBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' BrId is taken from the session's evBrId, not from the screen, so a new record
                ' starts in the session branch.
                dsxml.Tables("INS_tAgentEnt").Rows(0)("BrId") = strBrID

                dsxml.Tables("TBLCONTROL").Rows(0)("OprBrID") = strBrID
                dsxml.Tables("TBLCONTROL").Rows(0)("BusinessDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                ' As in most reply paths here, evTASKNAME is set to LowLevel before
                ' FuncSetXMLString, so the value travels back in the session part of the XML.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")

                str(0) = "-1"
                str(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsxml, strerrmsg)    'Output XML Pass Back

                Return str
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' This method shall be used to insert/update records into the Database.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            ' Saves according to the evOprtnTag mode. NC and GC insert a new agent, MC saves a
            ' change to an existing one, NF and GF write a draft, R rejects and A approves a
            ' pending change. All modes share the connection and ReadCommitted transaction opened
            ' below. Each branch commits when its final StrLclRet(0) is "-1" and rolls back
            ' otherwise. A mode that matches no branch runs no database call, and the function
            ' returns Nothing after the Finally closes the connection.
            Try
                ' Must run first, because it fills ds and ColnEntVar, which every later line
                ' reads.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)   'For Extracting XML element details to variable

                Dim strbrid As String
                Dim strAgentID As String
                Dim strCusID As String
                Dim resStat As String
                Dim strAgentLName As String
                Dim strCaption As String
                Dim intCol As Integer

                strbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' Primary key of the draft the screen was opened from. GC deletes that draft and
                ' GF updates it.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strAgentLName = ds.Tables("INS_tAgentEnt").Rows(0)("AgentLName")
                struniqueid = strScreen & strCrtdBy & LoginTime

                ' Initial record key. NC and GC rebuild it if the sequence check changes the agent
                ' id.
                strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0)("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0)("AgentID")
                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr          'Connection String
                ' Opens the connection and starts the transaction that every DAL and helper call
                ' below joins through struniqueid.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' NC and GC follow the same path, except that GC finally also deletes the draft
                ' identified by strPKID.
                If Mode = "NC" Or Mode = "GC" Then
                    strAgentID = ds.Tables("INS_tAgentEnt").Rows(0)("AgentID")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strtxnflag = "Y"
                    StrLclRet(0) = "-1"

                    strCusID = ds.Tables("INS_tAgentEnt").Rows(0)("CusID")
                    ' Status "1" means the customer is already linked to an agent. The save is
                    ' then refused with validation message V023 before anything is written.
                    StrLclRet = objdal.FnIScusIDAnAgent(struniqueid, strCusID, strbrid)

                    If StrLclRet(0) = "1" Then
                        StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tAgentEnt", "CusID")
                        ' This resource text is read in en-US, while the other messages in this
                        ' method use the user's language from strlang.
                        strerrmsg1 = objTDll.FNReadResource("V023", "en-US", "MSG")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "VALIDATION", FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                        ' Returns "1" with the screen XML carrying the message. The connection is
                        ' closed before any write has happened.
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet
                    End If

                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then  'If the record is already Authorized..here just the Scrren level tag will be passing "0" only
                        strerrmsg = StrRet(1)
                        StrRet(1) = "-1"
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    If StrLclRet(0) = "-1" Then   'Inputing Recs into Unauthorized Table
                        ' FnChkApprv chooses the path. "0" stores the agent as already approved;
                        ' any other value stores it as pending and also records it in the
                        ' unauthorized table.
                        StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                        Dim AgentID As String

                        ' Re-checks the screen's agent id against the AGENTID sequence. When the
                        ' sequence reports a change, FuncAgentIDChk returns the sequence's value
                        ' instead of the screen's.
                        AgentID = FuncAgentIDChk(struniqueid, strAgentID, "AGENTID")

                        ' A replaced id is written back into ds, and the screen XML and record key
                        ' are rebuilt from it. Message P010 then shows the id that was actually
                        ' used.
                        If ds.Tables("INS_tAgentEnt").Rows(0)("AgentID") <> AgentID Then
                            ds.Tables("INS_tAgentEnt").Rows(0)("AgentID") = AgentID
                            strscreenxml = objTDll.FnDSToXML(ds)
                            strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0)("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0)("AgentID")
                            strCaption = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "AgentID")
                            ' The caption is doubled as "caption|caption" so both parameters of
                            ' the P010 text receive it.
                            strCaption = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCaption + "|" + strCaption, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", strCaption + " : " & AgentID, "")
                        End If

                        If StrLclRet(0) = "0" Then
                            strapprove = "0"
                            ' Audit columns go onto a copy so that ds, which is sent back to the
                            ' screen, keeps its own columns. FnAssignToDS adds columns, and adding
                            ' one that is already present would throw.
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                            resStat = "Y"
                            ' resStat "Y" stores the row as approved; the pending branch below
                            ' passes "N".
                            StrLclRet = objdal.FuncINS_AgentInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), resStat, struniqueid, allowoverride)
                            strMsgID = ""
                        Else
                            resStat = "N"
                            StrLclRet = objdal.FuncINS_AgentInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), resStat, struniqueid, allowoverride)
                            strScrChangXML = objTDll.FnDSToXML(ds)
                            ' The pending copy, keyed by strScrMnVal, holds the full screen XML
                            ' that FnFetchFrmDB's modes read back. Its result lands in StrRet,
                            ' while the commit decision looks at StrLclRet from the insert.
                            StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbrid, strAgentLName, strCrtdBy, strCrtdDt, strScrChangXML) 'Insert into UnAuthorized Table
                            strMsgID = ""
                        End If

                    End If
                    If Mode = "GC" Then
                        ' Removes the draft the record came from. Its result goes into StrRet and
                        ' does not enter the commit decision.
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    End If

                    ' At this point StrLclRet(0) is the result of FuncINS_AgentInsert, so the
                    ' commit depends on that insert alone.
                    If StrLclRet(0) = "-1" Then     ' Insert Successful or Insert Into UN-authorized Successful
                        objtxn.FuncCommitTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    Else        'Insert/Update UnSuccessfull
                        objtxn.FuncRollbackTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    End If
                    ' The reply's message text is the one the insert call returned in
                    ' StrLclRet(1).
                    strerrmsg = StrLclRet(1)
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' Element 0 is the insert's status, so a rolled-back save is reported as such.
                    Return StrLclRet


                ElseIf Mode = "MC" Then        'Modified Authorized Record

                    ' AutoAppv "Y" and resStat1 "N" are passed to FuncINS_SAgentUpdate on all
                    ' three MC paths. The paths differ only in what is written to the unauthorized
                    ' table afterwards.
                    Dim AutoAppv As String
                    Dim resStat1 As String
                    AutoAppv = "Y"
                    resStat1 = "N"

                    strtxnflag = "Y"

                    ' "0" from FnChkApprv means this screen needs no checker, so the live row is
                    ' updated directly. Otherwise the DAL only marks the live row changed, and a
                    ' pending copy is inserted or refreshed in the unauthorized table.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                    If StrLclRet(0) = "0" Then    'UnAuthorized Process performed here
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, AutoAppv, resStat1, Mode)
                    Else
                        ' The screen XML is captured before the copies below are made, so the
                        ' pending row stores the screen as submitted, without audit columns.
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' Looks for a pending copy under the same record key. "0" means there is
                        ' none, so one is inserted; any other status means one exists, and it is
                        ' overwritten with the new screen XML.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strbrid)
                        If StrRet(0) = "0" Then     'No Rec in UnAuthorized hence inserting
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                            StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, AutoAppv, resStat1, Mode)
                            ' The pending copy is written only when the update succeeded (here and
                            ' with FnUpdateUnAuth in the other branch), so the commit below
                            ' depends on both.
                            If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbrid, strAgentLName, strCrtdBy, strCrtdDt, strscreenxml)
                        Else 'Rec existing so updating in UnAuthorized table
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                            StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, AutoAppv, resStat1, Mode)

                            If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strbrid, strAgentLName, strscreenxml, strCrtdBy, strCrtdDt)
                        End If
                    End If
                    ' P001 confirms the save and any failure gets E001. Both replies carry
                    ' evTASKNAME LowLevel and the screen XML from ds, and the Finally block closes
                    ' the connection after the commit or rollback.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If


                    Return StrLclRet

                ElseIf Mode = "NF" Then
                    ' Saves the screen as a new draft keyed by strScrMnVal, without touching the
                    ' agent table. NF passes an empty string in the position where GF passes the
                    ' agent's last name, and P005 or E001 reports the outcome.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "-1" Then 'Function Call to Insert a Draft
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then 'Successful
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet

                ElseIf Mode = "GF" Then
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Replaces the XML of the draft identified by strPKID, the key the screen
                    ' carried in TBLCONTROLDEF.
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strAgentLName, strscreenxml, strCrtdBy, strCrtdDt)     'Function Call to Update a Draft

                    If StrLclRet(0) = "-1" Then 'Successful
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then 'Successful
                        objtxn.FuncCommitTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    End If
                    Return StrLclRet


                ElseIf Mode = "R" Then
                    strtxnflag = "Y"
                    ' FnReject's own status is overwritten by the update that follows, so only the
                    ' agent update decides commit or rollback. The flag pair passed is "R"/"N"
                    ' here, against "Y"/"N" for MC and "N"/"Y" for A.
                    StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strbrid)
                    Dim Apprv As String
                    Dim Rejt As String
                    Apprv = "R"
                    Rejt = "N"
                    StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, Apprv, Rejt, Mode)
                    If StrLclRet(0) = "-1" Then 'Successful
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    'Commiting the Transation Process
                    If StrLclRet(0) = "-1" Then ' Authorization Successful
                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "0"
                        If Mode = "R" Then
                            StrLclRet(0) = "-1"
                        End If

                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet

                ElseIf Mode = "A" Then      'Authorizing Record & Updating Table/Unauthorized/DeleteUnauth
                    strtxnflag = "Y"
                    ' Status "1" comes with the pending record XML and leads to the live update
                    ' below. "2" is reported as success with P003 and writes nothing more. "3",
                    ' "4" and "5" give P007, V040 and P008 and end in a rollback.
                    StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strbrid, strCrtdBy, strCrtdDt)

                    If StrLclRet(0) = "1" Then
                        ' The first column of the pending row holds the screen XML saved when the
                        ' change was entered. It becomes the new ds, so the stored values are what
                        ' gets written, not the approver's screen.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        ds = ds1.Copy()
                        ' Each further column of the pending row is added to ds as a new string
                        ' column. With three columns, intCol runs from 1 to 2 and copies the
                        ' second and third.
                        For intCol = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(intCol).ToString, dssupd.Tables(0).Rows(0)(intCol))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim appr As String
                        Dim rej As String
                        appr = "N"
                        rej = "Y"
                        ' The "N"/"Y" flags accompany the approval. The pending row is then
                        ' deleted, and the outcome of that delete is not checked.
                        StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, appr, rej, Mode)
                        objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strbrid)
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    Else
                        ' Code "2" is turned into "-1" so the commit below runs. P003 is also the
                        ' message a successful status "1" approval receives.
                        If StrLclRet(0) = "2" Then
                            strMsgID = "P003"
                            StrLclRet(0) = "-1"
                        Else
                            If StrLclRet(0) = "3" Then
                                strMsgID = "P007"
                            Else
                                If StrLclRet(0) = "4" Then
                                    strMsgID = "V040"
                                Else
                                    If StrLclRet(0) = "5" Then
                                        strMsgID = "P008"
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' One message is appended for the id chosen above, read in the user's
                    ' language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                    If StrLclRet(0) = "-1" Then     'Checking the Success in Authorizing Operation
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    ' After a status "1" approval, the reply is built from the pending record that
                    ' replaced ds, not from the request.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                End If

            Catch ex As Exception     'Exception part
                ' Any exception rolls back the shared transaction before rethrowing. The Finally
                ' block closes the connection on every exit.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function

        ''' <summary>
        ''' This method shall be used to get Details from the Database.
        ''' </summary>
        ''' <remarks></remarks>


        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
            ' Loads a record according to evOprtnTag. M shows a pending change if one exists and
            ' the live record otherwise, N prepares a new agent, U reads a pending change by its
            ' primary key, and V shows the live record read-only. Reads run on a connection opened
            ' with a transaction under struniqueid, which the Finally closes.
            Dim dsLcl As DataSet
            Dim dsx As DataSet
            Dim strbrid As String
            Dim strAgentID As String
            Dim strOprBrId As String

            Try
                dsx = New DataSet

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)    'For Extracting XML element details to variable

                strOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

                ' Primary key used by U mode to read the pending change.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

                ' The record's own BrId drives the status lookups, while the session branch in
                ' strOprBrId goes to the unauthorized and live fetches.
                strbrid = ds.Tables("INS_tAgentEnt").Rows(0)("BrId")
                strAgentID = ds.Tables("INS_tAgentEnt").Rows(0)("AgentID")
                struniqueid = strScreen & strCrtdBy & LoginTime

                strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0)("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0)("AgentID")

                strconn = objBbkConfig.GetCnStr          'Connection String
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Prepares the unauthorized helper before its first fetch in this method.
                objuna.FuncInitComp()
                If Mode = "M" Then
                    dsLcl = New DataSet

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' Status "0" means there is no pending change, so the live row is shown. "6"
                    ' returns message P010. Any other status means a pending change exists, and
                    ' its saved screen is shown instead.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strOprBrId)
                    If StrLclRet(0) = "0" Then
                        ' The returned XML carries the agent row in INS_tAgentEnt and its
                        ' addresses in SAM_tAddDetl; both names are used below.
                        StrLclRet = objdal.FuncSel_sAgent(struniqueid, strAgentID, strOprBrId)
                        Dim dsres As DataSet
                        Dim dsdetail As DataSet
                        Dim dtddb As DataTable
                        dsres = New DataSet
                        dsdetail = New DataSet
                        dtddb = New DataTable
                        dsres = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ' dsdetail receives every returned table plus copies of the request's
                        ' TBLCONTROL, TBLCONTROLDEF and TBLOMTASK. The copies are needed because a
                        ' DataTable can belong to only one DataSet.
                        dsdetail = dsres.Copy()
                        dtddb = ds.Tables("TBLCONTROL").Copy
                        dsdetail.Tables.Add(dtddb)
                        dtddb = ds.Tables("TBLCONTROLDEF").Copy
                        dsdetail.Tables.Add(dtddb)
                        dtddb = ds.Tables("TBLOMTASK").Copy
                        dsdetail.Tables.Add(dtddb)

                        ' dsres is reduced to the address rows, which are renamed ITEMDET inside a
                        ' NewDataSet and stored in attribute format in HdnControl. HdnReadOnly "Y"
                        ' goes with it.
                        dsres.Tables.Remove("INS_tAgentEnt")
                        dsres.Tables("SAM_tAddDetl").TableName = "ITEMDET"
                        dsres.DataSetName = "NewDataSet"
                        dsdetail.Tables("TBLCONTROL").Rows(0)("HdnControl") = objTDll.FnXMLInAttrFrmt(dsres)

                        dsdetail.Tables("TBLCONTROL").Rows(0)("HdnReadOnly") = "Y"

                        ' The last two arguments are "Y","N" here, against "N","N" for a pending
                        ' record and for U mode.
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strOprBrId, "Y", "N")

                        Dim dsRecStat As New DataSet
                        ' Status "1" means an audit row was found. Its SendToEdit, LstModBy and
                        ' LstModDt values go into the session values and so into the reply.
                        StrLclRet = objdal.FnFetchRecStat(struniqueid, strbrid, strAgentID)
                        If StrLclRet(0) = "1" Then
                            dsRecStat = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStat.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStat.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStat.Tables(0).Rows(0)("LstModDt"))


                        End If
                        ' This path returns StrRet with "-1". The pending-record path below
                        ' instead returns StrLclRet, whose element 0 still holds the non-zero
                        ' unauthorized status.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdetail, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet

                    ElseIf StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) <> "0" Then
                        ' Element 1 wraps the pending record. The first cell of its first row is
                        ' the screen XML saved by FnSetToDB, which is parsed again into dss1 and
                        ' returned in place of the live data.
                        dsx = objTDll.FnXMLToDS(StrLclRet(1), "")
                        dss1 = objTDll.FnXMLToDS(dsx.Tables(0).Rows(0)(0), "")
                        ' Tests the request's first table. If that table has no rows, no reply is
                        ' built, control falls out of the If chain, and the function returns
                        ' Nothing.
                        If ds.Tables(0).Rows.Count > 0 Then
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strbrid, "N", "N")
                            Dim dsRecStatUn As New DataSet

                            ' Unlike FnFetchRecStat above, FnFetchUnRecStat reports a found row
                            ' with "-1".
                            StrRet = objdal.FnFetchUnRecStat(struniqueid, strbrid, strAgentID)

                            If StrRet(0) = "-1" Then
                                dsRecStatUn = objTDll.FnXMLToDS(StrRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatUn.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatUn.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatUn.Tables(0).Rows(0)("LstModDt"))


                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss1, strerrmsg)
                            Return StrLclRet

                        End If
                    End If


                ElseIf Mode = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' The branch check's message becomes the reply for both of its statuses, "0"
                    ' and "-1". Any other status falls out of the chain, and the function returns
                    ' Nothing.
                    StrLclRet = objBL.FnChkBranch(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                    ' Fills in the next AGENTID sequence value before the branch status is looked
                    ' at. FnSetToDB's NC and GC path later re-checks it with FuncAgentIDChk and
                    ' may replace it.
                    ds.Tables("INS_tAgentEnt").Rows(0)("AgentID") = FuncGenAgentCode(struniqueid, "AGENTID")

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "-1"
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf Mode = "U" Then
                    ' Reads the pending change by the TBLCONTROLDEF primary key. "0" means none
                    ' was found, and P019 is returned with the request's own data.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' The first cell of the returned row is the saved screen XML, which becomes
                    ' the reply.
                    dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strOprBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                ElseIf Mode = "V" Then
                    dsLcl = New DataSet
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Any status other than "1" is taken as a found record and shown read-only,
                    ' exactly as in M mode. "1" gets P019, the message U mode gives when nothing
                    ' is found.
                    StrLclRet = objdal.FuncSel_sAgent(struniqueid, strAgentID, strOprBrId)

                    If StrLclRet(0) <> "1" Then
                        Dim dsres As DataSet
                        Dim dsdetail As DataSet
                        Dim dtddb As DataTable
                        dsres = New DataSet
                        dsdetail = New DataSet
                        dtddb = New DataTable
                        dsres = objTDll.FnXMLToDS(StrLclRet(1), "")
                        dsdetail = dsres.Copy()
                        dtddb = ds.Tables("TBLCONTROL").Copy
                        dsdetail.Tables.Add(dtddb)
                        dtddb = ds.Tables("TBLCONTROLDEF").Copy
                        dsdetail.Tables.Add(dtddb)
                        dtddb = ds.Tables("TBLOMTASK").Copy
                        dsdetail.Tables.Add(dtddb)

                        dsres.Tables.Remove("INS_tAgentEnt")
                        dsres.Tables("SAM_tAddDetl").TableName = "ITEMDET"
                        dsres.DataSetName = "NewDataSet"
                        dsdetail.Tables("TBLCONTROL").Rows(0)("HdnControl") = objTDll.FnXMLInAttrFrmt(dsres)

                        dsdetail.Tables("TBLCONTROL").Rows(0)("HdnReadOnly") = "Y"

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdetail, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrRet
                    End If
                End If

            Catch ex As Exception  'Exception part
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Deletes the agent through FnsDelAgentEnty in its own transaction, committing on "-1" and
        ''' rolling back otherwise. The caller receives the DAL's array unchanged, so element 1 is
        ''' whatever that call returned rather than rebuilt screen XML.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
            Try

                Dim rtnarr() As String          'General Return status Array
                Dim retarr() As String          'General Return status Array
                Dim active As String
                Dim apprv As String

                rtnarr = New String(2) {}

                retarr = New String(2) {}


                active = "Y"
                apprv = "N"
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)    'For Extracting XML element details to variable
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                ' objBConfg is a second CBS_Config instance, and it supplies the connection string
                ' the same way through GetCnStr.
                strconn = objBConfg.GetCnStr                    'String Contains Connection to Database
                ' Here the key puts the user id before the menu id, unlike the save and fetch
                ' methods.
                struniqueid = strUsrID & strMnuID & LoginTime

                objtxn.FuncCreateConnection(struniqueid, strconn)
                objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


                strTxnFlg = "Y"
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                rtnarr(0) = "-1"

                If rtnarr(0) = "-1" Then     'Query Executed Successful
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The screen XML rebuilt from ds is handed to the DAL along with active "Y",
                    ' apprv "N" and the mode.
                    rtnarr = objdal.FnsDelAgentEnty(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), "", active, apprv, Mode)
                    If rtnarr(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)       ' Commiting the Delete Process
                        retarr(0) = "-1"
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        retarr(0) = "0"
                    End If
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    retarr(0) = "0"
                End If
                Return rtnarr
            Catch ex As Exception
                ' Rolls back only when strTxnFlg shows that the transaction was begun.
                If strTxnFlg = "Y" Then
                    objtxn.FuncRollbackTransaction(struniqueid)         'Rolling back the Transaction Since an Error Takes Place
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' This method shall be used to fetch Record IDs to List Based on Given Criteria
        ''' </summary>
        ''' <remarks></remarks>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            ' Returns list entries for strPurpose as a plain XML string rather than a status
            ' array. The request is parsed here only to build the struniqueid passed to the list
            ' helper, and no connection is opened in this method.
            Try
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)    'For Extracting XML element details to variable
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strScreen & strCrtdBy & LoginTime
                ' ds is replaced by the list result, so the request's tables are not kept.
                ds = New DataSet
                ObjWELNONO.FuncInitComp()
                ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)

                Return (objTDll.FnDSToXML(ds))
            Catch ex As Exception    'Exception Handling Part
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Handles a screen event on the customer ID. It checks that the customer exists and is not
        ''' yet an agent, then loads the customer's addresses into HdnControl. Only a connection is
        ''' opened, with no transaction. With no As clause the declared return type is Object,
        ''' though each return hands back a String array.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean)
            Dim ds1 As DataSet
            Dim ds2 As DataSet
            Dim dsnew As DataSet
            Dim strAgentID As String
            Dim strCusID As String
            Dim strbrID As String
            Dim AbvError As Exception
            Dim strAddDet As String
            Dim strchkCusID As String
            Dim caption As String
            Dim error_msg As String()
            Dim msg As String
            Dim errmsg As String

            Try
                Dim rtnval() As String = New String(2) {}
                dsnew = New DataSet
                ds1 = New DataSet
                ds2 = New DataSet

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)    'For Extracting XML element details to variable
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' The key order here is user, screen id, time.
                struniqueid = strUsrID & strScrID & strDtTime
                strconn = objBbkConfig.GetCnStr
                objtxn.FuncCreateConnection(struniqueid, strconn)

                strCusID = ds.Tables("INS_tAgentEnt").Rows(0)("CusID")
                strbrID = ds.Tables("INS_tAgentEnt").Rows(0)("BrID")

                ' Status "1" means the customer exists. An empty customer id forces status "0", so
                ' it is reported as not found (V025) whatever the lookup returned.
                StrLclRet = objdal.FnFetchCusdet(struniqueid, strCusID, strbrID)
                If strCusID = "" Or strCusID Is Nothing Then
                    StrLclRet(0) = "0"
                End If

                If StrLclRet(0) = "1" Then
                    ' A customer already linked to an agent is refused with V023. A ServerClick on
                    ' BTNHIDDEN is the exception: it returns "-1" with the screen unchanged and no
                    ' message.
                    StrLclRet = objdal.FnIScusIDAnAgent(struniqueid, strCusID, strbrID)
                    If StrLclRet(0) = "1" Then

                        If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then

                            rtnval(0) = "-1"
                            rtnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return rtnval

                        End If

                        caption = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tAgentEnt", "CusID")
                        errmsg = objTDll.FNReadResource("V023", "en-US", "MSG")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "VALIDATION", FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(caption, errmsg), "")
                        rtnval(0) = "1"
                        rtnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        objtxn.FuncCloseConnection(struniqueid)
                        Return rtnval
                    Else

                        strAddDet = "CUS"

                        ' Fetches the customer's addresses with purpose "CUS". Status "0" means
                        ' there are none, and HdnControl is then cleared so no earlier address
                        ' list stays on the screen.
                        rtnval = objadd.FuncFetchAddDetail(struniqueid, ds.Tables("INS_tAgentEnt").Rows(0)("CusID"), strAddDet, "")
                        If rtnval(0) <> "0" Then

                            ' The first returned table is renamed ITEMDET in a NewDataSet and
                            ' stored in attribute format, the same shape FnFetchFrmDB puts in
                            ' HdnControl.
                            ds1 = objSys.FnXMLToDS(rtnval(1), "")
                            ds1.DataSetName = "NewDataSet"
                            ds1.Tables(0).TableName = "ITEMDET"
                            strAddXML = objSys.FnXMLInAttrFrmt(ds1)
                            ds.Tables("TBLCONTROL").Rows(0)("HdnReadOnly") = "Y"
                            ds.Tables("TBLCONTROL").Rows(0)("HdnControl") = strAddXML
                            rtnval(0) = "-1"

                        Else

                            ds.Tables("TBLCONTROL").Rows(0)("HdnControl") = ""
                            rtnval(0) = "-1"
                        End If

                    End If

                Else
                    caption = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tAgentEnt", "CusID")
                    errmsg = objTDll.FNReadResource("V025", "en-US", "MSG")
                    msg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(caption, errmsg)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V025", "VALIDATION", msg, "")
                    rtnval(0) = "1"
                    rtnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return rtnval
                End If

                ' Reached only on the address path, where both branches have already set rtnval(0)
                ' to "-1".
                rtnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return rtnval

            Catch AbvError
                Throw
            Finally
                ' Runs on every exit, including the early returns that have already closed the
                ' connection.
                objtxn.FuncCloseConnection(struniqueid)

            End Try

        End Function

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call in this class and copied into objdal and
        ''' objBL before they are used.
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
        ''' Adds a string column to the first table of DSet and sets its value on the first row.
        ''' DataColumnCollection.Add throws if the column already exists, so each name can be added
        ''' only once per DataSet, and a table without rows throws at Rows(0). The function always
        ''' returns Nothing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
            Return Nothing
        End Function

        'To Assign Additional Details
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, _
                                              ByVal AccessdDt As String, ByVal AccessdBy As String, _
                                              ByVal Oprtn As String) As String
            ' Turns an address XML into row form for insert or update. For NC and GC it adds
            ' approval fields, auto-approved when FnChkApprv returns "0", plus creator and date.
            ' For MC it adds only last-modified fields, and every mode except MC also gets the
            ' PURPOSE, ID and SUBID key columns. It reads struniqueid and strScreen from the
            ' fields, so a method that sets them must run first, and it returns attribute-format
            ' XML.
            Dim dsres As DataSet
            Dim tblDS As New DataTable
            Dim resStatus() As String
            Dim strApprv As String

            Try
                dsres = New DataSet
                resStatus = New String(2) {}
                dsres = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then   'Inserting Fields
                    resStatus = objuna.FnChkApprv(struniqueid, strScreen)

                    If resStatus(0) = "0" Then
                        FnAssignToDSAdd(dsres, "LSTAPPRVDBY", "Auto")
                        FnAssignToDSAdd(dsres, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDSAdd(dsres, "APPROVE", "Y")
                        FnAssignToDSAdd(dsres, "REJECT", "N")
                        FnAssignToDSAdd(dsres, "SENDTOEDIT", "N")
                    Else
                        ' A pending row gets APPROVE "N", an empty REJECT and SENDTOEDIT "Y",
                        ' where an auto-approved row has "Y", "N" and "N". FnAssignToDS and
                        ' FnAssignToDSAdd have the same body, so both branches add the columns the
                        ' same way.
                        FnAssignToDS(dsres, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsres, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsres, "APPROVE", "N")
                        FnAssignToDS(dsres, "REJECT", "")
                        FnAssignToDS(dsres, "SENDTOEDIT", "Y")
                    End If

                    FnAssignToDSAdd(dsres, "CRTDBY", AccessdBy)
                    FnAssignToDSAdd(dsres, "CRTDDT", AccessdDt)

                ElseIf Oprtn = "MC" Then
                    FnAssignToDSAdd(dsres, "LSTMODBY", AccessdBy)
                    FnAssignToDSAdd(dsres, "LSTMODDT", AccessdDt)
                End If

                'Assigning the Primary Key Fields to the XML, which shall be Used for Insert or Update Purpose.
                If Oprtn <> "MC" Then
                    FnAssignToDSAdd(dsres, "PURPOSE", Purp)
                    FnAssignToDSAdd(dsres, "ID", KeyFldID)
                    FnAssignToDSAdd(dsres, "SUBID", SubID)
                End If

                Return objTDll.FnXMLInAttrFrmt(dsres)

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Same as FnAssignToDS: it adds one string column to the first table, fills it on row 0
        ''' and returns Nothing.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
            Return Nothing

        End Function

        ''' <summary>
        ''' Reads the next value of the sequence named by strpurpose from column Value of the first
        ''' returned row. If GetNextValue's XML yields no table or no row, the function name is
        ''' never assigned and the result is Nothing. FnFetchFrmDB's N mode calls it once per new
        ''' screen.
        ''' </summary>
        Public Function FuncGenAgentCode(ByVal strunqid As String, ByVal strpurpose As String) As String
            Try

                Dim dsSeqValue As New DataSet
                Dim dsIDValue As New DataSet


                With objseq
                    dsSeqValue = objSys.FnXMLToDS(.GetNextValue(strunqid, strpurpose, ""), "")

                    If dsSeqValue.Tables.Count > 0 Then
                        If dsSeqValue.Tables(0).Rows.Count > 0 Then
                            FuncGenAgentCode = dsSeqValue.Tables(0).Rows(0)("Value")
                            Exit Function
                        End If
                    End If
                End With

            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Passes strCurVal to the sequence through SetNextValue and reads the first row of the
        ''' reply. A Changed of "0" keeps strCurVal; any other value returns the row's Value. For
        ''' example, a current "AG5" with Changed "1" and Value "AG6" yields "AG6", which FnSetToDB
        ''' writes back into the agent row. A reply without a table or row throws at Tables(0) or
        ''' Rows(0).
        ''' </summary>
        Public Function FuncAgentIDChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
            Try

                Dim dsSeqValue As New DataSet
                Dim dsIDValue As New DataSet


                With objseq
                    dsIDValue = objTDll.FnXMLToDS(.SetNextValue(strunqid, strCurVal, strpurpose, "", ""), "")

                    If (dsIDValue.Tables(0).Rows(0).Item("Changed")) <> "0" Then
                        FuncAgentIDChk = dsIDValue.Tables(0).Rows(0).Item("Value")
                    Else
                        FuncAgentIDChk = strCurVal
                        Exit Function
                    End If

                End With

            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Caption source for FnReadCaption in the V023, V025 and P010 messages, and also copied
        ''' into objBL.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property
    End Class
End Namespace
