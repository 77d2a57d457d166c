Namespace DAL_WELNONO
    ''' <summary>
    ''' Data access shared by the screens: list items and the record status.
    ''' </summary>
    Public Class clsWELNONO
        Private ReadOnly objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Private ReadOnly objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN()

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' Runs the query stored for the purpose in SAM_tListQry, binding each of names to the value
        ''' at the same place in values (Nothing: no parameters). An unknown purpose gives an empty DataSet.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, ByVal colValues As Collection, ByVal colNames As Collection) As DataSet
            Dim dsList As New DataSet()
            Dim dtQry As DataTable = objDB.FuncGetTable(strUnqID, "SELECT QryText FROM SAM_tListQry WHERE Purpose = @p0", strPurpose)
            If dtQry.Rows.Count > 0 Then
                Dim dtList As DataTable = objDB.FuncGetTableByName(strUnqID, dtQry.Rows(0)(0), colNames, colValues)
                dtList.TableName = strPurpose
                dsList.Tables.Add(dtList)
            End If
            Return dsList
        End Function

        ''' <summary>
        ''' Sets evRecStatus: PENDING when the queue holds an entry for the menu and record, else
        ''' AUTHORISED when the screen comes from the main tables (strFrmMain "Y"), else DRAFT.
        ''' </summary>
        Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal ColnEntVar() As Collection, ByVal strOprtn As String, ByVal strBrID As String, ByVal strFrmMain As String, ByVal strFlag As String)
            Dim strStatus As String = If(strFrmMain = "Y", "AUTHORISED", "DRAFT")
            If New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMnVal, strBrID)(0) <> "0" Then strStatus = "PENDING"
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecStatus", strStatus)
        End Sub

        ''' <summary>
        ''' A DAL result: strFound when the first table has rows, else strNone, with DataSet XML of the tables.
        ''' </summary>
        Friend Shared Function FnTableResult(ByVal strFound As String, ByVal strNone As String, ByVal ParamArray dtTables() As DataTable) As String()
            Dim dsResult As New DataSet()
            For Each dtTable As DataTable In dtTables
                dsResult.Tables.Add(dtTable)
            Next
            Return {If(dtTables(0).Rows.Count > 0, strFound, strNone), New WELNONOFRW.FRW.TTDeveloper.StrManip().FnDSToXML(dsResult), ""}
        End Function
    End Class
End Namespace
