''' <summary>
''' Data access of the automatic posting purposes screen: table SAM_tAutoPostDetls, keyed by
''' Purpose, with its history SAM_tAutoPostDetls_H, kept and approved as the payout types are.
''' </summary>
Public Class DAL_AutoPostDetails
    Inherits clsDAL_PayoutTypeEnt

    Protected Overrides ReadOnly Property StrTbl As String = "SAM_tAutoPostDetls"
    Protected Overrides ReadOnly Property StrCols As String() = {"Purpose", "PurposeDescr", "GLHeadId", "Narration"}

    ''' <summary>Stores a new purpose and its pending screen XML: "-1", or "0" when the purpose is taken.</summary>
    Public Function FnInsert(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String, ByVal StrScrId As String) As String()
        Return FnInserRec(StrUnqId, StrMnuId, StrMainVal, StrBrId, StrCrtdBy, StrCrtdDt, StrScreenXml, StrScrId)
    End Function

    Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String, ByVal StrOprBrId As String, ByVal StrMode As String, ByVal StrScrId As String) As String()
        Return FnUpdateRec(StrUnqId, StrMnuId, StrMainVal, StrBrId, StrCrtdBy, StrCrtdDt, StrScreenXml, StrOprBrId, StrMode, StrScrId)
    End Function

    ''' <summary>Saves the screen XML as a new draft, or over the draft of the PKID given; element 1 is the draft's PKID.</summary>
    Public Overloads Function FnDraftConf(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrPKID As String) As String()
        If objdraft.FnUpdateDraft(StrUnqId, StrPKID & "", StrMainVal, StrScreenXml, StrCrtdBy, StrCrtdDt)(0) = "-1" Then Return {"-1", StrPKID}
        Return FnDraftConf(StrUnqId, StrMnuId, StrMainVal, StrBrId, StrScreenXml, StrCrtdBy, StrCrtdDt)
    End Function

    ''' <summary>Puts the history entry of the PKID given in the screen's row: "-1", or "0" and V017 when there is none.</summary>
    Public Overloads Function FnSelectHistory(ByVal StrUnqId As String, ByVal StrPKID As String, ByVal ds As DataSet) As String()
        Return FnFillRow(FnSelectHistory(StrUnqId, StrPKID), ds)
    End Function
End Class
