' Loads, saves, approves, rejects and deletes one screen record. The record is keyed by branch id
' and carries an approval-levels grid. Each data method first runs FnAssgnEvToStr, which parses
' the request XML and fills shared fields: the operation tag, menu, user, branch, timestamp and
' connection key. The method then opens a connection under that key and branches on the tag,
' calling the validation, data-access, pending-queue and draft objects. Replies are string arrays
' whose slot 0 holds a status such as "-1" or "0" and whose slot 1 holds the screen XML with its
' messages. Because parsed data and message text live in instance fields, values left by one call
' stay for the next call on the same instance.
Imports BL_OprtnLvls = WELNONO.SAM.BL.clsBL_OprtnLvls

Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel

Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace SAM.OM
    ''' <summary>
    ''' Per-request state is kept in fields rather than passed between methods. The fetch, save,
    ''' delete and customer-fill calls therefore parse through FnAssgnEvToStr before they read any
    ''' of it, and fields such as strScrMVal and StrErrMsg keep their values between calls.
    ''' </summary>
    Public Class OM_OprtnLvls
        ''' <summary>
        ''' Message list that FuncAppendMessage adds to and that every reply embeds. These methods
        ''' never restore it to the empty tag, so text from an earlier call on the same instance
        ''' stays unless a branch replaces the list outright.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Private strscreenxml As String
        Private strconn As String
        ''' <summary>
        ''' Connection key built in FnAssgnEvToStr. objDATxn opens, begins, commits, rolls back and
        ''' closes by this key, and every data call receives it, so all work of one request shares
        ''' one connection and transaction.
        ''' </summary>
        Private strunqid As String
        ''' <summary>
        ''' Three-slot reply array (index 0 to 2) shared by several methods; slot 0 carries the
        ''' status and slot 1 the XML.
        ''' </summary>
        Private StrRet(2) As String
        Private strdraft As String
        Private strstatus As String
        ''' <summary>
        ''' Reply array for the single data-layer steps in FnSetToDB and FnDeleteFrmDB. Each step
        ''' overwrites it, so the status tested right after a step is that step's own.
        ''' </summary>
        Private StrLclRet(2) As String
        Private strchanges As String
        Private struniqueid As String
        Private strmode As String
        Private strLang As String
        Private strCrtdBy As String
        Private strScrChangXML As String
        ''' <summary>
        ''' Key of the record in the pending queue. FnSetToDB and FnFetchFrmDB's M branch set it to
        ''' the branch id, and FnFetchFrmDB's U branch sets it to branch, screen and operation
        ''' joined by pipes.
        ''' </summary>
        Private strScrMVal As String
        Private strScrID As String
        Private strUsrID As String
        Private strKyFlds As String
        ''' <summary>
        ''' Draft or history row id from TBLCONTROLDEF.HDU_PK_ID. It is set in FnAssgnEvToStr and
        ''' read again in the G, H and GF branches.
        ''' </summary>
        Private strPKID As String
        Private strTblName As String
        Private strid As String
        Private strMsgID As String
        Private strlinkid As String
        Private strtxnflag As String
        Private strMnuID As String
        Private strxml As String
        Private strBrID As String
        Private StrDtTime As String
        Private stropbrid As String
        Private strdispfld As String
        ''' <summary>
        ''' Entity variable collections that the XML helper receives on every parse and on every
        ''' reply build.
        ''' </summary>
        Private colnEntVar() As Collection
        Private colparam As Collection
        Private colln As Collection
        Private objds As New System.Data.DataSet
        Private dsnew As New System.Data.DataSet
        ''' <summary>
        ''' Screen dataset filled by FnAssgnEvToStr. FnSetToDB points it at a reparse in which the
        ''' grid is real tables, and FnFetchFrmDB's U branch replaces it with the stored pending
        ''' record.
        ''' </summary>
        Private dsobj As New System.Data.DataSet
        Private dsapp As New System.Data.DataSet
        Private dsdraft As New System.Data.DataSet
        Private ds As New System.Data.DataSet
        Private dsHis As New System.Data.DataSet
        Private dssel As New System.Data.DataSet
        Private ds1 As New System.Data.DataSet
        Private dssupd As New System.Data.DataSet
        ''' <summary>
        ''' True while a transaction begun by FnSetToDB or FnDeleteFrmDB is open. Both Finally
        ''' blocks roll back when it is still True, which happens when an exception leaves a branch
        ''' before its own commit or rollback.
        ''' </summary>
        Private TxnFlag As Boolean
        Private tranmode1 As Boolean
        Private tranmode2 As Boolean
        Private HDNAdrDet As String
        Private dsaddr As New System.Data.DataSet
        ''' <summary>
        ''' When not empty, FnSetToDB's MC branch also makes sure a pending entry exists under this
        ''' parent menu and stores _ParentXML as its content.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' Branch id from SAM_tBusnsOprtnLvls, set in FnAssgnEvToStr and passed with ScrId and
        ''' OprtnId to Fngetdata and FnDefseditChk.
        ''' </summary>
        Private BrID As String
        Private ScrId As String
        Private OprtnId As String
        Private mode As String

        Private objdal As New clsDAL_OprtnLvls
        Private objxmlmsg As New clsXMLMessage
        Private objsys As New clsWELNONO
        Private objWELNONOGEN As New clsWELNONOGEN
        Private objdraft As New DAL_Draft
        Private objuna As New TTUnAuthorized
        ''' <summary>
        ''' Holds connections and transactions by the strunqid key; the connection must be created
        ''' before a transaction begins, and each data method closes it in its Finally.
        ''' </summary>
        Private objDATxn As New DAComCon
        Private objthedll As New StrManip
        Private objconfig As New CBS_Config
        Private objbl As New BL_OprtnLvls
        Private objSeqGen As New DAComCon_SeqCreator
        Private objadd As New DAL_Address

        'method to fetch records from DB based on the value passed from collection
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Answers a load request for the tag in strmode, with the status in slot 0 and the
            ' screen XML in slot 1. Each branch either returns inside the Select or falls through
            ' to the shared return at the end. The Finally closes the connection in every case,
            ' including rethrown exceptions.
            Dim dsunauth As DataSet
            Dim dsunauth1 As DataSet
            Dim dsunauth2 As DataSet
            Dim StrRet1() As String
            Dim StrRet2() As String
            Dim strunauthdoc As String
            Try
                ' Three-slot arrays (index 0 to 2). When no branch fills them, as for an unlisted
                ' tag, the reply holds three Nothing entries.
                StrRet1 = New String(2) {}
                StrRet2 = New String(2) {}
                dsunauth2 = New DataSet
                dsunauth1 = New DataSet
                ' Must run first, because it fills dsobj, colnEntVar, strmode, strunqid and
                ' strconn, which every line below reads.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strBrID = dsobj.Tables(0).Rows(0)("BrID")
                ' Opens the connection the data calls use under strunqid; it must come before any
                ' objbl, objdal or objuna call.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Select Case strmode
                    ' A new record needs no database read, so the parsed screen goes straight back
                    ' with status "-1".
                    Case "N"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrRet1(0) = "-1"
                        StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet1
                    Case "M"
                        ' Modify looks up the pending queue by branch id alone, the same key
                        ' FnSetToDB writes with.
                        strScrMVal = dsobj.Tables("SAM_tBusnsOprtnLvls").Rows(0).Item("BrID")
                        ' FnRecValdtn picks the path. "-1" sends the screen back unchanged, "1"
                        ' goes on to the pending-queue check, and any other status returns "1"
                        ' with the validator's text as the whole message list.
                        StrRet1 = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        If StrRet1(0) = "-1" Then
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet1(0) = "-1"
                            StrRet1(1) = XMLStr
                        ElseIf StrRet1(0) = "1" Then
                            dsunauth = New DataSet
                            ' Status "6" gets message P009 and a reply built from an empty
                            ' dataset. Any other non-"0" status is read as a queued record whose
                            ' XML is parsed twice, because the first parse yields a table whose
                            ' first cell holds the record's XML. "0" loads the stored record
                            ' instead.
                            StrRet1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrRet1(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", "en-US", "MSG"), "")
                                ' Slot 0 stays "6", and the reply leaves through the shared return
                                ' at the end.
                                StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsunauth2, StrErrMsg)
                            ElseIf StrRet1(0) <> "0" Then
                                dsunauth1 = objthedll.FnXMLToDS(StrRet1(1), "")
                                dsunauth2 = objthedll.FnXMLToDS(dsunauth1.Tables(0).Rows(0).Item(0), "")
                                ' When the inner record has no rows, nothing returns here. The
                                ' reply falls through to the end with the queue call's status and
                                ' raw XML still in StrRet1.
                                If dsunauth2.Tables(0).Rows.Count > 0 Then
                                    ' Record status entities for a queued record use the flags
                                    ' "N","N", unlike the "Y","N" used when a stored record is
                                    ' loaded.
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                    StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsunauth2, StrErrMsg)
                                    Return StrRet1
                                End If
                            Else
                                ' Loads stored approval levels by branch, screen and operation
                                ' ids; only status "1" counts as found.
                                Dim strGetRet As String() = objdal.Fngetdata(strunqid, BrID, ScrId, OprtnId)
                                Dim ds3 As New DataSet
                                Dim dt As New DataTable
                                Dim dt1 As New DataTable
                                If strGetRet(0) = "1" Then
                                    ds3 = objthedll.FnXMLToDS(strGetRet(1), "")
                                    ' Renames the table to ITEMDET, the grid table name that the U
                                    ' and H branches also read and produce.
                                    ds3.Tables("SAM_tBusnsOprtnLvls").TableName = "ITEMDET"
                                    If ds3.Tables(0).Rows.Count > 0 Then
                                        If ds3.Tables(0).Columns.Count > 0 Then
                                            ' Grid XML is stored only when the first cell of the
                                            ' first row is not empty. An empty first cell leaves
                                            ' the grid column as parsed while the reply still
                                            ' reports "-1".
                                            If ds3.Tables(0).Rows(0)(0) <> "" Then
                                                ' FnXMLInAttrFrmt turns all of ds3 into
                                                ' attribute-style XML kept as text in one TBLCONTROL
                                                ' cell; FnSetToDB later unescapes and reparses that
                                                ' text.
                                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdAprvlLvls_GrdXml") = objthedll.FnXMLInAttrFrmt(ds3)
                                            End If
                                        End If
                                    End If

                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                                    StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    StrRet1(0) = "-1"
                                    Return StrRet1
                                End If
                                ' Reached when Fngetdata does not answer "1"; the reply is status
                                ' "1" with message V017.
                                StrRet1(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", "en-US", "MSG"), "")
                                StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet1
                            End If
                        Else
                            ' For validator statuses other than "-1" and "1", the validator's text
                            ' replaces the message list instead of being appended.
                            StrErrMsg = StrRet1(1)
                            StrRet1(0) = "1"
                            StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If
                    Case "U"
                        ' Pending view reads the queued entry by strPKID, then unwraps its XmlStr
                        ' column into the record dataset, replacing the parsed screen.
                        StrRet2 = objuna.FnGETUnAuth(strunqid, strPKID)
                        dsobj = objthedll.FnXMLToDS(StrRet2(1), "")
                        dsobj = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item("XmlStr"), "")
                        ' Builds the piped key; for example branch "01", screen "S5" and operation
                        ' "7" give "01|S5|7". The stored record needs rows in both
                        ' SAM_tBusnsOprtnLvls and ITEMDET, or the row lookup throws.
                        strScrMVal = dsobj.Tables("SAM_tBusnsOprtnLvls").Rows(0).Item("BrID") + "|" + dsobj.Tables("ITEMDET").Rows(0).Item("ScreenId") + "|" + dsobj.Tables("ITEMDET").Rows(0).Item("OperationID")
                        ' Passes strBrID, the branch read from the incoming screen, where the
                        ' other branches pass stropbrid.
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, strBrID, "N", "N")
                        StrRet2(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The status slot keeps whatever FnGETUnAuth answered.
                        Return StrRet2

                    Case "V"
                        Dim ds3 As New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' View validates first. A non-"1" status returns "1" with either the
                        ' validator's text or, when that text is empty, message V083.
                        StrRet2 = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        If StrRet2(0) <> "1" Then
                            If StrRet2(1) = "" Then
                                Dim strMsg As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                                ' The pipe separates the two parameters FnAssgnMsgParam places
                                ' into the V083 text: the CusID caption looked up for the first
                                ' table's name, and the literal label. The text is read in the
                                ' user's language.
                                strMsg = clsXMLMessage.FnAssgnMsgParam(strMsg & "|" & "Defaulters List", objthedll.FNReadResource("V083", strLang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V083", "VALIDATION", strMsg, "")
                            Else
                                StrErrMsg = StrRet2(1)
                            End If
                            StrRet2(0) = "1"
                            StrRet2(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet2
                        Else
                            ' Same load as the modify path; a miss returns "1" with P019.
                            Dim strGetRet As String() = objdal.Fngetdata(strunqid, BrID, ScrId, OprtnId)
                            If strGetRet(0) = "1" Then
                                ds3 = objthedll.FnXMLToDS(strGetRet(1), "")
                                ds3.Tables("SAM_tBusnsOprtnLvls").TableName = "ITEMDET"
                                If ds3.Tables(0).Rows.Count > 0 Then
                                    If ds3.Tables(0).Columns.Count > 0 Then
                                        If ds3.Tables(0).Rows(0)(0) <> "" Then
                                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdAprvlLvls_GrdXml") = objthedll.FnXMLInAttrFrmt(ds3)
                                        End If
                                    End If
                                End If
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                ' Assigning the integer -1 to a string slot stores "-1".
                                StrRet1(0) = -1
                                Return StrRet1
                            End If
                            StrRet1(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                            StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet1
                        End If
                    ' History view loads the row named by HDU_PK_ID through FnFetchHis, together
                    ' with strScrMVal as this instance last set it.
                    Case "H"
                        Dim ds3 As New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        Dim strHisRet As String() = objdal.FnFetchHis(strunqid, strScrMVal, strPKID)
                        If strHisRet(0) = "1" Then
                            ds3 = objthedll.FnXMLToDS(strHisRet(1), "")
                            ' Handles two reply shapes. When LON_tDefaultersList is present,
                            ' remarks and account name come from the second table, CUS_tCusMst is
                            ' dropped and the first table becomes the grid. Otherwise both values
                            ' come from CUS_tCusMst and the grid cell is left as parsed.
                            If ds3.Tables.Contains("LON_tDefaultersList") Then
                                dsobj.Tables("LON_tDefaultersList").Rows(0)("Remarks") = ds3.Tables(1).Rows(0).Item("Remarks")
                                dsobj.Tables("CUS_tCusMst").Rows(0)("MemFName") = ds3.Tables(1).Rows(0).Item("AccountName")
                                ' Removing CUS_tCusMst keeps it out of the grid XML built below;
                                ' Remove throws if the reply lacks that table.
                                ds3.Tables.Remove("CUS_tCusMst")
                                ds3.Tables(0).TableName = "ITEMDET"
                                ' Unlike M and V, the grid is written whenever the table has rows
                                ' and columns, without testing the first cell.
                                If ds3.Tables(0).Rows.Count > 0 Then
                                    If ds3.Tables(0).Columns.Count > 0 Then
                                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdAprvlLvls_GrdXml") = objthedll.FnXMLInAttrFrmt(ds3)
                                    End If
                                End If
                            Else
                                dsobj.Tables("LON_tDefaultersList").Rows(0)("Remarks") = ds3.Tables("CUS_tCusMst").Rows(0).Item("Remarks")
                                dsobj.Tables("CUS_tCusMst").Rows(0)("MemFName") = ds3.Tables("CUS_tCusMst").Rows(0).Item("AccountName")
                            End If

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet1(0) = -1
                            Return StrRet1
                        Else
                            StrRet1(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", "en-US", "MSG"), "")
                            StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet1
                        End If

                    ' The draft store wraps the screen XML in a table cell, so it is parsed twice.
                    ' HDU_PK_ID is written back so a later GC or GF save reads the same draft id.
                    Case "G"
                        Dim strdraft As String()
                        Dim dsdraft As New DataSet
                        Dim dsdraft1 As New DataSet
                        Dim dt3 As New DataTable
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strdraft = objdraft.FnGetDraft(strunqid, strPKID)
                        dsdraft = objthedll.FnXMLToDS(strdraft(1), "")
                        dsdraft1 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        dsdraft1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        StrRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft1, StrErrMsg)
                        ' No Return here; the reply leaves through the shared return below.
                        StrRet1(0) = -1

                    Case Else
                End Select
                ' Shared exit for branches that do not return inside the Select.
                Return StrRet1

            Catch ex As Exception
                Throw
            Finally
                ' Runs after every branch, including returns from inside the Select and rethrown
                ' exceptions.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function


        Public Function FnSetToDB( _
                    ByVal XMLStr As String, _
                    ByVal AllowOverride As String) As String()
            ' Saves, drafts, approves or rejects by the tag in strmode. Most branches return "-1"
            ' for success or "0" for failure in slot 0, with the screen XML and messages in slot
            ' 1. AllowOverride is passed on as text to the approval-level writes. When no tag
            ' matches, the function ends without a Return and answers Nothing.
            Try
                Dim sub1index As Integer
                Dim dsunauth1 As New DataSet
                Dim strunauthdoc As String
                Dim StrRetApp(2) As String
                ' strAlwOvrd and strApp start as "N" and "Y"; only the MC update path switches
                ' strApp to "N".
                Dim strAlwOvrd As String = "N"
                Dim strApp As String = "Y"
                Dim dsnew As New DataSet
                Dim dsLclObj As New DataSet
                Dim strtempnew As String
                Dim strScrXml As String
                ' Must run first to fill the shared fields the branches read.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' The pending queue is keyed by branch id alone, as in FnFetchFrmDB's M, not by
                ' the piped key that its U builds.
                strScrMVal = dsobj.Tables("SAM_tBusnsOprtnLvls").Rows(0).Item("BrID")
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' Holds the same tag as strmode; the branches below test strmode.
                mode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                Dim temp As String
                temp = objthedll.FnDSToXML(dsobj)
                ' Element-format XML of the parsed screen, in which the grid cell's XML is still
                ' escaped text.
                temp = objthedll.FnXMLInEltFrmt(dsobj)
                ' Grid data nested in a cell arrives escaped. These replacements turn it back into
                ' markup before reparsing, so "&amp;lt;ITEMDET" becomes "<ITEMDET". They apply to
                ' the whole document, so escaped angle brackets inside field text become markup
                ' too. A plain "&amp;" is left as it is.
                temp = temp.Replace("&lt;", "<")
                temp = temp.Replace("&gt;", ">")
                temp = temp.Replace("&amp;gt;", ">")
                temp = temp.Replace("&amp;lt;", "<")
                ' Three steps in order. dsnew keeps a reference to the first parse, with the grid
                ' still as text. strscreenxml stores that form for NF, GF and R. dsobj is then
                ' pointed at the reparse of temp, where the grid rows are real tables for
                ' FnGridvalidation and the replies.
                dsnew = dsobj : strscreenxml = objthedll.FnDSToXML(dsobj) : dsobj = objthedll.FnXMLToDS(temp, "")

                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ' NC and GC save through the approval levels in one transaction, and GC also
                ' deletes the draft it came from.
                If strmode = "NC" Or strmode = "GC" Then
                    tranmode1 = objDATxn.FuncCreateConnection(strunqid, strconn)
                    ' The connection opened above under the same key is reused; the transaction
                    ' begins on it here.
                    tranmode2 = objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    'grid empty validation

                    StrLclRet = objbl.FnGridvalidation(strunqid, objthedll.FnDSToXML(dsobj))
                    ' Status "0" from the grid check returns at once, with the check's text as the
                    ' whole message list.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' FnChkApprv status "0" sets strtempnew to "0", which only picks message P020
                    ' over P006 below. Any other status adds a pending-queue entry holding temp
                    ' after a successful approval-level insert.
                    StrLclRet = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrLclRet(0) = "0" Then
                        strtempnew = "0"
                        StrLclRet = objdal.FnInsApprvlLvl(strunqid, strMnuID, temp, StrDtTime, strUsrID, strAlwOvrd, strApp, 0, AllowOverride, strmode, strLang)
                    Else
                        'inserting into apprv table
                        StrLclRet = objdal.FnInsApprvlLvl(strunqid, strMnuID, temp, StrDtTime, strUsrID, strAlwOvrd, strApp, 0, AllowOverride, strmode, strLang)
                        strScrChangXML = objthedll.FnDSToXML(dsobj)
                        'inserting into unauth table
                        If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, "", strUsrID, StrDtTime, temp)
                    End If
                    'to delete the draft record which already added
                    If strmode = "GC" Then
                        ' The draft delete writes its result to StrRet, so it does not affect the
                        ' commit decision below.
                        StrRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                    End If
                    strscreenxml = objthedll.FnDSToXML(dsobj)
                    ' Success picks P020 or P006 by strtempnew. Failure appends E001 and leaves
                    ' slot 0 with the failing step's status.
                    If StrLclRet(0) = "-1" Then
                        If strtempnew = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet(0) = "-1"
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    ' Commits only on "-1"; every other status rolls back.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
                    Return StrLclRet
                ElseIf strmode = "MC" Then
                    ' Modify save. strtempnew starts as Nothing and is set to "0" whenever a write
                    ' does not answer "-1". Any such failure turns the reply to "0" with E001 at
                    ' the end, whatever later writes answered.
                    Dim strTemp As String()
                    strTemp = objuna.FnChkApprv(strunqid, strMnuID)
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    ' Built from dsnew, so the approval-level writes here receive the grid as
                    ' escaped text, unlike NC and GC, which pass the unescaped temp.
                    strScrXml = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                    ' With FnChkApprv "0" no queue entry is written. A grid that parses to tables
                    ' is inserted with tag 1. One that parses to no tables is updated from
                    ' strscreenxml with strApp "N" and tag 1, and P001 is added.
                    If strTemp(0) = "0" Then
                        strxml = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml")
                        ' An empty grid cell skips both writes, so the status tested below is
                        ' whatever StrLclRet already held.
                        If strxml <> "" Then
                            Dim dsTempRec = objthedll.FnXMLToDS(strxml, "")
                            If dsTempRec.Tables.Count > 0 Then
                                StrLclRet = objdal.FnInsApprvlLvl(strunqid, strMnuID, strScrXml, StrDtTime, strUsrID, strAlwOvrd, strApp, 1, AllowOverride, strmode, strLang)
                                ' The insert's slot 1 replaces the message list.
                                StrErrMsg = StrLclRet(1)
                            Else
                                Dim intApptag As Integer = 1
                                strApp = "N"
                                StrLclRet = objdal.FnUpdApprvlLvls(strMnuID, strunqid, strscreenxml, StrDtTime, strUsrID, AllowOverride, strApp, intApptag, strmode, strLang)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                            End If
                        End If

                        If StrLclRet(0) <> "-1" Then
                            strtempnew = "0"
                        End If

                        'Else related to if strtemp(0)
                    Else
                        ' Otherwise the pending queue decides. "0" from FnFetchFrmUnAuth leads to
                        ' a new queue entry, and any other status updates the existing entry.
                        strTemp = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If strTemp(0) = "0" Then
                            strxml = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml")
                            If strxml <> "" Then
                                Dim dsTempRec = objthedll.FnXMLToDS(strxml, "")
                                If dsTempRec.Tables.Count > 0 Then
                                    Dim intApptag As Integer = 0
                                    StrLclRet = objdal.FnInsApprvlLvl(strunqid, strMnuID, strScrXml, StrDtTime, strUsrID, strAlwOvrd, strApp, intApptag, AllowOverride, strmode, strLang)
                                    StrErrMsg = StrLclRet(1)
                                    If StrLclRet(0) <> "-1" Then
                                        strtempnew = "0"
                                    End If
                                End If
                            End If
                            Dim dsTempRec1 As DataSet
                            strxml = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml")
                            If strxml <> "" Then
                                dsTempRec1 = objthedll.FnXMLToDS(strxml, "")
                                If dsTempRec1.Tables.Count > 0 Then
                                    dsTempRec1 = objthedll.FnXMLToDS(strxml, "")
                                    ' Every grid row is marked "U" in GrdRecStatus before the grid
                                    ' is written back into dsnew, so the queued XML lists all rows
                                    ' with that status.
                                    For sub1index = 0 To dsTempRec1.Tables(0).Rows.Count - 1
                                        dsTempRec1.Tables(0).Rows(sub1index).Item("GrdRecStatus") = "U"
                                    Next
                                    dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml") = objthedll.FnXMLInAttrFrmt(dsTempRec1)
                                End If
                            End If

                            ' Same unescaping as at the top, applied to dsnew after the grid
                            ' rewrite; this text is what the queue stores.
                            strscreenxml = objthedll.FnXMLInEltFrmt(dsnew).Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;gt;", ">").Replace("&amp;lt;", "<")
                            ' With a parent menu set, a parent entry holding _ParentXML is
                            ' inserted first when none exists. The own entry follows only if that
                            ' insert answered "-1", and a failed parent insert marks failure and
                            ' skips the own entry.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then ' if not in pparent alternative unauth missing
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strtempnew = "0"
                                        End If
                                    Else
                                        strtempnew = "0"
                                    End If
                                Else ' if not in pparent alternative unauth missing
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strtempnew = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strtempnew = "0"
                                End If
                            End If
                        Else ' if not in unauth alternative app table
                            ' For an existing queue entry, the approval levels get a tag 0 insert,
                            ' rows are marked "U" as above, and the queued XML is replaced through
                            ' FnUpdateUnAuth.
                            strxml = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml")
                            If strxml <> "" Then
                                Dim dsTempRec = objthedll.FnXMLToDS(strxml, "")
                                If dsTempRec.Tables.Count > 0 Then
                                    StrLclRet = objdal.FnInsApprvlLvl(strunqid, strMnuID, strScrXml, StrDtTime, strUsrID, strAlwOvrd, strApp, 0, AllowOverride, strmode, strLang)
                                    If strmode <> "MC" Then StrErrMsg = StrLclRet(1)
                                    If StrLclRet(0) <> "-1" Then
                                        strtempnew = "0"
                                    End If
                                    dsTempRec = objthedll.FnXMLToDS(strxml, "")
                                    For sub1index = 0 To dsTempRec.Tables(0).Rows.Count - 1
                                        dsTempRec.Tables(0).Rows(sub1index).Item("GrdRecStatus") = "U"
                                    Next
                                    dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdAprvlLvls_GrdXml") = objthedll.FnXMLInAttrFrmt(dsTempRec)
                                End If
                            End If
                            strscreenxml = objthedll.FnXMLInEltFrmt(dsnew).Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;gt;", ">").Replace("&amp;lt;", "<")
                            ' A failed update sets strtempnew to "0" even when the insert above
                            ' succeeded.
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrDtTime)
                            If StrLclRet(0) <> "-1" Then
                                strtempnew = "0"
                            End If
                            If strmode = "MC" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        End If
                    End If
                    ' A failed write recorded in strtempnew answers "0" with E001, even when a later
                    ' write succeeded.
                    If strtempnew = "0" Then
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"), "")
                    End If
                    ' The reply carries dsobj, the reparsed screen, not dsnew with its "U" marks.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ElseIf strmode = "GC" Then
                    StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                    If StrLclRet(0) <> "-1" Then
                        strtempnew = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                    End If
                    If strtempnew = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                    'For Authorisation
                ElseIf strmode = "A" Then
                    ' Approval rebuilds the queued record, writes it to the approval levels with
                    ' strAprvApp "N" and tag 1, then removes it from the queue, all in one
                    ' transaction tracked by TxnFlag.
                    Dim dsTempRec = New DataSet
                    Dim dsTempObj = New DataSet
                    Dim dsTemp = New DataSet
                    Dim strAprvApp As String = "N"
                    Dim intApptag As Integer = 1
                    Dim strtag As String
                    Dim intCount As Integer
                    Dim strAprvRet As String()
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    ' FnApprove status "1" returns the pending record. Statuses "2" to "5" only
                    ' choose the message; "3" to "5" answer "0".
                    strAprvRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, StrDtTime)
                    StrLclRet(0) = "0"
                    If strAprvRet(0) = "1" Then
                        ' The reply wraps the record twice: row 0, column 0 holds the record XML,
                        ' and the other columns of that row carry extra values.
                        dsTempRec = objthedll.FnXMLToDS(strAprvRet(1), "")
                        dsTempObj = objthedll.FnXMLToDS(dsTempRec.Tables(0).Rows(0).Item(0), "")
                        dsTemp = dsTempObj.Copy()
                        ' Columns from index 1 on are copied as new string columns onto the
                        ' record's first table; for example, a row with three columns adds two. A
                        ' name already in that table makes Columns.Add throw, and with TxnFlag set
                        ' the Finally rolls back.
                        For intCount = 1 To dsTempRec.Tables(0).Columns.Count - 1

                            FnAssignToDS(dsTemp, dsTempRec.Tables(0).Columns(intCount).ToString(), dsTempRec.Tables(0).Rows(0).Item(intCount))

                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strScrXml = objthedll.FnDSToXML(dsTemp)

                        ' The queue entry is deleted only after the update answered "-1". P003
                        ' reports both steps done, and E014 reports that either one failed.
                        StrLclRet = objdal.FnUpdApprvlLvls(strMnuID, strunqid, strScrXml, StrDtTime, strUsrID, AllowOverride, strAprvApp, intApptag, strmode, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If

                        If StrLclRet(0) = "-1" Then
                            strtag = "P003"
                        Else
                            strtag = "E014"
                        End If
                    ElseIf strAprvRet(0) = "2" Then
                        ' Status "2" commits with P014 although no update runs in this branch.
                        strtag = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf strAprvRet(0) = "3" Then
                        strtag = "P007"
                    ElseIf strAprvRet(0) = "4" Then
                        strtag = "V040"
                    ElseIf strAprvRet(0) = "5" Then
                        strtag = "P008"
                    End If


                    ' Commit follows slot 0, so a failed update or delete rolls back both.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strtag, "PROCESS", objthedll.FNReadResource(strtag, "en-US", "MSG"), "")
                    ' The reply is built from dsTemp, which stays empty unless FnApprove answered
                    ' "1".
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsTemp, StrErrMsg)
                    Return StrLclRet

                ElseIf strmode = "NF" Then
                    ' New draft stores strscreenxml, the screen before the grid reparse, under the
                    ' menu, branch key and operating branch. P005 with "-1" marks success and P026
                    ' failure, and the transaction follows that status.
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        ' Built from dsnew, the first parse, so the reply's grid is still text.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet

                ElseIf strmode = "GF" Then
                    ' Draft update gives the row named by HDU_PK_ID the new strscreenxml; messages
                    ' and commit work as in NF.
                    Dim dsnew1 As DataSet = dsnew
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strScrMVal, strscreenxml, strUsrID, StrDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew1, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", "en-US", "MSG"), "")
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew1, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet

                ElseIf strmode = "R" Then
                    ' Reject removes the queue entry, then, only if that answered "-1", updates
                    ' the approval levels with "R" and tag 0. P004 or E001 follows, and the
                    ' transaction commits only when both steps succeeded.
                    Dim strRejApp As String = "R"
                    Dim intApptag As Integer = 0
                    objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdApprvlLvls(strMnuID, strunqid, strscreenxml, StrDtTime, strUsrID, AllowOverride, strRejApp, intApptag, strmode, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrLclRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' Slot 1 is rebuilt once more after the commit decision, from the same message
                    ' list.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Else
                End If
            Catch ex As Exception
                Throw
            Finally
                ' Still True only when an exception left a transactional branch before its own
                ' commit or rollback.
                If TxnFlag Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        'method to assign collection values to a data set with out parameters
        Private Function FnAssgnEvToStr(ByVal strXML As String, _
                                        ByRef Coln() As Collection, ByRef DS As DataSet)
            ' Parses the request twice: against _ScrXmlSchema into colnEntVar and DS, then into
            ' ParamDS, whose first row holds the ev parameters. The connection key joins user,
            ' screen and timestamp, so user "101" and screen "55" give "10155" followed by the
            ' evDateTime text. A request without rows in SAM_tBusnsOprtnLvls or TBLCONTROLDEF
            ' throws here.
            Try
                ' DS is ByRef, so the caller's dataset variable, dsobj in most calls, is replaced
                ' by this new one.
                DS = New DataSet
                Dim ParamDS As DataSet = New System.Data.DataSet
                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
                objxmlmsg.FuncGetXMLString(strXML, ParamDS, DS, StrErrMsg)
                strScrID = ParamDS.Tables(0).Rows(0).Item("evScrId")
                strUsrID = ParamDS.Tables(0).Rows(0).Item("evUsrId")
                strmode = ParamDS.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = ParamDS.Tables(0).Rows(0).Item("evMnuId")
                StrDtTime = ParamDS.Tables(0).Rows(0).Item("evDateTime")
                stropbrid = ParamDS.Tables(0).Rows(0).Item("evBrId")
                strLang = ParamDS.Tables(0).Rows(0).Item("evUsrBrwLang")
                ' The first table's name is later used for the caption lookup in FnFetchFrmDB's V
                ' branch.
                strTblName = DS.Tables(0).TableName
                strunqid = strUsrID & strScrID & StrDtTime
                strconn = objconfig.GetCnStr
                BrID = DS.Tables("SAM_tBusnsOprtnLvls").Rows(0).Item("BrID")
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Catch ex As Exception
                Throw
            End Try
        End Function

        'this function is used to add new column to a dataset and assign values to it
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Adds one string column to the first table and sets it on row 0 only. The table must
            ' have a row, the name must be new, and a DBNull argument cannot convert to the String
            ' parameter.
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()

            Catch ex As Exception
                Throw
            End Try
        End Function

        'this method is used to get the existing values and again rebind with table
        Public Function FnFillCusDetl(ByVal xmlstr As String)
            ' Fills the address and member name for the CusID in the first table. The address
            ' lookup counts only "-1" as found and otherwise uses an empty string. The member-name
            ' lookup's status is not checked, so a failed lookup throws when its table is read.
            ' The reply is "-1" with the raw dataset XML rather than one built through
            ' FuncSetXMLString.
            Try

                ' Parses into the field ds, which the reply is built from; FnAssgnEvToStr below
                ' parses the same text again into dsobj to fill the shared fields such as
                ' strunqid.
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                Dim strCusid As String
                Dim dsAddDet As New DataSet
                Dim dsMemName As New DataSet
                Dim strAddr As String
                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

                'add details
                strCusid = ds.Tables(0).Rows(0).Item("CusID")
                StrRet = objadd.FuncFetchAddDetail(strunqid, strCusid, "CUS", "")
                If StrRet(0) = "-1" Then
                    dsAddDet = objthedll.FnXMLToDS(StrRet(1), "")
                    strAddr = objthedll.FnXMLInAttrFrmt(dsAddDet)

                Else
                    strAddr = ""
                End If

                StrRet = objdal.FnFetchCusDetl(strunqid, strCusid)
                dsMemName = objthedll.FnXMLToDS(StrRet(1), "")
                ' The whole address set, in attribute format, goes into the first column of
                ' SAM_tAddDetl.
                ds.Tables("SAM_tAddDetl").Rows(0).Item(0) = strAddr
                ds.Tables("CUS_tCusMst").Rows(0)("MemFName") = dsMemName.Tables("CUS_tCusMst").Rows(0).Item("MemberName")

                StrRet(0) = "-1"
                StrRet(1) = objthedll.FnDSToXML(ds)
                Return StrRet

            Catch ex As Exception
                Throw
            End Try
        End Function

        'this is a blank method which exist in all files to execute an event
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, _
                                         ByVal Eventname As String, _
                                         Optional ByVal AllowOverride As Boolean = False)
            ' Returns the parsed screen rebuilt as XML with status "-1", whatever control and
            ' event are named, and reuses the field StrRet.
            Try
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet


            Catch ex As Exception
                Throw
            End Try
        End Function


        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Prepares a blank screen by parsing into a new dataset named DETAIL. It then sets
            ' both the operating branch in TBLCONTROL and the record's BrID from the branch entity
            ' variable before the reply is built. The local StrRet leaves the field untouched.
            Try
                Dim ds11 As New DataSet
                Dim StrRet(2) As String
                ds11.DataSetName = "DETAIL"
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds11, StrErrMsg, _ScrXmlSchema)
                ds11.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ds11.Tables("SAM_tBusnsOprtnLvls").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds11, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function


        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim CusID As Object
            ' Deletes under one transaction, and only the D tag does any work. For any other tag
            ' TxnFlag stays True, so the Finally rolls back the empty transaction while the reply
            ' carries "-1" with the current messages.
            Try
                ' The returned status is "-1" unless a D delete fails and is rolled back, which
                ' answers "0".
                StrRet(0) = "-1"
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, UdtTransactionLevel.ReadCommited)
                TxnFlag = True
                ' CusID is read before the Select, so every tag needs a LON_tDefaultersList row in
                ' the request.
                CusID = dsobj.Tables("LON_tDefaultersList").Rows(0).Item("CusID")
                strxml = objthedll.FnDSToXML(dsobj)
                Select Case strmode
                    Case "D"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' Only slot 0 takes FnDefaltAppChk's result. "-1" clears queue entries and
                        ' then removes the row. Otherwise FnDefseditChk must answer "-1" before
                        ' the same two deletes run, and a refusal adds V099.
                        StrLclRet(0) = objdal.FnDefaltAppChk(strunqid, CusID)
                        If StrLclRet(0) = "-1" Then
                            ' The queue is cleared before the row is removed; a failure there
                            ' leaves slot 0 other than "-1", so both steps roll back.
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelDefaultLst(strunqid, CusID, strLang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                    ' Slot 1 gets the message list here, but it is rebuilt below
                                    ' either way.
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else

                            StrLclRet(0) = objdal.FnDefseditChk(strunqid, BrID, ScrId, OprtnId)
                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objdal.FnDelDefaultLst(strunqid, CusID, strLang)
                                    If StrLclRet(0) = "-1" Then
                                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            Else
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                            End If

                        End If
                        ' Commits on "-1"; otherwise rolls back and answers "0" in StrRet.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            TxnFlag = False
                        End If

                End Select
                ' Slot 1 is built through StrLclRet and copied into StrRet, whose slot 0 holds the
                ' overall status.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                If TxnFlag Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try

        End Function


#Region "Properties"
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        ''' <summary>
        ''' Read by FnSetToDB's MC branch; an empty or Nothing value compares equal to "" in VB and
        ''' skips the parent entry.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        ''' <summary>
        ''' Content of the parent menu's new pending entry in FnSetToDB's MC branch.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Must be set before the data methods run: every schema parse uses it, and it is copied to
        ''' objbl and objdal before their calls.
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
        ''' Copied to objbl before validation and read directly for the V083 caption lookup.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
#End Region
    End Class
End Namespace
