Namespace WELNONOGEN
    ''' <summary>
    ''' Reads and changes the screen's entity variables. ColnEntVar(0) holds the names in order,
    ''' ColnEntVar(1) the values keyed by name; collection keys ignore case.
    ''' </summary>
    Public Class clsWELNONOGEN
        ''' <summary>
        ''' The value of the entity variable, or "" when the screen has none of that name.
        ''' </summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing OrElse Not ColnEntVar(1).Contains(strName) Then Return ""
            Return ColnEntVar(1)(strName)
        End Function

        ''' <summary>
        ''' Sets the entity variable, adding it after the others when the screen has none of that name.
        ''' </summary>
        Public Sub FnChngEntColValues(ByVal ColnEntVar() As Collection, ByVal strName As String, ByVal strValue As String)
            If ColnEntVar(1).Contains(strName) Then
                ColnEntVar(1).Remove(strName)
            Else
                ColnEntVar(0).Add(strName, strName)
            End If
            ColnEntVar(1).Add(strValue, strName)
        End Sub

        ''' <summary>
        ''' strerrmsg with one more message: the text of strMsgID in the screen's language, its "|"
        ''' filled with the caption of strTable.strColumn when one is named.
        ''' </summary>
        Friend Function FnAppendMsg(ByVal strerrmsg As String, ByVal ColnEntVar() As Collection, ByVal strMsgID As String, ByVal strType As String,
                                    Optional ByVal strCaptions As String = Nothing, Optional ByVal strTable As String = Nothing, Optional ByVal strColumn As String = Nothing) As String
            Dim strText As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource(strMsgID, FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            If strColumn IsNot Nothing Then strText = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(strCaptions, strTable, strColumn), strText)
            Return New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strerrmsg, strMsgID, strType, strText, "")
        End Function
    End Class
End Namespace
