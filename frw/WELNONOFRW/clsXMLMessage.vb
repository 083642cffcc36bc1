Namespace FRW.TTXMLMessage
    ''' <summary>
    ''' The screen XML. A request or answer is one root element (the DataSet's name, DETAIL by
    ''' default) holding one element per table row, named after its table, whose child elements or
    ''' attributes are the columns; the entity variables stand in one ENTVAR element and the
    ''' messages in the ERRMSG block:
    ''' &lt;DETAIL&gt;&lt;SAM_tX&gt;&lt;Col&gt;v&lt;/Col&gt;&lt;/SAM_tX&gt;&lt;ENTVAR&gt;&lt;evUsrId&gt;U1&lt;/evUsrId&gt;&lt;/ENTVAR&gt;&lt;ERRMSG&gt;&lt;MSG&gt;...&lt;/MSG&gt;&lt;/ERRMSG&gt;&lt;/DETAIL&gt;
    ''' The entity variables are held in a pair of Collections keyed by name: element 0 the names,
    ''' element 1 the values.
    ''' </summary>
    Public Class clsXMLMessage
        Private Const StrEntTag As String = "ENTVAR"
        Private Const StrMsgTag As String = "ERRMSG"
        Private objTDll As New TTDeveloper.StrManip

        ''' <summary>
        ''' Splits a request into its entity variables and its tables (all columns String, or typed
        ''' by the schema given). The message block starts empty.
        ''' </summary>
        Public Function FuncGetXMLString(ByVal StrXml As String, ByRef ColnEntVar As Collection(), ByRef ds As DataSet, ByRef StrErrMsg As String, Optional ByVal StrSchema As String = "") As Boolean
            Dim dsEnt As DataSet = Nothing
            FuncGetXMLString(StrXml, dsEnt, ds, StrErrMsg)
            If Not String.IsNullOrEmpty(StrSchema) Then
                Dim dsTyped As New DataSet(ds.DataSetName)
                dsTyped.ReadXmlSchema(New StringReader(StrSchema))
                dsTyped.Merge(ds, False, MissingSchemaAction.Add)
                ds = dsTyped
            End If
            ColnEntVar = {New Collection, New Collection}
            For Each dc As DataColumn In dsEnt.Tables(0).Columns
                ColnEntVar(0).Add(dc.ColumnName, dc.ColumnName)
                ColnEntVar(1).Add(dsEnt.Tables(0).Rows(0)(dc), dc.ColumnName)
            Next
            Return True
        End Function

        ''' <summary>As above, with the entity variables as the one row of table ENTVAR.</summary>
        Public Function FuncGetXMLString(ByVal StrXml As String, ByRef dsEnt As DataSet, ByRef ds As DataSet, ByRef StrErrMsg As String) As Boolean
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(StrXml)
            ds = New DataSet(objDoc.DocumentElement.Name)
            For Each objRow As XmlNode In objDoc.DocumentElement.ChildNodes
                If objRow.NodeType <> XmlNodeType.Element OrElse objRow.Name = StrMsgTag OrElse objRow.NamespaceURI = Schema.XmlSchema.Namespace Then Continue For
                Dim StrTbl As String = XmlConvert.DecodeName(objRow.Name)
                Dim lstCells As New List(Of KeyValuePair(Of String, String))
                For Each objAttr As XmlAttribute In objRow.Attributes
                    lstCells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(objAttr.Name), objAttr.Value))
                Next
                For Each objCol As XmlNode In objRow.ChildNodes
                    If objCol.NodeType <> XmlNodeType.Element Then Continue For
                    lstCells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(objCol.Name), If(objCol.SelectSingleNode("*") Is Nothing, objCol.InnerText, objCol.InnerXml)))
                Next
                If Not ds.Tables.Contains(StrTbl) Then ds.Tables.Add(StrTbl)
                For Each objCell In lstCells
                    If Not ds.Tables(StrTbl).Columns.Contains(objCell.Key) Then ds.Tables(StrTbl).Columns.Add(objCell.Key)
                Next
                Dim dr As DataRow = ds.Tables(StrTbl).NewRow
                For Each objCell In lstCells
                    dr(objCell.Key) = objCell.Value
                Next
                ds.Tables(StrTbl).Rows.Add(dr)
            Next
            dsEnt = New DataSet
            If ds.Tables.Contains(StrEntTag) Then
                Dim dtEnt As DataTable = ds.Tables(StrEntTag)
                ds.Tables.Remove(dtEnt)
                dsEnt.Tables.Add(dtEnt)
            Else
                dsEnt.Tables.Add(StrEntTag).Rows.Add()
            End If
            StrErrMsg = "<" & StrMsgTag & "></" & StrMsgTag & ">"
            Return True
        End Function

        ''' <summary>The answer: the DataSet's rows, the entity variables and the message block.</summary>
        Public Function FuncSetXMLString(ByVal ColnEntVar As Collection(), ByVal ds As DataSet, ByVal StrErrMsg As String) As String
            Dim objSb As New Text.StringBuilder
            Using objWr As XmlWriter = XmlWriter.Create(objSb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                objWr.WriteStartElement(If(ds Is Nothing OrElse ds.DataSetName = "NewDataSet", "DETAIL", XmlConvert.EncodeLocalName(ds.DataSetName)))
                If ds IsNot Nothing Then TTDeveloper.StrManip.FnWriteRows(objWr, ds, False)
                objWr.WriteStartElement(StrEntTag)
                If ColnEntVar IsNot Nothing Then
                    For IntI As Integer = 1 To ColnEntVar(0).Count
                        objWr.WriteElementString(ColnEntVar(0)(IntI), Convert.ToString(ColnEntVar(1)(IntI)))
                    Next
                End If
                objWr.WriteEndElement()
                objWr.WriteRaw(If(String.IsNullOrEmpty(StrErrMsg), "<" & StrMsgTag & "></" & StrMsgTag & ">", StrErrMsg))
                objWr.WriteEndElement()
            End Using
            Return objSb.ToString
        End Function

        ''' <summary>Adds one message (code, type, text and a parameter) to the end of the message block.</summary>
        Public Function FuncAppendMessage(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrType As String, ByVal StrText As String, Optional ByVal StrParam As String = "") As String
            Dim objSb As New Text.StringBuilder
            Using objWr As XmlWriter = XmlWriter.Create(objSb, New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                objWr.WriteStartElement("MSG")
                objWr.WriteElementString("CODE", StrCode & "")
                objWr.WriteElementString("TYPE", StrType & "")
                objWr.WriteElementString("TEXT", StrText & "")
                objWr.WriteElementString("PARAM", StrParam & "")
                objWr.WriteEndElement()
            End Using
            Dim IntEnd As Integer = (StrErrMsg & "").LastIndexOf("</" & StrMsgTag & ">")
            If IntEnd < 0 Then Return "<" & StrMsgTag & ">" & objSb.ToString & "</" & StrMsgTag & ">"
            Return StrErrMsg.Insert(IntEnd, objSb.ToString)
        End Function

        ''' <summary>A message text with the parameters given put in; with none, the text keeps its "|" marks.</summary>
        Public Function FnGetMsg(ByVal StrCode As String, ByVal StrLang As String, ByVal StrParam1 As String, ByVal StrParam2 As String, ByVal StrParam3 As String) As String
            Dim StrParams As String = String.Join("|", {StrParam1, StrParam2, StrParam3}.Where(Function(StrP) Not String.IsNullOrEmpty(StrP)))
            Dim StrMsg As String = objTDll.FNReadResource(StrCode, StrLang, "MSG")
            If StrParams = "" Then Return StrMsg
            Return FnAssgnMsgParam(StrParams, StrMsg)
        End Function

        ''' <summary>Puts the "|"-separated parameters, in order, in place of the "|" marks of the message.</summary>
        Public Shared Function FnAssgnMsgParam(ByVal StrParams As String, ByVal StrMsg As String) As String
            Dim StrParts() As String = (StrMsg & "").Split("|"c)
            Dim StrValues() As String = (StrParams & "").Split("|"c)
            Dim objSb As New Text.StringBuilder(StrParts(0))
            For IntI As Integer = 1 To StrParts.Length - 1
                If IntI - 1 < StrValues.Length Then objSb.Append(StrValues(IntI - 1))
                objSb.Append(StrParts(IntI))
            Next
            Return objSb.ToString
        End Function

        ''' <summary>
        ''' The caption of a column from the screen's caption XML (&lt;root&gt;&lt;Table&gt;&lt;Column&gt;Caption...),
        ''' or the column's name when the screen has none.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal StrCaptionXml As String, ByVal StrTable As String, ByVal StrColumn As String) As String
            If Not String.IsNullOrEmpty(StrCaptionXml) Then
                Dim objDoc As New XmlDocument
                objDoc.LoadXml(StrCaptionXml)
                Dim objTbl As XmlElement = objDoc.DocumentElement(StrTable)
                If objTbl IsNot Nothing AndAlso objTbl(StrColumn) IsNot Nothing Then Return objTbl(StrColumn).InnerText
            End If
            Return StrColumn
        End Function
    End Class
End Namespace
