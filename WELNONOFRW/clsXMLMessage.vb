Imports System.Security
Imports WELNONOFRW.FRW.TTDeveloper

Namespace FRW.TTXMLMessage

    ''' <summary>
    ''' The envelope of requests and responses:
    ''' &lt;XMLMSG&gt;&lt;ENTITYVAR&gt; one element per ev variable &lt;/ENTITYVAR&gt;&lt;DETAIL&gt;
    ''' the screen's tables &lt;/DETAIL&gt;&lt;ERRMSG&gt; one MSG per message &lt;/ERRMSG&gt;&lt;/XMLMSG&gt;.
    ''' The ev variables travel as ColnEntVar(0), a Collection keyed by name (without regard to
    ''' case) whose items are {name, value} pairs in their order.
    ''' </summary>
    Public Class clsXMLMessage

        ''' <summary>
        ''' Parses the envelope: ColnEntVar gets the ev variables and ds the DETAIL tables. With a
        ''' screen schema, ds holds the schema's tables and columns only, in its order, as a screen
        ''' posts them; a schema table the envelope lacks holds one row of empty cells. A message
        ''' buffer that holds no message takes the envelope's messages; one that holds messages is
        ''' kept as it is.
        ''' </summary>
        Public Sub FuncGetXMLString(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "")
            Dim root As XmlElement = FnLoad(strXml)
            Dim coln As New Collection
            For Each ev As XmlElement In FnChildren(root, "ENTITYVAR")
                If Not coln.Contains(ev.LocalName) Then coln.Add(New String() {ev.LocalName, ev.InnerText}, ev.LocalName)
            Next
            ColnEntVar = New Collection() {coln}
            ds = FnReadDetail(root, strSchema)
            FnTakeMessages(root, strErrMsg)
        End Sub

        ''' <summary>
        ''' The same, with the ev variables as the single row of dsEntVar's first table.
        ''' </summary>
        Public Sub FuncGetXMLString(ByVal strXml As String, ByRef dsEntVar As DataSet, ByRef ds As DataSet, ByRef strErrMsg As String)
            Dim root As XmlElement = FnLoad(strXml)
            Dim dt As New DataTable("ENTITYVAR")
            Dim row As DataRow = dt.NewRow()
            dt.Rows.Add(row)
            For Each ev As XmlElement In FnChildren(root, "ENTITYVAR")
                If Not dt.Columns.Contains(ev.LocalName) Then dt.Columns.Add(ev.LocalName, GetType(String))
                row(ev.LocalName) = ev.InnerText
            Next
            dsEntVar = New DataSet("ENTITYVAR")
            dsEntVar.Tables.Add(dt)
            ds = FnReadDetail(root, "")
            FnTakeMessages(root, strErrMsg)
        End Sub

        ''' <summary>Writes the envelope: the ev variables, the tables of ds under DETAIL whatever
        ''' its name, and the messages.</summary>
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String) As String
            Dim sb As New System.Text.StringBuilder
            Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True, .ConformanceLevel = ConformanceLevel.Fragment})
                w.WriteStartElement("XMLMSG")
                w.WriteStartElement("ENTITYVAR")
                If ColnEntVar IsNot Nothing AndAlso ColnEntVar.Length > 0 AndAlso ColnEntVar(0) IsNot Nothing Then
                    For Each pair As String() In ColnEntVar(0)
                        w.WriteElementString(pair(0), pair(1))
                    Next
                End If
                w.WriteFullEndElement()
                w.WriteStartElement("DETAIL")
                StrManip.FnWriteTables(w, ds, False)
                w.WriteFullEndElement()
                w.WriteRaw(FnNormErrMsg(strErrMsg))
                w.WriteEndElement()
            End Using
            Return sb.ToString()
        End Function

        ''' <summary>Adds one MSG to the messages and returns them as one ERRMSG element. The last
        ''' argument is accepted and not used.</summary>
        Public Function FuncAppendMessage(ByVal strErrMsg As String, ByVal strMsgId As String, ByVal strMsgType As String, ByVal strMsgDesc As String, Optional ByVal strExtra As String = "") As String
            Dim strMsgs As String = FnNormErrMsg(strErrMsg)
            Return strMsgs.Substring(0, strMsgs.Length - "</ERRMSG>".Length) & FnMsg(strMsgId, strMsgType, strMsgDesc) & "</ERRMSG>"
        End Function

        ''' <summary>The caption of a column in the caption XML
        ''' (&lt;CAPTIONS&gt;&lt;table&gt;&lt;column&gt;caption...), matched without regard to case; a
        ''' Nothing table searches every table. Without a caption, the column's own name.</summary>
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTable As String, ByVal strColumn As String) As String
            If Not String.IsNullOrWhiteSpace(strCaptionXml) Then
                Dim doc As New XmlDocument
                doc.LoadXml(strCaptionXml)
                For Each tbl As XmlElement In doc.DocumentElement.ChildNodes.OfType(Of XmlElement)()
                    If strTable IsNot Nothing AndAlso Not String.Equals(tbl.LocalName, strTable, StringComparison.OrdinalIgnoreCase) Then Continue For
                    For Each col As XmlElement In tbl.ChildNodes.OfType(Of XmlElement)()
                        If String.Equals(col.LocalName, strColumn, StringComparison.OrdinalIgnoreCase) Then Return col.InnerText
                    Next
                Next
            End If
            Return strColumn
        End Function

        ''' <summary>Puts the "|"-separated values of strParams, in order, where the template holds
        ''' "|"; a missing value gives "".</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParams As String, ByVal strTemplate As String) As String
            Dim values() As String = If(strParams, "").Split("|"c)
            Dim parts() As String = If(strTemplate, "").Split("|"c)
            Dim sb As New System.Text.StringBuilder(parts(0))
            For i As Integer = 1 To parts.Length - 1
                sb.Append(If(i - 1 < values.Length, values(i - 1), "")).Append(parts(i))
            Next
            Return sb.ToString()
        End Function

        Private Shared Function FnLoad(ByVal strXml As String) As XmlElement
            If String.IsNullOrWhiteSpace(strXml) Then Return Nothing
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            doc.LoadXml(strXml)
            Return doc.DocumentElement
        End Function

        Private Shared Function FnChildren(ByVal root As XmlElement, ByVal strName As String) As IEnumerable(Of XmlElement)
            If root Is Nothing OrElse root(strName) Is Nothing Then Return Enumerable.Empty(Of XmlElement)()
            Return root(strName).ChildNodes.OfType(Of XmlElement)()
        End Function

        Private Shared Function FnReadDetail(ByVal root As XmlElement, ByVal strSchema As String) As DataSet
            Dim ds As DataSet = StrManip.FnReadDS(If(root Is Nothing, Nothing, root("DETAIL")), strSchema)
            ds.DataSetName = "DETAIL"
            If String.IsNullOrWhiteSpace(strSchema) Then Return ds
            Dim dsSchema As DataSet = StrManip.FnReadDS(Nothing, strSchema)
            For Each dt As DataTable In ds.Tables.Cast(Of DataTable)().ToList()
                If Not dsSchema.Tables.Contains(dt.TableName) Then
                    ds.Tables.Remove(dt)
                    Continue For
                End If
                For Each col As DataColumn In dt.Columns.Cast(Of DataColumn)().ToList()
                    If Not dsSchema.Tables(dt.TableName).Columns.Contains(col.ColumnName) Then dt.Columns.Remove(col)
                Next
                If dt.Rows.Count = 0 Then dt.Rows.Add(dt.Columns.Cast(Of DataColumn)().Select(Function(c) CObj("")).ToArray())
            Next
            Return ds
        End Function

        Private Shared Sub FnTakeMessages(ByVal root As XmlElement, ByRef strErrMsg As String)
            If root Is Nothing OrElse root("ERRMSG") Is Nothing Then Return
            If FnNormErrMsg(strErrMsg) = "<ERRMSG></ERRMSG>" Then strErrMsg = FnNormErrMsg(root("ERRMSG").OuterXml)
        End Sub

        ''' <summary>The messages as one ERRMSG element: Nothing or "" give an empty one, text that
        ''' holds an ERRMSG element gives that element, other text becomes one message.</summary>
        Private Shared Function FnNormErrMsg(ByVal strErrMsg As String) As String
            If String.IsNullOrWhiteSpace(strErrMsg) Then Return "<ERRMSG></ERRMSG>"
            Dim i As Integer = strErrMsg.IndexOf("<ERRMSG", StringComparison.Ordinal)
            If i < 0 Then Return "<ERRMSG>" & FnMsg("", "ERROR", strErrMsg) & "</ERRMSG>"
            Dim j As Integer = strErrMsg.LastIndexOf("</ERRMSG>", StringComparison.Ordinal)
            If j < i Then Return "<ERRMSG></ERRMSG>"
            Return strErrMsg.Substring(i, j + "</ERRMSG>".Length - i)
        End Function

        Private Shared Function FnMsg(ByVal strMsgId As String, ByVal strMsgType As String, ByVal strMsgDesc As String) As String
            Return "<MSG><MSGID>" & SecurityElement.Escape(If(strMsgId, "")) & "</MSGID><MSGTYPE>" &
                SecurityElement.Escape(If(strMsgType, "").ToUpperInvariant()) & "</MSGTYPE><MSGDESC>" &
                SecurityElement.Escape(If(strMsgDesc, "")) & "</MSGDESC></MSG>"
        End Function

    End Class

End Namespace
