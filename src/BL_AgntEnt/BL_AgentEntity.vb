Namespace BL_AgntEnt
    ''' <summary>
    ''' Business rules of the agent master screen.
    ''' </summary>
    Public Class BL_AgentEntity
        Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()
        Private ReadOnly objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' "-1" when the agent's branch is in SAM_tBrMst, else "0" with V001; element 1 is the message XML.
        ''' </summary>
        Public Function FnChkBranch(ByVal strXml As String, ByVal strUnqID As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsAgent As DataSet = Nothing, strerrmsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAgent, strerrmsg, ScrXmlSchema)
            If objDB.FuncGetTable(strUnqID, "SELECT BrId FROM SAM_tBrMst WHERE BrId = @p0", dsAgent.Tables("INS_tAgentEnt").Rows(0)("BrId")).Rows.Count > 0 Then
                Return {"-1", strerrmsg, ""}
            End If
            Return {"0", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "V001", "VALIDATION", ScrXmlCaption, "INS_tAgentEnt", "BrId"), ""}
        End Function
    End Class
End Namespace
