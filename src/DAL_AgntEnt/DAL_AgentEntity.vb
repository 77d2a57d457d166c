Namespace DAL_AgntEnt
    ''' <summary>
    ''' Data access of the agent master screen: INS_tAgentEnt, keyed by BrId and AgentID.
    ''' </summary>
    Public Class clsDAL_AgentEntity
        Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
        Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()
        Private ReadOnly objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()
        Private ReadOnly strKeys() As String = {"BrId", "AgentID"}
        Private Const AgentWhere As String = " FROM INS_tAgentEnt WHERE BrId = @p0 AND AgentID = @p1"
        Private Const RecStatSelect As String = "SELECT SendToEdit, LstModBy, LstModDt" & AgentWhere

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' "1" when an agent of the branch has this customer, else "0".
        ''' </summary>
        Public Function FnIScusIDAnAgent(ByVal strUnqID As String, ByVal strCusID As String, ByVal strBrID As String) As String()
            Dim dtAgent As DataTable = objDB.FuncGetTable(strUnqID, "SELECT AgentID FROM INS_tAgentEnt WHERE BrId = @p0 AND CusID = @p1", strBrID, strCusID)
            Return {If(dtAgent.Rows.Count > 0, "1", "0"), "", ""}
        End Function

        ''' <summary>
        ''' "1" with the customer when CIF_tCusMst has it in the branch, else "0".
        ''' </summary>
        Public Function FnFetchCusdet(ByVal strUnqID As String, ByVal strCusID As String, ByVal strBrID As String) As String()
            Return DAL_WELNONO.clsWELNONO.FnTableResult("1", "0", objDB.FuncGetTable(strUnqID, "SELECT BrID, CusID, CusName FROM CIF_tCusMst WHERE BrID = @p0 AND CusID = @p1", strBrID, strCusID))
        End Function

        ''' <summary>
        ''' Inserts the agent of the screen XML. With bolmod "Y" (no approval needed) it is stored
        ''' approved, else waiting for approval. "-1" with P006, or "0" with E001 when the key exists.
        ''' </summary>
        Public Function FuncINS_AgentInsert(ByVal strXml As String, ByVal bolmod As String, ByVal strUnqID As String, ByVal allowoverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsAgent As DataSet = Nothing, strerrmsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAgent, strerrmsg, ScrXmlSchema)
            Dim objRow As DataRow = dsAgent.Tables("INS_tAgentEnt").Rows(0)
            If objDB.FuncGetTable(strUnqID, "SELECT AgentID" & AgentWhere, objRow("BrId"), objRow("AgentID")).Rows.Count > 0 Then
                Return {"0", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "E001", "ERROR"), ""}
            End If
            objDB.FuncSaveRow(strUnqID, "INS_tAgentEnt", objRow, Nothing,
                "CrtdBy", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), "CrtdDt", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"),
                "Approve", If(bolmod = "Y", "Y", "N"), "Reject", "N", "SendToEdit", If(bolmod = "Y", "N", "Y"))
            Return {"-1", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "P006", "PROCESS"), ""}
        End Function

        ''' <summary>
        ''' modbln "Y" (modify): writes the agent's columns, SendToEdit "Y"; modbln "R": marks it
        ''' rejected; insbln "Y" (approve): writes the approved columns and marks it approved.
        ''' "-1" when a row changed, else "0"; element 1 is the message XML.
        ''' </summary>
        Public Function FuncINS_SAgentUpdate(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String, ByVal modbln As String, ByVal insbln As String, ByVal strMode As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsAgent As DataSet = Nothing, strerrmsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAgent, strerrmsg, ScrXmlSchema)
            Dim objRow As DataRow = dsAgent.Tables("INS_tAgentEnt").Rows(0)
            Dim intRows As Integer
            If modbln = "Y" Then
                intRows = objDB.FuncSaveRow(strUnqID, "INS_tAgentEnt", objRow, strKeys, "SendToEdit", "Y")
            ElseIf modbln = "R" Then
                intRows = objDB.FuncExecute(strUnqID, "UPDATE INS_tAgentEnt SET Reject = 'Y', SendToEdit = 'N' WHERE BrId = @p0 AND AgentID = @p1", objRow("BrId"), objRow("AgentID"))
            ElseIf insbln = "Y" Then
                intRows = objDB.FuncSaveRow(strUnqID, "INS_tAgentEnt", objRow, strKeys, "Approve", "Y", "Reject", "N", "SendToEdit", "N")
            End If
            Return {If(intRows > 0, "-1", "0"), strerrmsg, ""}
        End Function

        ''' <summary>
        ''' DataSet XML with INS_tAgentEnt (the agent) and SAM_tAddDetl (its customer's addresses):
        ''' "-1" when the agent is found, else "1".
        ''' </summary>
        Public Function FuncSel_sAgent(ByVal strUnqID As String, ByVal strAgentID As String, ByVal strBrID As String) As String()
            Dim dtAgent As DataTable = objDB.FuncGetTable(strUnqID, "SELECT BrId, AgentID, CusID, AgentLName" & AgentWhere, strBrID, strAgentID)
            dtAgent.TableName = "INS_tAgentEnt"
            Dim strCusID As String = If(dtAgent.Rows.Count > 0, dtAgent.Rows(0)("CusID"), "")
            Dim dtAdds As DataTable = objTDll.FnXMLToDS(New DAL_Address().FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")(1), "").Tables(0).Copy()
            Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "1", dtAgent, dtAdds)
        End Function

        ''' <summary>
        ''' "1" with SendToEdit, LstModBy and LstModDt of the agent, else "0".
        ''' </summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAgentID As String) As String()
            Return DAL_WELNONO.clsWELNONO.FnTableResult("1", "0", objDB.FuncGetTable(strUnqID, RecStatSelect, strBrID, strAgentID))
        End Function

        ''' <summary>
        ''' As FnFetchRecStat, with "-1" when found.
        ''' </summary>
        Public Function FnFetchUnRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAgentID As String) As String()
            Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", objDB.FuncGetTable(strUnqID, RecStatSelect, strBrID, strAgentID))
        End Function

        ''' <summary>
        ''' Deletes the agent: "-1" with the screen XML and P002, or "0" with P019 when there is none.
        ''' </summary>
        Public Function FnsDelAgentEnty(ByVal strUnqID As String, ByVal strXml As String, ByVal strExtra As String, ByVal boloverride As String, ByVal insbool As String, ByVal strMode As String) As String()
            Dim ColnEntVar() As Collection = Nothing, dsAgent As DataSet = Nothing, strerrmsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAgent, strerrmsg, ScrXmlSchema)
            Dim objRow As DataRow = dsAgent.Tables("INS_tAgentEnt").Rows(0)
            Dim strMsgID As String = If(objDB.FuncExecute(strUnqID, "DELETE" & AgentWhere, objRow("BrId"), objRow("AgentID")) > 0, "P002", "P019")
            strerrmsg = objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, strMsgID, "PROCESS")
            Return {If(strMsgID = "P002", "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsAgent, strerrmsg), ""}
        End Function
    End Class
End Namespace
