' Serves a screen for target entries held in the INS_tTargetEnt table. Each call turns the
' screen's XML into the dsOM DataSet plus the ColnEntVar environment collection, acts on them, and
' returns a string array: element 0 is '-1' for success or '0' for failure, and element 1 is the
' response XML. The fetch, save and delete entry points build strUnqID from user, menu and a date
' field, then open a connection under that key on objtxn. The operation tag evOprtnTag picks the
' path: fetches go through FnView to FnFetchRec or FnFetchHDU, and saves go through FnConfirm to
' insert, approve or reject, or to FnSetDraft. Each helper that writes commits or rolls back
' itself before the entry point closes the connection.
Imports System.Data
Imports TTDataAccess.FRW
Imports System.Data.SqlClient
Imports System.Xml.XPath

Imports Microsoft.VisualBasic
Imports WELNONOFRW.FRW
Imports WELNONO.OM_INS
Imports WELNONO.BL_INS

Namespace OM_INS

''' <summary>
''' Keeps the current request in instance fields. Each public entry point reloads them from its XML,
''' and the private helpers read the values that entry point left, so a helper must only run inside
''' the entry point that set them up.
''' </summary>
Public Class OM_INSTargetEnt

#Region "Class Variable Declaration"

	''' <summary>
	''' Helper objects created once per instance. Several pairs are separate instances of the same
	''' type: objseq/objSeqGen, objdraft/objDrafts, objuna/objUnAuth, objTDll/objTTDepr and
	''' objBConfg/objBbkConfig. The code below uses one member of each pair for given calls, for
	''' example FnGenID uses objSeqGen while FnSetID uses objseq.
	''' </summary>
	Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
	Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
	Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

	Dim objBL As New clsBL_INSTargetEnt
	Dim objdal As New clsDAL_INSTargetEnt

    ''' <summary>
    ''' Connection and transaction manager keyed by a string. Every create, begin, commit, rollback
    ''' and close below passes strUnqID, so the same key must be used for the whole of one request.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO

    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip 

    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized 

    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip 

	Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN

	Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
	Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
	Dim objAdds As New DAL_Address
	Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
	Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO

	Dim StrMsgParam As String
	Dim strCusID As String
	Dim strDDCNo As String

	''' <summary>
	''' Set to 'Y' once a connection has been created; the Catch blocks test it before closing or
	''' rolling back under strUnqID.
	''' </summary>
	Dim strTxnFlg As String ="N"
    Dim strKeyID As String


	''' <summary>
	''' TargetID of the current row, passed as the record key to the unauth and draft calls together
	''' with strMnuID and the branch.
	''' </summary>
	Dim strScrMVal As String
	Dim ScrCaptnSchema As String

	Dim strUsrID As String
	''' <summary>
	''' Operation tag read from evOprtnTag; FnInsTargetEnt, FnConfirm, FnView, FnFetchHDU and
	''' FnFetchRec branch on this field rather than on a parameter.
	''' </summary>
	Dim strOPRTN As String
	Dim strMnuID As String
	Dim OprBrID As String
	Dim strLogDt As String

	''' <summary>
	''' Connection key built as user ID, menu ID and a date field joined together, e.g. 'U1' &amp;
	''' 'M5' &amp; 'T9' gives 'U1M5T9'.
	''' </summary>
	Dim strUnqID As String
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also keeps a pending row under this menu holding
    ''' _ParentXML, and inserts it before the row for this screen's own menu.
    ''' </summary>
    Dim _ParentMnuId As String

    Dim struniqueid As String

	Dim strScrMnVal As String
	Dim tranmode1 As Boolean

	''' <summary>
	''' Working DataSet for the request; FuncGetXMLString refills it, and FnApprove, FnChkRtnDS,
	''' FnFetchRec and FnFetchHDU replace it with the record they load, so the response XML is
	''' always built from whatever dsOM holds last.
	''' </summary>
	Dim dsOM As DataSet
	Dim dsRes As DataSet
	Dim dsAdds As DataSet

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied into objBL before each key
    ''' validation; it must be set before any entry point is called.
    ''' </summary>
    Private _ScrXmlSchema As String 
    Dim passval As String
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
             _ScrXmlSchema = value
        End Set
    End Property

    Private _ScrXmlCaption As String 
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
             _ScrXmlCaption = value
        End Set
    End Property
	''' <summary>
	''' Environment values (evUsrId, evMnuId, evBrId and others) parsed from the request;
	''' FuncSetXMLString writes them back into each response, so changes made with
	''' FnChngEntColValues reach the screen.
	''' </summary>
	Dim ColnEntVar() As Collection

	Dim ds As DataSet
	Dim dsreturn As DataSet
	Dim mode As String
#End Region
	Dim XMLSchema As String
	Dim strerrmsg As String
	Dim strtxnflag As String
	Dim strScrChangXML As String
	Dim strPKID As String
	Dim strconn As String
	Dim StrRet() As String = New String(2) {}

	Dim strScreen As String
	Dim StrLclRet() As String = New String(2) {}

	'Local Inherited properties
	Dim strCrtdBy As String
	Dim strCrtdDt As String
	Dim strBrID As String
	Dim StrScrId As String
	Dim dsby As New DataSet
	Dim ds1 As New DataSet
	Dim dssupd As New DataSet
	Dim strscreenxml As String
	Dim strMsgID As String
	Dim strAssetid As String
    Dim KeyFieldValue As String

    '------------Parent Screen Reference
    Dim _ParentScrId As String
    Dim _ParentXML As String
    '---------------------------------------
    '=========================================================
    Dim stroprbrid As String
    ''' <summary>
    ''' Month, business date and year of the row, set by FnChkRtnDS and FnFetchRec; together with
    ''' TargetID and branch they key SelectEnty and FnFetchRecStatus.
    ''' </summary>
    Dim strMonth, strBusnsDt, strYear As String
    Private ReadOnly KeyField1 As String = "MnuId"
    '==========================================================
	Dim dsdraft As New DataSet
	Dim dss As New DataSet
	Dim colparam As Collection
	Dim DsSel As New DataSet
	Dim strlang As String
    Dim StrTargetID As String
	Dim dsnew As DataSet = New DataSet

#Region "Public Interface"

    ''' <summary>
    ''' Answers a UI event by copying evBrId and evBusnsDt from the environment into the first
    ''' INS_tTargetEnt row and echoing the form back. ctrlname, Eventname and allowoverride are not
    ''' read, and the status is always '-1'.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
        Dim FuncRetArr(2) As String
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

        ' The request must carry at least one INS_tTargetEnt row; Rows(0) throws on an empty
        ' table.
        dsOM.Tables("INS_tTargetEnt").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
        dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

        FuncRetArr(0) = "-1"
        FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
        Return FuncRetArr
    End Function

	''' <summary>
	''' Same work as FnCallFrmUIEvent, but it starts from a fresh dsOM, so nothing from an earlier
	''' call on this instance leaks into the page's first response.
	''' </summary>
	Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
		Try
			Dim InitReturnArr() As String
			ReDim InitReturnArr(2)
			dsOM = New DataSet
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			dsOM.Tables("INS_tTargetEnt").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

			InitReturnArr(0) = "-1"
			InitReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return InitReturnArr
		Catch
			Throw
		End Try
	End Function

#Region "Fetch code"

	''' <summary>
	''' Fetch entry point: opens a connection without a transaction under strUnqID. Tag 'N'
	''' validates the key and proposes a new TargetID; M, U, V, H and G are handed to FnView. The
	''' connection is closed on both the normal and the exception exit.
	''' </summary>
	Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
		Dim FuncRetArr() As String
		Try
			ReDim FuncRetArr(2)

			dsOM = New DataSet
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
			' The branch comes from the form row, not from evBrId, so FnGenID draws the proposed
			' ID for the branch shown on the screen.
			strBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrID"))
			' The fetch key uses evDateTime, while FnSetToDB and FnDeleteFrmDB use evLogDt, so a
			' fetch and a save from the same screen may use different connection keys.
			strUnqID = strUsrID & strMnuID & strLogDt

			FuncRetArr(0) = "-1"
			FuncRetArr(1) = strerrmsg
			strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
			strTxnFlg = "Y"



			Select Case strOPRTN
				' Only a key that passes validation ('-1') gets a TargetID from the sequence
				' written into the row; a failed validation returns objBL's array unchanged.
				Case "N"   '********Validating KeyField 
					'=======================================================
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
					FuncRetArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
					'=======================================================
					If FuncRetArr(0) = "-1" Then
						dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID") = FnGenID(strUnqID, "TargetID", strBrID)
						FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					Else
					End If

				Case "M", "U", "V", "H", "G"
					'*------------------------------------------------------------------------*
					'* This part is always MANUAL for Fetch function which needs the flow of control 
					'* to be changed based on the requirement
					'*------------------------------------------------------------------------*
					FuncRetArr = FnView(strUnqID, XMLStr)

			End Select

			objtxn.FuncCloseConnection(strUnqID)
			Return FuncRetArr

		Catch ex As Exception
			' Closes only if strTxnFlg is 'Y'; the exception is rethrown so the caller still sees
			' it.
			If strTxnFlg = "Y" Then
				objtxn.FuncCloseConnection(strUnqID)
			End If
			Throw
		End Try
	End Function

	''' <summary>
	''' Draws the next value for strPurpose from objSeqGen, passing strBrID through. The reply is
	''' XML, which FnXMLToDS parses; the 'Value' column of the first row is the new ID. When the
	''' parsed DataSet has no table or no row, no Return runs and the function yields Nothing.
	''' </summary>
	Private Function FnGenID(ByVal strSeqUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
		Try
			Dim DSSeq, DsByBrID As New DataSet

			DSSeq = objTTDepr.FnXMLToDS( _
			objSeqGen.GetNextValue(strSeqUnqID, _
					   strPurpose, _
					   strBrID), "")

			If DSSeq.Tables.Count > 0 Then
				If DSSeq.Tables(0).Rows.Count > 0 Then
					Return CStr(DSSeq.Tables(0).Rows(0)("Value"))
				End If
			End If
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Reconciles a requested TargetID with the sequence. SetNextValue receives the current value,
	''' and its reply row says in 'Changed' whether the sequence kept it. Example: a reply with
	''' Changed '0' returns strCurVal unchanged; Changed '1' returns the reply's 'Value' instead.
	''' </summary>
	Private Function FnSetID(ByVal strSeqUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
		Try
			Dim DSGetSeq, DsByBrID As New DataSet

			' The branch and StrTargetID are read from dsOM's first row, so dsOM must already hold
			' the parsed save request. The strBrID argument is replaced here, and 'TargetID' is
			' passed as the purpose whatever strPurpose holds.
			strBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrId"))
			StrTargetID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			strconn = objBConfg.GetCnStr

			DSGetSeq = objTTDepr.FnXMLToDS( _
			objseq.SetNextValue(strSeqUnqID, _
					   strCurVal, "TargetID", "", strBrID), "")
			' Table 0, row 0 is read without checks, so an empty reply raises an exception, which
			' the Catch rethrows.
			If DSGetSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                Return CStr(DSGetSeq.Tables(0).Rows(0)("Value"))
			Else
                Return strCurVal
			End If

		Catch
			Throw
		End Try
	End Function

#End Region

#Region "Set Code"

	''' <summary>
	''' Save entry point: opens a connection and a ReadCommitted transaction under strUnqID, then
	''' routes on the operation tag. The routed helpers commit or roll back, and the Finally closes
	''' the connection on every exit.
	''' </summary>
	Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
		Dim FuncRetArr() As String
		Try
			ReDim FuncRetArr(2)

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			' The key uses evLogDt. FnInsTargetEnt later reloads strLogDt from evDateTime for the
			' audit columns, which does not change the key already built.
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

			strUnqID = strUsrID & strMnuID & strLogDt 'creating a unique id

			strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
           
			strTxnFlg = "Y"


			' NC, GC, MC, A and R go to FnConfirm with dsOM re-serialised; NF and GF store the
			' form through FnSetDraft. Any other tag falls through, and FuncRetArr stays a
			' three-element array of Nothing.
			Select Case strOPRTN
				'A new record
				Case "NC", "MC", "A", "R", "GC"
					'the action is based on the operation tag
					'*the dsOM at this point is not in appropriate Format (The Master and Detail tags are yet to be included)*                         
					' Only a new target takes its ID from the sequence; the others keep theirs.
					If strOPRTN = "NC" Or strOPRTN = "GC" Then
						StrTargetID = FnSetID(strUnqID, CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID")), "TargetID", strBrID)
						' FnSetID may swap the requested TargetID for the sequence's value. Writing it
						' back, and confirming dsOM re-serialised, keeps the insert and the response on
						' the same ID.
						dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID") = StrTargetID
					End If
					' CBool needs text such as 'true', 'false' or a number; other text throws
					' InvalidCastException before FnConfirm runs, and the Finally still closes the
					' connection.
					FuncRetArr = FnConfirm(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), CBool(allowoverride))

					'Fetch from the draft table
				Case "NF", "GF"
					'*------------------------------------------------------------------------*
					'* This part is always MANUAL which needs the flow of control 
					'* to be changed based on the requirement
					'*------------------------------------------------------------------------*
					FuncRetArr = FnSetDraft(strUnqID, XMLStr)
			End Select
			objtxn.FuncCloseConnection(strUnqID)
			Return FuncRetArr

			'**Transaction state set is  included in confirm
		Catch
			Throw
		Finally
			objtxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

#End Region

#Region "Delete Function"

	''' <summary>
	''' Deletes inside one ReadCommitted transaction in three gated steps: key validation, removal
	''' of pending unauth rows for this menu and TargetID, then objdal.FnDelete. Each step runs only
	''' if the one before returned '-1', and the final status alone decides commit or rollback.
	''' </summary>
	Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
		Dim FuncRetArr() As String
		Dim purpose As String
		Try
			ReDim FuncRetArr(2)
			Dim FuncRetArr1() As String
			ReDim FuncRetArr1(2)

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

			' strScrMVal and StrTargetID both take the form's TargetID: the first keys the unauth
			' rows, the second the row deleted by FnDelete.
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))

			strconn = objBConfg.GetCnStr

			strUnqID = strUsrID & strMnuID & strLogDt

			StrTargetID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
			strTxnFlg = "Y"

            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
			FuncRetArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
			If FuncRetArr(0) = "-1" Then
				FuncRetArr = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrID")))
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
				If FuncRetArr(0) = "-1" Then
					' FnDelete's status is the outcome: P002 when it deleted the target, else P019.
					FuncRetArr = objdal.FnDelete(strUnqID, StrTargetID, CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrID")))
					strMsgId = If(FuncRetArr(0) = "-1", "P002", "P019")
					strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgId, "Process", objTDll.FNReadResource(strMsgId, strlang, "MSG"), "")
					FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
				Else
					FuncRetArr(0) = "0"
					'something went wrong in that function it self, so the delete is rolled back
					' and this ideally should not happen
					strerrmsg = FuncRetArr(1) 'this will be append msg 
					FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
				End If
				' Commit happens only when every step reached '-1'; a '0' from FnDelete or from
				' the unauth cleanup rolls back the cleanup as well.
				If FuncRetArr(0) = "-1" Then
					objtxn.FuncCommitTransaction(strUnqID)
					FuncRetArr1(0) = "-1"
				Else
                    objtxn.FuncRollbackTransaction(strUnqID)
					FuncRetArr1(0) = "0"
				End If
			Else
                objtxn.FuncRollbackTransaction(strUnqID)
				FuncRetArr1(0) = "0"
			End If

			' FuncRetArr1 carries the commit decision together with the last response XML, so a
			' caller sees '0' whenever the transaction was rolled back, including when key
			' validation failed.
			FuncRetArr1(1) = FuncRetArr(1)
			Return FuncRetArr1
		Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
			objtxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

#End Region

#Region "List Function"

	''' <summary>
	''' Builds a list for the screen. Coll and ListReq are paired by position: the EVMNUID value
	''' goes to p_MnuID and the EVBRID value goes to p_BrID, so any addition must keep both
	''' collections in the same order. The DataSet returned by objDALBSy is sent back as XML, and
	''' this method opens no connection of its own.
	''' </summary>
	Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
		Try
			dsOM = New DataSet
			Dim Coll As New Collection
			Dim ListReq As New Collection

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
			strUnqID = strUsrID & strMnuID & strLogDt

			Coll.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
			Coll.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
			ListReq.Add("p_MnuID")
			ListReq.Add("p_BrID")

			objDALBSy.FuncInitComp()
			dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Coll, ListReq)
			Return objTTDepr.FnDSToXML(dsOM)

		Catch
			Throw
		End Try
	End Function

#End Region

#End Region

#Region "Local Function"

#Region "Insert Code"

	''' <summary>
	''' Writes the target for NC, GC and MC inside the transaction FnSetToDB opened. It then stages
	''' a pending-approval copy when the menu requires one, and commits or rolls back on the
	''' combined status, so its caller must not commit again.
	''' </summary>
	Private Function FnInsTargetEnt(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim FuncRetArr() As String
			ReDim FuncRetArr(2)
			Dim strfnarr() As String
			ReDim strfnarr(2)
			Dim strretval As String
			Dim strfnarr1() As String
			ReDim strfnarr1(2)
			Dim ds, ds1 As DataSet
			ds = New DataSet
			ds1 = New DataSet

            Dim blnAppCash As String

			' Xmlstr here is dsOM re-serialised by FnSetToDB, so it already carries any TargetID
			' swapped in by FnSetID.
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

			' Overwrites the strLogDt set from evLogDt; every audit timestamp and RVERSION below
			' uses evDateTime.
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))

			' HDU_PK_ID is the draft key; for GC the draft under it is deleted once the insert
			' succeeds.
			strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))

			' Audit columns go into the copy ds1 only. dsOM, the XML later staged through
			' FnSetUnAuthorize and the response all keep the form's own columns.
			ds1 = dsOM.Copy
			If strOPRTN = "NC" Or strOPRTN = "GC" Then
				' FnChkApprv is asked first. A '0' fills the last-approved fields with 'Auto' and
				' the log time; any other reply passes empty strings, which FnAssignToDS skips, so
				' those two columns stay DBNull. Every other column gets the same value in both
				' branches.
				strfnarr1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
				If strfnarr1(0) = "0" Then
					FnAssignToDS(ds1, "LSTAPPRVDBY", "Auto")
					FnAssignToDS(ds1, "LSTAPPRVDDT", strLogDt)
					FnAssignToDS(ds1, "Approve", "N")
					FnAssignToDS(ds1, "DELETED", "N")
					FnAssignToDS(ds1, "Reject", "N")
					FnAssignToDS(ds1, "SendtoEdit", "Y")
					FnAssignToDS(ds1, "RVERSION", strLogDt)
					FnAssignToDS(ds1, "LSTMODBY", strUsrID)
					FnAssignToDS(ds1, "LSTMODDT", strLogDt)
					FnAssignToDS(ds1, "APPRVDBY", strUsrID)
					FnAssignToDS(ds1, "APPRVDDT", strLogDt)
					FnAssignToDS(ds1, "CrtdBy", strUsrID)
					FnAssignToDS(ds1, "CrtdDt", strLogDt)
				Else
					FnAssignToDS(ds1, "LSTAPPRVDBY", "")
					FnAssignToDS(ds1, "LSTAPPRVDDT", "")
					FnAssignToDS(ds1, "Approve", "N")
					FnAssignToDS(ds1, "DELETED", "N")
					FnAssignToDS(ds1, "Reject", "N")
					FnAssignToDS(ds1, "SendtoEdit", "Y")
					FnAssignToDS(ds1, "RVERSION", strLogDt)
					FnAssignToDS(ds1, "LSTMODBY", strUsrID)
					FnAssignToDS(ds1, "LSTMODDT", strLogDt)
					FnAssignToDS(ds1, "APPRVDBY", strUsrID)
					FnAssignToDS(ds1, "APPRVDDT", strLogDt)
					FnAssignToDS(ds1, "CrtdBy", strUsrID)
					FnAssignToDS(ds1, "CrtdDt", strLogDt)
				End If

				FnAssignToDS(ds1, "CRTDBY", strUsrID)
				FnAssignToDS(ds1, "CRTDDT", strLogDt)

                ' The insert's element 1 becomes the running message text, and element 0 decides
                ' whether the later steps run.
                strfnarr = objdal.FnsInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, strerrmsg), CStr(AllowOverride))

				strerrmsg = strfnarr(1)
				strretval = strfnarr(2) ''this is to say that the insert failed as it was updated after 
				'this person did unauth fetch
				If strOPRTN = "GC" And strfnarr(0) = "-1" Then

					'the tran locking will not proceed furthur if an override message exists ,
					'ie it will throw back to the UI 		
					strfnarr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
					' For GC, a failed draft delete leaves strfnarr(0) at '0', so the insert is
					' rolled back and Err007 is appended; a successful delete puts the insert's
					' message back in element 1.
					If strfnarr(0) = "0" Then
						strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strlang, "MSG"), "")
					Else
						strfnarr(1) = strerrmsg
					End If

				End If


            ElseIf strOPRTN = "MC" Then

                ' MC stamps only LSTMODDT and LSTMODBY before FnsUpdInsTargetEnt, which takes
                ' AllowOverride as a Boolean, whereas the insert call passes it through CStr.
                FnAssignToDS(ds1, "LSTMODDT", strLogDt)
                FnAssignToDS(ds1, "LSTMODBY", strUsrID)
                strfnarr = objdal.FnsUpdInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, strerrmsg), AllowOverride)
                strerrmsg = strfnarr(1)
                strretval = strfnarr(2)

            End If

            If strfnarr(0) = "-1" Then
                strerrmsg = strfnarr(1)

            End If

            '-----Addition for single SP------------
            If strfnarr(0) = "-1" Then
                ' Second approval check. A '-1' means the change must also be staged through
                ' FnSetUnAuthorize with the dsOM XML; any other reply is turned into '-1', so a
                ' direct write still commits. A staging result of '0' appends Err009 and leads to
                ' rollback.
                strfnarr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strfnarr(0) = "-1" Then
                    strfnarr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
                    If strfnarr(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strlang, "MSG"), "")

                    End If
                Else
                    strfnarr(0) = "-1"

                End If
            End If

            ' FuncRetArr(0) mirrors what happened to the transaction: '-1' after commit, '0' after
            ' rollback.
            If strfnarr(0) = "-1" Then
                '---------
                '************************************************************************************************
                '*---------------  			STEP 6:		Commit the transaction to DB				 --------------*
                objtxn.FuncCommitTransaction(strUnqID)
                FuncRetArr(0) = "-1"

            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                FuncRetArr(0) = "0"

            End If

            ' The response is built from dsOM with every message appended along the way, so the
            ' screen sees the form as sent, not the audited copy.
            FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return FuncRetArr
        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
	End Function

	''' <summary>
	''' NC, MC and GC all go to FnInsTargetEnt, which branches on strOPRTN again; A and R go to
	''' FnApprove and FnReject. objBL receives the current schema and caption first, as it does
	''' before each key validation. Any other tag returns the array as sized.
	''' </summary>
	Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim FuncRetArr() As String
			ReDim FuncRetArr(2)
            '---- Replacing MenuID
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            If FuncRetArr(0) <> "0" Then
                '===============================================================
                If strOPRTN = "NC" Then
                    FuncRetArr = FnInsTargetEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
                    FuncRetArr = FnInsTargetEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    FuncRetArr = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    FuncRetArr = FnReject(strUnqID, XMLStr, AllowOverride)
                End If
                '===============================================================
            End If
			Return FuncRetArr
        Catch
            Throw
        End Try
	End Function

#End Region

#Region "Approve and Reject"

	''' <summary>
	''' Approves through objUnAuth.FnApprove. Status '1' returns XML for one row: column 0 holds the
	''' staged form XML and the later columns hold values to stamp. The staged form becomes dsOM, is
	''' written with those columns by FnsUpdInsTargetEnt, and then its unauth row is deleted.
	''' Statuses 2 to 5 write nothing and count as success, with messages P003, P007, P010 and P008.
	''' </summary>
	Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim msgcode, LstModDt, LstModBy As String
			Dim ds1, dsup As DataSet
			Dim dtarr As DataSet
			Dim i As Integer
			ds1 = New DataSet
			dsup = New DataSet
			Dim FuncRetArr() As String
			Dim struarr() As String
			ReDim FuncRetArr(2)
			ReDim struarr(2)
			dtarr = New DataSet
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))

			'Fetch details from unauth tbl
			struarr = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
			If struarr(0) = "1" Then
				dtarr = objTTDepr.FnXMLToDS(struarr(1), "")
				ds1 = objTTDepr.FnXMLToDS(CStr(dtarr.Tables(0).Rows(0).Item(0)), "")
				dsOM = ds1.Copy
				dsup = ds1.Copy
				' Example: with four columns in dtarr, i runs from 1 to 3 and adds columns 1, 2
				' and 3 to dsup under their own names. Column 0 is skipped because it is the
				' staged XML parsed just above.
				For i = 1 To dtarr.Tables(0).Columns.Count - 1
					FnAssignToDS(dsup, dtarr.Tables(0).Columns(i).ToString, CStr(dtarr.Tables(0).Rows(0).Item(i)))
				Next
				struarr = objdal.FnsUpdInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsup, strerrmsg), AllowOverride)
				strerrmsg = struarr(1)
				If struarr(0) = "-1" Then

					'Delete the record from unauth
					struarr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
					If struarr(0) = "-1" Then
						msgcode = "P003"
						'"P003" 'Approve Successfull
					Else
						msgcode = "Err014"
					End If
				Else
					msgcode = "Err014"
				End If
			Else
				If struarr(0) = "2" Then
					msgcode = "P003"
					struarr(0) = "-1"
				ElseIf struarr(0) = "3" Then
					msgcode = "P007"
					struarr(0) = "-1"
				ElseIf struarr(0) = "4" Then
					msgcode = "P010"
					struarr(0) = "-1"
				ElseIf struarr(0) = "5" Then
					msgcode = "P008"
					struarr(0) = "-1"
				End If
			End If

			strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, msgcode, "PROCESS", objTTDepr.FNReadResource(msgcode, strlang, "MSG"), "")

			' Commits only on '-1', which covers a full status-'1' approval and the mapped
			' statuses 2 to 5.
			If struarr(0) = "-1" Then
				FuncRetArr(0) = "-1"
				objtxn.FuncCommitTransaction(strUnqID)
			Else
				FuncRetArr(0) = "0"
				objtxn.FuncRollbackTransaction(strUnqID)
			End If

			' For status '1', dsOM is the staged form rather than the request, so the screen
			' receives the record as approved.
			FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return FuncRetArr
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' objUnAuth.FnReject answers first, and unless it returns '0' the request XML goes to
	''' FnsUpdInsTargetEnt. Example: '0' from FnReject skips the update and, not being '-1', leads
	''' to Err006 and rollback; '-1' from the update gives P004 and commit.
	''' </summary>
	Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		Try
			Dim FuncRetArr() As String
			ReDim FuncRetArr(2)
			Dim dsup As DataSet
			dsup = New DataSet
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			FuncRetArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)
			If Not (FuncRetArr(0) = "0") Then 'This is set in case no rejection is required
				'then it shouldnt calll this reyjection sp
				FuncRetArr = objdal.FnsUpdInsTargetEnt(strUnqID, Xmlstr, AllowOverride)
				strerrmsg = FuncRetArr(1)
			End If

			If FuncRetArr(0) = "-1" Then
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
				objtxn.FuncCommitTransaction(strUnqID) 'Reject the record
			Else
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strlang, "MSG"), "")
				objtxn.FuncRollbackTransaction(strUnqID)
			End If
			FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return FuncRetArr
		Catch
			Throw
		End Try
	End Function

#End Region

#Region "Set Draft"

	''' <summary>
	''' Saves the whole form, serialised from dsOM, as a draft. An empty HDU_PK_ID means no draft
	''' exists yet, so one is inserted under menu, TargetID and branch; otherwise that draft is
	''' updated. A commit gives P005; any other status gives Err004 with rollback.
	''' </summary>
	Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
		Try
			Dim FuncRetArr() As String
			Dim strXml, strKeyXpath, strDraftKeyId As String
			ReDim FuncRetArr(2)

			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strXml = objTTDepr.FnDSToXML(dsOM)
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			strDraftKeyId = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))

			With objDrafts
				If strDraftKeyId = "" Then
					FuncRetArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, OprBrID, "", strXml, strUsrID, strLogDt)
				Else
					FuncRetArr = .FnUpdateDraft(strUnqID, strDraftKeyId, "", strXml, strUsrID, strLogDt)
				End If
			End With
			If FuncRetArr(0) = "-1" Then
				objtxn.FuncCommitTransaction(strUnqID)
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strlang, "MSG"), "")
			Else
				objtxn.FuncRollbackTransaction(strUnqID)
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strlang, "MSG"), "")
			End If
			FuncRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return FuncRetArr
		Catch
			Throw
		End Try
	End Function

#End Region

#Region "View Function"

    ''' <summary>
    ''' Key validation runs only for V and M, which read the stored record; G, U and H go straight
    ''' to FnFetchHDU, which keys on HDU_PK_ID instead. Any other tag returns an array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strfnarr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            Select Case strOPRTN   '********Validating KeyField
                Case "V", "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strfnarr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                    If strfnarr(0) = "-1" Then
                        strfnarr = FnFetchRec(strUnqID, XMLStr, "false")
                    End If
                Case "G", "U", "H"
                    strfnarr = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strfnarr
        Catch
            Throw
        End Try
    End Function

	''' <summary>
	''' Loads a form from a store other than the base read. G reads the draft and U the unauth
	''' table, both by HDU_PK_ID and unpacked through FnChkRtnDS. H reads the entity with SelectEnty
	''' and adds the customer's address. Every outcome other than '-1' appends V017 and returns dsOM
	''' as it stands.
	''' </summary>
	Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
		Try
			Dim strfnarr(2) As String
			Dim stSelCntrl As String

			Dim LabelDataxpath, strFieldxpath, strSearchCriteria As String
			Dim LabelControl, TxtControl As String
			Dim strLabelxml, strTxtxml As String
			Dim i As Integer
			Dim dsdraft, dsuna As DataSet
			Dim dsdraft1, dsuna1 As DataSet
			Dim strxmltxt As String
			Dim dsFetch As DataSet
            Dim CntrlTable, CntrlDef, EntityTbl As DataTable
			Dim dstbl As System.Data.DataTable
			Dim revarr() As String
			Dim ReErrCode, BusnsDt As String

			ReDim revarr(2)
			dsFetch = New DataSet
            EntityTbl = New DataTable("EntityTbl")
            CntrlTable = New DataTable("TBLCONTROL")
            CntrlDef = New DataTable("TBLCONTROLDEF")

			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema) 'C,A,name,atos,
			'Prior to all these Transaction level is set to Readcommitted 
			strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
			strBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrId"))
			StrTargetID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			BusnsDt = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt"))
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			'+++
			stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

			'Check whether the Screen Design requires Draft Fetch
			' If the .aspx has Draft Design
			If Not strKeyID = "" Then
				If strOPRTN = "G" Then
					strfnarr = objDrafts.FnGetDraft(strUnqID, strKeyID)
					If strfnarr(0) = "-1" Then
						'----Simulating Db fetch for Draft function--------
						strfnarr = FnChkRtnDS(objTTDepr.FnXMLToDS(strfnarr(1), ""), XMLstr, strOPRTN)
						'--------------------------------------------------
					End If
				ElseIf strOPRTN = "U" Then
					strfnarr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
					If strfnarr(0) = "-1" Then
						'----Simulating Db fetch for Draft function--------
						strfnarr = FnChkRtnDS(objTTDepr.FnXMLToDS(strfnarr(1), ""), XMLstr, strOPRTN)
						'--------------------------------------------------
					End If
				ElseIf strOPRTN = "H" Then

                    ' H needs DEP_tDDCEntity, TBLCONTROL and TBLCONTROLDEF in the request;
                    ' Tables(name) returns Nothing for a missing table, and Copy then throws.
                    EntityTbl = dsOM.Tables("DEP_tDDCEntity").Copy
                    CntrlTable = dsOM.Tables("TBLCONTROL").Copy
                    CntrlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    
                    strfnarr = objdal.SelectEnty(strUnqID, StrTargetID, strBrID, strBusnsDt, strMonth, strYear)

                    If strfnarr(0) = "-1" Then

                        ' The fetched row gains an empty DBrID column and is renamed
                        ' DEP_tDDCEntity, so the response keeps the layout the screen sent.
                        dsFetch = objTTDepr.FnXMLToDS(strfnarr(1), "")
                        EntityTbl = dsFetch.Tables(0).Copy
                        EntityTbl.Columns.Add("DBrID", Type.GetType("System.String"))
                        EntityTbl.Rows(0)("DBrID") = ""
                        EntityTbl.TableName = "DEP_tDDCEntity"

                        ' The address is looked up by the CusID of the first fetched row with type
                        ' 'CUS'; a status other than '-1' leaves dsOM as the request and leads to
                        ' V017.
                        strfnarr = objAdds.FuncFetchAddDetail_H(strUnqID, CStr(EntityTbl.Rows(0)("CusID")), "CUS", "")

                        If strfnarr(0) = "-1" Then
                            dsFetch = New DataSet
                            dsFetch = objTTDepr.FnXMLToDS(strfnarr(1), "")

                            ' TBLCONTROL is rebuilt as one row with one Address column holding the
                            ' address DataSet in attribute-format XML; the request's TBLCONTROL
                            ' copy is discarded.
                            CntrlTable = New DataTable
                            CntrlTable.Columns.Add("Address", System.Type.GetType("System.String"))
                            Dim r As DataRow
                            r = CntrlTable.NewRow
                            CntrlTable.Rows.Add(r)

                            CntrlTable.Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(dsFetch)

                            CntrlTable.TableName = "TBLCONTROL"

                            dsOM = New DataSet
                            dsOM.Tables.Add(EntityTbl)
                            dsOM.Tables.Add(CntrlTable)
                            dsOM.Tables.Add(CntrlDef)
                            dsOM.DataSetName = "DETAIL"

                            ' The two flag arguments here are 'Y' and 'N', while the draft and
                            ' unauth paths through FnChkRtnDS pass 'N' and 'N'.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")

                            strfnarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                        End If

                    End If

                End If



            Else
                strfnarr(0) = "0"
                strfnarr(1) = XMLstr
            End If

            If Not strfnarr(0) = "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                strfnarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Else
            End If

            Return strfnarr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to the first table only and sets it on every row. An empty
    ''' ItmVal leaves the new column DBNull. Columns.Add throws when the table already has a column
    ''' with exactly that name, and no return value is set, so the function yields Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
		Try
			Dim i As Integer
			DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
			For i = 0 To DSet.Tables(0).Rows.Count - 1
				If ItmVal <> "" Then
					DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal
				End If
			Next 'loop datset
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' Unpacks a stored form. The first cell of dsSource's first table is itself form XML, which is
	''' parsed and becomes dsOM. HDU_PK_ID is then put back from the request, so the screen keeps
	''' the key of the store the form came from. If dsSource or its first table is empty, no element
	''' is set, and callers see Nothing rather than '-1'.
	''' </summary>
	Private Function FnChkRtnDS(ByVal dsSource As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
		Try
			Dim strfnarr(2) As String
			Dim strRecStatus(2) As String
			Dim strtmp As String
			Dim strLclKeyId As String
			Dim ds1, ds2 As DataSet
			ds2 = New DataSet
			ds1 = New DataSet
			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			strLclKeyId = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
			strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
			If dsSource.Tables.Count > 0 Then
				If dsSource.Tables(0).Rows.Count > 0 Then
					strtmp = CStr(dsSource.Tables(0).Rows(0)(0))
					dsSource = New DataSet
					dsSource = objTTDepr.FnXMLToDS(strtmp, "")
					If dsSource.Tables.Count > 0 Then
						If dsSource.Tables(0).Rows.Count > 0 Then
							dsOM = New DataSet
							dsOM = dsSource.Copy
							dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strLclKeyId 'must be assigned based on currenct state

							strfnarr(0) = "-1"

							objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
							' Branch, month, business date and year from the unpacked row, with
							' the StrTargetID left by the calling fetch, key FnFetchRecStatus. Its
							' row fills evRecModifiedStatus, evModifiedBy and evModifiedDate from
							' SendToEdit, LstModBy and LstModDt.
							strBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrId"))
							strMonth = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("Month"))
							strBusnsDt = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt"))
							strYear = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("Year"))
							strRecStatus = objdal.FnFetchRecStatus(strUnqID, StrTargetID, strBrID, strBusnsDt, strMonth, strYear)

							If strRecStatus(0) = "-1" Then
								ds2 = objTTDepr.FnXMLToDS(strRecStatus(1), "")
								objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(ds2.Tables(0).Rows(0)("SendToEdit")))
								objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(ds2.Tables(0).Rows(0)("LstModBy")))
								objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(ds2.Tables(0).Rows(0)("LstModDt")))
							End If
							strfnarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						Else
							' An inner XML with no table or no row gives '0' with the request
							' form, which FnFetchRec treats as 'no pending copy'.
							strfnarr(0) = "0"
							strfnarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						End If
					Else
						strfnarr(0) = "0"
						strfnarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					End If

				End If
			End If
			Return strfnarr
		Catch
			Throw
		End Try
	End Function

	''' <summary>
	''' For M the pending unauth copy wins: it is tried first and unpacked through FnChkRtnDS, and
	''' the base table is read with SelectEnty only if that gave '0'. V reads the base table
	''' directly. Example: M with no pending copy gets '0' from FnFetchFrmUnAuth, skips FnChkRtnDS
	''' and takes the SelectEnty path; a stored copy that unpacks to nothing also ends there.
	''' </summary>
	Private Function FnFetchRec(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
		Try
			Dim revarr(2) As String
			Dim Maps(2) As String
			Dim strRecModifiedStatus() As String
			Dim ds1, ds2 As New DataSet
            Dim reterraray(2) As String
            Dim EntityTbl, CntrlTable, CntrlDef As DataTable
            EntityTbl = New DataTable("INS_tTargetEnt")
            CntrlTable = New DataTable("TBLCONTROL")
            CntrlDef = New DataTable("TBLCONTROLDEF")
			Dim temperrcode As String
			Dim tempbrid, budt As String
            Dim tempmonth, tempyear As String

            With objdal

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema) 'C,A,name,atos,
                objtxn.FuncCreateConnection(strUnqID, strconn)

                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                ' Copies of the request's control tables are kept so the response can be
                ' reassembled around the fetched row.
                EntityTbl = dsOM.Tables("INS_tTargetEnt").Copy
                CntrlTable = dsOM.Tables("TBLCONTROL").Copy
                CntrlDef = dsOM.Tables("TBLCONTROLDEF").Copy

                '+++++++++++++++++++++++++++++++++++++++++
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                Dim strLclBrID, strLclBusnsDt, strstring As String

                ' These row values key SelectEnty and FnFetchRecStatus; the month, year and
                ' StrTargetID go into class fields that FnChkRtnDS also reads.
                strLclBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrId"))
                strScrMVal = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("TargetID"))
                strLclBusnsDt = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt"))

                strLclBrID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BrId"))
                strMonth = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("Month"))
                strLclBusnsDt = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("BusnsDt"))
                strYear = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("Year"))

                StrTargetID = CStr(dsOM.Tables("INS_tTargetEnt").Rows(0)("Targetid"))

                If strOPRTN = "M" Then
                    reterraray = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                    If reterraray(0) = "-1" Then
                        reterraray = FnChkRtnDS(objTTDepr.FnXMLToDS(reterraray(1), ""), XMLstr)
                    End If
                End If

                If (strOPRTN = "M" And reterraray(0) = "0") Or (Not strOPRTN = "M") Then
                    reterraray = objdal.SelectEnty(strUnqID, StrTargetID, strLclBrID, strLclBusnsDt, strMonth, strYear)
                    'If manual mode then only first select will happen

                    If reterraray(0) = "-1" Then

                        ' The response is the fetched row renamed INS_tTargetEnt with a DBrID
                        ' column left DBNull, plus the request's TBLCONTROL and TBLCONTROLDEF, in
                        ' a DataSet named DETAIL.
                        ds2 = objTTDepr.FnXMLToDS(reterraray(1), "")
                        EntityTbl = New DataTable
                        EntityTbl = ds2.Tables(0).Copy

                        EntityTbl.Columns.Add("DBrID", System.Type.GetType("System.String"))

                        EntityTbl.TableName = "INS_tTargetEnt"

                        dsOM = New DataSet
                        dsOM.Tables.Add(EntityTbl)
                        dsOM.Tables.Add(CntrlTable)
                        dsOM.Tables.Add(CntrlDef)
                        dsOM.DataSetName = "DETAIL"


                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")

                        reterraray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                    ' M and V also report who last changed the record and whether it was sent to
                    ' edit, through the environment values.
                    If strOPRTN = "M" Or strOPRTN = "V" Then
                        strRecModifiedStatus = objdal.FnFetchRecStatus(strUnqID, StrTargetID, strLclBrID, strLclBusnsDt, strMonth, strYear)
                        If strRecModifiedStatus(0) = "-1" Then
                            ds1 = objTTDepr.FnXMLToDS(strRecModifiedStatus(1), "")
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(ds1.Tables(0).Rows(0)("SendToEdit")))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(ds1.Tables(0).Rows(0)("LstModBy")))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(ds1.Tables(0).Rows(0)("LstModDt")))
                        End If
                    End If
                    ' Re-serialising here carries the status values into element 1 even when
                    ' SelectEnty failed and dsOM is still the request.
                    reterraray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If

                ' '-1' passes the form through; '6' gives P009; any other status gives P019.
                ' Example: a SelectEnty reply of '6' returns '0' with the P009 message on the
                ' request form.
                If reterraray(0) = "-1" Then
                    revarr(0) = "-1"
                    revarr(1) = reterraray(1)
                ElseIf reterraray(0) = "6" Then
                    revarr(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
                    revarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                Else
                    revarr(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
                    revarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If
            End With

            Return revarr

        Catch
            Throw
        End Try
    End Function
#End Region

#End Region

#Region "Unauth and Set Entity"

	''' <summary>
	''' Stages Xmlstr as the pending copy keyed by strMnuID, strScrMVal and OprBrID. For MC an
	''' existing pending copy is updated in place with ModBy and ModDt, and that status is returned
	''' as given; otherwise a new row is inserted. When _ParentMnuId is set and the parent menu has
	''' no pending row yet, a parent row with _ParentXML is inserted first, and the child only after
	''' it succeeds. Insert failures collapse to '0'.
	''' </summary>
	Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
		Try
			Dim StrLclRetVal(2) As String 
			Dim UnAutharray(2) As String 
			Dim dsup, dsunauth, dsent, dsUnAuthtmp, DsSet As DataSet


			With objUnAuth
				.FuncInitComp()
				' Example: MC with _ParentMnuId set and nothing pending gets '0' from the own
				' fetch and '0' from the parent fetch, then '-1' from the parent insert, then
				' inserts the child. A child insert not returning '-1' yields '0', and
				' FnInsTargetEnt then rolls back both inserts.
				If Oprtn = "MC" Then
					StrLclRetVal = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
					If StrLclRetVal(0) = "0" Then
						If Not _ParentMnuId = "" Then
							'Check for the Parent Menu 
							StrLclRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
							If StrLclRetVal(0) = "0" Then
								StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
								If StrLclRetVal(0) = "-1" Then
									StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
									If Not StrLclRetVal(0) = "-1" Then
										StrLclRetVal(0) = "0"
									End If
								Else
									StrLclRetVal(0) = "0"
								End If
							Else
								StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
								If Not StrLclRetVal(0) = "-1" Then
									StrLclRetVal(0) = "0"
								End If
							End If
						Else
							StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
							If Not StrLclRetVal(0) = "-1" Then
								StrLclRetVal(0) = "0"
							End If
						End If
					Else
						StrLclRetVal = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
					End If
				Else
					' Tags other than MC never look for an existing row under strMnuID; they
					' always insert, adding the parent row first only when the parent menu has
					' none pending.
					If Not _ParentMnuId = "" Then
						StrLclRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
						If StrLclRetVal(0) = "0" Then
							StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
							If StrLclRetVal(0) = "-1" Then
								StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
								If Not StrLclRetVal(0) = "-1" Then
									StrLclRetVal(0) = "0"
								End If
							Else
								StrLclRetVal(0) = "0"
							End If
						Else
							StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
							If Not StrLclRetVal(0) = "-1" Then
								StrLclRetVal(0) = "0"
							End If
						End If
					Else
						StrLclRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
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
#End Region




End Class
End Namespace
