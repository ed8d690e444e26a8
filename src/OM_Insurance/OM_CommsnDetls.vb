' Backs a commission details screen: each public method parses the incoming screen XML into dsOM
' and the session collection ColnEntVar, reads the operation tag, and routes to page setup,
' lookup, fetch, save, draft, approve, reject or delete logic. A record is identified by
' BrID|PrdID|BusnsDt|InsCmpID from row 0 of INS_tCommDetails, held in strScrMVal and used as the
' key in the unauthorized-record store behind objUnAuth. Most paths open a connection through
' objTxn under a unique ID built from session values, and the write paths commit only when the
' status code is "-1". Results come back as a two-slot string array: a status code, then the XML
' rebuilt from dsOM with any appended messages. The private helpers read fields such as dsOM,
' strOPRTN, strMnuID and strUnqID that the public methods set first, so the order of calls
' matters.
Option Strict Off
Imports System.Xml
Imports System.Data

Namespace OM_Insurance
''' <summary>
''' Every public call overwrites the shared fields below, so each private helper sees the values
''' left by whichever public method ran last on this instance.
''' </summary>
Public Class OM_CommsnDetls
#Region "Global Variable Declation "
    ''' <summary>
    ''' Working DataSet parsed from the request; the code reads the INS_tCommDetails record row,
    ''' TBLCONTROL (business date, grid XML, policy labels, OprBrID), TBLCONTROLDEF (HDU_PK_ID) and
    ''' TBLOMTASK, always at row 0 except for TBLOMTASK.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Session values read with FnRtnEntColValue by names such as evUsrId, evMnuId and evOprtnTag;
    ''' it is passed back into every FuncSetXMLString call, so changes made to it travel in the
    ''' response.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private strLang As String
    ''' <summary>
    ''' Set to "Y" right after a transaction begins and back to "N" after commit or rollback; the
    ''' catch blocks roll back only while it is "Y", so an exception raised before BeginTransaction
    ''' does not trigger a rollback.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strKeyID As String
    ''' <summary>
    ''' Pipe-joined record key, e.g. BrID 01, PrdID 69, BusnsDt D and InsCmpID 7 give "01|69|D|7";
    ''' the unauthorized-store and draft calls look records up by this string.
    ''' </summary>
    Private strScrMVal As String
    ''' <summary>
    ''' Display value stored with unauthorized and draft entries; it is DBrID on the fetch and
    ''' new-entry paths and the full pipe-joined key on the other paths.
    ''' </summary>
    Private strScrDispVal As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private strScrID As String
    Private strUsrID As String
    Private OprBrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    ''' <summary>
    ''' Names the connection and transaction inside objTxn; begin, commit, rollback and close must
    ''' receive the same string for one unit of work.
    ''' </summary>
    Private strUnqID As String
    Private strBRSID As String
    Private strLyears As String
    Private strLMon As String
    Private strLDay As String
    Private strUYears As String
    Private strUmon As String
    Private strUday As String
    Private strLAmt As String
    Private strUAmt As String
    ''' <summary>
    ''' Copy of the prepared record that FnSetDetl stages into the unauthorized store after the main
    ''' write succeeds.
    ''' </summary>
    Private dsUna As New DataSet
    Private strLper As String
    Private strUper As String
    Private strslabdet As String
    ''' <summary>
    ''' With a non-empty value, FnSetUnAuthorize also inserts a parent entry under this menu ID,
    ''' using _ParentXML as its content.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private strOprBrID As String
    ''' <summary>
    ''' Every method resets this to the same name before using it as the record table name.
    ''' </summary>
    Private strTName As String = "INS_tCommDetails"

    ''' <summary>
    ''' Collaborators are created once per instance and reused across calls; objTxn's methods are
    ''' all addressed through the unique ID string passed to them.
    ''' </summary>
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objdal As New WELNONO.DAL_Insurance.DAL_CommsnDetls
    Private objBL As New WELNONO.BL_Insurance.BL_CommsnDetls

    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

#End Region

#Region "Property Declarations"
    ''' <summary>
    ''' Passed to every FuncGetXMLString parse and copied onto objBL and objdal before they validate
    ''' or write.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption schema that FnReadCaption uses to label the business date message; it is also copied
    ''' onto objBL and objdal.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Not read by any method here; only _ParentMnuId and _ParentXML affect FnSetUnAuthorize.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal sParentScrId As String)
            _ParentScrId = sParentScrId
        End Set
    End Property
    ''' <summary>
    ''' When empty, FnSetUnAuthorize writes only the child entry under strMnuID.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal sParentMnuId As String)
            _ParentMnuId = sParentMnuId
        End Set
    End Property
    ''' <summary>
    ''' XML stored as the parent's unauthorized entry when FnSetUnAuthorize inserts one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal sParentXML As String)
            _ParentXML = sParentXML
        End Set
    End Property

#End Region

#Region "Fetch From DB"
    ''' <summary>
    ''' Funtion to fetch form deatils from database
    ''' </summary>
    ''' <param name="XMLStr">XML string to be fetched</param>
    ''' <returns>Returns Fetched XML data</returns>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Arr(0) is the status and Arr(1) the response XML; for an operation tag that neither case
        ' matches, both slots stay unset.
        Dim Arr(2) As String
        Dim strCrID As String
        Dim strBusnsDate As String
        Dim strDBusnsDate As String
        Dim strInsCmpID As String
        Dim strPrdID As String
        Try
            Dim strBrID As String
            'Get the Contents of the XML String.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Read Session Details into variables
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "INS_tCommDetails"
            ' Only row 0 of the record table is read, so the request is expected to carry a single
            ' header row with all four key columns filled.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
            strBrID = dsOM.Tables(strTName).Rows(0)("BrID")
            strPrdID = dsOM.Tables(strTName).Rows(0)("PrdID")
            strBusnsDate = dsOM.Tables(strTName).Rows(0)("BusnsDt")
            strInsCmpID = dsOM.Tables(strTName).Rows(0)("InsCmpID")
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("DBrID")
            ' The current business date from TBLCONTROL, which FnInitPage seeds from the session;
            ' the entered BusnsDt is checked against it below.
            strDBusnsDate = dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDate")
            ' Built in menu, user, log-time order; the Finally block closes the connection by this
            ' same string.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' "N" validates a new entry here; the view-type tags are handed to FnView, which
            ' routes M and V to the detail fetch and G, U and H to the draft, unauthorized or
            ' history fetch.
            Select Case strOPRTN
                Case "N"
                    Dim ArrCmpValid(2) As String
                    Dim strEntBusnsDt As String
                    'Validating whether valid company is entered
                    'changed on 15/01/2010
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ' The company check runs first, and a "0" result is returned unchanged, so key
                    ' validation is skipped when the company is invalid.
                    ArrCmpValid = objBL.FnIsCmpIDValid(strUnqID, XMLStr)
                    If ArrCmpValid(0) = "0" Then
                        Return ArrCmpValid
                    End If
                    'Validateing Primary Keys
                    Arr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    ' DateDiff("d") is non-zero whenever the entered date is not the business
                    ' date; for example, an entry one day ahead gives 1, and the request is
                    ' answered with a V072 message that shows the expected date.
                    If DateDiff("d", strDBusnsDate, strBusnsDate) <> 0 Then
                        Arr(0) = "0"
                        strEntBusnsDt = dsOM.Tables(strTName).Rows(0)("BusnsDt")
                        Dim strDispMsg As String
                        strDispMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTName, "BusnsDt")
                        ' The caption is pipe-joined with itself so that it fills two message
                        ' parameters in the V072 resource text.
                        strDispMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strDispMsg & "|" & strDispMsg, objTTDepr.FNReadResource("V072", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V072", "VALIDATION", strDispMsg & " : " & strDBusnsDate)
                        Arr(0) = "1"
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return Arr
                    End If
                    ' The response XML is rebuilt only on success; for any other code, Arr(1)
                    ' keeps whatever FnKeyFiledValdtion returned.
                    If Arr(0) = "-1" Then
                        Arr(1) = ""
                        Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "M", "V", "H", "G", "U"
                    Arr = FnView(strUnqID, XMLStr, strBrID, strPrdID, strBusnsDate, strInsCmpID)
            End Select
            Return Arr
        Catch
            Throw
        Finally
            ' Runs on both normal return and rethrow, so the connection opened above is closed
            ' either way.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Set To DB"
    ''' <summary>
    ''' Funtion to set values to database
    ''' </summary>
    ''' <param name="XMLStr">XML string to be inserted</param>
    ''' <returns>Returns Xml string with error message</returns>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Opens no connection itself: FnConfirm and FnSetDraft each open and close their own,
        ' using the strMnuID, strUsrID and strLogDt values read here.
        Dim Arr(2) As String
        Try

            'Get the Contents of the XML String.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Read Session Details into variables
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "INS_tCommDetails"
            ' Confirm tags (NC new, MC modify, GC draft-to-record, A approve, R reject) go to
            ' FnConfirm, and NF and GF save a draft; any other tag returns an empty array.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    Arr = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    Arr = FnSetDraft(XMLStr)
            End Select
            Return Arr
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "Delete From DB"
    ''' <summary>
    ''' Function to delete a record form database
    ''' </summary>
    ''' <param name="Xmlstr">XML string to be deleted</param>
    ''' <returns>return deleted string</returns>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strPrimaryKey As String
        Dim Arr(2) As String
        Try
            'Get the Contents of the XML String.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Read Session Details into variables
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "INS_tCommDetails"

            'Creating The Unique Id -
            strUnqID = strUsrID & strMnuID & strLogDt
            strConn = objBConfg.GetCnStr

            'Create Database Connection
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The transaction starts before any check, so the unauthorized-record delete and the
            ' record update below commit or roll back together.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strPrimaryKey = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
            strScrMVal = strPrimaryKey
            strScrDispVal = strPrimaryKey

            Select Case strOPRTN
                Case "D"
                    ' Two paths lead to the same delete-then-update sequence: FnCodeApprvdChk
                    ' returning "-1", or else FnAcctEntSendToEditChk returning "-1" for BrID and
                    ' DBrID; if neither returns "-1", only V099 is appended and nothing is
                    ' written.
                    Arr(0) = objdal.FnCodeApprvdChk(strUnqID, strScrMVal)
                    If Arr(0) = "-1" Then
                        Arr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If Arr(0) = "-1" Then
                            ' The update receives the current dsOM serialized with the session
                            ' collection, together with the user and log time.
                            Arr = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride, strUsrID, strLogDt)
                            If Arr(0) = "-1" Then
                                ' A successful update adds the P002 message and keeps "-1";
                                ' otherwise the update's own text in Arr(1) becomes the message
                                ' and the status is forced to "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Arr(1) = StrErrMsg
                            Else
                                StrErrMsg = Arr(1)
                                Arr(0) = "0"
                            End If
                        End If
                    Else
                        'modified on 15_01_2009
                        Arr(0) = objdal.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("DBrID"))
                        If Arr(0) = "-1" Then
                            Arr = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If Arr(0) = "-1" Then
                                Arr = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride, strUsrID, strLogDt)
                                If Arr(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                                Else
                                    StrErrMsg = Arr(1)
                                    Arr(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))
                        End If
                    End If
                    ' Commit happens only on "-1"; any failure from the approval check, the
                    ' unauthorized delete or the update rolls back.
                    If Arr(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' The response is rebuilt from dsOM whatever the outcome, so the accumulated messages
            ' reach the screen.
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr
        Catch ex As Exception
            ' The rollback precedes the rethrow; the Finally block then closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "UI Events"
    ''' <summary>
    ''' Handles server-side control events; Ctrl is compared case-insensitively through UCase, while
    ''' EventName must match exactly.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim Arr(2) As String
        Dim DSrow As DataRow
        Dim dsCategory As DataSet
        Dim dsdefaults As DataSet
        Try
            Dim strPrdID As String
            Dim strAcctID As String
            Dim strBrID As String
            Dim strBusnsDate As String
            Dim RtnValue() As String
            Dim strDateTime As String
            Dim strModeTag As String


            'Get the Contents of the XML String.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' These columns are read before the control is checked, so every event request needs
            ' BrID, PrdID, AcctID and BusnsDt in row 0.
            strBrID = dsOM.Tables("INS_tCommDetails").Rows(0)("BrID")

            strPrdID = dsOM.Tables("INS_tCommDetails").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tCommDetails").Rows(0)("AcctID")
            strBusnsDate = dsOM.Tables("INS_tCommDetails").Rows(0)("BusnsDt")
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDateTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strModeTag = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' This key joins user, screen ID and date-time, and the Finally block closes by the
            ' same value.
            strUnqID = strUsrID & strScrID & strDateTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)


            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ScrCaptnSchema
            ' The hidden button just echoes the current state back with success.
            If UCase(Ctrl) = "BTNHIDDEN" And EventName = "ServerClick" Then
                Arr(0) = "-1"
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf UCase(Ctrl) = "TXTACCTID" And EventName = "TextChanged" Then
                ' An empty account ID is echoed back with success and no lookup.
                If dsOM.Tables("INS_tCommDetails").Rows(0)("AcctID") = "" Then
                    Arr(0) = "-1"
                    Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else

                    ' Only modes N and M validate and look up the account; other modes return the
                    ' array with both slots unset.
                    If (strModeTag = "N") Or (strModeTag = "M") Then
                        ' Record validation runs first; a "0" result turns its text into the
                        ' message and skips the label lookup.
                        RtnValue = objBL.FnRecValdtn(strUnqID, XMLStr, Ctrl, EventName)
                        If RtnValue(0) = "0" Then
                            StrErrMsg = RtnValue(1)
                            Arr(0) = "0"
                        Else
                            Dim labels() As String
                            ' Looks up policy details by branch, product and account; on "-1" the
                            ' returned XML is parsed, and five fields from row 0 of INS_tInstEnt
                            ' are copied into TBLCONTROL for display.
                            labels = objdal.FnSelLabelValues(strUnqID, strBrID, strPrdID, strAcctID)
                            If labels(0) = "-1" Then
                                Dim strSAM As New DataSet
                                strSAM = objTTDepr.FnXMLToDS(labels(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("PolicyNo") = strSAM.Tables("INS_tInstEnt").Rows(0)("PolicyNo")
                                dsOM.Tables("TBLCONTROL").Rows(0)("PolicyDescr") = strSAM.Tables("INS_tInstEnt").Rows(0)("PolicyDescr")
                                dsOM.Tables("TBLCONTROL").Rows(0)("SumAssured") = strSAM.Tables("INS_tInstEnt").Rows(0)("SumAssured")
                                dsOM.Tables("TBLCONTROL").Rows(0)("PremAmount") = strSAM.Tables("INS_tInstEnt").Rows(0)("PremAmount")
                                dsOM.Tables("TBLCONTROL").Rows(0)("PremFreq") = strSAM.Tables("INS_tInstEnt").Rows(0)("PremFreq")
                                Arr(0) = "-1"
                                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                ' A failed lookup adds the V002 validation message and sets status
                                ' "0".
                                strerrmsg1 = objTTDepr.FNReadResource("V002", "en-US", "MSG")
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg1)
                                Arr(0) = "0"
                                Arr(1) = StrErrMsg
                                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                        ' Whichever branch ran, Arr(1) is replaced here by XML rebuilt from dsOM
                        ' and StrErrMsg, so the validation text from RtnValue(1) also reaches the
                        ' response.
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Arr(1) = XMLStr
                    End If
                End If
            End If
            Return Arr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Page Initialisation"
    ''' <summary>
    ''' Opens no connection and does not touch the database: it only seeds default key values into
    ''' the parsed screen data.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim Arr(2) As String
        Dim strBusnsDt As String
        Try
            'Initialise the Dataset
            dsOM = New DataSet

            'Returns the Contents of the XML String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Assign Branch Id from the Xml to Current Branch Id 

            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Branch and business date come from the session, and the product ID is the fixed
            ' value 69; the same session date fills both BusnsDt and BusnsDate, so the DateDiff
            ' check in FnFetchFrmDB passes unless the user changes BusnsDt.
            dsOM.Tables("INS_tCommDetails").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("INS_tCommDetails").Rows(0)("PrdID") = "69"
            dsOM.Tables("INS_tCommDetails").Rows(0)("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Arr(0) = "-1"
            'Transform the Dataset into a XMLstring
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "To fill list items"
    ''' <summary>
    ''' Fill's the list item based on value in purpose.
    ''' </summary>
    ''' <param name="purpose">Tells listitems to be filled from db</param>
    ''' <param name="XMLStr">xml string</param>
    ''' <param name="AllowOverride">xml write schema</param>
    ''' <returns>returns xml string containing list item</returns>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            'Initialise the Global dataset to avoid namespace (fix for bug:35211 on 101218) 
            dsOM = New DataSet

            'Initialise the Collection 
            Dim Coll As New Collection
            Dim ListItems As New Collection
            'Fill the Xml contents into the dataset 
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            'Reading The session details from ColnEntVar 
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The unique ID is passed only to objDALBSy; no objTxn connection is opened or closed
            ' here.
            strUnqID = strMnuID & strUsrID & strLogDt

            'Calling the General user authentication Function 
            objDALBSy.FuncInitComp()
            ' dsOM is replaced by the list result, and the method returns a plain XML string
            ' rather than a status array.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ListItems, Coll)

            'return XMl stream 
            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception

            Throw

        End Try

    End Function
#End Region

#Region "Task Group"
    ''' <summary>
    ''' Task Group
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                            Optional ByVal yRnVisible As Char = Nothing, _
                            Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
                            Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim dRw As DataRow
            Dim dCnt As Integer
            ' dCnt points at the last row; with IsNewDataRow it moves one past and a row is
            ' appended. For example, 3 rows give dCnt 2, then 3, and since Rows.Count 3 <= 3 a row
            ' is added and written at index 3. Without the flag the last row is overwritten, so an
            ' empty table needs IsNewDataRow set to True.
            dCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                dCnt = dCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= dCnt Then
                    dRw = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dRw)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("CTLID") = CtlID
            ' An omitted Char parameter is Nothing, which is Chr(0) for Char, so both omission and
            ' an explicit Chr(0) write an empty string.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("CLEARCTL") = ""
            End If
            ' VB treats a Nothing string as equal to "", so both an omitted and an empty
            ' FocusToCtlID store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(dCnt).Item("FOCUSTOCTRL") = ""
            End If


        Catch ex As Exception

            Throw

        End Try

    End Function

#End Region

#Region "Confermation"

    ''' <summary>
    ''' Function to confirm the commission details
    ''' </summary> 
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' The connection opened here is shared by FnSetDetl, FnApprove and FnReject, each of which
        ' begins its own transaction on it; the Finally block closes it.
        Dim Arr(2) As String
        Try

            strConn = objBConfg.GetCnStr
            ' Relies on strMnuID, strUsrID and strLogDt having been set by FnSetToDB, giving the
            ' same menu, user and log-time key used elsewhere.
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                ' New, modify and draft confirms share FnSetDetl after the schemas are copied to
                ' objBL; A approves and R rejects a staged record.
                Case "NC", "MC", "GC"
                    'Validate functionality in case of New Confirm
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    Arr = FnSetDetl(strUnqID, XMLStr, AllowOverride)

                Case "A"
                    Arr = FnApprove(strUnqID, XMLStr, AllowOverride)

                Case "R"
                    Arr = FnReject(strUnqID, XMLStr, AllowOverride)

            End Select
            Return Arr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' change on 30.11.2009
    ''' </summary>
    '''<param name="AllowOverride">Set default Xmlwrite schema by DS.WiteXml(Fn, XmlWriteMode.WriteSchema)</param>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim Dsn As New DataSet
        Dim Dsresult As New DataSet
        Dim arr() As String
        Dim strPrimaryKey As String
        Dim strPrimary As String
        Dim Arr1(2) As String
        Dim strModifiedDate As String
        Dim Arr2(2) As String
        Dim strActd As String
        Dim i As Integer
        Try
            'Instantiate the objects
            Dsn = New DataSet
            Dsresult = New DataSet
            ' Parsed again so that language, log time and business date are refreshed from this
            ' request.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Arr = New String(2) {}
            Arr1 = New String(2) {}

            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strModifiedDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Draft key used after a GC insert to delete the draft the record came from.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Audit and approval columns are added only to the copy Dsn, so the response built
            ' from dsOM does not carry them.
            Dsn = dsOM.Copy
            objdal.ScrXmlSchema = XMLSchema
            objdal.ScrXmlCaption = ScrXmlCaption
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A "0" result is treated as auto-approval: approved by "Auto" and sent-to-edit
                ' "N". Otherwise the record is pending, and because FnAssignToDS skips empty
                ' values, LSTAPPRVDBY, LSTAPPRVDDT and REJECT are added but left DBNull.
                Arr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If Arr(0) = "0" Then
                    FnAssignToDS(Dsn, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(Dsn, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(Dsn, "APPROVE", "Y")
                    FnAssignToDS(Dsn, "REJECT", "N")
                    FnAssignToDS(Dsn, "SENDTOEDIT", "N")
                    dsUna = Dsn.Copy
                Else
                    FnAssignToDS(Dsn, "LSTAPPRVDBY", "")
                    FnAssignToDS(Dsn, "LSTAPPRVDDT", "")
                    FnAssignToDS(Dsn, "APPROVE", "N")
                    FnAssignToDS(Dsn, "REJECT", "")
                    FnAssignToDS(Dsn, "SENDTOEDIT", "Y")
                    dsUna = Dsn.Copy
                End If
                ' CRTDBY and CRTDDT are added after the first dsUna copy, but dsUna is copied
                ' again after the insert, so the staged copy includes them.
                FnAssignToDS(Dsn, "CRTDBY", strUsrID)
                FnAssignToDS(Dsn, "CRTDDT", strLogDt)
                ' The transaction begins only after Dsn is prepared; the flag tells the catch
                ' block to roll back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                strScrMVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
                strScrDispVal = dsOM.Tables(strTName).Rows(0)("DBrID")
                ' The insert's message text replaces StrErrMsg, and its status in Arr2(0) drives
                ' the rest of the method.
                Arr2 = objdal.FnSAM_sGeneral_Ins(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Dsn, StrErrMsg), AllowOverride)
                StrErrMsg = Arr2(1)
                dsUna = Dsn.Copy
                ' Only a successful GC insert deletes the source draft; a failed delete adds P027,
                ' and its "0" status rolls back the insert below.
                If strOPRTN = "GC" And Arr2(0) = "-1" Then
                    Arr2 = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If Arr2(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                    Else
                        Arr2(1) = StrErrMsg

                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                strPrimaryKey = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
                strScrMVal = strPrimaryKey
                strScrDispVal = strPrimaryKey
                ' For modify, dsUna is copied before the flag and audit columns are added, so the
                ' staged copy holds only the screen data.
                dsUna = Dsn.Copy
                ' Both outcomes set SENDTOEDIT to "Y" and REJECT to "N" and stamp the modifier;
                ' only APPROVE differs, "Y" when the approval check returns "0".
                Arr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If Arr(0) = "0" Then
                    FnAssignToDS(Dsn, "APPROVE", "Y")
                    FnAssignToDS(Dsn, "SENDTOEDIT", "Y")
                    FnAssignToDS(Dsn, "REJECT", "N")
                    FnAssignToDS(Dsn, "LSTMODDT", strLogDt)
                    FnAssignToDS(Dsn, "LSTMODBY", strUsrID)
                Else
                    FnAssignToDS(Dsn, "APPROVE", "N")
                    FnAssignToDS(Dsn, "SENDTOEDIT", "Y")
                    FnAssignToDS(Dsn, "REJECT", "N")
                    FnAssignToDS(Dsn, "LSTMODDT", strLogDt)
                    FnAssignToDS(Dsn, "LSTMODBY", strUsrID)
                End If

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                Arr2 = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Dsn, StrErrMsg), AllowOverride, strUsrID, strLogDt)
                If Arr2(0) = "-1" Then
                    StrErrMsg = Arr2(1)
                Else
                    StrErrMsg = Arr2(1)
                End If
            End If
            ' After a successful write, approval is checked again; only a "-1" result stages dsUna
            ' into the unauthorized store, and any other result forces "-1" so the write still
            ' commits without staging.
            If Arr2(0) = "-1" Then
                'added on 281009 - removing the list of authorised people for other.
                Arr2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If Arr2(0) = "-1" Then
                    '---------------------------------------------------------------------------------------------------
                    Dim strGrdXml As String = dsUna.Tables("TBLCONTROL").Rows(0)("GrdCommsn_GrdXml")
                    Dim dsActDet As New DataSet
                    dsActDet = objTTDepr.FnXMLToDS(strGrdXml)
                    For i = 0 To dsActDet.Tables(0).Rows.Count - 1
                        If dsActDet.Tables(0).Rows(i)("grdrecstatus") <> "D" Then dsActDet.Tables(0).Rows(i)("grdrecstatus") = "U"
                    Next
                    dsUna.Tables("TBLCONTROL").Rows(0)("GrdCommsn_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsActDet)
                    '---------------------------------------------------------------------------------------------------


                    Arr2 = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                    If Arr2(0) = "0" Then
                        'modified on 10/03/2007 to Display the message regarding Dublicate exists in Un_auth which is checked at last of this function
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                        'If DublicateUnauthentry Allow Override = N
                    End If
                Else
                    'No possiblity of generating this. If possibilitiy is there, a thought on behaviour is to be evolved.
                    'Temp fix (if)
                    'if the unauth file says there is no record existing and still the code is trying to update into unauth with multiple entries, it will hit this error
                    Arr2(0) = "-1"
                End If
            End If

            ' A single commit or rollback covers the record write, the draft delete and the
            ' staging; the response is built from dsOM with the collected messages.
            If Arr2(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                Arr1(0) = "-1"
                Arr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                Arr1(0) = "0"
                Arr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Arr1

        Catch

            ' Rolls back only if this method began a transaction before the exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
        End Try
    End Function

    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strErrCode As String
        Dim dsTranslog As New DataSet
        Dim dsresult As New DataSet
        Dim Arr1(2) As String
        Dim Arr(2) As String
        Dim Arr2(2) As String
        Dim dsResult1 As New DataSet
        Dim intCounter As Integer
        Dim strPrimaryKey As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The passed key is overwritten with the same menu, user and log-time formula
            ' FnConfirm used, so it names the connection FnConfirm opened.
            strUnqID = strMnuID & strUsrID & strLogDt

            strPrimaryKey = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
            strScrMVal = strPrimaryKey
            strScrDispVal = strPrimaryKey

            With objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' A "1" result returns the staged row: column 0 holds the staged record XML, and
                ' every later column is merged into that record through FnAssignToDS (index 1 to
                ' Count-1).
                Arr = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                'here added for parent child
                If Arr(0) = "1" Then
                    Dim dsResult2 As New DataSet
                    dsResult2 = objTTDepr.FnXMLToDS(Arr(1))
                    dsResult1 = objTTDepr.FnXMLToDS(dsResult2.Tables(0).Rows(0).Item(0))
                    ' dsOM is replaced by the staged copy, so the response shows the approved
                    ' record rather than the request.
                    dsOM = dsResult1.Copy
                    dsresult = dsResult1.Copy
                    For intCounter = 1 To dsResult2.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsresult, dsResult2.Tables(0).Columns(intCounter).ToString(), dsResult2.Tables(0).Rows(0).Item(intCounter))
                    Next
                    ' When the approved copy already has an Approve column (a new entry's copy,
                    ' which has REJECT too) they are set in place, since adding them would throw.
                    If Not (dsresult.Tables(0).Columns.Contains("Approve")) Then
                        FnAssignToDS(dsresult, "APPROVE", "Y")
                        FnAssignToDS(dsresult, "SENDTOEDIT", "N")
                        FnAssignToDS(dsresult, "REJECT", "N")
                    Else
                        dsresult.Tables(0).Rows(0).Item("Approve") = "Y"
                        dsresult.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"
                        dsresult.Tables(0).Rows(0).Item("REJECT") = "N"
                    End If
                    ' After the approved copy is written to the record table, the staged entry is
                    ' deleted; both must return "-1" for P003, otherwise Err014 is reported.
                    Arr = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsresult, StrErrMsg), AllowOverride, strUsrID, strLogDt)
                    If Arr(0) = "-1" Then
                        If Arr(0) = "-1" Then
                            'Delete from
                            Arr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If Arr(0) = "-1" Then
                                strErrCode = "P003"
                            Else
                                strErrCode = "Err014"
                            End If
                        Else
                            strErrCode = "Err014"
                        End If
                    Else
                        strErrCode = "Err014"
                    End If
                Else
                    ' Code "2" reports P014 but is forced to "-1" and commits; codes 3, 4 and 5
                    ' report P007, V040 and P008 and roll back.
                    If Arr(0) = "2" Then
                        strErrCode = "P014"
                        Arr(0) = "-1"
                    ElseIf Arr(0) = "3" Then
                        strErrCode = "P007"
                    ElseIf Arr(0) = "4" Then
                        strErrCode = "V040"

                    ElseIf Arr(0) = "5" Then
                        strErrCode = "P008"

                    End If
                End If
            End With
            ' The message for the chosen code is appended before the commit or rollback decision.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"))
            ' The status of the last call decides: after the approved branch this is the
            ' unauthorized delete, so a failed delete rolls back the record update too.
            If Arr(0) = "-1" Then
                Arr1(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                Arr1(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If

            Arr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr1

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim dsRes As New DataSet
        Dim arr() As String

        Try
            'Setting the return dataset
            dsRes = New DataSet
            Arr = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Uses the same menu, user and log-time key as FnConfirm's connection.
            strUnqID = strMnuID & strUsrID & strLogDt

            Dim strPrimaryKey As String
            strPrimaryKey = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
            strScrMVal = strPrimaryKey
            strScrDispVal = strPrimaryKey
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            ' Any result other than "0" marks a copy of the record with REJECT "Y" and the
            ' modifier, then updates it; a "0" result skips the update and ends in Err006 with a
            ' rollback.
            Arr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
            If Arr(0) <> "0" Then
                dsRes = dsOM.Copy
                FnAssignToDS(dsRes, "REJECT", "Y")
                FnAssignToDS(dsRes, "LSTMODDT", strLogDt)
                FnAssignToDS(dsRes, "LSTMODBY", strUsrID)
                Arr = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRes, StrErrMsg), AllowOverride, strUsrID, strLogDt)
            End If
            ' P004 and commit only when the update, or the reject call itself if no update ran,
            ' returned "-1".
            If Arr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"

            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"

            End If
            ' Built from dsOM, so the REJECT and audit columns added to dsRes are not in the
            ' response.
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Draft
    ''' </summary>
    ''' <param name="Xmlstr"></param>
    ''' <returns></returns>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim arr() As String
        Dim strDSXml As String
        Dim strPrimaryKey As String
        Dim strDraftKeyID As String
        Try
            arr = New String(2) {}
            ' Session values such as strMnuID, strUsrID, strLogDt, strOprBrID and strLang are not
            ' read from this XML; they come from the fields set by FnSetToDB.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The whole parsed DataSet is serialized and stored as the draft body.
            strDSXml = objTTDepr.FnDSToXML(dsOM)
            ' The draft key and display value come from the Code column of row 0.
            strPrimaryKey = dsOM.Tables(strTName).Rows(0)("Code")
            strScrMVal = strPrimaryKey
            strScrDispVal = strPrimaryKey
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            strDraftKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            With objDrafts
                ' An empty HDU_PK_ID creates a new draft; a filled one updates the existing draft
                ' by that ID.
                If strDraftKeyID = "" Then
                    arr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, strDSXml, strUsrID, strLogDt)
                Else
                    arr = .FnUpdateDraft(strUnqID, strDraftKeyID, strScrDispVal, strDSXml, strUsrID, strLogDt)
                End If
            End With

            ' P005 with commit on "-1"; otherwise P026 with rollback. The response is built from
            ' dsOM in both cases.
            If arr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"))
                arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arr

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' assigns values to dataset
    ''' </summary>
    ''' <param name="DSet">data set to be assigned</param>
    ''' <param name="ItmName">item name</param>
    ''' <param name="ItmVal">item value</param>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Always adds a new String column to the first table only, so a name that already exists
        ' there makes Columns.Add throw; an empty ItmVal adds the column but leaves every row
        ' DBNull.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                ' The emptiness check is repeated for each row, but it depends only on ItmVal, so
                ' either every row is written or none is.
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal
                End If
            Next i
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' GenId
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        ' Returns the Value column of the first row that the sequence generator returns, and falls
        ' through to Nothing when the result has no table or no row.
        Try
            Dim dsId As New DataSet
            Dim ds As New DataSet
            With objSeqGen
                dsId = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
            End With
            If dsId.Tables.Count > 0 Then
                If dsId.Tables(0).Rows.Count > 0 Then
                    Return dsId.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsId As New DataSet
            Dim strID As String
            With objSeqGen

                ' The current value is offered to the generator; a Changed flag other than "0"
                ' means its Value is returned instead, e.g. Changed "1" with Value "105" returns
                ' "105", while Changed "0" returns strCurVal unchanged.
                dsId = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsId.Tables(0).Rows(0)("Changed") <> "0" Then
                    strID = dsId.Tables(0).Rows(0)("Value")
                Else
                    strID = strCurVal
                End If
                Return strID
            End With
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' The key parts are passed in from FnFetchFrmDB rather than re-read, and the routing uses the
    ''' shared strOPRTN.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String, ByVal sBrID As String, ByVal sPrdID As String, ByVal sBusnsDt As String, ByVal sInsCmpID As String) As String()
        Dim Arr(2) As String
        Dim Arr1(2) As String
        Try
            'Returns the Contents of the XML String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            Select Case strOPRTN
                Case "V", "M"
                    Dim ArrCmpValid(2) As String
                    'Validating Primary Keys. -- changed on 15/01/2010
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ' As in the new-entry path, an invalid company returns at once; the detail
                    ' fetch runs only when key validation also returns "-1".
                    ArrCmpValid = objBL.FnIsCmpIDValid(strUnqID, XMLStr)
                    If ArrCmpValid(0) = "0" Then
                        Return ArrCmpValid
                    End If
                    Arr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If Arr(0) = "-1" Then
                        Arr = FnFetchDetls(strUnqID, XMLStr, sBrID, sPrdID, sBusnsDt, sInsCmpID)
                    End If
                ' Draft, unauthorized and history views are fetched by HDU_PK_ID instead of by the
                ' four key parts.
                Case "G", "U", "H"
                    Arr = FnFetchHDU(strUnqID, XMLStr)
            End Select

            Return Arr

        Catch
            Throw
        End Try
    End Function

    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String, ByVal sBrID As String, ByVal sPrdID As String, ByVal sBusnsDt As String, ByVal sInsCmpID As String) As String()
        Dim dtTblCont As DataTable
        Dim dtHDUCont As DataTable
        Dim dsout As DataSet
        Dim dtTblData As DataTable
        Dim strCode As String
        Dim Arr(2) As String
        Dim dtTblOMTask As DataTable
        Dim Arr1(2) As String
        Dim Arr2(2) As String
        Dim strModiftable As String
        Dim strModified As String
        Dim strPrimary As String
        Dim strBusnsDate As String
        Try
            Arr1 = New String(2) {}
            Arr2 = New String(2) {}
            dsout = New DataSet
            dtTblData = New DataTable(strTName)
            dtHDUCont = New DataTable("TBLCONTROLDEF")
            dtTblOMTask = New DataTable("TBLOMTASK")
            dtTblCont = New DataTable("TBLCONTROL")
            With objdal
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                dsout = dsOM.Copy
                ' The key is rebuilt from the request row so that the unauthorized lookup and the
                ' record status call use the same string.
                strPrimary = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("PrdID") & "|" & dsOM.Tables(strTName).Rows(0)("BusnsDt") & "|" & dsOM.Tables(strTName).Rows(0)("InsCmpID")
                strScrMVal = strPrimary
                strScrDispVal = strPrimary
                Dim ds1 As New DataSet
                dtHDUCont = dsOM.Tables("TBLCONTROLDEF").Copy()
                dtTblOMTask = dsOM.Tables("TBLOMTASK").Copy()
                dtTblCont = dsOM.Tables("TBLCONTROL").Copy()
                ' A modify first looks for a pending unauthorized copy of this key; if one is
                ' found, FnChkRtnDS loads it into dsOM and returns "-1", which skips the database
                ' read below.
                If strOPRTN = "M" Then
                    Arr2 = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                    If Arr2(0) = "-1" Then
                        Arr2 = FnChkRtnDS(objTTDepr.FnXMLToDS(Arr2(1)), XMLstr, strOPRTN)
                    End If
                End If
                ' The record table is read for every mode except M, and for M only when the
                ' unauthorized lookup, or loading its result, reported "0".
                If (strOPRTN = "M" And Arr2(0) = "0") Or strOPRTN <> "M" Then
                    ' Any result other than "0" is parsed, its first table is renamed ITEMDET and
                    ' stored in attribute format as the grid XML, and the status is forced to
                    ' "-1".
                    Arr2 = objdal.FnInsCommsnSEL(strUnqID, strOPRTN, strMnuID, sBrID, sPrdID, sBusnsDt, sInsCmpID, "")
                    If Arr2(0) <> "0" Then
                        ds1 = objTTDepr.FnXMLToDS(Arr2(1))
                        ds1.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("GrdCommsn_GrdXml") = objTTDepr.FnXMLInAttrFrmt(ds1)
                        dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                        Arr2(0) = "-1"
                        strModified = "Y"
                        strModiftable = "N"
                    End If
                End If
                ' Record status values are written into ColnEntVar before serialization so they
                ' travel in the response; strModified and strModiftable are set only when the
                ' database read succeeded.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strModified, strModiftable)


                Arr2(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                If Arr2(0) = "-1" Then
                    Arr1(0) = "-1"
                    Arr1(1) = Arr2(1)
                Else
                    ' Status "6" gives P009 with "0"; for any other failure a modify still returns
                    ' "-1" with no message, while other modes get the P019 message.
                    If Arr2(0) = "6" Then
                        Arr1(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                        Arr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        If strOPRTN = "M" Then
                            Arr1(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                        End If
                        Arr1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If



                Return Arr1
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stages a record in the unauthorized store, adding a parent entry first when _ParentMnuId is
    ''' set; every insert result other than "-1" is normalized to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim arr(2) As String
        Dim Arr1(2) As String
        Try
            With objUnAuth
                .FuncInitComp()
                arr = New String(2) {}
                Arr1 = New String(2) {}
                'Write into UNAUTHORIZED Table.
                If Oprtn = "MC" Then
                    ' For a modify, an existing staged entry for this menu and key is updated in
                    ' place with the new XML, ModBy and ModDt; only a "0" result (nothing staged)
                    ' leads to an insert.
                    Arr1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If Arr1(0) = "0" Then
                        If Not _ParentMnuId = "" Then
                            ' A parent entry is inserted only when none exists for the parent
                            ' menu; if that insert fails, the child is not inserted and "0" is
                            ' returned, and if the parent already exists, only the child is
                            ' inserted.
                            Arr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If Arr1(0) = "0" Then
                                Arr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                If Arr1(0) = "-1" Then
                                    Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If Not Arr1(0) = "-1" Then
                                        Arr1(0) = "0"
                                    End If
                                Else
                                    Arr1(0) = "0"
                                End If
                            Else
                                Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If Not Arr1(0) = "-1" Then
                                    Arr1(0) = "0"
                                End If
                            End If
                        Else
                            Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If Not Arr1(0) = "-1" Then
                                Arr1(0) = "0"
                            End If
                        End If
                    Else
                        Arr1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' New and draft confirms follow the same parent-then-child insert rules, but
                    ' without the option to update an existing entry.
                    If Not _ParentMnuId = "" Then
                        Arr1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If Arr1(0) = "0" Then
                            Arr1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                            If Arr1(0) = "-1" Then
                                Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If Not Arr1(0) = "-1" Then
                                    Arr1(0) = "0"
                                End If
                            Else
                                Arr1(0) = "0"
                            End If
                        Else
                            Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If Not Arr1(0) = "-1" Then
                                Arr1(0) = "0"
                            End If
                        End If
                    Else
                        Arr1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                        If Not Arr1(0) = "-1" Then
                            Arr1(0) = "0"
                        End If
                    End If

                End If

            End With
            Return Arr1
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' FnFetchHDU
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim dsout As DataSet
        Dim dtHDUCont As DataTable
        Dim dtTblData As DataTable
        Dim Arr(2) As String
        Dim Arr1(2) As String
        Dim dtTblOMTask As DataTable
        Dim dtTblCont As DataTable
        Dim strBrID As String
        Dim strModiftable As String
        Dim strModified As String
        Dim strPrimary As String
        Dim strBusnsDate As String

        Try
            dsout = New DataSet
            dtTblData = New DataTable(strTName)
            dtHDUCont = New DataTable("TBLCONTROLDEF")
            dtTblOMTask = New DataTable("TBLOMTASK")
            dtTblCont = New DataTable("TBLCONTROL")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Without an HDU_PK_ID nothing is fetched: the request XML is echoed back with "0" and
            ' the V017 message added below.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If (strKeyID <> "") Then
                If strOPRTN = "G" Then
                    ' Draft and unauthorized views fetch the stored XML by key and let FnChkRtnDS
                    ' swap it into dsOM.
                    Arr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If Arr(0) = "-1" Then
                        Arr = FnChkRtnDS(objTTDepr.FnXMLToDS(Arr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    Arr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If Arr(0) = "-1" Then
                        Arr = FnChkRtnDS(objTTDepr.FnXMLToDS(Arr(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' History rebuilds dsOM from the fetched record table plus copies of the
                    ' incoming control tables, so the screen's control state survives the swap.
                    dtHDUCont = dsOM.Tables("TBLCONTROLDEF").Copy()
                    dtTblOMTask = dsOM.Tables("TBLOMTASK").Copy()
                    dtTblCont = dsOM.Tables("TBLCONTROL").Copy()
                    ' History looks up by HDU_PK_ID alone, so the four key parts are passed empty.
                    Arr = objdal.FnInsCommsnSEL(strUnqID, strOPRTN, strMnuID, "", "", "", "", strKeyID)
                    If Arr(0) = "-1" Then

                        dsout = objTTDepr.FnXMLToDS(Arr(1))
                        dtTblData = dsout.Tables(0).Copy
                        dtTblData.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtTblData)
                        dsOM.Tables.Add(dtHDUCont)
                        dsOM.Tables.Add(dtTblOMTask)
                        dsOM.Tables.Add(dtTblCont)
                        dsOM.DataSetName = "DETAIL"
                        ' After the table named "table" is removed, whichever table is then first
                        ' is renamed ITEMDET and stored as the grid XML.
                        dsout.Tables.Remove("table")
                        dsout.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("GrdCommsn_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsout)
                        dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")


                        If Arr(0) = "-1" Then
                            Dim ds1 As New DataSet
                            ' The stored send-to-edit flag, modifier and modification date are
                            ' copied into ColnEntVar when the status lookup returns a row, then
                            ' the record status is computed with both flags "N".
                            Arr1 = objdal.Func_SAM_sGeneralStat(strUnqID, strKeyID)
                            If Arr1(0) <> "0" Then
                                ds1 = objTTDepr.FnXMLToDS(Arr1(1))
                                If ds1.Tables.Count > 0 Then
                                    If ds1.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds1.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds1.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds1.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If

                            End If
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                Arr(0) = "0"
                Arr(1) = XMLstr
            End If

            ' Every non-success outcome, including an empty key or a failed draft, unauthorized or
            ' history fetch, adds V017 and rebuilds the response from dsOM.
            If Arr(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Arr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Function to return the retrieved DB copy, if processed earlier or if none, the UI data for async ops
    ''' </summary>
    ''' <param name="DS">Dataset being actually processed</param>
    ''' <returns>String array contains Xml and its status</returns>
    ''' <history>
    ''' MED 026 : Upl. Y: At the time of Modify, Return DS.
    ''' </history>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        ' Takes a DataSet whose first cell holds stored screen XML, makes that XML the new dsOM,
        ' and returns it serialized with status "-1".
        Dim dsTemp As DataSet
        Dim Arr(2) As String
        Dim strkeyId As String
        Dim strXml As String
        Dim strBrID As String
        Try
            dsTemp = New DataSet
            ' The request is parsed first so that its current HDU_PK_ID and session branch can be
            ' copied onto the stored data after dsOM is replaced.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strkeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' The first cell of the first row is the stored XML; if DS has no table or no
                    ' row, Arr(0) stays unset and the freshly parsed request is returned.
                    strXml = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXml)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            ' The request's own draft or unauthorized key and operating branch
                            ' override the stored values, so a follow-up save refers to the right
                            ' entry and branch.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strkeyId
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = OprBrID
                            Arr(0) = "-1"
                        Else
                            Arr(0) = "0"
                        End If
                    Else
                        Arr(0) = "0"
                    End If
                End If
            End If
            ' Always serialized from dsOM, which holds either the stored copy or, when nothing
            ' usable was stored, the parsed request.
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr
        Catch
            Throw
        End Try
    End Function


#End Region

End Class
End Namespace
