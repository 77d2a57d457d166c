''' <summary>
''' Data access of the insurance instance entity screen: INS_tInstEnt, keyed by BrID, PrdID and
''' AcctID, its nominees (DEP_tApplntNomneeDetl) and their links to the account (DEP_tAcctNominLnk).
''' </summary>
Public Class clsDAL_INSInstanceEnt
    Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()
    Private ReadOnly objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()
    Private ReadOnly strKeys() As String = {"BrID", "PrdID", "AcctID"}
    Private Const KeyWhere As String = " WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2"
    Private Const InstWhere As String = " FROM INS_tInstEnt" & KeyWhere

    ''' <summary>
    ''' "-1" with DataSet XML of the menu's product (PrdID), else "0".
    ''' </summary>
    Public Function FnGetPrdID(ByVal strUnqID As String, ByVal strMnuID As String) As String()
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", objDB.FuncGetTable(strUnqID, "SELECT PrdID FROM INS_tPrdMnu WHERE MnuID = @p0", strMnuID))
    End Function

    ''' <summary>
    ''' The customer's name, or "0" when the customer is unknown.
    ''' </summary>
    Public Function FnChkCusID(ByVal strUnqID As String, ByVal strCusBrID As String, ByVal strCusID As String) As String
        Dim dtCus As DataTable = objDB.FuncGetTable(strUnqID, "SELECT CusName FROM CIF_tCusMst WHERE BrID = @p0 AND CusID = @p1", strCusBrID, strCusID)
        Return If(dtCus.Rows.Count > 0, dtCus.Rows(0)(0), "0")
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of the customer, else "0".
    ''' </summary>
    Public Function FnSelFrmCustmr(ByVal strUnqID As String, ByVal strCusBrID As String, ByVal strCusID As String) As String()
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", objDB.FuncGetTable(strUnqID, "SELECT BrID, CusID, CusName FROM CIF_tCusMst WHERE BrID = @p0 AND CusID = @p1", strCusBrID, strCusID))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of the nominee's Title, Initial and ApplnLName, else "0".
    ''' </summary>
    Public Function FnSelFrmNominee(ByVal strUnqID As String, ByVal strNomID As String) As String()
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", objDB.FuncGetTable(strUnqID, "SELECT Title, Initial, ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = @p0", strNomID))
    End Function

    ''' <summary>
    ''' Element 1 is "-1" when the nominee is stored, else "0".
    ''' </summary>
    Public Function chkNomneID(ByVal strUnqID As String, ByVal strNomID As String) As String()
        Dim strFound As String = If(objDB.FuncGetTable(strUnqID, "SELECT NominID FROM DEP_tApplntNomneeDetl WHERE NominID = @p0", strNomID).Rows.Count > 0, "-1", "0")
        Return {strFound, strFound, ""}
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the instance, else "0".
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", objDB.FuncGetTable(strUnqID, "SELECT SendtoEdit AS SendToEdit, LstModBy, LstModDt" & InstWhere, strBrID, strPrdID, strAcctID))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of the undeleted instance (INS_tInstEnt) and, when there are any, its
    ''' linked nominees (DEP_tApplntNomneeDetl); "0" when there is no such instance.
    ''' </summary>
    Public Function SelectEnty(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strCusID As String, ByVal strScrID As String) As String()
        Dim dtInst As DataTable = objDB.FuncGetTable(strUnqID, "SELECT BrID, PrdID, AcctID, CusID, CusBrID, AcctLName, InsStDt" & InstWhere & " AND DELETED <> 'Y'", strBrID, strPrdID, strAcctID)
        dtInst.TableName = "INS_tInstEnt"
        If dtInst.Rows.Count = 0 Then Return {"0", "", ""}
        Dim dtNom As DataTable = objDB.FuncGetTable(strUnqID, "SELECT n.NominID, n.BrId_SAM_tBrMst, n.Title, n.Initial, n.ApplnLName, 'Y' AS IfExist, '' AS GrdRecStatus " &
            "FROM DEP_tAcctNominLnk l JOIN DEP_tApplntNomneeDetl n ON n.NominID = l.NominID WHERE l.BrID = @p0 AND l.PrdID = @p1 AND l.AcctID = @p2 ORDER BY l.rowid",
            strBrID, strPrdID, strAcctID)
        dtNom.TableName = "DEP_tApplntNomneeDetl"
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", If(dtNom.Rows.Count = 0, {dtInst}, {dtInst, dtNom}))
    End Function

    ''' <summary>
    ''' Inserts the row of strTableName and the grid's nominees: ("-1", messages with P006, the
    ''' record key "BrID|PrdID|AcctID"), or ("0", messages with E001) when the key exists.
    ''' </summary>
    Public Function FnsInsINSInstanceEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strCusID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                         ByVal strScrID As String, ByVal strTableName As String, ByVal allowOverride As Boolean, ByVal strCusBrID As String) As String()
        Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, strerrmsg As String = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, strerrmsg, "")
        Dim strRecKey As String = strBrID & "|" & strPrdID & "|" & strAcctID
        If objDB.FuncGetTable(strUnqID, "SELECT AcctID" & InstWhere, strBrID, strPrdID, strAcctID).Rows.Count > 0 Then
            Return {"0", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "E001", "ERROR"), strRecKey}
        End If
        objDB.FuncSaveRow(strUnqID, strTableName, dsOM.Tables(strTableName).Rows(0), Nothing)
        FnSaveNominees(strUnqID, dsOM, strBrID, strPrdID, strAcctID)
        Return {"-1", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "P006", "PROCESS"), strRecKey}
    End Function

    ''' <summary>
    ''' By evOprtnTag: "MC" and "A" write the row's columns and the grid's nominees ("A" also marks
    ''' it approved), "R" marks it rejected, "D" deleted. ("-1", messages, the record key), or
    ''' ("0", messages with E001) when there is no such row.
    ''' </summary>
    Public Function FnsUpdINSInstanceEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strCusID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                         ByVal strScrID As String, ByVal strTableName As String, ByVal strCusBrID As String, ByVal allowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing, dsOM As DataSet = Nothing, strerrmsg As String = Nothing
        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, strerrmsg, "")
        Dim strRecKey As String = strBrID & "|" & strPrdID & "|" & strAcctID
        Dim intRows As Integer
        Dim strOprtn As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        Select Case strOprtn
            Case "MC", "A"
                intRows = objDB.FuncSaveRow(strUnqID, strTableName, dsOM.Tables(strTableName).Rows(0), strKeys,
                                            If(strOprtn = "A", {"Approve", "Y", "SendtoEdit", "N"}, New String() {}))
                If intRows > 0 Then FnSaveNominees(strUnqID, dsOM, strBrID, strPrdID, strAcctID)
            Case "R"
                intRows = objDB.FuncExecute(strUnqID, "UPDATE INS_tInstEnt SET Reject = 'Y', SendtoEdit = 'N'" & KeyWhere, strBrID, strPrdID, strAcctID)
            Case "D"
                intRows = objDB.FuncExecute(strUnqID, "UPDATE INS_tInstEnt SET DELETED = 'Y'" & KeyWhere, strBrID, strPrdID, strAcctID)
        End Select
        If intRows = 0 Then Return {"0", objWELNONOGEN.FnAppendMsg(strerrmsg, ColnEntVar, "E001", "ERROR"), strRecKey}
        Return {"-1", strerrmsg, strRecKey}
    End Function

    ' Stores the grid's nominees that are not stored yet and links every one of them to the account.
    Private Sub FnSaveNominees(ByVal strUnqID As String, ByVal dsOM As DataSet, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String)
        Dim dsNominee As DataSet = objTDll.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
        If dsNominee.Tables.Count = 0 Then Return
        For Each objRow As DataRow In dsNominee.Tables(0).Rows
            If chkNomneID(strUnqID, objRow("NominID"))(1) <> "-1" Then objDB.FuncSaveRow(strUnqID, "DEP_tApplntNomneeDetl", objRow, Nothing)
            objDB.FuncExecute(strUnqID, "INSERT OR IGNORE INTO DEP_tAcctNominLnk (BrID, PrdID, AcctID, NominID) VALUES (@p0, @p1, @p2, @p3)",
                              strBrID, strPrdID, strAcctID, objRow("NominID"))
        Next
    End Sub
End Class
