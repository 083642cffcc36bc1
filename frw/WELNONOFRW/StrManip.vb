Namespace FRW.TTDeveloper
    ''' <summary>
    ''' DataSets to XML and back, message texts from Messages.xml, and entity-variable reads.
    ''' </summary>
    Public Class StrManip
        Private Shared ObjResource As XmlDocument

        ''' <summary>
        ''' The text of a resource (type "MSG" for messages) by code and language; en-US stands in
        ''' for a language that has no text, and the code itself for an unknown code.
        ''' </summary>
        Public Function FNReadResource(ByVal StrCode As String, ByVal StrLang As String, Optional ByVal StrType As String = "MSG") As String
            Try
                If ObjResource Is Nothing Then
                    Dim objDoc As New XmlDocument
                    objDoc.Load(Path.Combine(AppContext.BaseDirectory, "Messages.xml"))
                    ObjResource = objDoc
                End If
                For Each StrTryLang As String In {StrLang, "en-US"}
                    For Each objNode As XmlNode In ObjResource.DocumentElement.SelectNodes(StrType)
                        If objNode.Attributes("CODE").Value = StrCode AndAlso objNode.Attributes("LANG").Value = StrTryLang Then Return objNode.InnerText
                    Next
                Next
                Return StrCode & ""
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The DataSet as XML with its schema, so that empty tables, column order and types come back.</summary>
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Using objSw As New StringWriter
                ds.WriteXml(objSw, XmlWriteMode.WriteSchema)
                Return objSw.ToString
            End Using
        End Function

        ''' <summary>
        ''' Reads XML into a DataSet: the schema inside the XML or the one given, else one inferred
        ''' from the elements. Empty XML gives an empty DataSet.
        ''' </summary>
        Public Function FnXMLToDS(ByVal StrXml As String, Optional ByVal StrSchema As String = "") As DataSet
            Dim ds As New DataSet
            If Not String.IsNullOrEmpty(StrSchema) Then ds.ReadXmlSchema(New StringReader(StrSchema))
            If Not String.IsNullOrEmpty(StrXml) Then ds.ReadXml(New StringReader(StrXml))
            Return ds
        End Function

        ''' <summary>Rows as elements whose columns are attributes, under the DataSet's name.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Return FnRowsToXML(ds, True)
        End Function

        ''' <summary>Rows as elements whose columns are child elements, under the DataSet's name.</summary>
        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return FnRowsToXML(ds, False)
        End Function

        ''' <summary>An entity variable's value by name (any case), "" when it is not there.</summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar As Collection(), ByVal StrName As String) As String
            If ColnEntVar Is Nothing OrElse Not ColnEntVar(1).Contains(StrName) Then Return ""
            Return Convert.ToString(ColnEntVar(1)(StrName))
        End Function

        Private Function FnRowsToXML(ByVal ds As DataSet, ByVal BlnAttr As Boolean) As String
            Dim objSb As New Text.StringBuilder
            Using objWr As XmlWriter = XmlWriter.Create(objSb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                objWr.WriteStartElement(XmlConvert.EncodeLocalName(ds.DataSetName))
                FnWriteRows(objWr, ds, BlnAttr)
                objWr.WriteEndElement()
            End Using
            Return objSb.ToString
        End Function

        ''' <summary>
        ''' Writes each row as an element named after its table. A null cell is written empty so
        ''' that the column is kept; attribute form leaves it out.
        ''' </summary>
        Friend Shared Sub FnWriteRows(ByVal objWr As XmlWriter, ByVal ds As DataSet, ByVal BlnAttr As Boolean)
            For Each dt As DataTable In ds.Tables
                For Each dr As DataRow In dt.Rows
                    objWr.WriteStartElement(XmlConvert.EncodeLocalName(dt.TableName))
                    For Each dc As DataColumn In dt.Columns
                        If BlnAttr Then
                            If Not IsDBNull(dr(dc)) Then objWr.WriteAttributeString(XmlConvert.EncodeLocalName(dc.ColumnName), Convert.ToString(dr(dc)))
                        Else
                            objWr.WriteElementString(XmlConvert.EncodeLocalName(dc.ColumnName), Convert.ToString(dr(dc)))
                        End If
                    Next
                    objWr.WriteEndElement()
                Next
            Next
        End Sub
    End Class

    ''' <summary>Decodes the HTML-encoded text that the web tier sends in fields that carry markup.</summary>
    Public Class Encoder
        Public Function Decode(ByVal ObjValue As Object) As String
            Return Net.WebUtility.HtmlDecode(Convert.ToString(ObjValue))
        End Function
    End Class
End Namespace
