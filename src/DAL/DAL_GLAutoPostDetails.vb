''' <summary>
''' Data access of the GL automatic posting screen: table SAM_tGLAutoPostDetls, keyed by the
''' clearing option (Outward, Inward), kept as the automatic posting purposes are, and the default
''' grid of each option's posting purposes (SAM_tGLAutoPostPrps).
''' </summary>
Public Class DAL_GLAutoPostDetails
    Inherits DAL_AutoPostDetails

    Protected Overrides ReadOnly Property StrTbl As String = "SAM_tGLAutoPostDetls"
    Protected Overrides ReadOnly Property StrCols As String() = {"Option", "Task", "GLHeadId", "Details"}

    ''' <summary>Stores a new option record, unapproved; the screen puts it in the unauthorised store. "-1", or "0" when the option is taken.</summary>
    Public Overloads Function FnInsert(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String, ByVal StrScrId As String, ByVal StrMode As String) As String()
        Return FnInsertMain(StrUnqId, StrScreenXml, StrCrtdBy, StrCrtdDt)
    End Function

    ''' <summary>The outward grid of the task: "-1" and its rows (Rownum, Type, Purpose, GLHeadId, Details), or "0" when it has none.</summary>
    Public Function FnPRD_OWGRDINSERT(ByVal StrUnqId As String, ByVal StrTask As String) As String()
        Return FnGrid(StrUnqId, StrTask, "Outward")
    End Function

    Public Function FnPRD_IWGRDINSERT(ByVal StrUnqId As String, ByVal StrTask As String) As String()
        Return FnGrid(StrUnqId, StrTask, "Inward")
    End Function

    Private Function FnGrid(ByVal StrUnqId As String, ByVal StrTask As String, ByVal StrOption As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Rownum"", ""Type"", ""Purpose"", ""GLHeadId"", ""Details"" FROM ""SAM_tGLAutoPostPrps"" WHERE ""Task"" = $1 AND ""Option"" = $2 ORDER BY ""Rownum""", StrTask, StrOption)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
    End Function
End Class
