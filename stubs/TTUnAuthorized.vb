' Small working replacement of the framework's maker-checker assembly, which cannot be had.
' FRW_tApprvLvl holds the approval levels a menu needs; FRW_tUnAuth the entries waiting for
' approval, each found by its menu and ScrMnVal.
Namespace WELNONOFRW.FRW.TTUnAuthorized
    Public Class TTUnAuthorized
        Private ReadOnly objDB As New DAComCon()
        Private Const EntryWhere As String = " FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMnVal = @p1"

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' "-1" when the menu needs approval, else "0".
        ''' </summary>
        Public Function FnChkApprv(ByVal key As String, ByVal mnu As String) As String()
            Return {If(FnLevels(key, mnu) > 0, "-1", "0"), "", ""}
        End Function

        Private Function FnLevels(ByVal key As String, ByVal mnu As String) As Integer
            Dim dt As DataTable = objDB.FuncGetTable(key, "SELECT Levels FROM FRW_tApprvLvl WHERE MnuID = @p0", mnu)
            Return If(dt.Rows.Count = 0, 0, CInt(dt.Rows(0)(0)))
        End Function

        ''' <summary>
        ''' Queues the screen XML: "-1" with the new PKID.
        ''' </summary>
        Public Function FnInsertUnAuth(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String, ByVal name As String, ByVal strBy As String, ByVal strDt As String, ByVal xml As String) As String()
            Dim dt As DataTable = objDB.FuncGetTable(key, "INSERT INTO FRW_tUnAuth (MnuID, ScrMnVal, BrID, Name, CrtdBy, CrtdDt, ScrXml) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING PKID", mnu, scrMnVal, brId, name, strBy, strDt, xml)
            Return {"-1", dt.Rows(0)(0), ""}
        End Function

        ''' <summary>
        ''' "0" no entry; "6" the entry was queued from another branch; "-1" with DataSet XML whose first cell is the queued XML.
        ''' </summary>
        Public Function FnFetchFrmUnAuth(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String) As String()
            Return FnEntry(objDB.FuncGetTable(key, "SELECT ScrXml, PKID, BrID" & EntryWhere, mnu, scrMnVal), brId)
        End Function

        Public Function FnGETUnAuth(ByVal key As String, ByVal pkid As String) As String()
            Return FnEntry(objDB.FuncGetTable(key, "SELECT ScrXml, PKID, BrID FROM FRW_tUnAuth WHERE PKID = @p0", pkid), Nothing)
        End Function

        Private Function FnEntry(ByVal dt As DataTable, ByVal brId As String) As String()
            If dt.Rows.Count = 0 Then Return {"0", "", ""}
            If brId IsNot Nothing AndAlso dt.Rows(0)("BrID") <> brId Then Return {"6", "", ""}
            Return {"-1", DAComCon.FnTableXML(dt), ""}
        End Function

        Public Function FnUpdateUnAuth(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String, ByVal name As String, ByVal xml As String, ByVal strBy As String, ByVal strDt As String) As String()
            Return DAComCon.FnChanged(objDB.FuncExecute(key, "UPDATE FRW_tUnAuth SET Name = @p2, ScrXml = @p3, CrtdBy = @p4, CrtdDt = @p5 " &
                "WHERE MnuID = @p0 AND ScrMnVal = @p1", mnu, scrMnVal, name, xml, strBy, strDt))
        End Function

        ''' <summary>
        ''' "3" no entry; "4" usr made it; "5" usr approved it at an earlier level; "2" approved at this
        ''' level, more are needed; "1" the last level, with DataSet XML of ScrXml, LstApprvdBy, LstApprvdDt.
        ''' </summary>
        Public Function FnApprove(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String, ByVal usr As String, ByVal strDt As String) As String()
            Dim dt As DataTable = objDB.FuncGetTable(key, "SELECT ScrXml, CrtdBy, ApprvLvl, ApprvdBy" & EntryWhere, mnu, scrMnVal)
            If dt.Rows.Count = 0 Then Return {"3", "", ""}
            Dim objRow As DataRow = dt.Rows(0)
            Dim strApprvdBy As String = objRow("ApprvdBy")
            If objRow("CrtdBy") = usr Then Return {"4", "", ""}
            If strApprvdBy.Split("|"c).Contains(usr) Then Return {"5", "", ""}
            If CInt(objRow("ApprvLvl")) + 1 < FnLevels(key, mnu) Then
                objDB.FuncExecute(key, "UPDATE FRW_tUnAuth SET ApprvLvl = ApprvLvl + 1, ApprvdBy = ApprvdBy || '|' || @p2 " &
                    "WHERE MnuID = @p0 AND ScrMnVal = @p1", mnu, scrMnVal, usr)
                Return {"2", "", ""}
            End If
            Dim dtApproved As New DataTable("Approved")
            dtApproved.Columns.Add("ScrXml")
            dtApproved.Columns.Add("LstApprvdBy")
            dtApproved.Columns.Add("LstApprvdDt")
            dtApproved.Rows.Add(objRow("ScrXml"), usr, strDt)
            Return {"1", DAComCon.FnTableXML(dtApproved), ""}
        End Function

        Public Function FnReject(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String) As String()
            Return FnDeleteUnAuth(key, mnu, scrMnVal, brId)
        End Function

        Public Function FnDeleteUnAuth(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String) As String()
            Return DAComCon.FnChanged(objDB.FuncExecute(key, "DELETE" & EntryWhere, mnu, scrMnVal))
        End Function

        ''' <summary>
        ''' Removes every entry of the record, whatever its menu.
        ''' </summary>
        Public Function FnDelUnAuthRecs(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal lang As String) As String()
            objDB.FuncExecute(key, "DELETE FROM FRW_tUnAuth WHERE ScrMnVal = @p0", scrMnVal)
            Return {"-1", "", ""}
        End Function
    End Class
End Namespace
