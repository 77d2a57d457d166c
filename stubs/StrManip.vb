' Small working replacement of the framework's developer helper assembly, which cannot be had.
Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip
        ''' <summary>
        ''' The DataSet as XML with its inline schema, so empty tables and column order survive.
        ''' </summary>
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Dim objWriter As New StringWriter()
            ds.WriteXml(objWriter, XmlWriteMode.WriteSchema)
            Return objWriter.ToString()
        End Function

        ''' <summary>
        ''' Reads DataSet XML, plain XML or grid XML; an XSD in schema is read first. "" gives an empty DataSet.
        ''' </summary>
        Public Function FnXMLToDS(ByVal xml As String, ByVal schema As String) As DataSet
            Dim ds As New DataSet()
            If Not String.IsNullOrEmpty(schema) Then ds.ReadXmlSchema(New StringReader(schema))
            If Not String.IsNullOrEmpty(xml) Then ds.ReadXml(New StringReader(xml))
            Return ds
        End Function

        ''' <summary>
        ''' Grid XML: every column written as an attribute of its row element.
        ''' </summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim dsCopy As DataSet = ds.Copy()
            For Each dtTable As DataTable In dsCopy.Tables
                For Each objCol As DataColumn In dtTable.Columns
                    objCol.ColumnMapping = MappingType.Attribute
                Next
            Next
            Dim objWriter As New StringWriter()
            dsCopy.WriteXml(objWriter)
            Return objWriter.ToString()
        End Function

        ''' <summary>
        ''' The text of element id in Resources/[type].[lang].xml beside the program, else in en-US, else "".
        ''' </summary>
        Public Function FNReadResource(ByVal id As String, ByVal lang As String, ByVal type As String) As String
            If String.IsNullOrEmpty(id) Then Return ""
            For Each strLang As String In {lang, "en-US"}
                Dim strFile As String = Path.Combine(AppContext.BaseDirectory, "Resources", type & "." & strLang & ".xml")
                If File.Exists(strFile) Then
                    Dim objText As XElement = XDocument.Load(strFile).Root.Element(id)
                    If objText IsNot Nothing Then Return objText.Value
                End If
            Next
            Return ""
        End Function
    End Class
End Namespace
