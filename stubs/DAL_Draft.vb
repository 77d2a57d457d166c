' Small working replacement of the framework's draft assembly, which cannot be had.
' FRW_tDraft keeps the screen XML of each saved draft under its PKID.
Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft
        Private ReadOnly objDB As New DAComCon()

        ''' <summary>
        ''' Stores a draft: "-1" with the new PKID.
        ''' </summary>
        Public Function FnInsertDraft(ByVal key As String, ByVal mnu As String, ByVal scrMnVal As String, ByVal brId As String, ByVal name As String, ByVal xml As String, ByVal strBy As String, ByVal strDt As String) As String()
            Dim dt As DataTable = objDB.FuncGetTable(key, "INSERT INTO FRW_tDraft (MnuID, ScrMnVal, BrID, Name, ScrXml, CrtdBy, CrtdDt) " &
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6) RETURNING PKID", mnu, scrMnVal, brId, name, xml, strBy, strDt)
            Return {"-1", dt.Rows(0)(0), ""}
        End Function

        Public Function FnUpdateDraft(ByVal key As String, ByVal pkid As String, ByVal name As String, ByVal xml As String, ByVal strBy As String, ByVal strDt As String) As String()
            Return DAComCon.FnChanged(objDB.FuncExecute(key, "UPDATE FRW_tDraft SET Name = @p1, ScrXml = @p2, CrtdBy = @p3, CrtdDt = @p4 WHERE PKID = @p0",
                pkid, name, xml, strBy, strDt))
        End Function

        Public Function FnDeleteDraft(ByVal key As String, ByVal pkid As String) As String()
            Return DAComCon.FnChanged(objDB.FuncExecute(key, "DELETE FROM FRW_tDraft WHERE PKID = @p0", pkid))
        End Function

        ''' <summary>
        ''' "-1" with DataSet XML whose first cell is the draft's screen XML, "0" when there is none.
        ''' </summary>
        Public Function FnGetDraft(ByVal key As String, ByVal pkid As String) As String()
            Dim dt As DataTable = objDB.FuncGetTable(key, "SELECT ScrXml, PKID FROM FRW_tDraft WHERE PKID = @p0", pkid)
            Return {If(dt.Rows.Count > 0, "-1", "0"), DAComCon.FnTableXML(dt), ""}
        End Function
    End Class
End Namespace
