' Serves one screen for the INS_tInstEnt record, with its linked nominees and addresses. Each
' public method takes the screen's XML, parses it into the shared dataset dsOM and the environment
' collection ColnEntVar, works on them, and returns a string array. Slot 0 of that array is "-1"
' for success or "0" for failure, and slot 1 is the screen XML rebuilt with the messages gathered
' so far. The public methods open a connection keyed by user, menu and log time, and the private
' helpers reuse that key; FnSetToDB routes saves, approvals and rejections through FnConfirm into
' FnInsINSInstanceEnt, FnApprove or FnReject, which commit or roll back the transaction FnSetToDB
' began. Sequence numbers are previewed with GetNextValue when a new record is fetched and
' confirmed with SetNextValue on save, and records needing approval are parked in an unauthorized
' store and reread from there for modify, approve and reject.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

''' <summary>
''' Each public method overwrites the fields below from its own XML at the start, and the private
''' helpers it calls read those fields instead of taking parameters. A helper therefore depends on
''' its caller having set strOPRTN, strMnuID, strUsrID, strScrMVal and the key parts first.
''' </summary>
Public Class OM_INSInstanceEnt

    Dim strMsgParam As String
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Two separate sequence objects are in use: FnSetID and FnSetNOMID call SetNextValue on
    ''' objseq, while FnGenID, FnGenNOMID and FnSetAutoNum go through objSeqGen.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator

    Private strCusID, strDDCNo As String
    ''' <summary>
    ''' Set to "Y" once a method has opened its connection, so the Catch blocks know there is
    ''' something to roll back or close. Nothing in the class sets it back to "N", so after the
    ''' first such call on an instance it stays "Y".
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID, strScrMVal, ScrCaptnSchema As String
    Private strUsrID, strOPRTN, strMnuID, OprBrID, strLogDt, strUnqID, _ParentMnuId As String
    Private struniqueid As String
    Dim strScrMnVal As String
    Dim objBbkConfig As New CBS_Config
    '=========================================================================
    Private tranmode1 As Boolean
    ''' <summary>
    ''' dsOM is the working copy of the screen data, refilled from XML by each entry method. Helpers
    ''' such as FnFetchRec, FnChkRtnDS and FnApprove replace it outright, and the XML returned to
    ''' the screen is built from whatever dsOM holds at the end.
    ''' </summary>
    Private dsOM, dsRes, dsAdds, dsAdds1, dsOM1 As DataSet

    Private _ScrXmlSchema As String
    Dim passval As String
    ''' <summary>
    ''' Environment values of the request (user, menu, branch, operation tag, log time, language) as
    ''' parsed from the XML. They are read with FnRtnEntColValue, changed with FnChngEntColValues,
    ''' and passed to every FuncSetXMLString call that builds a reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private ds, dsreturn As DataSet
    Private mode As String
    Private XMLSchema As String
    Private strerrmsg, strtxnflag, strScrChangXML As String
    Private strPKID As String
    ''' <summary>
    ''' Validation component; before every use it is given this class's schema and caption.
    ''' </summary>
    Dim objBL As New clsBL_INSInstanceEnt
    Dim objdal As New clsDAL_INSInstanceEnt
    Dim strconn As String
    ''' <summary>
    ''' Connection and transaction manager keyed by strUnqID. The same key must be used for create,
    ''' begin, commit, rollback and close, which is why the helpers receive strUnqID instead of
    ''' building their own.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim StrRet(2) As String
    Dim strScreen As String
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim StrLclRet(2) As String
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ' Declaration for BS System Configuration Settings
    Dim strCrtdBy, strCrtdDt, strBrID, StrScrId As String
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objAdds As New DAL_Address
    Dim dsby, ds1, dssupd As New DataSet
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strscreenxml As String
    Dim strMsgID As String
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO 'Business Support Details Tables
    Dim strAssetid As String
    ' Field used to check key-existence
    Dim KeyFieldValue As String
    Dim _ScrXmlCaption As String
    Private _ParentScrId, _ParentXML As String
    Dim stroprbrid, strMonth, strBusnsDt, strYear As String
    Dim dsdraft, dss As New DataSet
    '===========
    Dim colparam As Collection
    Dim DsSel As New DataSet
    Dim StrTableName As String
    Dim strlang As String
    Dim dsnew As New DataSet 'For holding the modified dataset with Address attributes
    ' Field used to check key-existence
    ReadOnly KeyField1 As String = "MnuId"
    ' Property to annotate Screen XML Schema
    Public Property ScrXmlSchema() As String
        Get
            ' Must be set before any public method runs, because it is the schema handed to
            ' FuncGetXMLString for every parse and copied into objBL before each validation.
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ' Property to annotate Screen XML Caption
    Public Property ScrXmlCaption() As String
        Get
            ' Supplies field captions to FnReadCaption for the V002 and new-nominee messages, and
            ' is copied into objBL together with the schema.
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''''Used for Dynamic UI Control Events
    Dim strPrdID, strAcctID, strXml As String
    Dim dsaddr As New DataSet
    Dim HDNAdrDet As String
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
        ' Handles a server round trip from a screen control. It stamps branch and business date
        ' into the entity and control tables, opens a connection, then reacts to ctrlname:
        ' TXTCusID loads the customer's address into the hidden ADDRESS field, and TXTNominID
        ' validates the nominee and copies its name and address while queuing UI tasks. BTNHIDDEN
        ' only rebuilds the reply. The declared return type is Object, but the value is a string
        ' array in the same status/XML form as the other entry points.
        Try
            ' These locals shadow the class fields of the same names, so results here never leak
            ' into other methods.
            Dim StrRet(2) As String
            Dim StrLclRet(2) As String
            Dim strLclCusBrID, strCusBrID As String
            ' Everything below reads dsOM and ColnEntVar as filled from XMLStr. The tables
            ' INS_tInstEnt and TBLCONTROL must each have a row 0, or the stamping lines fail.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            ' Poplating Todays Business Date to the Tran Entity Object
            dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INS_tInstEnt").Rows(0).Item("InsStDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusID")
            strCusBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusBrID")
            ' This is the connection key, built by plain concatenation: for example "U1", "M5" and
            ' "T9" give "U1M5T9". The Finally block closes the connection by the same key.
            strUnqID = strUsrID & strMnuID & strLogDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If ctrlname = "TXTCusID" Then
                strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusID")
                strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrID")
                strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
                ' The lookup runs only when both CusID and AcctLName are non-empty. Otherwise the
                ' event returns the screen unchanged with status "-1".
                If strCusID <> "" And dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctLName") <> "" Then
                    ' FnChkCusID returns "0" when the customer is not found under strCusBrID; any
                    ' other value counts as found.
                    strLclCusBrID = objdal.FnChkCusID(strUnqID, strCusBrID, strCusID)

                    If strLclCusBrID = "0" Then
                        ' Builds the V002 text from the CusID caption and the localized message,
                        ' then returns at once with status "0". The Finally block still closes the
                        ' connection.
                        StrMsgParam = FnReadCaption(_ScrXmlCaption, "INS_tInstEnt", "CusID")
                        StrMsgParam = FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strlang, "MSG"))

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam, "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    Else
                        ' The customer row is parsed into dsRes, but only the address lookup that
                        ' follows changes the screen.
                        StrLclRet = objdal.FnSelFrmCustmr(strUnqID, strCusBrID, strCusID)
                        If StrLclRet(0) = "-1" Then
                            dsRes = objTTDepr.FnXMLToDS(StrLclRet(1), "")                        'Selecting Customer Record
                            ' Address rows for purpose "CUS" are reshaped into an ITEMDET table
                            ' inside NewDataSet before being written as attribute-format XML into
                            ' SAM_tAddDetl.ADDRESS. The table and dataset names set here are the
                            ' ones the address XML carries.
                            StrRet = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")        'Selecting Address for Customer
                            If StrRet(0) = "-1" Then
                                dsAdds = New DataSet
                                dsAdds = objTTDepr.FnXMLToDS(StrRet(1), "")                'Geting all address description to dsadds dataset
                                dsAdds.Tables(0).TableName = "ITEMDET"
                                dsAdds.DataSetName = "NewDataSet"
                                strXml = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnRead") = "Y"
                                dsOM.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = strXml
                                StrLclRet(0) = "-1"
                            End If

                        Else
                            ' The "0" set here does not survive, because the common tail below
                            ' resets slot 0 to "-1". Only the appended V002 message tells the
                            ' screen the lookup failed.
                            StrLclRet(0) = "0"
                            StrMsgParam = FnReadCaption(_ScrXmlCaption, "INS_tInstEnt", "CusID")
                            StrMsgParam = FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strlang, "MSG"))

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam, "")

                        End If
                    End If
                End If
            End If
            If ctrlname = "TXTNominID" Then
                Dim dsAcctNomins As New DataSet
                ' Nominee lookup is skipped for a blank NominID. FnNomineeIDValdn receives the raw
                ' XMLStr, so it validates what the screen sent rather than the stamped dsOM.
                Dim nomineeid As String = dsOM.Tables("DEP_tAcctNominLnk").Rows(0).Item("NominID")
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                If nomineeid <> "" Then
                    StrLclRet = objBL.FnNomineeIDValdn(strUnqID, XMLStr)
                    ' Slot 0 is compared to the number -1, so VB converts the string "-1" for the
                    ' test. A non-numeric status would throw InvalidCastException here.
                    If StrLclRet(0) = -1 Then
                        StrLclRet = objdal.FnSelFrmNominee(strUnqID, nomineeid)
                        If StrLclRet(0) = "-1" Then
                            dsAcctNomins = objTTDepr.FnXMLToDS(StrLclRet(1), "") ' Selecting nominee details
                            ' Only Title, Initial and ApplnLName are copied, taken from the first
                            ' returned row. The nominee select must therefore return at least one
                            ' row whenever it reports "-1".
                            dsOM.Tables("DEP_tAcctNominLnk").Rows(0).Item("NominID") = nomineeid
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Title") = dsAcctNomins.Tables(0).Rows(0).Item("Title")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Initial") = dsAcctNomins.Tables(0).Rows(0).Item("initial")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("ApplnLName") = dsAcctNomins.Tables(0).Rows(0).Item("ApplnLName")
                        End If
                        'For selecting Address
                        StrLclRet = objAdds.FuncFetchAddDetail(strUnqID, nomineeid, "NOM", "")
                        If StrLclRet(0) = "-1" Then
                            dsAdds = New DataSet        'Populating address dataset type
                            dsAdds = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            ' PURPOSE and ID are dropped before the XML goes into NomineeAdd, so
                            ' both columns must exist in the fetched address data or Remove
                            ' throws.
                            dsAdds.Tables(0).Columns.Remove("PURPOSE")                 'deleting purpose column which is of no use.
                            dsAdds.Tables(0).Columns.Remove("ID")
                            dsAdds.Tables(0).TableName = "ITEMDET"
                            dsAdds.DataSetName = "NewDataSet"
                            dsOM.Tables("SAM_tAddDetl").Rows(0).Item("NomineeAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                            ' enabling/disabling nominee fields
                            FnTaskGroup(dsOM, "CBOTitle", "n", "y", "n", "n", "n", Nothing, True)
                            ' Each FnTaskGroup call with IsNewDataRow True appends one TBLOMTASK
                            ' row. The three rows mark title, initial and last name with ENABLE
                            ' "n", VISIBLE "y" and READONLY "n", with no row hide, no clear and no
                            ' focus target.
                            FnTaskGroup(dsOM, "TXTInitial", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(dsOM, "TXTApplnLName", "n", "y", "n", "n", "n", Nothing, True)
                        Else
                            StrLclRet(0) = "-1"
                        End If
                    Else
                    End If
                End If
            End If

            ' For Button Control-- DO NOT DELETE OR CHANGE THIS CODE UNLESS U UNDERSTAND WHAT IT DOES.
            If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg) ' To assign Error Message.
            End If
            ' End of Form Control Event Code
            ' Staring of Table Control Event
            ' End of Table Control Event
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg) ' To assign Error Message.

            Return StrLclRet
        Catch
            Throw
        Finally
            ' Also runs on the early V002 return, closing the connection opened at the top.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Writes one UI task row for control CtlID into TBLOMTASK of dsTask. With IsNewDataRow True a
    ''' fresh row is appended; otherwise the last existing row is overwritten, which needs at least
    ''' one row in the table. A flag left at Nothing (Chr(0)) is stored as "", so an empty column
    ''' means no instruction. For example, FnTaskGroup(ds, "TXTInitial", "n", "y", "n", "n", "n",
    ''' Nothing, True) on a two-row table adds a third row with CTLID TXTInitial, ENABLE n, VISIBLE
    ''' y, READONLY n, ROWHIDE n, CLEARCTL n and FOCUSTOCTRL "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = Nothing)

        Try
            ' Starts at the last row index: 2 rows give 1. The new-row branch moves it to 2 and,
            ' since Count 2 <= 2, adds the row that index 2 then names.
            Dim iRowIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drNewRow As DataRow
            If IsNewDataRow = True Then
                iRowIndex += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRowIndex Then
                    drNewRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNewRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CTLID") = CtlID


            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ENABLE") = ""
            End If


            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ROWHIDE") = ""
            End If


            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CLEARCTL") = ""
            End If


            ' FocusToCtlID is a String, and VB treats Nothing and "" as equal here, so an empty
            ' focus target is also stored as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
            'Throw exception to the using application
        End Try
    End Function

#Region "HostServerCode --- Add your custom codes here"

#End Region


    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
        ' Prepares a blank screen. It stamps branch, start date and hidden business date from the
        ' environment, opens a connection to look up the product tied to the menu, and returns
        ' status "-1" with the filled XML; allowoverride is not read.
        Try
            Dim StrRetVal(2) As String
            Dim strPrdDtl() As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' Poplating Todays Business Date to the Tran Entity Object
            dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INS_tInstEnt").Rows(0).Item("InsStDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            strPrdDtl = objdal.FnGetPrdID(strUnqID, strMnuID)
            ' FnGetPrdID returns XML in slot 1. The first row's PrdID is taken without checking
            ' slot 0, so a failed or empty lookup throws here, and the Finally still closes the
            ' connection.
            dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") = objTTDepr.FnXMLToDS(strPrdDtl(1), "").Tables(0).Rows(0).Item("PrdID")
            StrRetVal(0) = "-1"
            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrRetVal
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ' End of FnInitPage
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        ' Loads the screen according to the operation tag. For a new record ("N") it validates the
        ' key fields and previews an AcctID; for the V, U, M, H and G tags it delegates to FnView.
        ' Slot 0 starts at "-1", so a tag matching no Case returns success with the incoming
        ' message text in slot 1.
        Dim StrRetVal(2) As String
        Try
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")

            strUnqID = strUsrID & strMnuID & strLogDt
            'Create DB Connection Parameters
            StrRetVal(0) = "-1"           ' To avoid null-value of StrRetVal(0).
            StrRetVal(1) = strerrmsg
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Set after the connection exists, so the Catch below closes it only when there is
            ' one.
            strTxnFlg = "Y"


            Select Case strOPRTN
                Case "N"
                    ' Code to validate Data
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Checking the Existence of the Key Fields
                    StrRetVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrRetVal(0) = "-1" Then
                        ' The preview uses PrdID as the sequence purpose and BrID as the branch.
                        ' FnGenID only reads the next value, and FnSetID during save is what
                        ' confirms it, so the number shown here can still change.
                        dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID") = FnGenID(strUnqID, strPrdID, strBrID)
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                Case "V", "U", "M", "H", "G"
                    ' FnView reparses XMLStr, so anything dsOM gained above is not passed on.
                    StrRetVal = FnView(strUnqID, XMLStr)


            End Select
            ' Closed here on success and by the Catch on failure, so both paths release the key.
            objtxn.FuncCloseConnection(strUnqID)
            Return StrRetVal
        Catch
            If strTxnFlg = "Y" Then objtxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ' End of FnFetchFrmDB

    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        ' Returns the Value of the first row of the sequence XML from GetNextValue for strPurpose
        ' and strBrID. If that XML has no table or no row, the function reaches its end without
        ' Return and yields Nothing, which FnFetchFrmDB then writes as the AcctID.
        Try
            Dim ds, dss As New DataSet
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Return ds.Tables(0).Rows(0).Item("Value")
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function


    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        ' Confirms a sequence value on save. strBrID and strPrdID are reread from dsOM, overriding
        ' the argument, and PrdID rather than strPurpose is the purpose given to SetNextValue,
        ' matching the purpose FnGenID used for the preview. If the result's Changed is not "0",
        ' its Value replaces strCurVal: a preview of "1001" that comes back as Changed "1", Value
        ' "1002" yields "1002", while Changed "0" keeps "1001".
        Try
            Dim ds, dss As New DataSet
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdId")
            dss = objTTDepr.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPrdID, "", strBrID), "")
            If dss.Tables(0).Rows(0).Item("Changed") <> "0" Then
                Return dss.Tables(0).Rows(0).Item("Value")
            Else
                Return strCurVal
            End If

        Catch
            Throw
        End Try
    End Function
    Private Function FnGenNOMID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        ' Same read-only lookup as FnGenID, but it always passes an empty branch, whatever strBrID
        ' holds.
        Try
            Dim ds, dss As New DataSet
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, ""), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Return ds.Tables(0).Rows(0).Item("Value")
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function
    Private Function FnSetNOMID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        ' Like FnSetID, but it passes strPurpose to SetNextValue. The branch still comes from dsOM
        ' rather than the argument, and the PrdId read only updates the strPrdID field.
        Try
            Dim ds, dss As New DataSet
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdId")
            dss = objTTDepr.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dss.Tables(0).Rows(0).Item("Changed") <> "0" Then
                Return dss.Tables(0).Rows(0).Item("Value")
            Else
                Return strCurVal
            End If

        Catch
            Throw
        End Try
    End Function

    '*****************************************************************************
    'Purpose      : Generate sequence number for the field
    'Parameters   : strUniqueID,Purpose,BranchID
    'Returns      : AutoGenerated Value
    '*****************************************************************************
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' Gets the next value for strPurpose and at once confirms it with SetNextValue under the
        ' caller's connection key, so each call does one get and one set. FnSetToDB and
        ' FnInsINSInstanceEnt use it for new nominee IDs with purpose "NOM" and an empty branch.
        ' If GetNextValue returns no row, the function yields Nothing.
        Try

            Dim ds, dss As New DataSet
            Dim strVal As String
            With objSeqGen
                ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' If the set step reports Changed other than "0", its Value replaces the
                        ' fetched one; otherwise the fetched value is returned.
                        strVal = ds.Tables(0).Rows(0).Item("Value")
                        dss = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                        If dss.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strVal = dss.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strVal
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    '*****************************************************************************
    'Purpose      : Populating Database Table from Dataset and Deciding which
    '               Operation is to performed.
    'Parameters   : XMLStr
    '*****************************************************************************

    Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        ' Saves the screen inside one ReadCommitted transaction. New and draft-confirm saves
        ' ("NC", "GC") fix the AcctID through FnSetID and give each new nominee row an ID before
        ' FnConfirm, while "MC", "A" and "R" go straight to FnConfirm. The helpers reached through
        ' FnConfirm commit or roll back; this method only opens and closes. For "NF", "GF" or an
        ' unknown tag nothing is written, and the returned array's slots are Nothing.
        Try
            Dim StrRetVal(2) As String
            Dim ds As New DataSet
            Dim dsNominGrid, dsNomin, DsApplntNomin, dsAddsren1, AcctNominLnkDetl As New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The connection key here uses evLogDt, while FnInitPage, FnFetchFrmDB and
            ' FnCallFrmUIEvent use evDateTime.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & strLogDt
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            'Create DB Connection Parameters
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            '============ Process Starting.
            strTxnFlg = "Y"

            Select Case strOPRTN
                Case "NC", "GC"
                    ' The screen's previewed AcctID goes in as the current value. The possibly
                    ' changed result is written back, so the insert and the nominee address links
                    ' use the confirmed number.
                    strAcctID = FnSetID(strUnqID, dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID"), strPrdID, strBrID)
                    dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID") = strAcctID


                    ' AcctNominLnkDetl is a copy taken before any nominee ID is assigned, and only
                    ' its grid XML is read.
                    AcctNominLnkDetl = dsOM.Copy
                    ' dsNominGrid and DsApplntNomin are two parses of the same grid XML. The loop
                    ' below changes both row by row, but only DsApplntNomin is serialized back
                    ' into the grid.
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") <> "" Then
                        dsNomin = New DataSet
                        dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                        If dsNomin.Tables.Count > 0 Then
                            dsAdds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                            Dim strXMLNomin As String = AcctNominLnkDetl.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml")
                            dsNominGrid = objTTDepr.FnXMLToDS(strXMLNomin, "")
                            DsApplntNomin = dsNominGrid.Copy()
                        End If
                    End If

                    dsNomin = New DataSet
                    ' The grid XML is parsed before its emptiness is checked; inside the block
                    ' this result is replaced anyway.
                    dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") <> "" Then
                        If dsNomin.Tables.Count > 0 Then
                            dsNomin = New DataSet
                            dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                            Dim irow As Integer
                            ' dsNominGrid is filled only in the block above. Both blocks test the
                            ' same non-empty grid condition, so they must change together.
                            For irow = 0 To dsNominGrid.Tables(0).Rows.Count - 1
                                ' Rows flagged IfExist "N" each get a fresh number from
                                ' FnSetAutoNum (purpose "NOM", no branch). A PROCESS message built
                                ' from the NominID caption and "| is : " plus the number is
                                ' appended for the user. Unlike the MC path, an ID already in such
                                ' a row is replaced.
                                If dsNominGrid.Tables(0).Rows(irow).Item("IfExist") = "N" Then
                                    dsNominGrid.Tables(0).Rows(irow).Item("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                    Dim strNominiId As String = dsNominGrid.Tables(0).Rows(irow).Item("NominID")
                                    StrMsgParam = FnReadCaption(_ScrXmlCaption, "DEP_tApplntNomneeDetl", "NominID")
                                    StrMsgParam = FnAssgnMsgParam(StrMsgParam, "| is : " & strNominiId)
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                                    ' DsApplntNomin and dsNominGrid were parsed from the same grid
                                    ' XML, so row irow refers to the same nominee in both.
                                    DsApplntNomin.Tables(0).Rows(irow).Item("NominID") = dsNominGrid.Tables(0).Rows(irow).Item("NominID")
                                End If
                            Next
                            ' Written back in attribute format. XMLStr is regenerated, but
                            ' FnConfirm is given a fresh FuncSetXMLString of dsOM instead.
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DsApplntNomin)
                            XMLStr = objTDll.FnDSToXML(dsOM)
                        End If
                    End If
                    ' FnConfirm takes AllowOverride as Boolean, so VB converts this string. Text
                    ' that is neither True/False nor numeric throws InvalidCastException.
                    StrRetVal = FnConfirm(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), allowoverride)
                Case "MC", "A", "R"
                    StrRetVal = FnConfirm(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), allowoverride)
                Case "NF", "GF"

            End Select
            ' Closed here and again in Finally, both times by strUnqID.
            objtxn.FuncCloseConnection(strUnqID)
            Return StrRetVal
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    'End of FnSetToDB


    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        ' Dispatches fetches by operation tag. View and modify validate the key fields first and
        ' then read through FnFetchRec. G, U and H read drafts, the unauthorized store or the
        ' entity through FnFetchHDU without key validation. Any other tag returns an array of
        ' Nothing.
        Try
            Dim StrRetVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            Select Case strOPRTN
                Case "V", "M"

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrRetVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    ' Checking If validation succeed....
                    If StrRetVal(0) = "-1" Then
                        StrRetVal = FnFetchRec(strUnqID, XMLStr, "false")
                    End If

                Case "G", "U", "H"
                    ' FnFetchHDU is called when Application is invoked by Drafts or UnAuthorized Form.
                    StrRetVal = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return StrRetVal

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the display for view ("V") and modify ("M"). For modify it first looks for a pending
    ''' unauthorized copy keyed by strScrMVal (BrId|PrdID|AcctID, e.g. "B1|P2|A3") and shows that
    ''' copy if found. Otherwise, and always for view, it selects the entity, its nominees with
    ''' their addresses and the customer address, and rebuilds dsOM from them. The resulting status
    ''' chooses the message: "-1" success, "6" gives P009, anything else P019. It calls
    ''' FuncCreateConnection again with the strconn that FnFetchFrmDB set, and FnFetchFrmDB closes
    ''' it.
    ''' </summary>
    Private Function FnFetchRec(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Overview:
        '   This function is used to fetch record(s) [actually dataset] against given key
        '   field(s).
        Try
            Dim StrRetVal(2) As String
            Dim StrLclRet(2) As String
            Dim dsInst As New DataSet
            Dim dsFetchRecStatus As New DataSet
            Dim StrLclValues(2) As String
            Dim dsAcctNomin As New DataSet
            Dim dtParent As New DataTable("INS_tInstEnt")
            Dim dtNomin1 As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtNomin As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtCtrlTable As New DataTable("TBLCONTROL")
            Dim dtAddDetl As New DataTable("SAM_tAddDetl")
            Dim dtCtrldef As New DataTable("TBLCONTROLDEF")
            Dim dtaddls As New DataTable
            Dim strbrid As String
            Dim strNomiBrID As String
            Dim intRowCount As Integer

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' The incoming tables are copied first, so they stand in when the select below fails
            ' or returns no nominees.
            dtParent = dsOM.Tables("INS_tInstEnt").Copy
            dtAddDetl = dsOM.Tables("TBLCONTROL").Copy
            dtCtrldef = dsOM.Tables("TBLCONTROLDEF").Copy
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strbrid = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CUSID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            dtNomin = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            dtNomin1 = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            dtCtrlTable = dsOM.Tables("TBLCONTROL").Copy

            If strOPRTN = "M" Then
                ' Only modify checks the unauthorized store. FnChkRtnDS replaces dsOM with the
                ' pending copy and returns "-1" when the store held a row.
                StrLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                If StrLclRet(0) = "-1" Then
                    StrLclRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrLclRet(1), ""), XMLstr, "")
                End If
            End If

            ' Falls through to the database select when the store had nothing ("0") or the tag is
            ' not "M". A "-1" from FnChkRtnDS skips this block, and its reply XML in slot 1 is
            ' used as is. A status of "6" from the store also skips the select and ends in P009.
            If (strOPRTN = "M" And StrLclRet(0) = "0") Or strOPRTN <> "M" Then

                StrLclRet = objdal.SelectEnty(strUnqID, strbrid, strPrdID, strAcctID, strCusID, StrScrId)
                If StrLclRet(0) = "-1" Then
                    dsInst = objTTDepr.FnXMLToDS(StrLclRet(1), "")

                    dtParent = New DataTable
                    dtParent = dsInst.Tables("INS_tInstEnt").Copy
                    dtParent.TableName = "INS_tInstEnt"

                    ' Each nominee row gets a NomAdd column holding that nominee's own "NOM"
                    ' address XML. The table is then renamed ITEMDET inside a NewDataSet, so the
                    ' grid XML has the shape the save path later parses NomAdd from.
                    If dsInst.Tables.Contains("DEP_tApplntNomneeDetl") Then
                        dtNomin1 = dsInst.Tables("DEP_tApplntNomneeDetl").Copy()
                        ' Reads the first nominee's BrId_SAM_tBrMst, so a present but empty
                        ' nominee table throws here.
                        strNomiBrID = dsInst.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("BrId_SAM_tBrMst")
                        dtNomin1.TableName = "DEP_tApplntNomneeDetl"
                        dtNomin1.Columns.Add("NomAdd", Type.GetType("System.String"))
                        For intRowCount = 0 To dtNomin1.Rows.Count - 1
                            StrLclValues = objAdds.FuncFetchAddDetail(strUnqID, dsInst.Tables("DEP_tApplntNomneeDetl").Rows(intRowCount).Item("NominID"), "NOM", "")
                            If StrLclValues(0) = "-1" Then
                                dsAdds = New DataSet        'Populating address dataset type
                                dsAdds = objTTDepr.FnXMLToDS(StrLclValues(1), "")
                                dtNomin1.Rows(intRowCount).Item("NomAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                            End If
                        Next

                        dtNomin1.TableName = "ITEMDET"
                        dsAcctNomin = New DataSet("NewDataSet")
                        dsAcctNomin.Tables.Add(dtNomin1)
                        dtCtrlTable.Rows(0).Item("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsAcctNomin)
                    End If
                    ' A CUSID of "Y" selects the "DepCus" address viewed by strScrMVal, with its
                    ' first row marked STATUS "I". Any other value is treated as a customer ID:
                    ' its "Cus" address is fetched, stripped of PURPOSE and ID, marked "U" on the
                    ' first row, and written both to CusAdd and to SAM_tAddDetl.ADDRESS. Both
                    ' branches end with slot 0 "-1" even when the lookup fails, so a successful
                    ' select always leads to the rebuild below.
                    If dsInst.Tables("INS_tInstEnt").Rows(0).Item("CUSID") = "Y" Then
                        ' Fetching Address Detail
                        StrLclValues = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")
                        If StrLclValues(0) = "-1" Then
                            dsAdds1 = New DataSet        'Populating address dataset type
                            dsAdds1 = objTTDepr.FnXMLToDS(StrLclValues(1), "")
                            dsAdds1.Tables(0).Rows(0).Item("STATUS") = "I"
                            ' Assigning Address Detail as an Inline XML in Hidden field
                            dtCtrlTable.Rows(0).Item("CusAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)
                        Else
                            StrLclValues(0) = "-1"
                        End If
                    Else
                        strCusID = dsInst.Tables("INS_tInstEnt").Rows(0).Item("CUSID")
                        ' Fetching Address Detail
                        StrLclValues = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")
                        If StrLclValues(0) = "-1" Then
                            dsAdds1 = New DataSet        'Populating address dataset type
                            dsAdds1 = objTTDepr.FnXMLToDS(StrLclValues(1), "")
                            dsAdds1.Tables(0).Columns.Remove("PURPOSE")
                            dsAdds1.Tables(0).Columns.Remove("ID")
                            dsAdds1.Tables(0).Rows(0).Item("STATUS") = "U"
                            dsAdds1.Tables(0).TableName = "ITEMDET"
                            dtCtrlTable.Rows(0).Item("CusAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)
                            dsOM.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)
                        Else
                            StrLclValues(0) = "-1"
                        End If
                    End If
                End If

                dtaddls = New DataTable
                ' Copied after the "Cus" branch above has written ADDRESS, so the rebuilt dsOM
                ' carries that address; moving this copy earlier would drop it.
                dtaddls = dsOM.Tables("SAM_tAddDetl").Copy()
                dtaddls.TableName = "SAM_tAddDetl"

                ' Skipped when the select failed, which leaves the parsed input in dsOM. The
                ' rebuilt set, named DETAIL, holds the selected entity, the control table with
                ' nominee grid and customer address, the incoming nominee table and the address
                ' table.
                If StrLclValues(0) = "-1" Then
                    dsOM = New DataSet
                    dsOM.Tables.Add(dtParent)
                    dsOM.Tables.Add(dtCtrlTable)
                    dsOM.Tables.Add(dtNomin)
                    dsOM.Tables.Add(dtaddls)
                    dsOM.DataSetName = "DETAIL"
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                End If

                If strOPRTN = "M" Or strOPRTN = "V" Then
                    ' Last-modified status, user and date are copied into the environment values;
                    ' a failed lookup leaves them unchanged.
                    StrLclValues = objdal.FnFetchRecStatus(strUnqID, strbrid, strPrdID, strAcctID)
                    If StrLclValues(0) = "-1" Then
                        dsFetchRecStatus = objTTDepr.FnXMLToDS(StrLclValues(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsFetchRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsFetchRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsFetchRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If

            ' Slot 0 here comes from the select or the unauthorized path. Only "-1" keeps the XML
            ' built above; any other status rebuilds it with a VALIDATION message.
            If StrLclRet(0) = "-1" Then
                StrRetVal(0) = "-1"
                StrRetVal(1) = StrLclRet(1)
            ElseIf StrLclRet(0) = "6" Then
                StrRetVal(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Else
                StrRetVal(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If

            Return StrRetVal


        Catch

            Throw

        End Try

    End Function
    ' End of Function FnFetchRec
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        ' Loads a record identified by HDU_PK_ID from TBLCONTROLDEF. Tag "G" reads the draft store
        ' and "U" the unauthorized store, both through FnChkRtnDS; "H" selects the entity and
        ' customer address directly and returns them as DEP_tDDCEntity with a one-column
        ' TBLCONTROL. An empty key, any other tag, or any status other than "-1" ends with a V017
        ' VALIDATION message built from the current dsOM.
        Try
            Dim StrRetVal(2) As String
            Dim StrLclRet(2) As String
            Dim dsCustInfo As New DataSet
            Dim drnew As DataRow
            Dim dtParent, dtctrlTbl, dtctrlDef As DataTable
            '============= Fetching data from Draft table for selected primary key.
            dtParent = New DataTable("EntityTbl")
            dtctrlTbl = New DataTable("TBLCONTROL")
            dtctrlDef = New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CUSID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Checking if a record for requested key is available in Draft table or not.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' DataType for Draft Table field "relatedata" is ntext, so caution is required for fethcing the record set over there.
                    StrLclRet = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrLclRet(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    StrLclRet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrLclRet(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then
                    ' The H path builds its own tables: the first selected table, renamed
                    ' DEP_tDDCEntity with an empty DBrID column added; a TBLCONTROL holding only
                    ' Address; and the incoming TBLCONTROLDEF. If the address fetch fails, dsOM
                    ' keeps the parsed input and V017 follows.
                    dtParent = dsOM.Tables("DEP_tDDCEntity").Copy
                    dtctrlTbl = dsOM.Tables("TBLCONTROL").Copy
                    dtctrlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    StrLclRet = objdal.SelectEnty(strUnqID, strBrID, strPrdID, strAcctID, strCusID, StrScrId)
                    If StrLclRet(0) = "-1" Then
                        dsCustInfo = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                        dtParent = dsCustInfo.Tables(0).Copy
                        dtParent.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtParent.Rows(0).Item("DBrID") = ""
                        dtParent.TableName = "DEP_tDDCEntity"
                        StrLclRet = objAdds.FuncFetchAddDetail_H(strUnqID, dtParent.Rows(0).Item("CusID"), "CUS", "")
                        If StrLclRet(0) = "-1" Then
                            dsCustInfo = New DataSet        'Populating address dataset type
                            dsCustInfo = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            dtctrlTbl = New DataTable
                            dtctrlTbl.Columns.Add("Address", Type.GetType("System.String"))
                            drnew = dtctrlTbl.NewRow()
                            dtctrlTbl.Rows.Add(drnew)
                            dtctrlTbl.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsCustInfo)
                            dtctrlTbl.TableName = "TBLCONTROL"
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtParent)
                            dsOM.Tables.Add(dtctrlTbl)
                            dsOM.Tables.Add(dtctrlDef)
                            dsOM.DataSetName = "DETAIL"
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        End If
                    End If
                End If
            Else
                ' If record for requested key is not available in Draft table then do
                ' returning value(XMLString) unchanged to the function and exit.
                StrLclRet(0) = "0"
                ' This XML is replaced at the end, because status "0" triggers the V017 rebuild.
                StrLclRet(1) = XMLstr
            End If

            If StrLclRet(0) <> "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If

            Return StrLclRet

        Catch
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Deletes within a ReadCommitted transaction in three steps: key-field validation, clearing
    ''' the unauthorized entries for strScrMVal, then the DAL call with its final flag False. The
    ''' commit happens only when all three report "-1", and every other outcome rolls back. The
    ''' reply gets P002 on success, the DAL's own message text on DAL failure, or the unauthorized
    ''' component's text when clearing fails.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        ' Overview : This function is used to Delete a particular record in the
        '            Table after passing the proper primary-value through XMLString
        '            which is responsible for delete-condition.

        Try
            Dim strMsgParam As String
            Dim StrLclRet(2) As String
            Dim StrRetVal(2) As String
            Dim blnTransAction As Boolean

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' StrTableName is whichever table the parse put first; it is passed to the DAL as the
            ' table name.
            StrTableName = dsOM.Tables(0).TableName
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            'Create DB Connection Parameters
            strconn = objBConfg.GetCnStr

            ' to create unique ID for capturing all the details like user id, menu id and Log date-time
            strUnqID = strUsrID & strMnuID & strLogDt

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            ' Check the Screen Validations passed as Input XMLSchema
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            StrRetVal = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
            If StrRetVal(0) = "-1" Then
                ' Canceling Uncheck Record
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                'Blanking UnAuth Before Delete
                StrRetVal = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                If StrRetVal(0) = "-1" Then
                    ' The DAL's status decides the commit below; its P019 replaces the messages when
                    ' there was no such account.
                    StrRetVal = objdal.FnsUpdINSInstanceEnt(strUnqID, XMLStr, strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, allowoverride, False)
                    If StrRetVal(0) = "-1" Then strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTTDepr.FNReadResource("P002", strlang, "MSG"), "") Else strerrmsg = StrRetVal(1)
                    StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                Else
                    StrRetVal(0) = "0"
                    strerrmsg = StrRetVal(1)
                    StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If

                If StrRetVal(0) = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrLclRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    StrLclRet(0) = "0"
                End If

            Else
                ' A failed key validation rolls back before anything was written. The validation's
                ' own slot 1 is not used, and the reply is rebuilt from strerrmsg.
                objtxn.FuncRollbackTransaction(strUnqID)
                StrLclRet(0) = "0"
            End If
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

            Return StrLclRet
        Catch
            ' Rolls back only if the connection was opened; the Finally closes it again.
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    'End of FnDeleteFrmDB
    Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Routes a confirmed save by tag: "NC", "MC" and "GC" go to FnInsINSInstanceEnt, which
        ' branches again between insert and update; "A" goes to FnApprove and "R" to FnReject.
        ' StrRetVal(0) is Nothing when tested, and VB compares Nothing as "", so the guard always
        ' passes. An unknown tag returns an array of Nothing.
        Try
            Dim StrRetVal(2) As String
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            If StrRetVal(0) <> "0" Then
                If strOPRTN = "NC" Then
                    StrRetVal = FnInsINSInstanceEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
                    StrRetVal = FnInsINSInstanceEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    StrRetVal = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    StrRetVal = FnReject(strUnqID, XMLStr, AllowOverride)
                End If
            End If
            Return StrRetVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes a new or modified entity and its nominee addresses in the transaction FnSetToDB
    ''' opened, then queues the record for approval when FnChkApprv asks for it. "NC" and "GC"
    ''' insert a copy stamped with audit and approval columns, and "GC" also deletes its draft; "MC"
    ''' numbers unsaved nominees and updates. Each nominee with address XML is saved under the
    ''' install ID from slot 2 of the DAL result. The transaction commits only if every step keeps
    ''' status "-1"; the first failure appends an Err message and the remaining steps are skipped.
    ''' </summary>
    Private Function FnInsINSInstanceEnt(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        ' Overview:
        '   This function is used to insert record in tables.
        '   This function doesn't care about the aurhorization of record.
        '   That ought to be handled up through the form.
        '   This is just a multiple table insert function.
        ' Important Local Variable:
        '   StrRetVal           It is used to call BTO Insert function on completion
        '                       this function will return acknowledgement.
        '=========================================================================
        Try
            Dim KeyAutogen As Boolean            ' Used to decide Primary Key Value should auto-generate or not.
            Dim StrLclValues(2), StrLclRetval(2), StrRetVal(2) As String
            Dim blnChklist, checklistexists As Boolean
            Dim dsdraft, dsadds, dsAddsAct, dsAddsrel As New DataSet
            Dim dsAssetDetl, ds, dsCharges As DataSet
            Dim dsNominGrid As New DataSet
            Dim dsExist, dsrel, dschrg, dsChrgAllXML, dsChrgAll, dsAsts As DataSet
            Dim dsNomin, dsNomin1, dsAcctNomin1 As New DataSet
            Dim dsAddsnom, dsAddsnomstau, AcctNominLnkDetl As DataSet
            Dim dtNomin, dtAcctNomin, dtaddls As DataTable
            Dim strKey As String
            Dim AddsTyp, strActTyp, CHRGCOde, strTU, strchrgcode, strNomiBrID, strstausid, strstaust As String
            Dim strpurpose, str111 As String
            Dim AsLit As Integer
            Dim strLclCusBrID As String
            Dim strErrMsg As String
            Dim strInterestcode As String
            Dim strInstlId As String
            Dim strBusnsDt As String

            Dim i As Integer
            Dim strFieldValue As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CUSID")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strLclCusBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusBrID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrTableName = dsOM.Tables(0).TableName
            dsdraft = dsOM.Copy

            ' FnChkApprv returning "0" takes the auto-approval stamp: LSTAPPRVDBY "Auto" plus the
            ' log time. Otherwise those two columns are added but left empty, because FnAssignToDS
            ' skips empty values; all other stamps are the same in both branches.
            If (strOPRTN = "NC" Or strOPRTN = "GC") Then
                StrLclValues = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrLclValues(0) = "0" Then
                    FnAssignToDS(dsdraft, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsdraft, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsdraft, "Approve", "N")
                    FnAssignToDS(dsdraft, "DELETED", "N")
                    FnAssignToDS(dsdraft, "Reject", "N")
                    FnAssignToDS(dsdraft, "SendtoEdit", "Y")
                    FnAssignToDS(dsdraft, "RVERSION", strLogDt)
                    FnAssignToDS(dsdraft, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsdraft, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsdraft, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsdraft, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsdraft, "CrtdBy", strUsrID)
                    FnAssignToDS(dsdraft, "CrtdDt", strLogDt)
                Else
                    FnAssignToDS(dsdraft, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsdraft, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsdraft, "Approve", "N")
                    FnAssignToDS(dsdraft, "DELETED", "N")
                    FnAssignToDS(dsdraft, "Reject", "N")
                    FnAssignToDS(dsdraft, "SendtoEdit", "Y")
                    FnAssignToDS(dsdraft, "RVERSION", strLogDt)
                    FnAssignToDS(dsdraft, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsdraft, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsdraft, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsdraft, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsdraft, "CrtdBy", strUsrID)
                    FnAssignToDS(dsdraft, "CrtdDt", strLogDt)
                End If
                FnAssignToDS(dsdraft, "AccStatus", "O")
                FnAssignToDS(dsdraft, "CRTDBY", strUsrID)
                FnAssignToDS(dsdraft, "CRTDDT", strLogDt)

                ' Slot 1 of the DAL result becomes the running message text, and slot 2 is the
                ' install ID the nominee address save below needs.
                StrRetVal = objdal.FnsInsINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, AllowOverride, strLclCusBrID)
                strerrmsg = StrRetVal(1)

                strInstlId = StrRetVal(2)
                ' For a draft confirm, the draft keyed by HDU_PK_ID is removed in the same
                ' transaction. A "0" from the delete appends Err007, and that "0" then forces the
                ' rollback below.
                If strOPRTN = "GC" And StrRetVal(0) = "-1" Then              'Delete Draft
                    StrRetVal = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If StrRetVal(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strlang, "MSG"), "")
                    Else
                        StrRetVal(1) = strerrmsg
                    End If
                End If

            ElseIf (strOPRTN = "MC") Then

                ' Only rows that are new (IfExist "N") and still have a blank NominID are
                ' numbered, so a row that already carries an ID keeps it. When the grid is
                ' non-empty but parses to no tables, the grid is rewritten from the still empty
                ' dsAcctNomin1.
                dsNomin = New DataSet
                dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") <> "" Then
                    If dsNomin.Tables.Count > 0 Then
                        Dim Newsetnomin1 As String
                        Dim strXMLNomin As String = dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml")
                        dsNominGrid = objTTDepr.FnXMLToDS(strXMLNomin, "")
                        dsAcctNomin1 = dsNominGrid.Copy()

                        Dim iRow As Integer
                        For iRow = 0 To dsNominGrid.Tables(0).Rows.Count - 1
                            If dsNominGrid.Tables(0).Rows(iRow).Item("IfExist") = "N" _
                                       And Trim(dsNominGrid.Tables(0).Rows(iRow).Item("NominID")) = "" Then
                                dsNominGrid.Tables(0).Rows(iRow).Item("NominID") = FnSetAutoNum(strUnqID, "NOM", "")

                                Newsetnomin1 = dsNominGrid.Tables(0).Rows(iRow).Item("NominID")
                                StrMsgParam = FnReadCaption(_ScrXmlCaption, "DEP_tApplntNomneeDetl", "NominID")
                                StrMsgParam = FnAssgnMsgParam(StrMsgParam, "| is : " & Newsetnomin1)
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                                dsAcctNomin1.Tables(0).Rows(iRow).Item("NominID") = dsNominGrid.Tables(0).Rows(iRow).Item("NominID")
                            End If
                        Next
                    End If

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsAcctNomin1)
                End If
                ' dsdraft is retaken after the grid rewrite so the update carries the new nominee
                ' IDs; only the modify stamps are added to it.
                dsdraft = dsOM.Copy

                FnAssignToDS(dsdraft, "AccStatus", "O")
                FnAssignToDS(dsdraft, "LSTMODDT", strLogDt)
                FnAssignToDS(dsdraft, "LSTMODBY", strUsrID)

                ' After StrTableName, this call passes the customer branch before AllowOverride,
                ' the reverse of the insert call above.
                StrRetVal = objdal.FnsUpdINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, strLclCusBrID, AllowOverride)
                strerrmsg = StrRetVal(1)
                strInstlId = StrRetVal(2)
            End If

            If StrRetVal(0) = "-1" Then  ' This is for Key Field value repetition
                ' In both paths the grid already carries the assigned nominee IDs: FnSetToDB set
                ' them for "NC" and "GC", and the block above for "MC". dsNomin1 supplies NomAdd,
                ' and dsNominGrid supplies NominID and IfExist.
                dsAdds = dsOM.Copy

                If dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") <> "" Then
                    dsNomin = New DataSet
                    dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                    If dsNomin.Tables.Count > 0 Then
                        dsNomin1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                        Dim strXMLNomin As String = dsAdds.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml")
                        dsNominGrid = objTTDepr.FnXMLToDS(strXMLNomin, "")
                        dsAcctNomin1 = dsNominGrid.Copy
                    End If
                End If
                ' Runs even when the grid is empty. In that case dsAcctNomin1 is the empty dataset
                ' from the declaration, and the check below depends on what FnXMLInAttrFrmt makes
                ' of it.
                dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsAcctNomin1)

                If dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml") <> "" Then
                    dsNomin = New DataSet
                    dsNomin = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NomineeDetails_GrdXml"), "")
                    If dsNomin.Tables.Count > 0 Then
                        ' dsNomin1 and dsNominGrid were parsed from the same grid XML, so index i names
                        ' the same nominee in both.
                        For i = 0 To dsNomin1.Tables(0).Rows.Count - 1
                            ' Rows with empty NomAdd are skipped. Each address set goes to
                            ' FnAssignAddsToDS with purpose "NOM", the nominee's ID, sub ID 1 and
                            ' its IfExist flag, and FuncSetToDB saves it against strInstlId. The
                            ' first "0" appends Err008 and leaves the loop with status "0".
                            If dsNomin1.Tables(0).Rows(i).Item("NomAdd") <> "" Then
                                dsAddsnom = New DataSet
                                FnAssignAddsToDS(dsAddsnom, "NOM", dsNominGrid.Tables(0).Rows(i).Item("NominID"), 1, dsNomin1.Tables(0).Rows(i).Item("NomAdd"), strBusnsDt, strUsrID, strOPRTN, dsNominGrid.Tables(0).Rows(i).Item("IfExist"))
                                StrRetVal = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAddsnom), strInstlId, "")
                                If StrRetVal(0) = "0" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err008", "Error", objTTDepr.FNReadResource("Err008", strlang, "MSG"), "")
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If

            End If
            If StrRetVal(0) = "-1" Then
                ' FnChkApprv "-1" sends the record to the unauthorized store through
                ' FnSetUnAuthorize, with the whole dsOM as XML. Any other result is treated as no
                ' approval needed, and the status is forced to "-1".
                StrRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrRetVal(0) = "-1" Then
                    StrRetVal = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
                    If StrRetVal(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strlang, "MSG"), "")
                    End If
                Else
                    StrRetVal(0) = "-1"
                End If


            End If

            ' The single commit point of a save: everything written under strUnqID since FnSetToDB
            ' began the transaction is committed or rolled back together.
            If StrRetVal(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                StrLclRetval(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                StrLclRetval(0) = "0"
            End If
            StrLclRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)


            Return StrLclRetval
        Catch
            ' Rolls back and closes on an exception; Finally closes again.
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ' End of FnInsINSInstanceEnt
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        ' Turns address XML into an ITEMDET table stamped for its operation and adds a copy of
        ' that table to dsAdds, which the caller serializes and saves; strAddsXml must parse to at
        ' least one table. "NC" and "GC" stamp creation and approval columns, with APPROVE "Y"
        ' only when FnChkApprv returns "0"; "MC" stamps last-modified and fills the link columns;
        ' "A" only fills PURPOSE, ID and SUBID. Any other operation adds nothing and leaves dsAdds
        ' empty. The inner STATUS marking tests the class field strOPRTN, not Oprtn.
        Try
            Dim dsAddsDtl As New DataSet
            Dim dtNewRow As DataRow
            Dim dtNew As New DataTable
            Dim StrRetVal(2) As String
            Dim i As Integer
            dsAddsDtl = objTTDepr.FnXMLToDS(strAddsXml, "")                                       ' Converting Inline XML as Dataset
            dsAddsDtl.Tables(0).TableName = "ITEMDET"

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrRetVal(0) = "0" Then
                    FnAssignToDS(dsAddsDtl, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAddsDtl, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAddsDtl, "APPROVE", "Y")
                    FnAssignToDS(dsAddsDtl, "REJECT", "N")
                    FnAssignToDS(dsAddsDtl, "SENDTOEDIT", "N")
                    FnAssignToDS(dsAddsDtl, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAddsDtl, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsAddsDtl, "PURPOSE", Purp)
                    FnAssignToDS(dsAddsDtl, "ID", KeyFldID)
                    FnAssignToDS(dsAddsDtl, "SUBID", SubID)
                    ' For a new nominee (strExists "N") on a new record, every address row is
                    ' marked STATUS "I". Under "GC", rows keep the status they came with.
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For i = 0 To dsAddsDtl.Tables(0).Rows.Count - 1
                                dsAddsDtl.Tables(0).Rows(i).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtNew = dsAddsDtl.Tables(0).Copy
                    dsAdds.Tables.Add(dtNew)
                Else
                    FnAssignToDS(dsAddsDtl, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAddsDtl, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAddsDtl, "APPROVE", "N")
                    FnAssignToDS(dsAddsDtl, "REJECT", "")
                    FnAssignToDS(dsAddsDtl, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsAddsDtl, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAddsDtl, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsAddsDtl, "PURPOSE", Purp)
                    FnAssignToDS(dsAddsDtl, "ID", KeyFldID)
                    FnAssignToDS(dsAddsDtl, "SUBID", SubID)
                    If strExists = "N" Then
                        If strOPRTN = "NC" Then
                            For i = 0 To dsAddsDtl.Tables(0).Rows.Count - 1
                                dsAddsDtl.Tables(0).Rows(i).Item("STATUS") = "I"
                            Next
                        End If
                    End If
                    dtNew = dsAddsDtl.Tables(0).Copy
                    dsAdds.Tables.Add(dtNew)
                End If
            ElseIf Oprtn = "MC" Then


                FnAssignToDS(dsAddsDtl, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAddsDtl, "LSTMODDT", AccessdDt)
                ' FnAssignToDSApp adds a column only when it is missing, so it tolerates columns
                ' already present in the address XML; FnAssignToDS would try to add them again.
                FnAssignToDSApp(dsAddsDtl, "PURPOSE", Purp)
                FnAssignToDSApp(dsAddsDtl, "ID", KeyFldID)
                FnAssignToDSApp(dsAddsDtl, "SUBID", SubID)
                FnAssignToDSApp(dsAddsDtl, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsAddsDtl, "CRTDDT", AccessdDt)
                If Purp = "DepCus" Then
                    If dsAddsDtl.Tables(0).Rows(i).Item("STATUS") = "I" Then

                        FnAssignToDSApp(dsAddsDtl, "PURPOSE", Purp)
                        FnAssignToDSApp(dsAddsDtl, "ID", KeyFldID)
                        FnAssignToDSApp(dsAddsDtl, "SUBID", SubID)
                    End If
                Else
                    If strExists = "N" Then
                        For i = 0 To dsAddsDtl.Tables(0).Rows.Count - 1
                            If dsAddsDtl.Tables(0).Rows(i).Item("STATUS") = "I" Then
                            End If
                        Next
                    End If
                End If

                dtNew = dsAddsDtl.Tables(0).Copy
                dsAdds.Tables.Add(dtNew)
            ElseIf Oprtn = "A" Then
                FnAssignToDSApp(dsAddsDtl, "PURPOSE", Purp)
                FnAssignToDSApp(dsAddsDtl, "ID", KeyFldID)
                FnAssignToDSApp(dsAddsDtl, "SUBID", SubID)

                dtNew = dsAddsDtl.Tables(0).Copy
                dsAdds.Tables.Add(dtNew)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets column strItmName of the first table to strItmVal on every row, adding the column as
    ''' String only when no column of exactly that name exists. An empty strItmVal leaves existing
    ''' values untouched, so a newly added column stays DBNull. For example, a two-row table without
    ''' PURPOSE, given the value "NOM", ends with PURPOSE "NOM" in both rows.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim blncolexist As Boolean = False
        Try
            ' Start Auto Code Generation
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = strItmName Then
                    blncolexist = True : Exit For
                End If
            Next
            If blncolexist = False Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(0).Rows(i).Item(strItmName) = strItmVal
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Approves a pending change. When the unauthorized component returns status "1" with the
    ''' pending record, that record is written to the entity tables with approver stamps and then
    ''' removed from the store. Statuses "2" to "5" write nothing and map to P003, P007, P010 and
    ''' P008 with a commit. The chosen message ID is appended once at the end, and the transaction
    ''' from FnSetToDB is committed on "-1" and rolled back otherwise.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        '=========================================================================
        Try
            Dim dsOM1, dss, ds, dsModifyRows As New DataSet
            Dim strLclCusBrID As String
            Dim strXMLNomin As String
            Dim StrLclRetVal(2) As String
            Dim StrRetVal(2) As String
            Dim dsNomin As New DataSet
            Dim StrNomValues(2) As String
            Dim strMsgID As String
            Dim i, intRowCount As Integer

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")

            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusID")
            StrTableName = dsOM.Tables(0).TableName

            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            strLclCusBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusBrID")

            With objUnAuth
                StrRetVal = .FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
                If StrRetVal(0) = "1" Then 'if there are no errors or there is no other user who has modified the record
                    dss = objTTDepr.FnXMLToDS(StrRetVal(1), "") 'fetches the record that was modified by current user and needs to be approved, returned by the unauth component as in-line xml.
                    ' Column 0 of the returned row holds the pending screen XML, and dsOM is
                    ' replaced with it. The reply therefore shows the approved record rather than
                    ' what the approver's screen sent.
                    dsOM1 = objTTDepr.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    dsOM = dsOM1.Copy()

                    dsModifyRows = dsOM1.Copy()
                    ' Column index 5 of TBLCONTROL is read by position as the nominee grid XML,
                    ' the same index FnChkRtnDS uses. Reordering the TBLCONTROL columns affects
                    ' both.
                    strXMLNomin = dsModifyRows.Tables("TBLCONTROL").Rows(0).Item(5)
                    dsNomin = objTTDepr.FnXMLToDS(strXMLNomin, "")
                    For intRowCount = 0 To If(dsNomin.Tables.Count = 0, -1, dsNomin.Tables(0).Rows.Count - 1)
                        ' chkNomneID reports in slot 1, not slot 0: "-1" marks the nominee's
                        ' GrdRecStatus "U", anything else "NI". The For bound is -1 when the grid
                        ' parsed to no tables, so the loop is skipped.
                        StrNomValues = objdal.chkNomneID(strUnqID, dsNomin.Tables(0).Rows(intRowCount).Item("NominID"))
                        If StrNomValues(1) = "-1" Then
                            dsNomin.Tables(0).Rows(intRowCount).Item("GrdRecStatus") = "U"
                        Else
                            dsNomin.Tables(0).Rows(intRowCount).Item("GrdRecStatus") = "NI"
                        End If

                    Next
                    dsModifyRows.Tables("TBLCONTROL").Rows(0).Item(5) = objTDll.FnDSToXML(dsNomin)

                    ' Starting at 1 skips the XML column. Each remaining column of the
                    ' unauthorized row is added to the first table of dsModifyRows through
                    ' FnAssignToDS, which always adds, so these names must not already exist
                    ' there.
                    For i = 1 To dss.Tables(0).Columns.Count - 1

                        FnAssignToDS(dsModifyRows, dss.Tables(0).Columns(i).ToString, dss.Tables(0).Rows(0).Item(i))
                    Next


                    FnAssignToDS(dsModifyRows, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsModifyRows, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsModifyRows, "CrtdBy", strUsrID)
                    FnAssignToDS(dsModifyRows, "CrtdDt", strLogDt)
                    ' Passes the customer branch before AllowOverride, in the same order as the MC
                    ' update in FnInsINSInstanceEnt.
                    StrRetVal = objdal.FnsUpdINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsModifyRows, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, strLclCusBrID, AllowOverride)

                    strerrmsg = StrRetVal(1)

                    If StrRetVal(0) = "-1" Then
                        ' The pending entry is removed only after the entity update succeeded.
                        ' Either failure selects Err014 and leaves the status other than "-1", so
                        ' the rollback below undoes both.
                        StrRetVal = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                        If StrRetVal(0) = "-1" Then 'No Error
                            strMsgID = "P003"
                        Else ' Error in Deleting UnAuth Table; Hence Rollback
                            strMsgID = "Err014"
                        End If
                    Else
                        strMsgID = "Err014"
                    End If

                Else
                    If StrRetVal(0) = "2" Then
                        strMsgID = "P003"
                        StrRetVal(0) = "-1"
                    ElseIf StrRetVal(0) = "3" Then
                        strMsgID = "P007"
                        StrRetVal(0) = "-1"
                    ElseIf StrRetVal(0) = "4" Then
                        strMsgID = "P010"
                        StrRetVal(0) = "-1"
                    ElseIf StrRetVal(0) = "5" Then
                        strMsgID = "P008"
                        StrRetVal(0) = "-1"
                    End If
                End If
            End With

            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strlang, "MSG"), "")
            If StrRetVal(0) = "-1" Then
                StrLclRetVal(0) = "-1"
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                StrLclRetVal(0) = "0"
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            StrLclRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrLclRetVal

        Catch
            Throw

        End Try

        '=========================================================================
    End Function
    'End of Function FnApprove


    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()


        '=========================================================================
        Try
            ' Rejects a pending change. The unauthorized component handles the rejection, and
            ' unless it returns "0", the DAL update runs with the screen XML and its final flag
            ' False. Only a "-1" from the last step commits with P004; otherwise Err006 is
            ' appended and the transaction rolls back. Slot 0 of the returned array is that last
            ' status, unchanged.
            Dim StrRetVal(2) As String
            Dim ChktxnConf As String
            Dim dschds As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")

            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("CusID")
            StrTableName = dsOM.Tables(0).TableName

            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            'Reject condition is handled in UnAuth Component itself
            StrRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)

            If StrRetVal(0) <> "0" Then
                StrRetVal = objdal.FnsUpdINSInstanceEnt(strUnqID, Xmlstr, strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, AllowOverride, False)
                strerrmsg = StrRetVal(1)
            End If

            If StrRetVal(0) = "-1" Then
                'REJECTED
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)

            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrRetVal

        Catch

            Throw

        End Try

        '=========================================================================
    End Function
    ''' <summary>
    ''' Puts the record into the unauthorized store under menu strMnuID and key strScrMVal,
    ''' normalizing every failure to "0". For "MC" it first looks for an existing entry and updates
    ''' it when found (any status other than "0"); otherwise, for "MC" and all other tags, it
    ''' inserts. When _ParentMnuId is set and the parent menu has no entry yet, a parent entry
    ''' holding _ParentXML is inserted first, and the own entry is inserted only if that succeeds.
    ''' The name stored with the entry is AcctLName.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim StrRetVal(2) As String
            Dim StrLclRetVal(2) As String
            Dim CustName As String
            CustName = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctLName")
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    StrLclRetVal = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If StrLclRetVal(0) = "0" Then
                        ' Checking into parent menuids
                        '=================================================================================================
                        If Not _ParentMnuId = "" Then
                            StrLclRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If StrLclRetVal(0) = "0" Then
                                ' In this MC path the parent entry gets an empty name, and the own
                                ' entry stores strScrMVal as its data. The other insert calls pass
                                ' CustName and Xmlstr.
                                StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                                If StrLclRetVal(0) = "-1" Then
                                    StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, strScrMVal)
                                    If Not StrLclRetVal(0) = "-1" Then
                                        StrLclRetVal(0) = "0"
                                    End If
                                Else
                                    StrLclRetVal(0) = "0"
                                End If
                            Else
                                StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, Xmlstr)
                                If Not StrLclRetVal(0) = "-1" Then
                                    StrLclRetVal(0) = "0"
                                End If
                            End If
                        Else
                            StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, Xmlstr)
                            If Not StrLclRetVal(0) = "-1" Then
                                StrLclRetVal(0) = "0"
                            End If
                        End If
                        '=================================================================================================
                    Else
                        ' An existing entry is updated with an empty name plus the modifier and
                        ' time passed in, which FnInsINSInstanceEnt supplies as strUsrID and
                        ' strLogDt.
                        StrLclRetVal = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If Not _ParentMnuId = "" Then
                        StrLclRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If StrLclRetVal(0) = "0" Then
                            StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, _ParentXML)
                            If StrLclRetVal(0) = "-1" Then
                                StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, Xmlstr)
                                If Not StrLclRetVal(0) = "-1" Then
                                    StrLclRetVal(0) = "0"
                                End If
                            Else
                                StrLclRetVal(0) = "0"
                            End If
                        Else
                            StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, Xmlstr)
                            If Not StrLclRetVal(0) = "-1" Then
                                StrLclRetVal(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CustName, strUsrID, strLogDt, Xmlstr)
                        If Not StrLclRetVal(0) = "-1" Then
                            StrLclRetVal(0) = "0"
                        End If
                    End If
                End If
            End With
            Return StrLclRetVal
        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Adds a String column ItmName to the first table of DSet and sets it on every row when ItmVal
    ''' is non-empty; with an empty value the column exists but the rows stay DBNull. Because it
    ''' always adds, a column of that name already in the table makes Columns.Add throw
    ''' DuplicateNameException; FnAssignToDSApp is the variant that checks first. Only the first
    ''' table is touched, so on a copied dsOM the stamps land on whichever table the XML parsed
    ''' first.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))


            Dim j As Integer

            For j = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(j).Item(ItmName) = ItmVal
                End If

            Next
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Unwraps a stored record: the first row of DS holds, in column 0, the full screen XML of a
    ''' draft or unauthorized entry. If that parses to a table with rows, dsOM is replaced by it,
    ''' nominee rows get GrdRecStatus "U" or "NI", record status and last-modified values are
    ''' refreshed, and the status is "-1". An inner parse with no tables or rows gives "0". An empty
    ''' DS returns slot 0 as Nothing, which the callers treat as neither "-1" nor "0".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim StrRetVal(2) As String
            Dim StrLclRet(2) As String
            Dim dsChecklist As New DataSet
            Dim dsFetchRecStatus As New DataSet
            Dim strKeyID As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' Read from the current screen before dsOM is replaced, then written into the
            ' replacement, so the key HDU_PK_ID survives.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")
            If DS.Tables.Count > 0 Then

                If DS.Tables(0).Rows.Count > 0 Then

                    Dim StrXMLStr As String
                    StrXMLStr = DS.Tables(0).Rows(0).Item(0)

                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrXMLStr, "")

                    If DS.Tables.Count > 0 Then

                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            StrRetVal(0) = "-1"

                            Dim dsChkout1 As New DataSet
                            Dim dsXml As New DataSet


                            ' Dealing With Chekout
                            ' =========================
                            dsChkout1 = dsOM.Copy
                            Dim strXMLChkout As String = dsChkout1.Tables("TBLCONTROL").Rows(0).Item(5)
                            dsXml = objTTDepr.FnXMLToDS(strXMLChkout, "")

                            For Ichk As Integer = 0 To If(dsXml.Tables.Count = 0, -1, dsXml.Tables(0).Rows.Count - 1)
                                StrLclRet = objdal.chkNomneID(strUnqID, dsXml.Tables(0).Rows(Ichk).Item("NominID"))
                                If StrLclRet(1) = "-1" Then
                                    dsXml.Tables(0).Rows(Ichk).Item("GrdRecStatus") = "U"

                                Else

                                    dsXml.Tables(0).Rows(Ichk).Item("GrdRecStatus") = "NI"
                                End If

                            Next
                            dsOM.Tables("TBLCONTROL").Rows(0).Item(5) = objTDll.FnDSToXML(dsXml)

                            'End CheckOut
                            '====================================================================
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")

                            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("BrId")
                            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("PrdID")
                            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0).Item("AcctID")

                            StrLclRet = objdal.FnFetchRecStatus(strUnqID, strBrID, strPrdID, strAcctID)
                            If StrLclRet(0) = "-1" Then
                                dsFetchRecStatus = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsFetchRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsFetchRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsFetchRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        Else
                            StrRetVal(0) = "0"
                            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        End If
                    Else
                        StrRetVal(0) = "0"
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                End If
            End If

            Return StrRetVal

        Catch
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try
            ' Returns list items for purpose as XML. The menu and branch from the environment are
            ' passed as parameters p_MnuID and p_BrID, and the two collections are parallel, so
            ' each value's position must match its name's. No connection is opened through objtxn
            ' here; objDALBSy.FuncInitComp is called before the lookup.
            dsOM = New DataSet
            Dim ListValColl As New Collection
            Dim ListNameColl As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDt

            ListValColl.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ListValColl.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

            ListNameColl.Add("p_MnuID")
            ListNameColl.Add("p_BrID")


            objDALBSy.FuncInitComp()

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ListValColl, ListNameColl)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try


    End Function
End Class
