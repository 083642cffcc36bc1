' Serves one screen's user records through XML messages. Each public entry point parses the
' incoming XML into the shared ColnEntVar collection and ds DataSet, reads context values (menu,
' screen, user, login date, branch, language, operation tag) from the collection, does the work
' through the BL, DAL, draft and unauthorized-record components, and turns the collection plus a
' DataSet back into XML. Replies are string arrays whose slot 0 is a status and slot 1 the reply
' XML. A key made by joining menu id, user id and login date is passed to every connection,
' transaction and data call so they share one connection. Most working variables are class fields
' that each call overwrites, so calls on one instance should not overlap.
Imports System
Imports System.Xml
Imports WELNONOFRW.FRW.TTEntity.ent_collection
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONO.SAM.BL.BL_ForceLogout
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONO.SAM.DAL.clsDAL_ForceLogout
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.frw

Namespace SAM.OM
	Public Class OM_ForceLogout

		Private ReadOnly ServerName As Object = "WinNT://" + System.Environment.MachineName + ",computer"
		Dim ObjDALComm As New WELNONO.SAM.DAL.ClsCommon
		Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
		Dim objBL As New WELNONO.SAM.BL.clsBL_UserAdministration
		Dim objdal As New WELNONO.SAM.DAL.clsDAL_ForceLogout
		Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
		Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
		Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
		Private objXMLMsg As WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
		Private objSys As WELNONOFRW.FRW.TTDeveloper.StrManip = New WELNONOFRW.FRW.TTDeveloper.StrManip
		Dim passval As String
		''' <summary>
		''' Entity-variable collections filled from the incoming message by FuncGetXMLString; every
		''' later FnRtnEntColValue and FnChngEntColValues call reads or changes this set before it
		''' is written back out.
		''' </summary>
		Dim ColnEntVar() As Collection
		Dim ds As DataSet
		Dim dsreturn As DataSet
		Dim mode As String
		Dim Dsparam As New DataSet
		Dim Returnval As String
		Dim strFetch As String
		Dim strerrmsg As String
		Dim _ScrXmlSchema As String

		Dim strconn As String
		''' <summary>
		''' Column in the first table that holds the user key used by FnDeleteFrmDB.
		''' </summary>
		Private ReadOnly KeyField1 As String = "UsrID"
		''' <summary>
		''' VB upper bound 2 gives three slots; callers use only 0 (status) and 1 (message or reply
		''' XML).
		''' </summary>
		Dim StrRet(2) As String
		Dim strScreen As String
		Dim strscrId As String
		''' <summary>
		''' Often replaced by arrays returned from callees, so its length then depends on the
		''' callee.
		''' </summary>
		Dim StrLclRet(2) As String
		Dim strCrtdBy As String
		Dim strCrtdDt As String
		Dim struniqueid As String
		Dim strScrMnVal As String
		Dim tranmode1, tranmode2 As Boolean
		Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
		Dim strtxnflag As String
		Dim strScrChangXML As String
		Dim strPKID As String
		Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
		Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
		Dim dsby As New DataSet
		Dim ds1 As New DataSet
		Dim dssupd As New DataSet
		Dim strscreenxml As String
		Dim strMsgID As String
		Dim dsdraft As New DataSet
		Dim dss As New DataSet
		Dim dssnew As New DataSet
		Dim colparam As Collection
		Dim DsSel As New DataSet
		Dim strlang As String

		Dim dsnew As New DataSet
		Dim dt As New DataTable
		Dim objadd As New DAL_Address
		Dim ObjComm As New WELNONO.SAM.DAL.ClsCommon
		Dim ObjADS As New WELNONOFRW.FRW.TTDirectoryServices.TTDirectoryServicesComponent

		Public Property ScrXmlCaption As String
		Public Property ScrXmlSchema() As String
			Get
				Return _ScrXmlSchema
			End Get
			Set(ByVal Value As String)
				_ScrXmlSchema = Value
			End Set
		End Property

		''' <summary>
		''' Copies the branch from evBrId into OprBrID of the TBLCONTROL table before echoing the
		''' message back with status "-1"; that table must exist with at least one row or the
		''' assignment throws.
		''' </summary>
		Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
			Try
				Dim ds As New DataSet
				Dim strControlValue As String
				Dim strCallFrmUI(2) As String
				ds.DataSetName = "DETAIL"
				objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
				strControlValue = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
				ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = strControlValue
				strCallFrmUI(0) = "-1"

				strCallFrmUI(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
				Return strCallFrmUI
			Catch

				Throw
			End Try

		End Function


		''' <summary>
		''' Only operation tag "E" does any work; for any other tag the function reaches its end and
		''' returns Nothing.
		''' </summary>
		Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
			Dim objBL As New WELNONO.SAM.BL.BL_ForceLogout

			Try
				objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
				strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
				strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
				strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
				strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

				Dim strControlValue As String
				strControlValue = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

				strconn = objBbkConfig.GetCnStr
				' The connection key is plain concatenation, e.g. menu "MNU", user "USR1" and
				' login date "LDT" give "MNUUSR1LDT"; every objtxn call below must use this same
				' key.
				struniqueid = strScreen & strCrtdBy & strCrtdDt
				mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

				strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

				passval = objTDll.FnDSToXML(ds)

				If mode = "E" Then
					objBL.ScrXmlSchema = _ScrXmlSchema
					objBL.ScrXmlCaption = ScrXmlCaption
					' The connection is opened before validation, so an early return still relies
					' on Finally to close it.
					tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

					' On validation status "0", slot 1 carries the validator's text directly
					' rather than a reply built by FuncSetXMLString.
					StrLclRet = objBL.FnIsValidInput(struniqueid, strXml)
					If StrLclRet(0) = "0" Then
						StrRet(0) = StrLclRet(0)
						StrRet(1) = StrLclRet(1)
						Return StrRet
					End If

					objdal.ScrXmlSchema = ScrXmlSchema

					Dim strApprReq1 As String = "N"
					Dim strApprBy1 As String = "N"

					' The transaction is begun only after validation passes, so a rejected request
					' never opens one.
					tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
					StrLclRet = objdal.FuncUserUpdate(strXml, allowoverride, strApprReq1, strApprBy1)
					strerrmsg = StrLclRet(1)
					' Status "-1" from FuncUserUpdate commits; anything else rolls back. In both
					' cases the reply is rebuilt with strerrmsg, which holds the update's message.
					If StrLclRet(0) = "-1" Then
						objtxn.FuncCommitTransaction(struniqueid)
						objtxn.FuncCloseConnection(struniqueid)
						' Clears the user fields in row 0 of the second table so the screen comes
						' back empty after a save; ds must therefore have at least two tables.
						ds.Tables(1).Rows(0).Item("UsrId") = ""
						ds.Tables(1).Rows(0).Item("DUsrId") = ""
					Else
						objtxn.FuncRollbackTransaction(struniqueid)
						objtxn.FuncCloseConnection(struniqueid)
					End If
					StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
					Return StrLclRet
				End If

			Catch
				' Any exception rolls back on the same key before rethrowing; Finally then calls
				' close on that key too.
				objtxn.FuncRollbackTransaction(struniqueid)
				Throw
			Finally
				objtxn.FuncCloseConnection(struniqueid)
			End Try
		End Function

		''' <summary>
		''' Loads data for the tag in evOprtnTag (M, N, G, U, H, V). HDU_PK_ID and UsrID are read
		''' from row 0 of the first table before branching, so they must be present for every tag. A
		''' tag with no matching branch, or a G or H branch that finds nothing, reaches the end and
		''' returns Nothing.
		''' </summary>
		Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

			Dim strControlValue As String

			Try
				Dim mode As String
				colparam = New Collection
				Dim strCallFrmDal(3) As String
				Dim strReadXML(2) As String

				objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
				mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
				strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
				strconn = objBbkConfig.GetCnStr

				strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
				strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
				strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
				struniqueid = strScreen & strCrtdBy & strCrtdDt

				strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
				strControlValue = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
				tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
				objuna.FuncInitComp()

				' For most branches this UsrID is the key passed to the lookups; the H branch
				' replaces it with HDU_PK_ID.
				strScrMnVal = ds.Tables(0).Rows(0).Item("UsrID")
				If mode = "M" Then
					objBL.ScrXmlSchema = _ScrXmlSchema
					objBL.ScrXmlCaption = ScrXmlCaption
					' A "0" status from the BL check ends the call with its message; otherwise the
					' unauthorized, status and select lookups below decide the reply.
					strCallFrmDal = objBL.VerifyExistingUser(strXml, struniqueid)
					If strCallFrmDal(0) = "0" Then
						strerrmsg = strCallFrmDal(1)
						StrLclRet(0) = "0"
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						Return StrLclRet
					Else
						If strCallFrmDal(0) = "0" Then
							strerrmsg = strCallFrmDal(1)
							StrLclRet(0) = "0"
							StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
							Return StrLclRet
						End If

						Dim DsGetStat As New DataSet
						' The status of this pending-record lookup picks one of the three reply
						' paths further down.
						StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strControlValue)

						strReadXML = objdal.FuncGetUserStatus(struniqueid, strScrMnVal)
						' When the status read succeeds, row 0's SendToEdit, LstModBy and LstModDt
						' are copied into the entity variables so the reply carries them.
						If strReadXML(0) = "-1" Then
							Dim DsTemp As New DataSet
							DsTemp = objTDll.FnXMLToDS(strReadXML(1), "")
							objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsTemp.Tables(0).Rows(0).Item("SendToEdit"))
							objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsTemp.Tables(0).Rows(0).Item("LstModBy"))
							objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsTemp.Tables(0).Rows(0).Item("LstModDt"))
							DsTemp = Nothing
						End If

						' Status "6" appends message P010, read from resources in the user's
						' language, and echoes the incoming ds; slot 0 stays "6" for the caller.
						If StrLclRet(0) = "6" Then
							strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
							ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
							StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						ElseIf StrLclRet(0) <> "0" Then
							' The pending record is nested XML: the first cell of the first row of
							' slot 1's XML is itself XML, so it is decoded twice before the listed
							' columns are copied into ds.
							dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
							DsGetStat = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
							ds.Tables(0).Rows(0).Item("UsrID") = DsGetStat.Tables(0).Rows(0).Item("UsrID")
							ds.Tables(0).Rows(0).Item("UsrName") = DsGetStat.Tables(0).Rows(0).Item("UsrName")
							ds.Tables(0).Rows(0).Item("BrId") = DsGetStat.Tables(0).Rows(0).Item("BrId")
							ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = DsGetStat.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable")
							ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = DsGetStat.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable")
							ds.Tables(0).Rows(0).Item("DefaultRoleId") = DsGetStat.Tables(0).Rows(0).Item("DefaultRoleId")
							ds.Tables(0).Rows(0).Item("Lang") = DsGetStat.Tables(0).Rows(0).Item("Lang")
							ds.Tables(0).Rows(0).Item("Blocked") = DsGetStat.Tables(0).Rows(0).Item("Blocked")
							ds.Tables(0).Rows(0).Item("EmpId") = DsGetStat.Tables(0).Rows(0).Item("EmpId")
							ds.Tables(0).Rows(0).Item("DEmpId") = DsGetStat.Tables(0).Rows(0).Item("DEmpId")

							ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
							StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						Else

							' Status "0" means no pending record, so the stored record is loaded
							' instead; with no tables returned, the incoming ds is echoed with
							' "-1".
							DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal), "")

							If DsSel.Tables.Count > 0 Then
								dss = DsSel.Copy
								' Role lists are rebuilt separately: the applicable list from
								' FuncUserOthersGroups and the available list from FuncUserGroups,
								' both for this user.
								dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
								dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
								' Adds three empty string columns so the reply has them;
								' DataColumnCollection.Add throws if a column of that name already
								' exists, so the selected data must not already contain them.
								FnAssignToDS(dss, "DPrdTopLvl", "")
								FnAssignToDS(dss, "DPrdGLHeadID", "")
								FnAssignToDS(dss, "HDU_PK_ID", "")
								dss.DataSetName = "DETAIL"
								ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
								StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
								StrLclRet(0) = "-1"
							Else
								StrLclRet(0) = "-1"
								ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
								StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
							End If
						End If
						Return StrLclRet
					End If
				ElseIf mode = "N" Then
					objBL.ScrXmlSchema = _ScrXmlSchema
					objBL.ScrXmlCaption = ScrXmlCaption
					' New-user path: after BL validation, only the applicable role list is filled,
					' using the FuncUserGroups overload that takes just the key.
					strCallFrmDal = objBL.VerifyNewUser(strXml, struniqueid)
					If strCallFrmDal(0) = "0" Then
						strerrmsg = strCallFrmDal(1)
						StrLclRet(0) = "0"
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						Return StrLclRet
					End If
					StrLclRet(0) = "-1"
					ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjComm.FuncUserGroups(struniqueid)
					objtxn.FuncCloseConnection(struniqueid)
					StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
					Return StrLclRet

				ElseIf mode = "G" Then
					' Draft lookup by HDU_PK_ID; slot 0 returned to the caller is the draft
					' component's own status.
					StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)

					dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")

					If dsdraft.Tables(0).Rows.Count > 0 Then
						dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
						' Copies by column position for every column of the incoming first table,
						' so the draft's columns must be in the same order and at least as many;
						' HDU_PK_ID is then restored because the copy overwrites it.
						For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
							ds.Tables(0).Rows(0).Item(i) = dsdraft.Tables(0).Rows(0).Item(i)
						Next
						ds.Tables(0).Rows(0).Item("HDU_PK_ID") = strPKID
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						Return StrLclRet
					End If
				ElseIf mode = "U" Then

					' Pending-record path: the stored XML is decoded twice as above and the reply
					' is built from dsnew, not from the incoming ds.
					StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
					dss = objTDll.FnXMLToDS(StrLclRet(1), "")
					dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
					ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
					' The integer -1 is converted to the string "-1" on assignment.
					StrLclRet(0) = -1
					StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
					Return StrLclRet
				ElseIf mode = "W" Then

				ElseIf mode = "H" Then
					' History lookups are keyed by HDU_PK_ID, and here the role lists come from
					' objdal instead of ObjDALComm.
					strScrMnVal = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
					DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelectFrmHistory(struniqueid, strScrMnVal), "")
					If DsSel.Tables.Count > 0 Then
						dss = DsSel.Copy
						dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = objdal.FuncUserOthersGroups(struniqueid, strScrMnVal)
						dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = objdal.FuncUserGroups(struniqueid, strScrMnVal)
						FnAssignToDS(dss, "DPrdTopLvl", "")
						FnAssignToDS(dss, "DPrdGLHeadID", "")
						FnAssignToDS(dss, "HDU_PK_ID", "")
						dss.DataSetName = "DETAIL"
						ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
						StrLclRet(0) = "-1"
						objtxn.FuncCloseConnection(struniqueid)
						Return StrLclRet
					End If
				ElseIf mode = "V" Then
					objBL.ScrXmlSchema = _ScrXmlSchema
					objBL.ScrXmlCaption = ScrXmlCaption
					' Same reply as the "0" path of mode M, but without the pending-record check;
					' a failed check also refreshes the record-status entity values before
					' replying.
					strCallFrmDal = objBL.VerifyExistingApprovedUser(strXml, struniqueid)
					If strCallFrmDal(0) = "0" Then
						strerrmsg = strCallFrmDal(1)
						ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
						StrLclRet(0) = "0"
						StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						Return StrLclRet
					Else

						DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal), "")

						If DsSel.Tables.Count > 0 Then
							dss = DsSel.Copy
							dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
							dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
							FnAssignToDS(dss, "DPrdTopLvl", "")
							FnAssignToDS(dss, "DPrdGLHeadID", "")
							FnAssignToDS(dss, "HDU_PK_ID", "")
							dss.DataSetName = "DETAIL"
							ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
							StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
							StrLclRet(0) = "-1"
						Else
							StrLclRet(0) = "-1"
							ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, strControlValue, "N", "N")
							StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
						End If
						Return StrLclRet

					End If
				End If

			Catch

				Throw
			Finally

				' Runs on every exit, including the N and H branches that already closed the
				' connection.
				objtxn.FuncCloseConnection(struniqueid)

			End Try
		End Function

		''' <summary>
		''' Uses its own collection, transaction object and unauthorized component rather than the
		''' shared fields, so the shared ColnEntVar is not touched; ds is still replaced.
		''' </summary>
		Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
			Dim strConn As String
			Dim struniqueid, strCrtdBy, strCrtdDt, strMnuId, strOpr, strBrId, strKeyFldVal As String
			Dim ColnEntVarDel() As Collection
			Dim DSUnAuthdelete As DataSet
			Dim objTxnDel As New TTDataAccess.FRW.TTDataAccess.DAComCon
			Dim objLclWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO

			DSUnAuthdelete = New DataSet
			Dim ObjUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
			Try
				Dim strErrDelete(2) As String

				objXMLMsg.FuncGetXMLString(strXml, ColnEntVarDel, ds, strerrmsg, _ScrXmlSchema)
				strOpr = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evOprtnTag")
				strConn = objBbkConfig.GetCnStr
				strMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evMnuId")
				strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evUsrId")
				strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evLogDt")
				strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evBrId")
				strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evScrId")
				struniqueid = strMnuId & strCrtdBy & strCrtdDt
				strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evUsrBrwLang")

				strKeyFldVal = ds.Tables(0).Rows(0).Item(KeyField1)

				objTxnDel.FuncCreateConnection(struniqueid, strConn)
				' Pending records and the user row are removed inside one transaction, pending
				' records first.
				objTxnDel.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
				objdal.ScrXmlSchema = ScrXmlSchema
				strErrDelete = ObjUnAuth.FnDelUnAuthRecs(struniqueid, strscrId, strKeyFldVal, strBrId)
				' On "-1" the user is deleted and message P002 added; otherwise slot 0 becomes "0"
				' with the unauthorized component's message. The commit below runs on both paths;
				' only an exception rolls back.
				If strErrDelete(0) = "-1" Then
					objdal.FnDeleteUser(struniqueid, strKeyFldVal)
					strErrDelete(0) = "-1"
					strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
					strErrDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVarDel, ds, strerrmsg)
				Else
					strErrDelete(0) = "0"
					strerrmsg = strErrDelete(1)
					strErrDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVarDel, ds, strerrmsg)
				End If
				objTxnDel.FuncCommitTransaction(struniqueid)
				Return strErrDelete
			Catch ex As Exception
				objTxnDel.FuncRollbackTransaction(struniqueid)
				Throw

			Finally

				objTxnDel.FuncCloseConnection(struniqueid)

			End Try
		End Function

		''' <summary>
		''' Returns the list items for strPurpose as XML, replacing the shared ds field in the
		''' process.
		''' </summary>
		Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
			Try
				Dim liststr As String
				ds = New DataSet
				ObjWELNONO.FuncInitComp()
				ds = ObjWELNONO.FnRtnListItem(liststr, strPurpose, Nothing, Nothing)

				Return objTDll.FnDSToXML(ds)
			Catch

				Throw
			End Try
		End Function


		Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean) As Object
			objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
			' IsParent in row 0 of the first table must convert to Boolean; it picks which task
			' name is written into evTASKNAME before the message is echoed with "-1".
			If ds.Tables(0).Rows(0).Item("IsParent") = True Then
				objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
			Else
				objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
			End If
			StrRet(0) = "-1"
			StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
			Return StrRet
		End Function

		''' <summary>
		''' Adds a string column to the first table and sets it in row 0, so the table needs at
		''' least one row, the column must not exist yet, and ItmVal must not be Nothing. With no
		''' declared return type it returns Nothing.
		''' </summary>
		Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
			Try
				DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
				DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
			Catch ex As Exception
				Throw
			End Try

		End Function

		''' <summary>
		''' Builds attribute-format XML for an address block. For NC or GC, FnChkApprv with the
		''' shared struniqueid and strScreen decides: status "0" writes auto-approval values,
		''' anything else writes pending values with SENDTOEDIT "Y"; created-by fields follow. MC
		''' adds only modified-by fields. Every Oprtn, including unlisted ones, gets PURPOSE, ID and
		''' SUBID. The shared fields must already be set by an earlier call on this instance.
		''' </summary>
		Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
			Try
				Dim ds As New DataSet
				Dim ReturnStr As String
				Dim dt2 As New DataTable
				Dim StrLclRetCHKAPP(2) As String


				ds = objTDll.FnXMLToDS(strAddsXml, "")

				If Oprtn = "NC" Or Oprtn = "GC" Then
					StrLclRetCHKAPP = objuna.FnChkApprv(struniqueid, strScreen)
					If StrLclRetCHKAPP(0) = "0" Then
						FnAssignToDSAdd(ds, "LSTAPPRVDBY", "Auto")
						FnAssignToDSAdd(ds, "LSTAPPRVDDT", AccessdDt)
						FnAssignToDSAdd(ds, "APPROVE", "Y")
						FnAssignToDSAdd(ds, "REJECT", "N")
						FnAssignToDSAdd(ds, "SENDTOEDIT", "N")
					Else
						FnAssignToDS(ds, "LSTAPPRVDBY", "")
						FnAssignToDS(ds, "LSTAPPRVDDT", "")
						FnAssignToDS(ds, "APPROVE", "N")
						FnAssignToDS(ds, "REJECT", "")
						FnAssignToDS(ds, "SENDTOEDIT", "Y")
					End If
					FnAssignToDSAdd(ds, "CRTDBY", AccessdBy)
					FnAssignToDSAdd(ds, "CRTDDT", AccessdDt)
				ElseIf Oprtn = "MC" Then
					FnAssignToDSAdd(ds, "LSTMODBY", AccessdBy)
					FnAssignToDSAdd(ds, "LSTMODDT", AccessdDt)
				End If

				FnAssignToDSAdd(ds, "PURPOSE", Purp)
				FnAssignToDSAdd(ds, "ID", KeyFldID)
				FnAssignToDSAdd(ds, "SUBID", SubID)

				ReturnStr = objTDll.FnXMLInAttrFrmt(ds)
				Return ReturnStr
			Catch

				Throw
			End Try
		End Function

		''' <summary>
		''' Behaves exactly like FnAssignToDS, with the same row, column and Nothing rules.
		''' </summary>
		Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
			Try
				DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
				DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
			Catch ex As Exception
				Throw
			End Try
		End Function

		''' <summary>
		''' Replaces the inner XML of the first element named TagName and returns the whole
		''' document; value is parsed as markup, and if no such element exists Item(0) is Nothing
		''' and the assignment throws.
		''' </summary>
		Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
			Dim NewDoc As New XmlDocument
			NewDoc.LoadXml(XMLStr)
			Dim rootNode As XmlElement = NewDoc.GetElementsByTagName(TagName).Item(0)
			rootNode.InnerXml = value
			Return NewDoc.InnerXml
		End Function

		''' <summary>
		''' Returns the inner XML of the first element named TagName, or "" when there is none; for
		''' example "&lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/a&gt;" with "b" gives "x".
		''' </summary>
		Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
			Dim NewDoc As New XmlDocument
			NewDoc.LoadXml(Str)
			Dim s As XmlNodeList

			s = NewDoc.GetElementsByTagName(TagName)
			If s.Count > 0 Then
				Return s(0).InnerXml
			Else
				Return ""
			End If
		End Function

	End Class
End Namespace
