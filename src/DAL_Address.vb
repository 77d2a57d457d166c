''' <summary>
''' Addresses in SAM_tAddDetl, kept under a PURPOSE (compared ignoring case) and the ID of their owner.
''' </summary>
Public Class DAL_Address
    Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
    Private Const AddSelect As String = "SELECT PURPOSE, ID, ADDRESS1, ADDRESS2, CITY, PINCODE, '' AS STATUS FROM SAM_tAddDetl " &
        "WHERE PURPOSE = @p0 COLLATE NOCASE AND ID = @p1"

    ''' <summary>
    ''' "-1" with DataSet XML of the owner's addresses (PURPOSE, ID, ADDRESS1, ADDRESS2, CITY, PINCODE,
    ''' STATUS ""), "0" when there are none.
    ''' </summary>
    Public Function FuncFetchAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnAddResult(objDB.FuncGetTable(strUnqID, AddSelect & " ORDER BY rowid", strPurpose, strID), "SAM_tAddDetl")
    End Function

    ''' <summary>
    ''' The same, for the given SUBID only.
    ''' </summary>
    Public Function FuncViewAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnAddResult(objDB.FuncGetTable(strUnqID, AddSelect & " AND SUBID = @p2 ORDER BY rowid", strPurpose, strID, strSubID), "SAM_tAddDetl")
    End Function

    ''' <summary>
    ''' The same rows as FuncFetchAddDetail, shaped for the grid (NewDataSet, ITEMDET).
    ''' </summary>
    Public Function FuncFetchAddDetail_H(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnAddResult(objDB.FuncGetTable(strUnqID, AddSelect & " ORDER BY rowid", strPurpose, strID), "ITEMDET")
    End Function

    Private Function FnAddResult(ByVal dtAdds As DataTable, ByVal strTable As String) As String()
        dtAdds.TableName = strTable
        Return DAL_WELNONO.clsWELNONO.FnTableResult("-1", "0", dtAdds)
    End Function

    ''' <summary>
    ''' Replaces the stored addresses of each PURPOSE and ID in the grid by the grid's rows, with
    ''' REFID strRefID: "-1", or "0" when the grid has no rows.
    ''' </summary>
    Public Function FuncSetToDB(ByVal strUnqID As String, ByVal strGridXml As String, ByVal strRefID As String, ByVal strExtra As String) As String()
        Dim dsAdds As DataSet = objTDll.FnXMLToDS(strGridXml, "")
        If dsAdds.Tables.Count = 0 OrElse dsAdds.Tables(0).Rows.Count = 0 Then Return {"0", "", ""}
        Dim dtAdds As DataTable = dsAdds.Tables(0)
        For Each objOwner As DataRow In dtAdds.DefaultView.ToTable(True, "PURPOSE", "ID").Rows
            objDB.FuncExecute(strUnqID, "DELETE FROM SAM_tAddDetl WHERE PURPOSE = @p0 COLLATE NOCASE AND ID = @p1", objOwner(0), objOwner(1))
        Next
        For Each objRow As DataRow In dtAdds.Rows
            objDB.FuncSaveRow(strUnqID, "SAM_tAddDetl", objRow, Nothing, "REFID", strRefID)
        Next
        Return {"-1", "", ""}
    End Function
End Class
