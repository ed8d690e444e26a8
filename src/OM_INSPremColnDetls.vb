Imports TTDataAccess
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_INSUR
Imports WELNONO.BL_INSUR
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.WELNONOGEN

Partial Public Class OM_INSPremColnDetls
    ''' <summary>
    ''' Starts as an empty ERRMSG envelope. Methods pass it to FuncAppendMessage and assign the
    ''' result back, or replace it with the failure text a check returned. Either way it carries the
    ''' messages that go back inside the response XML. FnAppenMsgSet expects its closing ERRMSG tag
    ''' to be present.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private StrMsgId As String
    Private strPKID As String
    ''' <summary>
    ''' FnSetToDB copies the header values of the current request into these fields. FnInsert,
    ''' FnUpdate, FnReject and FnApprove read the fields instead of taking parameters, so they only
    ''' work after FnSetToDB has filled them. UniqueId is the key of the ObjDB connection and
    ''' transaction that those methods run in.
    ''' </summary>
    Private StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, Operation, UniqueId As String
    Private ConStr, StrLang, XMLString, ErrorFlag As String
    ''' <summary>
    ''' A String(2) has three slots, 0 to 2. Slot 0 holds "-1" for success or "0" for failure, and
    ''' slot 1 holds the response XML. The methods in this class use this convention, except where a
    ''' callee's own code (such as "6") is passed through.
    ''' </summary>
    Dim ReturnString(2) As String
    Dim ds, dsobj, dsRtn As DataSet
    ''' <summary>
    ''' FnSetToDB fills this detail dataset from the request. The save helpers read it afterwards.
    ''' Columns 1, 3, 5 and 6 of the first INS_tPremCollDet row form the record key.
    ''' </summary>
    Dim Detailds As New DataSet
    ''' <summary>
    ''' FuncGetXMLString fills these collections from the request header. FnRtnEntColValue reads
    ''' values from them by name, and FnChngEntColValues changes them before the header is
    ''' serialised back into a response.
    ''' </summary>
    Private ColnEntVar(), HeaderCol() As Collection
    ''' <summary>
    ''' FnInitPage fills this class-level array and returns it. The Case Else of FnFetchFrmDB
    ''' returns it with only slot 1 refreshed, so slot 0 there keeps whatever an earlier call on
    ''' this instance stored.
    ''' </summary>
    Private StrRet(2) As String

    ''' <summary>
    ''' strUnqID is assigned only in FnRtnListItem. FnFetchFrmDB, FnSetToDB and FnInitPage open and
    ''' close objDATxn's connection under whatever value it holds at that moment.
    ''' </summary>
    Private strTblName, strUnqID, strConn As String
    Private strOPRTN As String
    Private strLclRet(2) As String
    Private Ret(2) As String

    ''' <summary>
    ''' Every FuncGetXMLString call in the class parses against this schema, and it is copied onto
    ''' ObjBL and objDAL before they are used. It must therefore be set before any public method is
    ''' called.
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
    ''' This caption text is copied onto ObjBL or objDAL together with the schema before their
    ''' checks and lookups run.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Private _ScrXmlSchema, _ScrXmlCaption As String
    Private _XMLSchema As String
    Private dsOM As DataSet
    Private strScrMVal, strUsrID, strLogDt As String

    ''' <summary>
    ''' Loads a record for display according to the operation tag. "N" validates the key and fetches
    ''' policy details. "M" validates and shows either a pending unauthorized copy or the live row,
    ''' and "V" validates and shows the live row. "U" loads the unauthorized copy by header id. On
    ''' success slot 0 is "-1" with the record XML; on failure it is "0" with the header and a
    ''' message.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsBsy As New DataSet
        Dim dsDbBsy As New DataSet
        Dim StrScrHID, ConStr, StrScrDID As String
        Dim objBSy As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objclsBSy As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objBSyGenLcl As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim StrSvValue(2), StrSv(2) As String
        Dim StrAcct As String
        Dim StrRtvField(2), StrRtvValue(2), StrRetValue(2) As String
        Dim Ret(2), RetArray(2) As String
        Dim StrMnuId, StrCtdBy, StrCtdDt, StrBrId As String
        Dim DateStr As String
        Try
            ' The same request is parsed twice. ColnEntVar/dsRtn keeps the header used in the
            ' success responses of "N", "M" and "V". HeaderCol/ds is the working copy that gets
            ' changed and is used for error responses.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ConStr = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, ConStr)

            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' HDU_PK_ID of the control table is read for every operation, but only the "U" case
            ' uses it, to find the unauthorized record.
            StrScrHID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            DateStr = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' The connection key is menu id, user id and request date-time joined together. For
            ' example, "M1", "U7" and "T" give "M1U7T". Every BL and DAL call and the Finally
            ' block pass this same key.
            StrScrDID = StrMnuId & StrCtdBy & DateStr
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(StrScrDID, ConStr)
            objAuth.FuncInitComp()

            ' The key fields are read by position from the first detail row: 1 branch, 3 scheme, 5
            ' sub-scheme, 6 overdue process date. If the column order of the schema changes, these
            ' reads pick up the wrong fields.
            Dim BrID As String = ds.Tables("INS_tPremCollDet").Rows(0).Item(1)
            Dim SchmCode As String = ds.Tables("INS_tPremCollDet").Rows(0).Item(3)
            Dim SubSchmCode As String = ds.Tables("INS_tPremCollDet").Rows(0).Item(5)
            Dim OverDueProcessDt As String = ds.Tables("INS_tPremCollDet").Rows(0).Item(6)

            ' This pipe-joined key matches unauthorized records. For example, "B1", "S1", "T2" and
            ' "D9" give "B1|S1|T2|D9". FnDeleteFrmDB and the save helpers build it from the same
            ' four columns in the same order, so all of them must stay in step.
            StrAcct = BrID & "|" & SchmCode & "|" & SubSchmCode & "|" & OverDueProcessDt
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            Select Case strOPRTN
                Case "N"
                    ' The checks run in the order branch, scheme, sub-scheme, and the first one
                    ' that reports "0" ends the call with its message. This case passes 11, 22 and
                    ' 33 as the last argument, while "M" and "V" pass 1, 2 and 3.
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, BrID, StrErrMsg, StrLang, 11)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SchmCode, StrErrMsg, StrLang, 22)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SubSchmCode, StrErrMsg, StrLang, 33)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    ' In this case a "-1" from the business-date check stops the fetch. "M" and
                    ' "V" stop on "0" instead. FnSetToDB splits "NC" and "MC" the same way.
                    Ret = ObjBL.FnChkBusnDt(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, StrErrMsg, StrLang, strOPRTN)
                    If Ret(0) = "-1" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    ' When found, policy row columns 1 to 5 fill detail column 7 and columns 1 to
                    ' 4 of the second table. These source offsets are two lower than the ones used
                    ' after FuncGetHeadStatus in "M" and "V".
                    RetArray = objDAL.FnGetPolicyDet(StrScrDID, BrID, SchmCode, SubSchmCode)
                    If RetArray(0) = "-1" Then
                        dsDbBsy = objTTDepr.FnXMLToDS(RetArray(1), "")
                        dsDbBsy.DataSetName = "DETAIL"
                        dsDbBsy.Tables(0).TableName = "INS_tPremCollDet"
                        Dim dsClone As DataTable = ds.Tables("TBLCONTROL").Copy
                        dsDbBsy.Tables.Add(dsClone)
                        ds.Tables(0).Rows(0).Item(7) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(1)
                        ds.Tables(1).Rows(0).Item(1) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(2)
                        ds.Tables(1).Rows(0).Item(2) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(3)
                        ds.Tables(1).Rows(0).Item(3) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(4)
                        ds.Tables(1).Rows(0).Item(4) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(5)

                        Ret(0) = "-1" : Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) : Return Ret
                    Else
                        ' No policy row: message V269 is read in the user's language and appended.
                        ' Slot 0 is "0" and the response carries the unchanged header.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V269", "VALIDATION", objthedll.FNReadResource("V269", StrLang, "MSG"), "")
                        Ret(0) = "0" : Ret(1) = StrErrMsg : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                ' Modify runs the same three checks with codes 1, 2 and 3, then the date check. A
                ' "0" from the date check builds the error response and reaches the Return at the
                ' end of the case without loading anything.
                Case "M"
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, BrID, StrErrMsg, StrLang, 1)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SchmCode, StrErrMsg, StrLang, 2)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SubSchmCode, StrErrMsg, StrLang, 3)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChkBusnDt(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, StrErrMsg, StrLang, strOPRTN)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        ' Looks for a pending unauthorized copy by menu and pipe key. "6" means it
                        ' was already checked and rejected, so the fetch stops with P009 and slot
                        ' 0 left as "6". Any other non-"0" result means a copy exists and is
                        ' shown. "0" means there is none, so the live row is read.
                        Ret = objAuth.FnFetchFrmUnAuth(StrScrDID, StrMnuId, StrAcct, StrBrId)
                        If Ret(0) = "6" Then  '--Already Checked and Rejected
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang, "MSG"), "")
                            Ret(1) = StrErrMsg : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                        ElseIf Ret(0) <> "0" Then
                            ' The live row is read here only to take its SendtoEdit status for the
                            ' header. LstModBy and LstModDt are added as new columns that hold
                            ' this request's user and log date. The header therefore shows the
                            ' current user and date as modifier, not stored values.
                            RetArray = objDAL.FuncGetHeadStatus(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, False)
                            If RetArray(0) = "-1" Then  'got data
                                dsDbBsy = objthedll.FnXMLToDS(RetArray(1), "")
                                Call FnAssignToDS(dsDbBsy, "LstModBy", StrCtdBy)
                                Call FnAssignToDS(dsDbBsy, "LstModDt", StrCtdDt)
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", dsDbBsy.Tables(0).Rows(0).Item("SendtoEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", dsDbBsy.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", dsDbBsy.Tables(0).Rows(0).Item("LstModDt"))
                                dsDbBsy = Nothing
                            End If
                            ' The unauthorized result wraps the stored record as XML text in the
                            ' XmlStr column of its first row. It is parsed twice, wrapper first,
                            ' and the inner record replaces ds.
                            ds = objthedll.FnXMLToDS(Ret(1), "")
                            ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                            objclsBSy.FnReturnRecStatusEnt(StrScrDID, StrLang, StrMnuId, StrAcct, HeaderCol, strOPRTN, StrBrId, "N", "N")

                            Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            ' No pending copy, so the live row is read. Here fetched columns 3 to
                            ' 7 fill detail column 7 and second-table columns 1 to 4, and columns
                            ' 8 to 15 are copied position for position.
                            RetArray = objDAL.FuncGetHeadStatus(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, False)
                            If RetArray(0) = "-1" Then  'got data
                                dsDbBsy = objTTDepr.FnXMLToDS(RetArray(1), "")
                                dsDbBsy.DataSetName = "DETAIL"
                                dsDbBsy.Tables(0).TableName = "INS_tPremCollDet"
                                Dim dsClone As DataTable = ds.Tables("TBLCONTROL").Copy
                                dsDbBsy.Tables.Add(dsClone)
                                ds.Tables(0).Rows(0).Item(7) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(3)
                                ds.Tables(1).Rows(0).Item(1) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(4)
                                ds.Tables(1).Rows(0).Item(2) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(5)
                                ds.Tables(1).Rows(0).Item(3) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(6)
                                ds.Tables(1).Rows(0).Item(4) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(7)

                                ds.Tables(0).Rows(0).Item(8) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(8)

                                ' Columns 9 and 14 are reformatted only when longer than 22
                                ' characters. A value laid out as yyyy-mm-ddThh:mm:ss plus an
                                ' offset gives dd-mm-yyyy, taken from characters 9-10, 6-7 and
                                ' 1-4. Shorter values are copied unchanged.
                                Dim StrDat As String = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(9)
                                If Len(StrDat) > 22 Then
                                    ds.Tables(0).Rows(0).Item(9) = Mid(StrDat, 9, 2) & "-" & Mid(StrDat, 6, 2) & "-" & Mid(StrDat, 1, 4)
                                Else
                                    ds.Tables(0).Rows(0).Item(9) = StrDat
                                End If
                                ds.Tables(0).Rows(0).Item(10) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(10)
                                ds.Tables(0).Rows(0).Item(11) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(11)
                                ds.Tables(0).Rows(0).Item(12) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(12)
                                ds.Tables(0).Rows(0).Item(13) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(13)

                                StrDat = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(14)
                                If Len(StrDat) > 22 Then
                                    ds.Tables(0).Rows(0).Item(14) = Mid(StrDat, 9, 2) & "-" & Mid(StrDat, 6, 2) & "-" & Mid(StrDat, 1, 4)
                                Else
                                    ds.Tables(0).Rows(0).Item(14) = StrDat
                                End If
                                ds.Tables(0).Rows(0).Item(15) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(15)
                                Ret(0) = "-1" : Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) : Return Ret
                            Else
                                ' The live row was not found either: P019 is appended and slot 0
                                ' set to "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                                Ret(0) = "0" : Ret(1) = StrErrMsg : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                            End If
                        End If
                    End If
                    Return Ret
                ' Loads the unauthorized copy by the header id read above. "0" means none exists,
                ' and the call returns P019 with slot 0 "0". Otherwise the XmlStr wrapper is
                ' unwrapped as in modify, and slot 0 keeps the value FnGETUnAuth returned.
                Case "U"
                    Ret = objAuth.FnGETUnAuth(StrScrDID, StrScrHID)
                    If Ret(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                        Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    ds = objthedll.FnXMLToDS(Ret(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                    objclsBSy.FnReturnRecStatusEnt(StrScrDID, StrLang, StrMnuId, StrAcct, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return Ret
                ' View follows modify without the unauthorized lookup. FuncGetHeadStatus is called
                ' with True instead of False, and the same column mapping and date reformatting
                ' follow.
                Case "V"
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, BrID, StrErrMsg, StrLang, 1)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SchmCode, StrErrMsg, StrLang, 2)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If

                    Ret = ObjBL.FnChk_BrdPrdAcct(StrScrDID, SubSchmCode, StrErrMsg, StrLang, 3)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                    End If
                    Ret = ObjBL.FnChkBusnDt(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, StrErrMsg, StrLang, strOPRTN)
                    If Ret(0) = "0" Then
                        StrErrMsg = Ret(1)
                        Ret(0) = "0" : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        RetArray = objDAL.FuncGetHeadStatus(StrScrDID, BrID, SchmCode, SubSchmCode, OverDueProcessDt, True)
                        If RetArray(0) = "-1" Then  'got data
                            dsDbBsy = objTTDepr.FnXMLToDS(RetArray(1), "")
                            dsDbBsy.DataSetName = "DETAIL"
                            dsDbBsy.Tables(0).TableName = "INS_tPremCollDet"
                            Dim dsClone As DataTable = ds.Tables("TBLCONTROL").Copy
                            dsDbBsy.Tables.Add(dsClone)
                            ds.Tables(0).Rows(0).Item(7) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(3)
                            ds.Tables(1).Rows(0).Item(1) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(4)
                            ds.Tables(1).Rows(0).Item(2) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(5)
                            ds.Tables(1).Rows(0).Item(3) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(6)
                            ds.Tables(1).Rows(0).Item(4) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(7)

                            ds.Tables(0).Rows(0).Item(8) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(8)

                            ' Same date rule as in modify: longer than 22 characters becomes
                            ' dd-mm-yyyy, anything else is copied as is.
                            Dim StrDat As String = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(9)
                            If Len(StrDat) > 22 Then
                                ds.Tables(0).Rows(0).Item(9) = Mid(StrDat, 9, 2) & "-" & Mid(StrDat, 6, 2) & "-" & Mid(StrDat, 1, 4)
                            Else
                                ds.Tables(0).Rows(0).Item(9) = StrDat
                            End If

                            ds.Tables(0).Rows(0).Item(10) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(10)
                            ds.Tables(0).Rows(0).Item(11) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(11)
                            ds.Tables(0).Rows(0).Item(12) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(12)
                            ds.Tables(0).Rows(0).Item(13) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(13)

                            StrDat = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(14)
                            If Len(StrDat) > 22 Then
                                ds.Tables(0).Rows(0).Item(14) = Mid(StrDat, 9, 2) & "-" & Mid(StrDat, 6, 2) & "-" & Mid(StrDat, 1, 4)
                            Else
                                ds.Tables(0).Rows(0).Item(14) = StrDat
                            End If

                            ds.Tables(0).Rows(0).Item(15) = dsDbBsy.Tables("INS_tPremCollDet").Rows(0).Item(15)

                            Ret(0) = "-1" : Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) : Return Ret
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                            Ret(0) = "0" : Ret(1) = StrErrMsg : Ret(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg) : Return Ret
                        End If
                    End If
                    Return Ret
                ' Unknown tag: the request parsed into ColnEntVar/dsRtn is sent back, in the
                ' class-level StrRet.
                Case Else
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    Return StrRet
            End Select
        Catch Exp As Exception
            Throw
        Finally
            ' Finally runs after every Return above as well, so both connections are closed on
            ' success, on error responses and after an exception is rethrown.
            ObjDB.FuncCloseConnection(StrScrDID)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Delete records by Maker / Checker "
    ''' <summary>
    ''' Deletes a record in two steps: first its unauthorized copies for this menu and key, then the
    ''' stored row. Both steps run in one ReadCommitted transaction on a connection local to this
    ''' call. The transaction commits only when both steps report "-1" and is rolled back otherwise.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' The local ColnEntVar, and StrRet inside Try, hide the class fields of the same name.
        ' This method still writes the fields ds, strOPRTN, StrScrId, StrLang, StrErrMsg and
        ' StrMsgId.
        Dim ColnEntVar() As Collection
        Dim StrAcct, DateStr, StrMnuId, StrCtdBy, StrCtdDt, StrBrId As String
        Dim StrScrDID, ConStr As String
        Dim Objdat As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim dsClone As New DataSet
        Dim strBrCode, SchmCode, SubSchmCode, OverDueProcessDt As String
        Try
            Dim StrRet(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            DateStr = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrScrDID = StrMnuId & StrCtdBy & DateStr

            StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' Same positional key columns as INS_tPremCollDet elsewhere, read here from the first
            ' table of the parsed request.
            strBrCode = ds.Tables(0).Rows(0).Item(1)
            SchmCode = ds.Tables(0).Rows(0).Item(3)
            SubSchmCode = ds.Tables(0).Rows(0).Item(5)
            OverDueProcessDt = ds.Tables(0).Rows(0).Item(6)
            StrAcct = strBrCode + "|" + SchmCode + "|" + SubSchmCode + "|" + OverDueProcessDt

            ConStr = objBConfg.GetCnStr
            Objdat.FuncCreateConnection(StrScrDID, ConStr)
            ' Objdat is a new DAComCon, separate from ObjDB. It is keyed by StrScrDID, and both
            ' delete steps receive that key.
            Objdat.FuncBeginTransaction(StrScrDID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            objDAL.ScrXmlSchema = ScrXmlSchema
            StrRet = objAuth.FnDelUnAuthRecs(StrScrDID, StrMnuId, StrAcct, StrBrId)
            ' If the table delete does not return "-1", P019 is reported and StrRet keeps the
            ' callee's status, so the check below rolls back. A failed unauthorized delete forces
            ' slot 0 to "0" and uses its returned text as the message.
            If StrRet(0) = "-1" Then
                StrRet = objDAL.FnDelete(StrScrDID, strBrCode, SchmCode, SubSchmCode, OverDueProcessDt)
                If StrRet(0) = "-1" Then
                    StrMsgId = "P002"
                Else
                    StrMsgId = "P019"
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "Process", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Else
                StrRet(0) = "0"
                StrErrMsg = StrRet(1)
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If
            If StrRet(0) = "-1" Then
                Objdat.FuncCommitTransaction(StrScrDID)
            Else
                Objdat.FuncRollbackTransaction(StrScrDID)
            End If
            Return StrRet
        Catch Exp As Exception
            ' Exceptions roll back before being rethrown. Finally then closes the local
            ' connection.
            Objdat.FuncRollbackTransaction(StrScrDID)
            Throw
        Finally
            Objdat.FuncCloseConnection(StrScrDID)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Saves according to the tag: "NC" validates and inserts, "MC" validates and updates, "R"
    ''' rejects and "A" approves a pending change. Header and detail values go into class fields
    ''' first, because the helper methods read them. All work runs in one ReadCommitted transaction
    ''' on ObjDB under UniqueId, committed when ErrorFlag is 0 and rolled back otherwise.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        ' This local ds hides the field. The request detail lives in the class field Detailds
        ' instead.
        Dim ds As DataSet
        Dim DateStr, BrID, SchmCode, SubSchmCode, OverDueProcessDt As String
        Dim StrAcct, StrRtn As String

        Try
            ds = New DataSet
            StrRet(0) = "-1"
            StrRtn = "-1"
            ' ErrorFlag is reset for each call. Within this class only FnInsert sets it to "1".
            ErrorFlag = "0"
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            DateStr = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            BrID = Detailds.Tables(0).Rows(0).Item(1)
            SchmCode = Detailds.Tables(0).Rows(0).Item(3)
            SubSchmCode = Detailds.Tables(0).Rows(0).Item(5)
            OverDueProcessDt = Detailds.Tables(0).Rows(0).Item(6)
            StrAcct = BrID & "|" & SchmCode & "|" & SubSchmCode & "|" & OverDueProcessDt

            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' This key uses the screen id where the fetch methods use the menu id. For example,
            ' screen "S5", user "U7" and date-time "T" give "S5U7T". The helpers pass this same
            ' UniqueId to every call.
            UniqueId = StrScrId & StrCtdBy & DateStr
            ConStr = objBConfg.GetCnStr

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Default status. The "R" and "A" paths never change ReturnString, so their responses
            ' always report "-1".
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            objDATxn.FuncCreateConnection(strUnqID, ConStr)
            Select Case Operation
                Case "NC"
                    ' New entry runs the same check sequence and codes as the "N" fetch. An early
                    ' Return here skips both commit and rollback, and Finally still closes the
                    ' connections.
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BrID, StrErrMsg, StrLang, 11)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, SchmCode, StrErrMsg, StrLang, 22)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, SubSchmCode, StrErrMsg, StrLang, 33)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ' As in the "N" fetch, "-1" from the date check stops the insert, and any
                    ' other result goes ahead to FnInsert.
                    ReturnString = ObjBL.FnChkBusnDt(UniqueId, BrID, SchmCode, SubSchmCode, OverDueProcessDt, StrErrMsg, StrLang, Operation)
                    If ReturnString(0) = "-1" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(0) = "0" : ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    Else
                        FnInsert()
                        ' ErrorFlag is a String compared with the number 0, and VB converts it for
                        ' the comparison: "0" is equal and "1" is not.
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1" : StrMsgId = "P006"
                        Else
                            ReturnString(0) = "0" : StrMsgId = "E001"
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")
                    End If

                Case "MC"
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, BrID, StrErrMsg, StrLang, 1)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, SchmCode, StrErrMsg, StrLang, 2)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChk_BrdPrdAcct(UniqueId, SubSchmCode, StrErrMsg, StrLang, 3)
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    End If
                    ReturnString = ObjBL.FnChkBusnDt(UniqueId, BrID, SchmCode, SubSchmCode, OverDueProcessDt, StrErrMsg, StrLang, Operation)
                    ' "0" stops with the check's message. Only "-1" leads to the update. Any other
                    ' value falls through with no update and no message and is then committed.
                    If ReturnString(0) = "0" Then
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        ' FnUpdate never sets ErrorFlag, so a validated update always reports P001
                        ' and commits unless it throws.
                        FnUpdate()
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"
                    End If


                Case "R"
                    FnReject()
                Case "A"
                    FnApprove()
            End Select

            ' The commit decision rests only on ErrorFlag, so results that FnReject and FnApprove
            ' record in StrMsgId do not affect it.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If
            ' The response pairs HeaderCol with the request's Detailds and the messages gathered
            ' in StrErrMsg.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString

        Catch ex As Exception
            ' Exceptions roll back the ObjDB transaction before being rethrown, and Finally closes
            ' both connections.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Prepares a blank entry screen. It copies the branch and business date from the header into
    ''' the detail row and into TBLCONTROL's HdnBusnsDt. It then looks up a product id for the menu
    ''' and sets it when one is found. Slot 0 is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim dsHdr As New DataSet
        Dim dsc As DataSet
        Dim ConStr As String
        Dim StrMnuId, StrUsrId, StrLogDt, StrUnqNo As String
        Dim RetString(2) As String
        Try
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            ' A second parse without the schema fills dsHdr and ds. Only ds's TBLCONTROL is used
            ' afterwards, copied into dsc.
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsHdr, ds, StrErrMsg)

            ' dsobj must hold INS_tPremCollDet and TBLCONTROL tables with at least one row each,
            ' or these assignments throw.
            dsobj.Tables("INS_tPremCollDet").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("INS_tPremCollDet").Rows(0).Item("BusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsobj.Tables("TBLCONTROL").Rows(0).Item("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


            ConStr = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strUnqID, ConStr)
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrUnqNo = StrMnuId & StrUsrId & StrLogDt
            ObjDB.FuncCreateConnection(StrUnqNo, ConStr)
            ' On "-1" the PrdID of the first returned row replaces the request's PrdID. Any other
            ' result leaves the request value in place.
            RetString = objDAL.FnGetPrdID_HB(StrUnqNo, StrMnuId)
            If RetString(0) = "-1" Then
                dsc = objTTDepr.FnXMLToDS(RetString(1), "")
                dsc.DataSetName = "DETAIL"
                dsc.Tables(0).TableName = "INS_tPremCollDet"
                Dim dsClone As DataTable = ds.Tables("TBLCONTROL").Copy
                dsc.Tables.Add(dsClone)
                dsobj.Tables("INS_tPremCollDet").Rows(0).Item("PrdID") = dsc.Tables("INS_tPremCollDet").Rows(0).Item("PrdID")
            End If

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' StrUnqNo is the same menu + user + date-time key the connection was opened with.
            ObjDB.FuncCloseConnection(StrUnqNo)
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' '--Retrives the records from bsy
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        ' Lists items for a purpose by passing the menu id and branch id to the common DAL. It
        ' returns the resulting dataset as an XML string rather than a status array.
        Dim dsc As New DataSet
        Dim Ent_Col, EntVar As New Collection

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsc, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The key order here is user, menu, date-time, and it is stored in the field strUnqID,
            ' which later calls reuse for objDATxn.
            strUnqID = strUsrID & StrMnuId & strLogDt


            ' Ent_Col values and EntVar parameter names are paired by position: menu id goes with
            ' p_MnuID and branch id with p_BrID. Changing the order of one list without the other
            ' mismatches them.
            Ent_Col.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"), Nothing, Nothing, Nothing)
            Ent_Col.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"), Nothing, Nothing, Nothing)
            EntVar.Add("p_MnuID", Nothing, Nothing, Nothing)
            EntVar.Add("p_BrID", Nothing, Nothing, Nothing)

            objDALBSy.FuncInitComp()                                                                        ''--Common DAL
            dsc = objDALBSy.FnRtnListItem(strUnqID, strPurpose, Ent_Col, EntVar)
            Return objthedll.FnDSToXML(dsc)
        Catch Exp As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' 'Appends message script to StrXML
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, _
                                  ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        ' The result goes back through the ByRef StrXML, not a return value. With StrBtnType "YN",
        ' focus "F" and event "E", "<ERRMSG><M/></ERRMSG>" becomes
        ' "<ERRMSG><M/><MSGBOXSET><BTNTYPE>YN</BTNTYPE><DEFFOCUS>F</DEFFOCUS><DEFEVENT>E</DEFEVENT></MSGBOXSET></ERRMSG>".
        ' Replace removes every "</ERRMSG>", not only the last one. An empty StrBtnType leaves
        ' StrXML untouched.
        Try
            If StrBtnType <> "" Then
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML = StrXML & "<MSGBOXSET>" _
                    & "<BTNTYPE>" & StrBtnType & "</BTNTYPE>" _
                    & "<DEFFOCUS>" & StrDefFocus & "</DEFFOCUS>" _
                    & "<DEFEVENT>" & StrDefEvent & "</DEFEVENT>" _
                    & "</MSGBOXSET>" _
                    & "</ERRMSG>"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works on two XML strings held in TBLCONTROL of dsPend, PendingApp and ActualApp. An empty
    ''' pending value gets a placeholder Apprptn with one ApprRec. Pay instruction rows are merged
    ''' into ActualApp, or used alone when it is empty, and both strings are written back.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Dim dsPend, dsAct, dsPayInstr As New DataSet
        Dim dvAct As DataView
        Try
            Dim StrPendAppRptn, StrActAppRptn, StrResult As String
            StrPendAppRptn = dsPend.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            StrActAppRptn = dsPend.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            If StrPendAppRptn = "" Then
                StrPendAppRptn = "<Apprptn>" + "<ApprRec GLHeadName=" + Chr(34) + " OverDueAmt=" + Chr(34) + " PendAmt=" + Chr(34) + " /></Apprptn>"
            End If
            If StrActAppRptn <> "" Then
                dsAct = objthedll.FnXMLToDS(StrActAppRptn, "")
                dvAct = New DataView(dsAct.Tables(0))
                ' The filter keeps rows whose AcctID, PrdID and BrID equal the first row's AcctNo,
                ' PrdID and BrID. Pay instruction rows are added only when no row matches.
                dvAct.Table.DefaultView.RowFilter = "AcctID='" & dsPend.Tables(0).Rows(0).Item("AcctNo") & "' and PrdID='" & dsPend.Tables(0).Rows(0).Item("PrdID") & "' and BrID='" & dsPend.Tables(0).Rows(0).Item("BrID") & "'"
                If dvAct.Table.DefaultView.Count = 0 Then
                    If StrActAppRptn = "" Then
                        StrActAppRptn = StrActAppRptn + objthedll.FnXMLInAttrFrmt(dsPayInstr)
                    Else
                        ' Merge example: existing "<Apprptn><A/></Apprptn>" and new
                        ' "<Apprptn><B/></Apprptn>". Dropping the new opening tag leaves
                        ' "<B/></Apprptn>", which replaces the old closing tag and gives
                        ' "<Apprptn><A/><B/></Apprptn>".
                        StrResult = objthedll.FnXMLInAttrFrmt(dsPayInstr).Replace("<Apprptn>", "")
                        StrActAppRptn = StrActAppRptn.Replace("</Apprptn>", StrResult)
                    End If
                End If
            Else
                ' When ActualApp is empty, it is filled only if dsPayInstr has a first table with
                ' at least one row. Otherwise it stays empty.
                If dsPayInstr.Tables.Count <> 0 Then
                    If dsPayInstr.Tables(0).Rows.Count <> 0 Then
                        StrActAppRptn = objthedll.FnXMLInAttrFrmt(dsPayInstr)
                    End If
                End If
            End If
            dsPend.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = StrPendAppRptn
            dsPend.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActAppRptn
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' -- Provides facility to Insert the Task related entries to the Collection.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Chr(0), _
                                Optional ByVal yRnVisible As Char = Chr(0), _
                                Optional ByVal yRnReadOnly As Char = Chr(0), _
                                Optional ByVal yRnRowHide As Char = Chr(0), _
                                Optional ByVal yRnClearCtl As Char = Chr(0), _
                                Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one TBLOMTASK row. By default this is the last existing row, which is
        ' overwritten. With IsNewDataRow the index moves one past the end and a new row is
        ' appended; for example, 2 rows give index 2 and a third row. Chr(0) on any flag means
        ' "not given" and stores an empty string.
        Try
            Dim TblTaskrowcount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                TblTaskrowcount = TblTaskrowcount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= TblTaskrowcount Then
                    Dim dsNewRow As DataRow  ''New row
                    dsNewRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dsNewRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("CTLID") = CtlID
            If (yRnEnable <> Chr(0)) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("ENABLE") = ""
            End If
            If (yRnVisible <> Chr(0)) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("VISIBLE") = ""
            End If
            If (yRnReadOnly <> Chr(0)) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("READONLY") = ""
            End If
            If (yRnRowHide <> Chr(0)) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("ROWHIDE") = ""
            End If
            If (yRnClearCtl <> Chr(0)) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("CLEARCTL") = ""
            End If
            ' In VB a string compared with Nothing treats Nothing as "", so an empty FocusToCtlID
            ' also stores an empty string.
            If (FocusToCtlID <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(TblTaskrowcount).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' -- Provides facility to Insert the column name and value to the dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds ItmName as a new string column and sets its value in the first row of the first
        ' table, changing the caller's dataset in place. Columns.Add throws when a column of that
        ' name already exists, and Rows(0) throws on an empty table.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' When ParentMnuId is set, FnInsert also stores ParentXML as an unauthorized record under the
    ''' parent menu, if that menu has none for the record key.
    ''' </summary>
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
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


    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#Region "Call from UI Events"
    ''' <summary>
    ''' --- Calling function from UI for events
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, _
                                     ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        ' Handles UI events. Only TextChanged on TXTGLHeadId does anything: it looks up the GL
        ' head and fills GLHeadName. Every other control or event returns the request XML
        ' unchanged with "-1".
        Dim StrGL As String
        Dim dsDet As New DataSet
        Dim StrMnuId, StrCtdBy, StrCtdDt, DateStr, StrScrDID As String

        Try
            Dim StrAC(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            DateStr = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrScrDID = StrMnuId & StrCtdBy & DateStr
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(StrScrDID, strConn)
            ' objDAL needs this caption and schema before FnGetHeadDetails runs.
            objDAL.ScrXmlCaption = ScrXmlCaption  '''-------------- I M P O R T A N T --------------------------
            objDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                StrGL = ds.Tables("INS_tPremCollDet").Rows(0)("GLHeadId")
                StrAC = objDAL.FnGetHeadDetails(StrScrDID, StrGL, StrErrMsg, StrLang)
                If StrAC(0) = "-1" Then
                    dsDet = objthedll.FnXMLToDS(StrAC(1), "")
                    ds.Tables("INS_tPremCollDet").Rows(0)("GLHeadName") = dsDet.Tables(0).Rows(0)("GLHeadName")
                    StrAC(0) = "-1" : StrAC(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    ' A failed lookup with an empty GL head id still counts as success, so
                    ' clearing the field raises no message. A non-empty id that fails returns "0"
                    ' with the lookup's message.
                    If Len(StrGL) = 0 Then
                        StrAC(0) = "-1" : StrAC(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        StrAC(0) = "0" : StrErrMsg = StrAC(1) : StrAC(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                End If
            Else
                StrAC(0) = "-1" : StrAC(1) = strXmlMsg
            End If
            Return StrAC

        Catch Exp As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(StrScrDID)
        End Try
    End Function

#End Region

#Region "Insert/Update/Delete Functions"
    ''' <summary>
    ''' Inserts the request detail inside FnSetToDB's transaction and records unauthorized copies.
    ''' Callers read the outcome from ErrorFlag.
    ''' </summary>
    Public Function FnInsert() As String
        Dim StrRecStatus, StrAst_XML As String
        Dim Ret(3) As String
        Dim StrUnauth(2) As String
        Dim StrHistory, StrAcctMtch As String
        Dim RetArray(2) As String
        Try
            StrAst_XML = objthedll.FnDSToXML(Detailds)
            StrAcctMtch = Detailds.Tables("INS_tPremCollDet").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(5) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(6)
            ' FnChkApprv returning "0" takes the history flag from FnIsHistory. Any other result
            ' uses "N".
            Ret = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If Ret(0) = "0" Then
                StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrHistory = "N"
            End If

            ' "0" from the insert sets ErrorFlag to "1", so FnSetToDB reports E001 and rolls back.
            RetArray = objDAL.FnInsert(UniqueId, StrAst_XML, StrScrId, StrHistory, StrCtdBy, StrCtdDt)
            If RetArray(0) = "0" Then
                ErrorFlag = "1"
            Else
                ' The unauthorized copy is first stored under StrScrId. With a parent menu set and
                ' no parent record for the key, the parent's XML is stored first and then a copy
                ' under StrMnuId. If the parent already has one, only the StrMnuId copy is added.
                Call objAuth.FnInsertUnAuth(UniqueId, StrScrId, StrAcctMtch, StrBrId, "", StrCtdBy, StrCtdDt, StrAst_XML)
                If _ParentMnuId <> "" Then
                    StrUnauth = objAuth.FnFetchFrmUnAuth(UniqueId, _ParentMnuId, StrAcctMtch, StrBrId)
                    If StrUnauth(0) = "0" Then
                        StrUnauth = objAuth.FnInsertUnAuth(UniqueId, _ParentMnuId, StrAcctMtch, StrBrId, "", StrCtdBy, StrCtdDt, _ParentXML)
                        If StrUnauth(0) = "-1" Then
                            StrUnauth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrAcctMtch, StrBrId, "", StrCtdBy, StrCtdDt, StrAst_XML)
                            If StrUnauth(0) <> "-1" Then
                                StrRecStatus = "0"
                            End If
                        Else
                            StrRecStatus = "0"
                        End If
                    Else
                        StrUnauth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrAcctMtch, StrBrId, "", StrCtdBy, StrCtdDt, StrAst_XML)
                        If StrUnauth(0) <> "-1" Then
                            StrRecStatus = "0"
                        End If
                    End If
                Else
                    If StrUnauth(0) <> "-1" Then
                        StrRecStatus = "0"
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates the record inside FnSetToDB's transaction. The approval check decides whether the
    ''' change also goes through the unauthorized store.
    ''' </summary>
    Public Function FnUpdate() As String
        Dim StrHistory, StrAcct, StrAst_XML As String
        Dim Ret(3) As String
        Dim StrUnauth() As String
        Try
            StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrAst_XML = objthedll.FnDSToXML(Detailds)
            StrAcct = Detailds.Tables("INS_tPremCollDet").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(5) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(6)


            Ret = objAuth.FnChkApprv(UniqueId, StrMnuId)
            ' A non-"0" approval check inserts the unauthorized copy, or updates it if one exists,
            ' then writes with history "N" and final flag "Y". A "0" result writes directly with
            ' the FnIsHistory flag and final flag "N", which overrides the history flag computed
            ' above.
            If Ret(0) <> "0" Then
                StrUnauth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrAcct, StrBrId)
                If StrUnauth(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrAcct, StrBrId, "", StrCtdBy, StrCtdDt, StrAst_XML)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrAcct, StrBrId, "", StrAst_XML, StrCtdBy, StrCtdDt)
                End If
                StrHistory = "N"
                objDAL.FnUpdate(UniqueId, StrAst_XML, StrScrId, StrHistory, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                objDAL.FnUpdate(UniqueId, StrAst_XML, StrScrId, StrHistory, StrCtdBy, StrCtdDt, Operation, "N")
            End If
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects the pending change. It has no Try of its own, so exceptions reach FnSetToDB's Catch,
    ''' which rolls back. Steps run in this order: mark the rejection in the unauthorized store,
    ''' write the record with flag "R", delete the unauthorized copy.
    ''' </summary>
    Public Function FnReject() As String
        Dim StrResult(3) As String
        Dim StrHistory, StrAcctMtch As String
        StrAcctMtch = Detailds.Tables("INS_tPremCollDet").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(5) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(6)

        StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        StrResult = objAuth.FnReject(UniqueId, StrMnuId, StrAcctMtch, StrBrId)
        StrResult = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, StrHistory, StrCtdBy, StrCtdDt, Operation, "R")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrAcctMtch, StrBrId)
        ' Only the record write decides the message: P004 on "-1", E001 otherwise. The results of
        ' FnReject and FnDeleteUnAuth are not checked.
        If StrResult(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, StrLang, "MSG"), "")
    End Function

    ''' <summary>
    ''' Approves the pending change. The code returned by objAuth.FnApprove picks the message, and
    ''' on "1" the approved record is written back.
    ''' </summary>
    Public Function FnApprove() As String
        Dim StrHistory, StrResult(3) As String
        Dim StrAcctMtch As String
        Try
            StrAcctMtch = Detailds.Tables("INS_tPremCollDet").Rows(0).Item(1) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(3) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(5) + "|" + Detailds.Tables("INS_tPremCollDet").Rows(0).Item(6)


            StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrResult = objAuth.FnApprove(UniqueId, StrMnuId, StrAcctMtch, StrBrId, StrCtdBy, StrCtdDt)
            ' On "1" the result wraps the approved record. It is unwrapped twice, from column 0 of
            ' the wrapper's first row, and written with flag "N". The unauthorized copy is deleted
            ' only when that write returns "-1"; otherwise the message is E014.
            If StrResult(0) = "1" Then
                ds = objthedll.FnXMLToDS(StrResult(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                StrResult = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, StrHistory, StrCtdBy, StrCtdDt, Operation, "N")
                If StrResult(0) = "-1" Then
                    objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrAcctMtch, StrBrId)
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            Else
                ' "2" gives P003 and status "-1", "3" and "5" give P007, "4" gives P008. Any other
                ' code leaves StrMsgId as an earlier step set it.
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
        Catch Exp As Exception
            Throw
        End Try
    End Function


#End Region

    '************** COMPONENT OBJECT DECLARATION ****************************************
    ''--Varaibles Declaration 
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage                          ''--To use the public Functions of clsXMLMessage
    ''' <summary>
    ''' objDATxn and ObjDB are separate DAComCon instances. ObjDB carries the work and transactions
    ''' keyed by StrScrDID or UniqueId, while objDATxn is opened under strUnqID.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private ObjBL As New WELNONO.BL_INSUR.clsBL_INSPremColnDetls
    Private ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objDAL As New WELNONO.DAL_INSUR.clsDAL_INSPremColnDetls
    Private objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBLValdn As New clsDALBusnValidation
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

End Class
