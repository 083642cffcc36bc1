' Handles one screen's requests for an operation-by-branch profile record. It parses the screen
' XML into a shared dataset and entity collection, branches on an operation tag, and returns a
' two-slot array: slot 0 is "-1" on success and "0" on failure, and slot 1 is the rebuilt screen
' XML with messages appended. FnSetToDB and FnDeleteFrmDB open a connection and transaction keyed
' by user, menu and log date, and the confirm, approve, reject and draft methods commit or roll
' back that same key. FnFetchFrmDB opens only a connection and sends view requests through FnView
' to the draft, unauthorized or main-table readers. Most methods reparse their XML into class
' fields, so the private methods rely on the tag and IDs that a public entry point stored first.
Imports BL_SysAdmin
Imports System
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports DAL_SysAdmin
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONO.SAM.DAL
Imports WELNONO.SysAdmin_BL
Imports WELNONO.SAMCommon.DAL


Public Class OM_AppAdmin_UL_BODetails_Add
	''' <summary>
	''' Reads and changes named entity values such as evUsrId and evBrId inside ColnEntVar, and
	''' rewrites the status values after a record is loaded.
	''' </summary>
	Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
	Dim objBConfg As New CBS_Config
	''' <summary>
	''' Shared screen dataset. Each parse overwrites it, and FnChkRtnDS and FnApprove replace it
	''' with a copy of a stored record, so XML built afterwards reflects that copy rather than the
	''' request.
	''' </summary>
	Dim dsOM As DataSet
	Dim dsRes As DataSet
	Dim dsAdds As DataSet
	Dim objseq As New DAComCon_SeqCreator
	Private _ScrXmlSchema As String
	Dim objBbkConfig As New CBS_Config

	Dim objBL As New clsBL_BODetails_add
	Dim objdal As New clsDAL_BODetails_Add
	Dim ObjWELNONO As New clsWELNONO
	Dim objTDll As New StrManip
	Dim objTTDepr As New StrManip
	Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
	Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
	Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
	Dim objAdds As New DAL_Address
	Dim passval As String
	''' <summary>
	''' Entity variable collection. It is refilled by every FuncGetXMLString call and written back
	''' into every response by FuncSetXMLString.
	''' </summary>
	Dim ColnEntVar() As Collection
	Dim ds, dsreturn As DataSet
	Dim mode As String
	Dim XMLSchema As String
	Dim strerrmsg As String
	Dim ObjDalComm As New DAL_SAMCommon
	Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
	Dim strconn As String
	Dim StrRet(2) As String
	Dim strScreen, StrLclRet(2) As String
	Dim strCrtdBy, strCrtdDt As String
	Dim struniqueid, strScrMnVal As String
	Dim tranmode1 As Boolean
	''' <summary>
	''' Keeps connections and transactions under a string key. Every open, commit, rollback and
	''' close in this class passes strUnqID, so they all act on the connection opened by the current
	''' public entry point.
	''' </summary>
	Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
	Dim strtxnflag As String
	Dim strScrChangXML As String
	Dim strPKID As String
	Dim StrScrId As String
	Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
	Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

	Dim dsby As New DataSet
	Dim ds1, dssupd As New DataSet
	Dim HeaderCol() As Collection
	Dim strscreenxml As String
	Dim strMsgID As String
	Dim dsdraft, dss As New DataSet
	Dim colparam As Collection
	Dim DsSel As New DataSet
	Dim strlang As String
	Dim dsnew As New DataSet

	Private ReadOnly KeyField1 As String = "MnuId"
	Private _ScrXmlCaption As String
	Dim objDALBSy As New DAL_WELNONO.clsWELNONO
	Dim StrMsgParam As String
	Dim strCusID, strDDCNo As String
	''' <summary>
	''' Starts as "N" and becomes "Y" once a connection is created. The catch blocks in FnFetchFrmDB
	''' and FnInsBOBrchPrfleEnty only close or roll back when it is "Y".
	''' </summary>
	Dim strTxnFlg As String = "N"
	''' <summary>
	''' Record key built as OprtngBrId &amp; "|" &amp; OprtnId from the first profile row. For
	''' example, "B01" and "OP7" give "B01|OP7". It locates the record in the draft and unauthorized
	''' stores.
	''' </summary>
	Dim strKeyID, strScrMVal As String
	Dim ScrCaptnSchema As String
	''' <summary>
	''' strOPRTN is set by FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB. The private methods branch on
	''' this field rather than on a parameter, so they must run after one of those entry points.
	''' </summary>
	Dim strUsrID, strOPRTN, strMnuID, OprBrID, strLogDt, strUnqID As String
	''' <summary>
	''' When _ParentMnuId is non-empty, FnSetUnAuthorize first makes sure a pending record exists
	''' under that parent menu, using _ParentXML as its content.
	''' </summary>
	Dim _ParentMnuId As String
	Dim _ParentScrId As String
	Dim _ParentXML As String
	Dim stroprbrid As String

	''' <summary>
	''' Passed to every parse of the request XML and copied onto objBL before each key-validation
	''' call.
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
	''' Copied onto objBL together with ScrXmlSchema before validation.
	''' </summary>
	Public Property ScrXmlCaption() As String
		Get
			Return _ScrXmlCaption
		End Get
		Set(ByVal value As String)
			_ScrXmlCaption = value
		End Set
	End Property

	Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
		' Returns "-1" plus the screen XML with the logged-in branch filled in; no database work
		' is done.
		Try
			Dim StrRet(2) As String
			dsOM = New DataSet
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			' Writes evBrId into the first profile row. The table must already hold a row or the
			' indexer throws.
			dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrid") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			StrRet(0) = "-1"
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function

	''********************************for add screen************************
	Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
		' Reads the tag, user, menu, log date and language, opens a connection with a
		' ReadCommitted transaction, and hands off by tag. The called method decides on commit or
		' rollback.
		Try
			Dim StrRet(2) As String
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
			' Concatenating user, menu and log date gives the connection key; for example "U1",
			' "M9" and "X" give "U1M9X". Every later transaction call must use this same string.
			strUnqID = strUsrID & strMnuID & strLogDt
			strconn = objBConfg.GetCnStr()
			objtxn.FuncCreateConnection(strUnqID, strconn)
			objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
			strTxnFlg = "Y"
			' Tags not listed here leave StrRet with both slots unset, and this method issues no
			' commit or rollback for them.
			Select Case strOPRTN

				Case "NC", "MC", "A", "GC", "R"
					' allowoverride arrives as a String and FnConfirm takes a Boolean, so VB
					' converts it. "true" and "false" convert, while other text throws
					' InvalidCastException.
					StrRet = FnConfirm(strUnqID, XMLStr, allowoverride)
				Case "NF", "GF"
					StrRet = FnSetDraft(strUnqID, XMLStr)
			End Select
			objtxn.FuncCloseConnection(strUnqID)
			Return StrRet
		Catch ex As Exception
			Throw
		Finally
			' Runs after the Return as well, so the connection key is closed on both the success
			' path and the exception path.
			objtxn.FuncCloseConnection(strUnqID)
		End Try
	End Function

	Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
		' Saves the whole screen dataset as XML in the draft store under strScrMVal, then commits
		' or rolls back the transaction opened by FnSetToDB.
		Try
			Dim strKeyID As String
			Dim StrRet(2) As String
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			' The dataset is serialized before the draft call so the stored draft matches the
			' screen exactly as received.
			Dim strxmlMsg As String = objTTDepr.FnDSToXML(dsOM)
			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			strKeyID = CType(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
			With objDrafts
				' An empty HDU_PK_ID means no draft exists yet, so one is inserted keyed by menu,
				' strScrMVal and branch. Otherwise the existing draft with that ID is overwritten.
				If strKeyID = "" Then
					StrRet = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, OprBrID, "", strxmlMsg, strUsrID, strLogDt)
				Else
					StrRet = .FnUpdateDraft(strUnqID, strKeyID, "", strxmlMsg, strUsrID, strLogDt)
				End If
			End With
			' "-1" commits and appends message P005; any other code rolls back and appends Err004.
			If StrRet(0) = "-1" Then
				objtxn.FuncCommitTransaction(strUnqID)
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strlang, "MSG"), "")
			Else
				objtxn.FuncRollbackTransaction(strUnqID)
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strlang, "MSG"), "")
			End If
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function
	Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
		' Read-only entry point: it opens a connection but no transaction, validates the key for
		' "N", and sends view tags to FnView.
		Dim StrRet(2) As String
		Dim strCurOprtn As String
		Try
			dsOM = New DataSet
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			' The log date comes from evDateTime here, while FnSetToDB and FnDeleteFrmDB read
			' evLogDt, so the connection key is built from that value.
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
			strUnqID = strUsrID & strMnuID & strLogDt
			StrRet(0) = "-1"
			StrRet(1) = strerrmsg
			strconn = objBConfg.GetCnStr()
			objtxn.FuncCreateConnection(strUnqID, strconn)
			strTxnFlg = "Y"
			objBL.ScrXmlSchema = _ScrXmlSchema
			objBL.ScrXmlCaption = _ScrXmlCaption
			strCurOprtn = strOPRTN
			Select Case strCurOprtn

				Case "N"
					' For "N", a "-1" from key validation is returned as "0" with the validation
					' text as the message, and a "0" is returned as "-1". The connection is closed
					' before each early return. Any other code falls through with the initial "-1"
					' and strerrmsg.
					StrLclRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strerrmsg, strlang)
					If StrLclRet(0) = "-1" Then
						StrLclRet(0) = "0"
						strerrmsg = StrLclRet(1)
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						objtxn.FuncCloseConnection(strUnqID)
						Return StrLclRet
					ElseIf StrLclRet(0) = "0" Then
						StrLclRet(0) = "-1"
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						objtxn.FuncCloseConnection(strUnqID)
						Return StrLclRet
					End If
				Case "V", "U", "M", "H", "G"


					StrRet = FnView(strUnqID, XMLStr)


					' On success the reply is rebuilt from dsOM, which FnChkRtnDS may have
					' replaced with a stored copy. Any other result appends P019.
					If StrRet(0) = "-1" Then
						StrRet(0) = "-1"
						StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					Else
						StrRet(0) = "0"
						strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
						StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					End If
			End Select
			objtxn.FuncCloseConnection(strUnqID)
			Return StrRet
		Catch ex As Exception
			' The connection is closed only if it was opened before the failure; the exception is
			' then rethrown unchanged.
			If strTxnFlg = "Y" Then objtxn.FuncCloseConnection(strUnqID)
			Throw
		End Try
	End Function

	Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
		' "M" and "V" run key validation and load the record through FnFetchDDCDetl only when
		' validation returns "-1". Otherwise the validation result is returned as it is. "U", "G"
		' and "H" go to FnFetchHDU.
		Try
			Dim strCurOprtn As String
			Dim StrRet(2) As String
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

			strCurOprtn = strOPRTN
			Select Case strCurOprtn

				Case "M", "V"
					objBL.ScrXmlSchema = _ScrXmlSchema
					objBL.ScrXmlCaption = _ScrXmlCaption
					StrRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strerrmsg, strlang)
					If StrRet(0) = "-1" Then
						StrRet = FnFetchDDCDetl(strUnqID, XMLStr, "false")
					End If
				Case "U", "G", "H"

					StrRet = FnFetchHDU(strUnqID, XMLStr)


			End Select
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function

	Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
		Dim StrRet(2) As String
		' Loads a draft ("G"), a pending unauthorized record ("U") or only the record status ("H")
		' for the key in HDU_PK_ID.
		Try
			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			strKeyID = CType(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
			Dim stroperbrnch As String
			Dim stroprtntID As String
			stroperbrnch = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId")
			stroprtntID = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			' stroprbrid is set here because FnChkRtnDS reads it when filling the record status
			' entities.
			stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			strPKID = CType(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
			' An empty key skips all lookups: slot 0 becomes "0" and slot 1 the original XML, and
			' the block below then appends V017 and rebuilds the XML.
			If strKeyID <> "" Then
				If strOPRTN = "G" Then
					' Both the draft and the unauthorized lookups return XML whose first cell
					' holds the saved screen; FnChkRtnDS unpacks it into dsOM.
					StrRet = objDrafts.FnGetDraft(strUnqID, strKeyID)
					If StrRet(0) = "-1" Then
						StrRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRet(1), ""), XMLstr, strOPRTN)
					End If
				ElseIf strOPRTN = "U" Then
					StrRet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
					If StrRet(0) = "-1" Then
						StrRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRet(1), ""), XMLstr, strOPRTN)
					End If
				ElseIf strOPRTN = "H" Then
					Dim dth As New DataTable
					' Slot 0 is set to "-1" just before the test, so the else branch is not taken.
					' "H" fills the status entities for strScrMVal and returns "-1".
					StrRet(0) = "-1"
					If StrRet(0) = "-1" Then
						ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
																 strMnuID, _
																strScrMVal, _
																ColnEntVar, strOPRTN, _
																  stroperbrnch, "N", _
																  "N")
						StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						StrRet(0) = "-1"
					Else
						StrRet(0) = "0"
						StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					End If
				End If
			Else
				StrRet(0) = "0"
				StrRet(1) = XMLstr
			End If

			' Any outcome other than "-1", including an empty key or a failed lookup, appends V017
			' and rebuilds the reply from the current dsOM.
			If StrRet(0) <> "-1" Then
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
				StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			End If
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function
	Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
		' DS holds a stored payload whose first cell (table 0, row 0, column 0) is the XML of a
		' saved screen dataset. That dataset becomes dsOM, the request key is restored, and the
		' status entities are refreshed.
		Try
			Dim StrRet(2) As String
			Dim StrLclRet(2) As String
			Dim strKeyID As String
			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			' The request's key is read before dsOM is replaced so it can be written back into the
			' stored copy further down.
			strKeyID = CType(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")

			' If DS has no tables or no rows, nothing is assigned and both slots of the returned
			' array stay unset.
			If DS.Tables.Count > 0 Then
				If DS.Tables(0).Rows.Count > 0 Then
					Dim strxmlMsg As String = CType(DS.Tables(0).Rows(0)(0), String)
					DS = New DataSet
					DS = objTTDepr.FnXMLToDS(strxmlMsg, "")
					If DS.Tables.Count > 0 Then
						If DS.Tables(0).Rows.Count > 0 Then
							dsOM = New DataSet
							' From here on dsOM is the stored copy, so the profile IDs and the
							' reply XML come from the saved record, not the request.
							dsOM = DS.Copy


							dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
							StrRet(0) = "-1"
							objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, _
																 strMnuID, _
																strScrMVal, _
																ColnEntVar, strOPRTN, _
																  stroprbrid, "N", _
																  "N")
							' Fetches the main record's status by branch and operation IDs. On
							' "-1", its first row's SendToEdit, LstModBy and LstModDt are copied
							' into the entity values.
							StrLclRet = objdal.FnFetchRecStatus(strUnqID, dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId"), dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId"))

							If StrLclRet(0) = "-1" Then
								ds = New DataSet
								ds = objTTDepr.FnXMLToDS(StrLclRet(1), "")
								objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
								objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
								objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
							End If
							StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						Else
							StrRet(0) = "0"
							StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
						End If
					Else
						StrRet(0) = "0"
						StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					End If
				End If
			End If

			Return StrRet
		Catch
			Throw
		End Try
	End Function
	Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

		' Returns a plain XML string rather than the two-slot array. The list rows come from
		' objDALBSy for the given purpose, filtered by menu and branch.
		Try
			dsOM = New DataSet
			Dim cln_entvarcol As New Collection
			Dim cln_paramvar As New Collection
			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
			strUnqID = strUsrID & strMnuID & strLogDt
			' Values and parameter names are added in matching order: menu ID with p_MnuID, then
			' branch ID with p_BrID.
			cln_entvarcol.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
			cln_entvarcol.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))

			cln_paramvar.Add("p_MnuID")
			cln_paramvar.Add("p_BrID")
			' FuncInitComp is called on objDALBSy before the list query.
			objDALBSy.FuncInitComp()
			dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, cln_entvarcol, cln_paramvar)
			Return objTTDepr.FnDSToXML(dsOM)
		Catch ex As Exception
			Throw
		End Try

	End Function

	Private Function FnFetchDDCDetl(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
		' For "M" it first looks for a pending unauthorized version of the record. If there is
		' none, or for any other tag, it reads the main record and its ITEMDET detail rows into
		' the grid column of TBLCONTROL.
		Dim StrRet(2) As String
		Dim DSdetail As New DataSet
		Dim strmcrbrid, stroprtnbrid, StrLclRet(2) As String
		Try
			objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
			Dim stroperbrnch As String
			Dim stroprtntID As String
			stroperbrnch = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId")
			stroprtntID = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			strmcrbrid = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId")
			stroprtnbrid = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			' The unauthorized store is searched by menu, "branch|operation" key and logged-in
			' branch. A hit is unpacked by FnChkRtnDS, which replaces dsOM.
			If strOPRTN = "M" Then
				strScrMVal = stroperbrnch & "|" & stroprtntID
				StrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)


				If StrRet(0) = "-1" Then StrRet = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRet(1), ""), XMLstr)
			End If
			' VB evaluates And before Or, so this reads (tag M and no unauthorized hit) or tag not
			' M. An "M" whose unauthorized record loaded with "-1" skips the main fetch.
			If strOPRTN = "M" And StrRet(0) = "0" Or strOPRTN <> "M" Then

				StrRet = objdal.FnsDEPSelDDCEnty(strUnqID, strOPRTN, stroprtntID, stroperbrnch, 0)


				Dim dscity As New DataSet
				Dim dsstate As New DataSet
				Dim dtstate As New DataTable
				' Only a "-1" lands here and loads ITEMDET into the grid XML.
				If StrRet(0) = "-1" Then
					DSdetail = objTTDepr.FnXMLToDS(StrRet(1), "")
					dtstate = DSdetail.Tables("ITEMDET").Copy
					dsstate.Tables.Add(dtstate)
					' The ITEMDET rows are converted to attribute-format XML and stored in the
					' grid column, so the screen receives the details inside its control table.
					dsOM.Tables("TBLCONTROL").Rows(0)("BoBrchProfileDetls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(DSdetail)

					objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, _
																 strMnuID, _
																strScrMVal, _
																ColnEntVar, strOPRTN, _
																  stroprbrid, "Y", _
																  "N")

				ElseIf StrRet(0) = "6" Then
					' Code "6" from the main fetch returns "0" with P009 appended.
					StrLclRet(0) = "0"
					strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
					StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					Return StrLclRet
				Else
					' Other failure codes append P019 but return the fetch result array unchanged.
					StrLclRet(0) = "0"
					strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
					Return StrRet
				End If
				' For "M" and "V" the status entities are refreshed. The reply is then built from
				' dsstate, which holds only the ITEMDET copy, and the method always returns "-1"
				' here.
				If strOPRTN = "M" Or strOPRTN = "V" Then
					StrRet = objdal.FnFetchRecStatus(strUnqID, strmcrbrid, stroprtnbrid)
					If StrRet(0) = "-1" Then
						Dim ds As New DataSet
						ds = objTTDepr.FnXMLToDS(StrRet(1), "")
						objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
						objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
						objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))

					End If

					StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsstate, strerrmsg)
					StrRet(0) = "-1"
					Return StrRet
				End If
			End If
			' Reached for tags other than M and V after a successful fetch, or for "M" when the
			' record came from the unauthorized store. "6" appends P009 and other non-"-1" codes
			' append P019 to strerrmsg.
			If StrRet(0) = "-1" Then
				StrLclRet(0) = "-1"
				StrLclRet(1) = StrRet(1)
			ElseIf StrRet(0) = "6" Then
				StrLclRet(0) = "0"
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
				StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)


			Else
				StrLclRet(0) = "0"
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
				StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			End If
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function


	Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
		' Removes pending unauthorized records for the key, then deletes the main record, all
		' inside one transaction that is rolled back if the main delete fails or an exception
		' occurs.
		Dim StrRet(2) As String
		Try
			Dim stroperid, strOprBrnch As String

			objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
			strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
			strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
			strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
			strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

			strconn = objBConfg.GetCnStr()
			strUnqID = strUsrID & strMnuID & strLogDt

			objtxn.FuncCreateConnection(strUnqID, strconn)
			objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
			strTxnFlg = "Y"
			objBL.ScrXmlSchema = _ScrXmlSchema
			objBL.ScrXmlCaption = _ScrXmlCaption

			' Runs key validation with objBL. Its result is replaced by the unauthorized delete
			' below.
			StrRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strerrmsg, strlang)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			stroperid = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			strOprBrnch = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId")
			objBL.ScrXmlSchema = _ScrXmlSchema
			objBL.ScrXmlCaption = _ScrXmlCaption
			' Pending records are removed first so no unapproved change remains for a record that
			' no longer exists. The main delete runs only if this returns "-1".
			StrRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
			If StrRet(0) = "-1" Then
				StrRet = objdal.FnDelete(strUnqID, stroperid, strOprBrnch)
				' A failed main delete rolls back, uses the delete's text as the message, and
				' returns "0". The Finally block still closes the connection.
				If StrRet(0) <> "-1" Then
					StrRet(0) = "0"
					strerrmsg = StrRet(1)
					StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
					objtxn.FuncRollbackTransaction(strUnqID)
					Return StrRet
				End If
				StrRet(0) = "-1"
				' The P002 text is read through objTDll, another StrManip instance.
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
				StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Else
				' A failed unauthorized delete returns "0" with its own text as the message.
				StrRet(0) = "0"
				strerrmsg = StrRet(1)
				StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			End If
			' The commit runs on both branches; a failed main delete or an exception reaches the rollback.
			objtxn.FuncCommitTransaction(strUnqID)

			Return StrRet

		Catch ex As Exception
			' Any exception rolls back the transaction before it is rethrown; the Finally block
			' then closes the connection.
			objtxn.FuncRollbackTransaction(strUnqID)
			Throw
		Finally
			objtxn.FuncCloseConnection(strUnqID)
		End Try


	End Function

	''' <summary>
	''' Declared without a return type, so it returns Object holding the array. It stamps the branch
	''' and operation ID from the entity values into the first rows of SAM_tBrMst and
	''' SAM_tBusnsOprtnMst, regardless of which control or event is named.
	''' </summary>
	Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
		Dim StrRet(2) As String
		objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

		dsOM.Tables("SAM_tBrMst").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
		dsOM.Tables("SAM_tBusnsOprtnMst").Rows(0)("oprtnId") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evoprtnId")

		StrRet(0) = "-1"
		StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
		Return StrRet
	End Function

#Region "Confirm"

	Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
		' Does not reparse the XML; it relies on strOPRTN set by FnSetToDB. "NC", "MC" and "GC" go
		' to FnInsBOBrchPrfleEnty, "A" to FnApprove and "R" to FnReject.
		Try
			Dim StrRet(2) As String
			objBL.ScrXmlSchema = _ScrXmlSchema
			objBL.ScrXmlCaption = _ScrXmlCaption
			If StrRet(0) = "0" Then
			ElseIf strOPRTN = "NC" Then
				StrRet(0) = "-1"
				StrRet = FnInsBOBrchPrfleEnty(strUnqID, XMLStr, AllowOverride)
			ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
				StrRet = FnInsBOBrchPrfleEnty(strUnqID, XMLStr, AllowOverride)
			ElseIf strOPRTN = "A" Then
				StrRet = FnApprove(strUnqID, XMLStr, AllowOverride)
			ElseIf strOPRTN = "R" Then
				StrRet = FnReject(strUnqID, XMLStr, AllowOverride)
			End If
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function
	Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		' Asks the unauthorized store to approve the pending record. On code "1" it writes the
		' stored record plus approval columns to the main table, then removes the pending entry.
		Try
			Dim strMsgID As String
			Dim StrRet(2) As String
			Dim StrLclRet(2) As String
			Dim intI As Integer
			Dim dtsearch, dtHDU, dsXML, ds As DataSet
			ds = New DataSet
			dsXML = New DataSet
			dtsearch = New DataSet
			dtHDU = New DataSet
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			With objUnAuth
				' Result codes seen here: "1" means a record to apply, and "2" to "5" each map to
				' a message code and count as success.
				StrLclRet = .FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
				If StrLclRet(0) = "1" Then
					dsXML = objTTDepr.FnXMLToDS(StrLclRet(1), "")
					' The first cell of the returned table is the XML of the stored screen
					' dataset; it becomes both dsOM and dtHDU.
					ds = objTTDepr.FnXMLToDS(dsXML.Tables(0).Rows(0)(0), "")
					dsOM = ds.Copy
					dtHDU = ds.Copy
					Me.FnAssignToDS(dtHDU, "APPRVDBY", strUsrID)
					Me.FnAssignToDS(dtHDU, "APPRVDDT", strLogDt)
					' Copies every column after the first as a new column with its row value. For
					' example, columns (Xml, A, B) add columns A and B to dtHDU's first table.
					For intI = 1 To dsXML.Tables(0).Columns.Count - 1
						Me.FnAssignToDS(dtHDU, dsXML.Tables(0).Columns(intI).ToString, CStr(dsXML.Tables(0).Rows(0)(intI)))
					Next

					' The main record is updated from dtHDU. Its message text replaces strerrmsg
					' before the result is checked.
					StrLclRet = objdal.FnsUpdBOProfEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dtHDU, strerrmsg), AllowOverride)

					strerrmsg = StrLclRet(1)

					If StrLclRet(0) = "-1" Then
						' The pending entry is deleted only after the main update succeeds. The
						' result is P003 on success, or Err014 if either step fails.
						StrLclRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
						If StrLclRet(0) = "-1" Then
							strMsgID = "P003"
						Else
							strMsgID = "Err014"
						End If
					Else
						strMsgID = "Err014"
					End If
				ElseIf StrLclRet(0) = "2" Then
					strMsgID = "P003"
					StrLclRet(0) = "-1"
				ElseIf StrLclRet(0) = "3" Then
					strMsgID = "P007"
					StrLclRet(0) = "-1"
				ElseIf StrLclRet(0) = "4" Then
					strMsgID = "P010"
					StrLclRet(0) = "-1"
				ElseIf StrLclRet(0) = "5" Then
					strMsgID = "P008"
					StrLclRet(0) = "-1"
				End If
			End With
			strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strlang, "MSG"), "")
			' A "-1" commits the transaction opened by FnSetToDB; anything else rolls it back. The
			' reply is built from dsOM, the stored copy when code "1" was returned.
			If StrLclRet(0) = "-1" Then
				StrRet(0) = "-1"
				objtxn.FuncCommitTransaction(strUnqID)
			Else
				StrRet(0) = "0"
				objtxn.FuncRollbackTransaction(strUnqID)
			End If
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function
	Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		' Rejects the pending record. When the reject result is not "0", the main record is
		' updated from the incoming XML as is, and that update decides commit (P004) or rollback
		' (Err006).
		Try
			Dim StrRet(2) As String
			Dim dsadd As New DataSet
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")
			StrRet = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)
			If StrRet(0) <> "0" Then
				StrRet = objdal.FnsUpdBOProfEnty(strUnqID, Xmlstr, AllowOverride)
				strerrmsg = StrRet(1)
			End If
			If StrRet(0) = "-1" Then
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
				objtxn.FuncCommitTransaction(strUnqID)
			Else
				strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strlang, "MSG"), "")
				objtxn.FuncRollbackTransaction(strUnqID)
			End If
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return StrRet
		Catch ex As Exception
			Throw
		End Try
	End Function
	Private Function FnInsBOBrchPrfleEnty(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
		' Writes a new record ("NC", "GC") or an update ("MC") with audit columns. On success it
		' either files a pending unauthorized copy or leaves the record as written, depending on
		' FnChkApprv.
		Try
			Dim struniqueid As String
			Dim StrRet(2) As String
			Dim StrLclRet(2), StrHduRet(2) As String
			Dim dsUD As New DataSet
			Dim dsHD As New DataSet
			objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
			OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
			strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

			strScrMVal = dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtngBrId") + "|"
			strScrMVal = strScrMVal + dsOM.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)("OprtnId")

			strKeyID = CType(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
			' Audit columns go on a copy, so dsOM keeps the screen as sent; dsOM is what gets
			' stored as pending and returned.
			dsHD = dsOM.Copy  'To Change Details
			If strOPRTN = "NC" Or strOPRTN = "GC" Then
				StrHduRet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
				' When FnChkApprv gives "0", LSTAPPRVDBY is "Auto" and REJECT is "N". Otherwise
				' LSTAPPRVDBY, LSTAPPRVDDT and REJECT are added but left DBNull, because
				' FnAssignToDS skips empty values.
				If StrHduRet(0) = "0" Then
					Me.FnAssignToDS(dsHD, "LSTAPPRVDBY", "Auto")
					Me.FnAssignToDS(dsHD, "LSTAPPRVDDT", strLogDt)
					Me.FnAssignToDS(dsHD, "APPROVE", "N")
					Me.FnAssignToDS(dsHD, "DELETED", "N")
					Me.FnAssignToDS(dsHD, "REJECT", "N")
					Me.FnAssignToDS(dsHD, "SENDTOEDIT", "Y")
					Me.FnAssignToDS(dsHD, "RVERSION", strLogDt)
					Me.FnAssignToDS(dsHD, "LSTMODBY", strUsrID)
					Me.FnAssignToDS(dsHD, "LSTMODDT", strLogDt)

					Me.FnAssignToDS(dsHD, "APPRVDBY", strUsrID)
					Me.FnAssignToDS(dsHD, "APPRVDDT", strLogDt)
				Else
					Me.FnAssignToDS(dsHD, "LSTAPPRVDBY", "")
					Me.FnAssignToDS(dsHD, "LSTAPPRVDDT", "")
					Me.FnAssignToDS(dsHD, "APPROVE", "N")
					Me.FnAssignToDS(dsHD, "DELETED", "N")
					Me.FnAssignToDS(dsHD, "REJECT", "")
					Me.FnAssignToDS(dsHD, "SENDTOEDIT", "Y")
					Me.FnAssignToDS(dsHD, "RVERSION", strLogDt)
					Me.FnAssignToDS(dsHD, "LSTMODBY", strUsrID)
					Me.FnAssignToDS(dsHD, "LSTMODDT", strLogDt)
					Me.FnAssignToDS(dsHD, "APPRVDBY", strUsrID)
					Me.FnAssignToDS(dsHD, "APPRVDDT", strLogDt)
				End If
				Me.FnAssignToDS(dsHD, "CRTDBY", strUsrID)
				Me.FnAssignToDS(dsHD, "CRTDDT", strLogDt)
				StrLclRet = objdal.FnsBOProfCEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsHD, strerrmsg), AllowOverride)
				strerrmsg = StrLclRet(1)
				' Slot 2 of the insert result carries the generated unique ID.
				struniqueid = StrLclRet(2)                      'Get Unique Id value

				' After a successful "GC" insert, the draft with this key is deleted. A "0"
				' appends Err007 and leaves slot 0 at "0", which leads to rollback.
				If strOPRTN = "GC" And StrLclRet(0) = "-1" Then
					StrLclRet = objDrafts.FnDeleteDraft(strUnqID, strKeyID)

					If StrLclRet(0) = "0" Then

						strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strlang, "MSG"), "")
					Else
						StrLclRet(1) = strerrmsg
					End If
				End If

			ElseIf strOPRTN = "MC" Then
				' "MC" only stamps who last modified the record and when, then updates the main
				' record.
				Me.FnAssignToDS(dsHD, "LSTMODDT", strLogDt)
				Me.FnAssignToDS(dsHD, "LSTMODBY", strUsrID)

				StrLclRet = objdal.FnsUpdBOProfEnty(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsHD, strerrmsg), AllowOverride)

				strerrmsg = StrLclRet(1)
				struniqueid = StrLclRet(2)
			End If
			If StrLclRet(0) = "-1" Then
				strerrmsg = StrLclRet(1)
			End If
			If StrLclRet(0) = "-1" Then
				' FnChkApprv is checked again after the write. "-1" files a pending copy through
				' FnSetUnAuthorize, appending Err009 on failure. Any other code is treated as
				' success with nothing pending.
				StrLclRet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
				If StrLclRet(0) = "-1" Then
					StrLclRet = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
					If StrLclRet(0) = "0" Then
						strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strlang, "MSG"), "")

					End If
				Else
					StrLclRet(0) = "-1"
				End If
			End If
			If StrLclRet(0) = "-1" Then
				' The transaction is committed only when every step kept slot 0 at "-1"; otherwise
				' it is rolled back and slot 0 of the reply becomes "0".
				objtxn.FuncCommitTransaction(strUnqID)
				StrRet(0) = "-1"
			Else
				objtxn.FuncRollbackTransaction(strUnqID)
				StrRet(0) = "0"
			End If
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
			Return StrRet
		Catch ex As Exception
			' Rolls back and closes only if a connection was opened, then rethrows the exception.
			If strTxnFlg = "Y" Then
				objtxn.FuncRollbackTransaction(strUnqID)
				objtxn.FuncCloseConnection(strUnqID)
			End If
			Throw
		Finally
			' Closes the connection here as well, so a later close in FnSetToDB finds this key
			' already closed.
			objtxn.FuncCloseConnection(strUnqID)
		End Try
	End Function
#End Region
#Region "objComp"
	Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
		' Adds ItmName as a string column to table 0 and writes ItmVal into every row. An empty
		' ItmVal leaves the column DBNull. A name already present in the table makes Columns.Add
		' throw DuplicateNameException.
		Try
			Dim i As Integer
			DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
			For i = 0 To DSet.Tables(0).Rows.Count - 1
				If ItmVal <> "" Then DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
			Next
		Catch
			Throw
		End Try
	End Function
	Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
		' Asks the sequence creator for the next value and parses its XML reply. When the first
		' row's Changed is not "0" it returns Value; otherwise it returns strCurVal unchanged.
		Try
			Dim strOutDs As String
			Dim dsNextVal As New DataSet
			Dim dsTmp As New DataSet
			strOutDs = objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID)
			dsTmp = objTTDepr.FnXMLToDS(strOutDs, "")
			If dsTmp.Tables(0).Rows(0)("Changed") <> "0" Then
				FnSetID = CStr(dsTmp.Tables(0).Rows(0)("Value"))
			Else
				FnSetID = strCurVal
			End If
		Catch
			Throw
		End Try
	End Function

	Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
		' Files the screen XML in the unauthorized store under strMnuID and strScrMVal. Any result
		' other than "-1" from an insert is normalized to "0" so the caller rolls back.
		Try
			Dim StrLclRet(2) As String
			With objUnAuth
				.FuncInitComp()
				' For "MC", an existing pending record for this menu and key is updated in place
				' with the new XML and modifier. Only when none is found ("0") is a new one
				' inserted.
				If Oprtn = "MC" Then
					StrLclRet = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
					If StrLclRet(0) = "0" Then
						' With a parent menu set, a pending parent record is created from
						' _ParentXML if none exists. The child is inserted only after that
						' succeeds, and a failed parent insert yields "0".
						If _ParentMnuId <> "" Then
							StrLclRet = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
							If StrLclRet(0) = "0" Then
								StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
								If StrLclRet(0) = "-1" Then
									StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, strScrMVal)
									If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
								Else
									StrLclRet(0) = "0"
								End If

							Else
								StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
								If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
							End If
						Else
							StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
							If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
						End If
					Else
						StrLclRet = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
					End If

				Else
					' The same parent-first order is used for non-"MC" tags, with the screen XML
					' stored for the child record.
					If _ParentMnuId <> "" Then
						StrLclRet = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

						If StrLclRet(0) = "0" Then
							StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
							If StrLclRet(0) = "-1" Then
								StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
								If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
							Else
								StrLclRet(0) = "0"
							End If
						Else
							StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
							If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
						End If
					Else
						StrLclRet = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", strUsrID, strLogDt, Xmlstr)
						If StrLclRet(0) <> "-1" Then StrLclRet(0) = "0"
					End If
				End If
			End With
			Return StrLclRet
		Catch
			Throw
		End Try
	End Function

#End Region


End Class
