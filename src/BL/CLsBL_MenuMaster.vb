Namespace SAM.BL
    ''' <summary>
    ''' Checks of the menu screen: the menu key and name, new or existing, its parent, approved for a
    ''' view. The key checks (given, new or existing, approved) serve the screens that inherit this
    ''' class too: each names the table and column of its key (StrKeyTbl, StrKeyCol) and how its
    ''' record's status is read (FnStatus).
    ''' </summary>
    Public Class CLsBL_MenuMaster
        Private objdal As New DAL.ClsDAL_MenuMaster
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The table of the screen's key row ("" for the first table).</summary>
        Protected Overridable ReadOnly Property StrKeyTbl As String = ""
        ''' <summary>The key column of the screen's key row.</summary>
        Protected Overridable ReadOnly Property StrKeyCol As String = "MnuId"
        ''' <summary>The schema the screen XML is read with ("" for none).</summary>
        Protected Overridable ReadOnly Property StrReadSchema As String = ""

        ''' <summary>The status of the record of the key row: "-1" and its SendToEdit, LstModBy, LstModDt and Approve, or "0".</summary>
        Protected Overridable Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            Return objdal.FuncGetMenuStatus(StrUnqId, dr("MnuId") & "")
        End Function

        ''' <summary>A new menu: "0" and V013 when MnuId is empty or V027 when the menu exists, else "-1".</summary>
        Public Function FnMenuValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkKey(StrUnqId, StrXml, True)
        End Function

        ''' <summary>A menu to modify: "0" and V013 when MnuId is empty or V017 when there is no such menu, else "-1".</summary>
        Public Function FnMenuValidation_Mod(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkKey(StrUnqId, StrXml, False)
        End Function

        ''' <summary>
        ''' A save: the checks of a new menu (tag NC or GC) or of a modified one, then MnuName is
        ''' mandatory (V013) and a parent (HLevel) must be a menu (V031). "-1" when all hold.
        ''' </summary>
        Public Overridable Function FnRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim dr As DataRow = FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            Dim StrRet() As String = FnChkKey(StrUnqId, StrXml, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "MC")
            If StrRet(0) = "0" Then Return StrRet
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            If (dr("MnuName") & "").Trim = "" Then Return FnChkFail(StrErrMsg, "V013", StrLang, "MnuName")
            If dr("HLevel") & "" <> "" AndAlso objdal.FuncGetMenuStatus(StrUnqId, dr("HLevel"))(0) <> "-1" Then Return FnChkFail(StrErrMsg, "V031", StrLang, "HLevel")
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>A menu to view: "-1" when it is approved, else "0" and V017 (no menu) or P019 (not yet approved).</summary>
        Public Function FuncApprovedMenuId(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnViewRecordValidation(StrUnqId, StrXml)
        End Function

        ''' <summary>A record to view (a screen, rights): "-1" when it is approved, else "0" and V017 (none) or P019 (not yet approved).</summary>
        Public Function FnViewRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim StrRet() As String = FnStatus(StrUnqId, FnKeyRow(StrXml, ColnEntVar, StrErrMsg))
            Dim StrCode As String = "V017"
            If StrRet(0) = "-1" Then
                If objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return {"-1", StrErrMsg}
                StrCode = "P019"
            End If
            Return FnChkFail(StrErrMsg, StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
        End Function

        ''' <summary>The key row of the screen XML, with its entity variables and the empty message block.</summary>
        Protected Function FnKeyRow(ByVal StrXml As String, ByRef ColnEntVar() As Collection, ByRef StrErrMsg As String) As DataRow
            Dim ds As DataSet = Nothing
            StrErrMsg = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, StrReadSchema)
            Return If(StrKeyTbl = "", ds.Tables(0), ds.Tables(StrKeyTbl)).Rows(0)
        End Function

        ''' <summary>"0" and the message StrCode appended to StrErrMsg; its text takes StrCaption, or is the plain text when there is none.</summary>
        Protected Function FnChkFail(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrLang As String, Optional ByVal StrCaption As String = Nothing) As String()
            Dim StrText As String = If(StrCaption Is Nothing, objTDll.FNReadResource(StrCode, StrLang, "MSG"), objXMLMsg.FnGetMsg(StrCode, StrLang, StrCaption, "", ""))
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", StrText, "")}
        End Function

        ''' <summary>The key given (V013): "-1", else "0".</summary>
        Protected Function FnChkGiven(ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim dr As DataRow = FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            If (dr(StrKeyCol) & "").Trim = "" Then Return FnChkFail(StrErrMsg, "V013", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), StrKeyCol)
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>The record free for a new entry (V027) or there for an old one (V017): "-1", else "0".</summary>
        Protected Function FnChkNew(ByVal StrUnqId As String, ByVal StrXml As String, ByVal BlnNew As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim dr As DataRow = FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            If (FnStatus(StrUnqId, dr)(0) = "-1") = BlnNew Then Return FnChkFail(StrErrMsg, If(BlnNew, "V027", "V017"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>The key given (V013), and free for a new entry (V027) or there for an old one (V017).</summary>
        Protected Function FnChkKey(ByVal StrUnqId As String, ByVal StrXml As String, ByVal BlnNew As Boolean) As String()
            Dim StrRet() As String = FnChkGiven(StrXml)
            If StrRet(0) = "0" Then Return StrRet
            Return FnChkNew(StrUnqId, StrXml, BlnNew)
        End Function
    End Class
End Namespace
