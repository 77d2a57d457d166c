' Small working replacement of the framework's screen XML assembly, which cannot be had.
' Screen XML: <SCREEN><ENTVAR>entity variables</ENTVAR><DETAIL>tables</DETAIL><MESSAGES>...</MESSAGES></SCREEN>
Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage
        ''' <summary>
        ''' Reads the screen XML: ColnEntVar (0) the entity variable names in order, (1) their values
        ''' keyed by name; ds a new DataSet from DETAIL (the XSD in schema first); strerrmsg the MESSAGES XML or "".
        ''' </summary>
        Public Function FuncGetXMLString(ByVal xml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByRef strerrmsg As String, ByVal schema As String) As Boolean
            Dim objDoc As New XmlDocument()
            objDoc.LoadXml(xml)
            ColnEntVar = {New Collection(), New Collection()}
            For Each objVar As XmlNode In objDoc.SelectNodes("/SCREEN/ENTVAR/*")
                If Not ColnEntVar(1).Contains(objVar.Name) Then
                    ColnEntVar(0).Add(objVar.Name, objVar.Name)
                    ColnEntVar(1).Add(objVar.InnerText, objVar.Name)
                End If
            Next
            ds = New DataSet()
            If Not String.IsNullOrEmpty(schema) Then ds.ReadXmlSchema(New StringReader(schema))
            Dim objDetail As XmlNode = objDoc.SelectSingleNode("/SCREEN/DETAIL")
            If objDetail IsNot Nothing Then ds.ReadXml(New StringReader(objDetail.OuterXml))
            Dim objMsgs As XmlNode = objDoc.SelectSingleNode("/SCREEN/MESSAGES")
            strerrmsg = If(objMsgs IsNot Nothing AndAlso objMsgs.HasChildNodes, objMsgs.OuterXml, "")
            Return True
        End Function

        ''' <summary>
        ''' Writes the screen XML; the tables go under DETAIL whatever the DataSet's name.
        ''' </summary>
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strerrmsg As String) As String
            Dim objWriter As New StringWriter()
            Using objXml As XmlWriter = XmlWriter.Create(objWriter, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                objXml.WriteStartElement("SCREEN")
                objXml.WriteStartElement("ENTVAR")
                If ColnEntVar IsNot Nothing Then
                    For Each strName As String In ColnEntVar(0)
                        objXml.WriteElementString(strName, Convert.ToString(ColnEntVar(1)(strName)))
                    Next
                End If
                objXml.WriteEndElement()
                Dim strOldName As String = ds.DataSetName
                ds.DataSetName = "DETAIL"
                ds.WriteXml(objXml)
                ds.DataSetName = strOldName
                objXml.WriteRaw(If(String.IsNullOrEmpty(strerrmsg), "<MESSAGES />", strerrmsg))
                objXml.WriteEndElement()
            End Using
            Return objWriter.ToString()
        End Function

        ''' <summary>
        ''' Returns strerrmsg with one more MESSAGE element.
        ''' </summary>
        Public Function FuncAppendMessage(ByVal strerrmsg As String, ByVal id As String, ByVal type As String, ByVal text As String, ByVal extra As String) As String
            Dim objDoc As New XmlDocument()
            objDoc.LoadXml(If(String.IsNullOrEmpty(strerrmsg), "<MESSAGES />", strerrmsg))
            Dim objMsg As XmlElement = objDoc.CreateElement("MESSAGE")
            objMsg.SetAttribute("ID", id)
            objMsg.SetAttribute("TYPE", type)
            objMsg.InnerText = text
            objDoc.DocumentElement.AppendChild(objMsg)
            Return objDoc.OuterXml
        End Function

        ''' <summary>
        ''' The caption of table.column in the captions XML, else the column's name.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal captions As String, ByVal table As String, ByVal column As String) As String
            If Not String.IsNullOrEmpty(captions) Then
                Dim objDoc As New XmlDocument()
                objDoc.LoadXml(captions)
                Dim objTable As XmlElement = objDoc.DocumentElement(table)
                If objTable IsNot Nothing AndAlso objTable.HasAttribute(column) Then Return objTable.GetAttribute(column)
            End If
            Return column
        End Function

        ''' <summary>
        ''' Fills each "|" of text, in order, with the next of the "|"-separated params.
        ''' </summary>
        Public Shared Function FnAssgnMsgParam(ByVal params As String, ByVal text As String) As String
            Dim strValues() As String = If(params, "").Split("|"c)
            Dim strParts() As String = If(text, "").Split("|"c)
            Dim strResult As String = strParts(0)
            For i As Integer = 1 To strParts.Length - 1
                strResult &= If(i <= strValues.Length, strValues(i - 1), "") & strParts(i)
            Next
            Return strResult
        End Function
    End Class
End Namespace
