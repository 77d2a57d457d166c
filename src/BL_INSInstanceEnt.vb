''' <summary>
''' Business rules of the insurance instance entity screen.
''' </summary>
Public Class clsBL_INSInstanceEnt
    Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()
    Private ReadOnly objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' For a new record (evOprtnTag "N") the branch must be in SAM_tBrMst and the product in
    ''' INS_tPrdMnu (V001 naming the field); for any other tag the instance must exist and not be
    ''' deleted (P019). "-1" with the screen XML, or "0" with the screen XML and the message.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXml As String) As String()
        Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, strerrmsg As String = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, strerrmsg, ScrXmlSchema)
        Dim objRow As DataRow = dsOM.Tables("INS_tInstEnt").Rows(0)
        Dim blnValid As Boolean = True
        If objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N" Then
            If objDB.FuncGetTable(strUnqID, "SELECT BrId FROM SAM_tBrMst WHERE BrId = @p0", objRow("BrID")).Rows.Count = 0 Then
                strerrmsg = objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "V001", "VALIDATION", ScrXmlCaption, "INS_tInstEnt", "BrID")
                blnValid = False
            End If
            If objDB.FuncGetTable(strUnqID, "SELECT PrdID FROM INS_tPrdMnu WHERE PrdID = @p0", objRow("PrdID")).Rows.Count = 0 Then
                strerrmsg = objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "V001", "VALIDATION", ScrXmlCaption, "INS_tInstEnt", "PrdID")
                blnValid = False
            End If
        ElseIf objDB.FuncGetTable(strUnqID, "SELECT AcctID FROM INS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND DELETED <> 'Y'",
                                  objRow("BrID"), objRow("PrdID"), objRow("AcctID")).Rows.Count = 0 Then
            strerrmsg = objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "P019", "VALIDATION")
            blnValid = False
        End If
        Return {If(blnValid, "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), ""}
    End Function

    ''' <summary>
    ''' "-1" when DEP_tAcctNominLnk.NominID of the screen is a stored nominee, else "0" with V002;
    ''' element 1 is the message XML.
    ''' </summary>
    Public Function FnNomineeIDValdn(ByVal strUnqID As String, ByVal strXml As String) As String()
        Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, strerrmsg As String = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, strerrmsg, ScrXmlSchema)
        If New clsDAL_INSInstanceEnt().chkNomneID(strUnqID, dsOM.Tables("DEP_tAcctNominLnk").Rows(0)("NominID"))(1) = "-1" Then Return {"-1", strerrmsg, ""}
        Return {"0", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "V002", "VALIDATION", ScrXmlCaption, "DEP_tAcctNominLnk", "NominID"), ""}
    End Function
End Class
