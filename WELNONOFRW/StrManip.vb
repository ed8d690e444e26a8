Imports System.IO

Namespace FRW.TTDeveloper

    ''' <summary>
    ''' DataSet and XML conversions, and the message texts. Every cell read from XML is a String,
    ''' never DBNull; every column is written, so XML read back gives the same tables and columns
    ''' in the same order.
    ''' </summary>
    Public Class StrManip

        ''' <summary>
        ''' Reads XML of the form root, one element per row named after its table, and one child
        ''' element or attribute per cell. A cell element that holds elements keeps them as text.
        ''' With a schema, its tables and columns come first and in its order.
        ''' </summary>
        Public Function FnXMLToDS(ByVal strXml As String, Optional ByVal strSchema As String = "") As DataSet
            If String.IsNullOrWhiteSpace(strXml) Then Return FnReadDS(Nothing, strSchema)
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            doc.LoadXml(strXml)
            Return FnReadDS(doc.DocumentElement, strSchema)
        End Function

        Friend Shared Function FnReadDS(ByVal root As XmlElement, ByVal strSchema As String) As DataSet
            Dim ds As New DataSet
            If Not String.IsNullOrWhiteSpace(strSchema) Then
                ds.ReadXmlSchema(New StringReader(strSchema))
            End If
            If root Is Nothing Then Return ds
            ds.DataSetName = XmlConvert.DecodeName(root.LocalName)
            For Each rowNode As XmlNode In root.ChildNodes
                If rowNode.NodeType <> XmlNodeType.Element Then Continue For
                Dim strTable As String = XmlConvert.DecodeName(rowNode.LocalName)
                If Not ds.Tables.Contains(strTable) Then ds.Tables.Add(strTable)
                Dim dt As DataTable = ds.Tables(strTable)
                Dim cells As New List(Of KeyValuePair(Of String, String))
                For Each att As XmlAttribute In rowNode.Attributes
                    cells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(att.LocalName), att.Value))
                Next
                For Each cell As XmlNode In rowNode.ChildNodes
                    If cell.NodeType <> XmlNodeType.Element Then Continue For
                    Dim blnNested As Boolean = cell.ChildNodes.OfType(Of XmlElement)().Any()
                    cells.Add(New KeyValuePair(Of String, String)(XmlConvert.DecodeName(cell.LocalName), If(blnNested, cell.InnerXml, cell.InnerText)))
                Next
                Dim row As DataRow = dt.NewRow()
                For Each c As KeyValuePair(Of String, String) In cells
                    If Not dt.Columns.Contains(c.Key) Then dt.Columns.Add(c.Key, GetType(String))
                    row(c.Key) = c.Value
                Next
                dt.Rows.Add(row)
            Next
            ' Cells that neither the XML nor a later column filled read as "".
            For Each dt As DataTable In ds.Tables
                For Each row As DataRow In dt.Rows
                    For Each col As DataColumn In dt.Columns
                        If row.IsNull(col) AndAlso col.DataType Is GetType(String) Then row(col) = ""
                    Next
                Next
            Next
            Return ds
        End Function

        ''' <summary>Element XML of every row and column, rooted at the DataSet's name; "" for
        ''' Nothing.</summary>
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            If ds Is Nothing Then Return ""
            Return FnWriteDS(ds, ds.DataSetName, False)
        End Function

        ''' <summary>Attribute XML, one element per row; "" for Nothing or a DataSet with no
        ''' rows.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            If ds Is Nothing OrElse Not ds.Tables.Cast(Of DataTable)().Any(Function(t) t.Rows.Count > 0) Then Return ""
            Return FnWriteDS(ds, ds.DataSetName, True)
        End Function

        Friend Shared Function FnWriteDS(ByVal ds As DataSet, ByVal strRoot As String, ByVal blnAttr As Boolean) As String
            Dim sb As New System.Text.StringBuilder
            Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                w.WriteStartElement(XmlConvert.EncodeLocalName(strRoot))
                FnWriteTables(w, ds, blnAttr)
                ' A full end tag even with no rows, so callers can splice text before it.
                w.WriteFullEndElement()
            End Using
            Return sb.ToString()
        End Function

        Friend Shared Sub FnWriteTables(ByVal w As XmlWriter, ByVal ds As DataSet, ByVal blnAttr As Boolean)
            If ds Is Nothing Then Return
            For Each dt As DataTable In ds.Tables
                For Each row As DataRow In dt.Rows
                    w.WriteStartElement(XmlConvert.EncodeLocalName(dt.TableName))
                    For Each col As DataColumn In dt.Columns
                        Dim strVal As String = If(row.IsNull(col), "", Convert.ToString(row(col)))
                        If blnAttr Then
                            w.WriteAttributeString(XmlConvert.EncodeLocalName(col.ColumnName), strVal)
                        Else
                            w.WriteElementString(XmlConvert.EncodeLocalName(col.ColumnName), strVal)
                        End If
                    Next
                    w.WriteEndElement()
                Next
            Next
        End Sub

        ''' <summary>The text of a message id in a language, else in en-US, else "". Texts may hold
        ''' "|" where FnAssgnMsgParam puts its values.</summary>
        Public Function FNReadResource(ByVal strId As String, ByVal strLang As String, ByVal strType As String) As String
            If String.IsNullOrEmpty(strId) Then Return ""
            Dim dt As DataTable = DAComCon.FnQuery(Nothing,
                "SELECT MsgText FROM SYS_tMessage WHERE MsgId = @p0 AND Lang IN (@p1, 'en-US') ORDER BY Lang = @p1 DESC LIMIT 1",
                strId, If(strLang, "en-US"))
            If dt.Rows.Count = 0 Then Return ""
            Return CStr(dt.Rows(0)(0))
        End Function

    End Class

End Namespace
