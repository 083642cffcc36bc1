Namespace SAM.BL
    ''' <summary>Checks of the user time restriction screen: those of clsBL_STRestriction, on users (SAM_tUsr).</summary>
    Public Class clsBLUTRestriction
        Inherits clsBL_STRestriction

        Public Sub New()
            objDAL = New SAM.DAL.clsDALUTRestriction
            StrKey = "UsrId"
            StrCaption = "User"
        End Sub

        Public Function FnChkUsrIdExists(ByVal StrUsrId As String, ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnChkMnuIDExists(StrUsrId, StrXml, StrUnqId)
        End Function

        Public Function FnChkValidUsrIDBL(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnChkValidMenuBL(StrXml, StrUnqId)
        End Function

        Public Function FnChkValidUSRBLM(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnChkValidMenuBLM(StrXml, StrUnqId)
        End Function

        ''' <summary>"-1" when the user exists, else "0".</summary>
        Public Function FnChkValidUsrId(ByVal StrUsrId As String, ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return {objDAL.FnGetDescFld(StrUnqId, StrUsrId)(0), ""}
        End Function

        ''' <summary>The user's stored restriction header as XML (empty table when there is none).</summary>
        Public Function FuncSelectDetails(ByVal StrUnqId As String, ByVal StrUsrId As String) As String
            Return objTDll.FnDSToXML(objDAL.FnSelHdr(StrUnqId, StrUsrId))
        End Function
    End Class
End Namespace
