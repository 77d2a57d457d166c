' Runs the server side of the agent entity screen. Each public method parses the incoming screen
' XML through objXMLMsg into a DataSet and the ColnEntVar entity-variable collection. It reads
' session values such as branch, user, menu and login time from that collection. It then calls the
' agent DAL and the unauthorized-record, draft and sequence components, and serialises the dataset
' and appended messages back to XML. FnSetToDB and FnFetchFrmDB branch on the operation tag to
' pick insert, modify, draft, reject, approve, fetch or view work. Methods return a string array
' whose element 0 is a status and element 1 is the outgoing XML. The transactional paths commit
' only on "-1". Results pass through class-level fields, so each call overwrites the previous
' call's state.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.DBNull
Imports System.Object
Imports System.String
Imports System.Convert
Imports System.Activator
Imports Microsoft.Win32
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.UI.Control
Imports Engine
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONO.BL_AgntEnt
Imports WELNONO.BL_AgntEnt.BL_AgentEntity
Imports WELNONO.DAL_AgntEnt
Imports WELNONO.DAL_AgntEnt.clsDAL_AgentEntity
Imports WELNONO.WELNONOGEN
Imports WELNONO.WELNONOGEN.clsWELNONOGEN


Namespace OM_AgntEnt
''' <summary>
''' One instance holds its working state in fields: ds, ColnEntVar, strerrmsg, StrLclRet,
''' struniqueid, Mode and others. Each public method reloads these from its own XML argument. Two
''' calls on the same instance at the same time would overwrite each other's values.
''' </summary>
Public Class OM_AgentEntity
    'Object Insatntiation
    'Namespace is suffixed with " _ AgntEnt" -- change it with your ModuleName
    'Under "AgntEnt" Folder-> Copy 'DAL_Layer','BL_Layer' stored procedure file
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New BL_AgentEntity
    Private objdal As New clsDAL_AgentEntity
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' A second StrManip instance, used in place of objTDll by FnCallFrmUIEvent and
    ''' FuncGenAgentCode for XML/DataSet conversion.
    ''' </summary>
    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objadd As New DAL_Address()
    ''' <summary>
    ''' Holds connections and transactions keyed by struniqueid. Create, begin, commit, rollback and
    ''' close must all be called with the same key.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Sequence component. GetNextValue issues a new agent code, and SetNextValue confirms or
    ''' replaces a code typed on the screen.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator()
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    'Global Varaible Declartion
    Dim strerrmsg As String
    ''' <summary>
    ''' Schema passed to FuncGetXMLString when parsing, and copied into objdal and objBL before
    ''' their calls. It must be set through ScrXmlSchema before any public method runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim strconn As String
    ''' <summary>
    ''' Three slots, indexed 0 to 2. Only 0 (status) and 1 (XML) are read or written in this class.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strScreen As String
    Dim LoginTime As String
    ''' <summary>
    ''' Receives each DAL/component result in turn. Its status at the end of a branch decides commit
    ''' or rollback.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    'added for Address required logic purpose
    Dim struniqueid As String
    ''' <summary>
    ''' Key of the record in the unauthorized and draft stores, formed as BrId, a pipe, then
    ''' AgentID, e.g. "001|A42".
    ''' </summary>
    Dim strScrMnVal As String
    Dim strscreenxml As String
    Dim strMsgID, strlang, strScrChangXML As String
    ''' <summary>
    ''' Primary key from TBLCONTROLDEF.HDU_PK_ID. It identifies the draft to delete (GC) or update
    ''' (GF) and the unauthorized row to read (U).
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Operation tag from evOprtnTag that selects the branch in FnSetToDB and FnFetchFrmDB.
    ''' </summary>
    Dim Mode As String
    'End of Address required logic purpose
    Dim _ParentMnuId As String 'Temp Variable
    Dim StrMsgParam As String 'used in sp flow
    Dim strerrmsg1 As String 'used in sp flow
    ''' <summary>
    ''' Set to "Y" in FnDeleteFrmDB only after a transaction has begun, so its Catch rolls back only
    ''' when there is something to roll back.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strMnuID As String
    Dim strDtTime As String
    ''' <summary>
    ''' Holds a copy of ds that receives audit columns. ds keeps its original columns because
    ''' FnAssignToDS cannot add the same column name twice.
    ''' </summary>
    Dim dsby As New DataSet
    Dim ds1, dssupd, dss As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Not created here. FuncGetXMLString must assign it, because the lines after each parse read
    ''' named tables from it directly.
    ''' </summary>
    Dim ds As DataSet
    Dim dss1 As New DataSet
    ''' <summary>
    ''' Entity variables (session values such as evBrId, evUsrId, evOprtnTag) read with
    ''' FnRtnEntColValue and changed with FnChngEntColValues. They are serialised back with the
    ''' dataset.
    ''' </summary>
    Dim ColnEntVar() As Collection


    ''' <summary>
    ''' Prepares the initial screen. It parses the request, stamps the session branch into the agent
    ''' row and the operating branch, stamps the business date into the control row, and returns
    ''' status "-1" with the re-serialised XML. INS_tAgentEnt and TBLCONTROL must each already hold
    ''' a row 0, or the assignments throw.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
        'Date         :20-August-2011
        'Objective    : To Initialise the Screen With Default Data If Any
        Try


            Dim dsAgentEnt As New DataSet
            Dim Brid As String
            Dim StrRet1(2) As String

            ' Names the dataset "DETAIL" before parsing, so the XML produced by FuncSetXMLString
            ' carries that root name.
            dsAgentEnt.DataSetName = "DETAIL"

            ' Fills dsAgentEnt and ColnEntVar from the request. The schema lets the expected
            ' tables such as INS_tAgentEnt and TBLCONTROL exist for the row-0 writes that follow.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsAgentEnt, strerrmsg, Me._ScrXmlSchema)
            Brid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The agent record is created under the branch from the user's session (evBrId), not
            ' under any branch typed into the screen.
            dsAgentEnt.Tables("INS_tAgentEnt").Rows(0).Item("BrId") = Brid
            dsAgentEnt.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = Brid
            dsAgentEnt.Tables("TBLCONTROL").Rows(0).Item("BusinessDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            'assign tasks
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")

            ' No DAL call happens here, so the status is the success value "-1".
            StrRet1(0) = "-1"


            StrRet1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsAgentEnt, strerrmsg)

            Return StrRet1

        Catch

            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC and GC insert a new agent, and GC also removes
    ''' its draft. MC modifies, NF and GF insert or update a draft, R rejects and A approves a
    ''' pending change. Each branch runs inside one ReadUncommitted transaction keyed by
    ''' struniqueid, commits on "-1", rolls back otherwise, and the connection is closed in Finally
    ''' on every exit. A tag outside these values falls through and the function returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        'Date             :20-August-2011
        'Objective        : method to insert values into the account entity database
        Try
            ' Parses the request into the ds field and ColnEntVar. All values read below come from
            ' this parse.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim BrId, AgentID, AgentName As String
            BrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' HDU_PK_ID must be present in TBLCONTROLDEF row 0 even for modes that do not use
            ' strPKID, since this read comes before the mode switch.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            AgentName = ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentLName")
            ' Connection key: menu id, then user id, then login time. For example "M1" + "U7" +
            ' "0930" gives "M1U70930". The helper calls below must receive this same string.
            struniqueid = strScreen & strCrtdBy & LoginTime
            ' Built before any new agent id is claimed; the NC/GC path rebuilds it if the sequence
            ' replaces the id.
            strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0).Item("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID")
            strconn = objBbkConfig.GetCnStr
            ' The connection is created before any branch runs, so every mode, including the early
            ' validation return, has an open connection for Finally to close.
            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadUnCommitted)
            'changes in sequence opration
            If Mode = "NC" Or Mode = "GC" Then
                ' The id typed or generated on the screen, later offered to FuncAgentIDChk for
                ' confirmation.
                AgentID = ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID")
                objdal.ScrXmlSchema = _ScrXmlSchema

                StrLclRet(0) = "-1"
                'Fn checking the uniqueness avoiding 
                Dim cusid As String
                cusid = ds.Tables("INS_tAgentEnt").Rows(0).Item("CusID")
                ' A status of "1" means the customer id is already linked to an agent in this
                ' branch. The insert is refused with the V023 message, captioned with the CusID
                ' field label.
                StrLclRet = objdal.FnIScusIDAnAgent(struniqueid, cusid, BrId)
                If StrLclRet(0) = "1" Then
                    StrMsgParam = clsXMLMessage.FnReadCaption(Me.ScrXmlCaption, "INS_tAgentEnt", "CusID")
                    strerrmsg1 = objTDll.FNReadResource("V023", "en-US", "MSG")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                    StrLclRet(0) = "1"
                    ' The validation message is returned with status "1" and the unchanged
                    ' dataset, and no insert takes place.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                End If
                StrLclRet(0) = "-1"
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrRet(1)
                    StrRet(1) = "-1"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' changes in sequence genearation code changes start
                    Dim strClaimedID As String
                    ' FnChkApprv decides the approval route. A status of "0" means the record is
                    ' written straight through as approved. Any other status means it is written
                    ' unapproved and a copy of the screen goes to the unauthorized store.
                    ' FuncAgentIDChk then reserves the agent id, possibly replacing the one on the
                    ' screen.
                    If StrLclRet(0) = "-1" Then
                        ''code to resolve the draft resolve issue in agent entry screen--AgentId issue
                        StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                        'end
                        strClaimedID = FuncAgentIDChk(struniqueid, AgentID, "AGENTID")
                        ' When the sequence returns a different id, the dataset, the record key
                        ' and a P010 message are all updated. The P010 message names the caption
                        ' twice and then the id the user actually receives, e.g. "AgentID ... :
                        ' A43".
                        If ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID") <> strClaimedID Then
                            ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID") = strClaimedID
                            strscreenxml = objTDll.FnDSToXML(ds)
                            ' Rebuilt so the unauthorized record written below is keyed by the
                            ' reserved id rather than the one first entered.
                            strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0).Item("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID")
                            Dim strCap As String
                            strCap = clsXMLMessage.FnReadCaption(Me.ScrXmlCaption, "INS_tAgentEnt", "AgentID")
                            ' The caption is doubled with a pipe because FnAssgnMsgParam fills the
                            ' P010 text from pipe-separated parameters.
                            strCap = clsXMLMessage.FnAssgnMsgParam(strCap + "|" + strCap, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", strCap + " : " + strClaimedID, "")
                        End If

                        If StrLclRet(0) = "0" Then
                            ' Audit columns go on a copy, leaving ds free of them for the response
                            ' XML and the other branch.
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                            Dim bolmod As String = "Y"
                            ' bolmod "Y" marks the insert as approved. LstApprvdBy is the literal
                            ' "AUTO" and LstApprvdDt the login date.
                            StrLclRet = objdal.FuncINS_AgentInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), bolmod, struniqueid, allowoverride)
                            strMsgID = ""
                        Else
                            ' bolmod "N" marks the insert as awaiting approval. The full screen
                            ' XML is also stored as an unauthorized record under strScrMnVal, so
                            ' an approver can later rebuild the screen from it.
                            Dim bolmod As String = "N"
                            StrLclRet = objdal.FuncINS_AgentInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), bolmod, struniqueid, allowoverride)
                            strScrChangXML = objTDll.FnDSToXML(ds)
                            ' The result goes to StrRet, not StrLclRet, so the commit decision
                            ' below rests on the insert's status.
                            StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, BrId, AgentName, strCrtdBy, strCrtdDt, strScrChangXML)
                            strMsgID = ""
                        End If
                    End If
                End If
                ' For GC the draft identified by strPKID is deleted in the same transaction, so a
                ' rolled-back insert also keeps the draft.
                If Mode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                ' Only "-1" from the insert commits; any other status, including "1", rolls back.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If

                ' The DAL puts its message XML in element 1, and that message becomes the one
                ' shown to the user. The status stays the insert's.
                strerrmsg = StrLclRet(1)
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf Mode = "MC" Then
                ' modbln "Y" and insbln "N" are the flag values passed to FuncINS_SAgentUpdate for
                ' a modification.
                Dim modbln As String = "Y"
                Dim insbln As String = "N"
                ''code to resolve the draft resolve issue in agent entry screen--AgentId issue
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                'end
                If StrLclRet(0) = "0" Then
                    ' Direct update path when FnChkApprv returns "0". The modified-by and
                    ' modified-date audit columns go on a copy of ds.
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, modbln, insbln, Mode)
                Else

                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Otherwise the agent row is still updated, and the screen XML is kept as an
                    ' unauthorized record. FnFetchFrmUnAuth status "0" leads to inserting that
                    ' record; any other status updates the existing one.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, BrId)
                    If StrRet(0) = "0" Then
                        ''Update Scenerio
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, modbln, insbln, Mode)
                        ' This call replaces StrLclRet, so the commit decision in this path
                        ' follows the unauthorized insert, not the agent update.
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, BrId, AgentName, strCrtdBy, strCrtdDt, strscreenxml)
                    Else

                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, modbln, insbln, Mode)
                        ' Likewise the unauthorized update's status decides the outcome here.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, BrId, AgentName, strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If
                ' Appends P001 on success or E001 otherwise, in the user's browser language. Both
                ' outcomes return the original ds, not the audited copy.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf Mode = "NF" Then
                ' Saves the whole screen as a new draft under strScrMnVal with an empty name
                ' argument. No agent table is touched.
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, BrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf Mode = "GF" Then
                strscreenxml = objTDll.FnDSToXML(ds)
                ' Updates the existing draft found by strPKID with the current screen XML and the
                ' agent's last name.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, AgentName, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf Mode = "R" Then
                ' FnReject's status is replaced by the update that follows, so only the update's
                ' result decides commit.
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, BrId)
                Dim modbln As String = "R"
                Dim insbln As String = "N"
                ' modbln "R" tells the agent update that this is a rejection; the unaudited ds is
                ' sent as is.
                StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, modbln, insbln, Mode)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                ' Within this branch Mode is "R", so a committed reject still returns status "-1"
                ' after the two assignments below.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "0"
                    If Mode = "R" Then
                        StrLclRet(0) = "-1"
                    End If
                Else

                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf Mode = "A" Then
                ' FnApprove's status selects the outcome. "1" means a pending change was found and
                ' must be applied. "2" is reported as P003 and committed. "3", "4" and "5" map to
                ' P007, V040 and P008 and are rolled back.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, BrId, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    ' The approval result is a one-row table. Column 0 holds the stored screen
                    ' XML, and the remaining columns hold values to stamp onto it.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' Parses the stored screen XML itself, so the approved data comes from the
                    ' unauthorized copy, not from the approver's request.
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy()
                    ' Starts at 1 to skip the XML column. With three columns, x runs 1 to 2, and
                    ' columns 1 and 2 become new string columns in ds's first table.
                    For x As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(x).ToString(), dssupd.Tables(0).Rows(0).Item(x))
                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim bolmod As String = "N"
                    Dim bolApprv As String = "Y"
                    StrLclRet = objdal.FuncINS_SAgentUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, bolmod, bolApprv, Mode)
                    ' The unauthorized record is removed whatever the update returned. On failure
                    ' the rollback below undoes the removal together with the update.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, BrId)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    ' Forces the success status so this case commits like a completed approval.
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' The message text is read in "en-US" regardless of the user's language.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        Catch
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            ' Runs after every return above, so each path leaves the connection closed even where
            ' it already closed it itself.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. M loads an approved agent, or the pending
    ''' unauthorized copy if one exists. N validates the branch and issues a new agent code. U loads
    ''' an unauthorized record by primary key. V loads the approved agent for viewing. A transaction
    ''' is opened but never committed here, and Finally only closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
        'Modified funtions for address insertion and fetch.
        Try
            Dim AgentID As String
            Dim BrId As String
            Dim dsUnAuth As New DataSet
            ' Fills ds and ColnEntVar from the request; INS_tAgentEnt row 0 must carry BrId and
            ' AgentID for the lookup key.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim EntBrId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            BrId = ds.Tables("INS_tAgentEnt").Rows(0).Item("BrId")
            AgentID = ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID")

            ' Same key format as FnSetToDB (menu, user, login time), so the helper components see
            ' the same key for both methods of a screen.
            struniqueid = strScreen & strCrtdBy & LoginTime
            strScrMnVal = ds.Tables("INS_tAgentEnt").Rows(0).Item("BrId") + "|" + ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID")
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadUnCommitted)

            objuna.FuncInitComp()
            ' The unauthorized lookup uses the session branch EntBrId, while the key strScrMnVal
            ' is built from the BrId on the screen.
            If Mode = "M" Then

                objBL.ScrXmlSchema = Me._ScrXmlSchema
                objBL.ScrXmlCaption = Me._ScrXmlCaption


                ''code to resolve the draft resolve issue in agent entry screen--AgentId issue
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, EntBrId)
                If StrLclRet(0) = "0" Then
                    ' Status "0" means no pending change, so the approved agent and its address
                    ' rows are read from the main tables.
                    StrLclRet = objdal.FuncSel_sAgent(struniqueid, AgentID, EntBrId)


                    ''newly added part for SAM_tAddDetl in mandatry fields format
                    Dim dsFetched As New DataSet
                    Dim dsScreen As New DataSet
                    Dim newtbl As New DataTable
                    dsFetched = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' The copy must be taken before INS_tAgentEnt is removed from dsFetched further
                    ' down. This way, dsScreen keeps the agent row while HdnControl carries only the
                    ' address rows.
                    dsScreen = dsFetched.Copy()

                    ' The control tables are copied from the request, because the screen needs
                    ' them and the fetched result does not supply them. Tables.Add throws if a
                    ' table of the same name already exists.
                    newtbl = ds.Tables("TBLCONTROL").Copy()
                    dsScreen.Tables.Add(newtbl)
                    newtbl = ds.Tables("TBLCONTROLDEF").Copy()
                    dsScreen.Tables.Add(newtbl)
                    newtbl = ds.Tables("TBLOMTASK").Copy()
                    dsScreen.Tables.Add(newtbl)
                    ' After removal dsFetched holds only the address table. That table is renamed
                    ' ITEMDET and serialised into HdnControl in attribute form.
                    dsFetched.Tables.Remove("INS_tAgentEnt")

                    ' Code Added to resolve the draft-logid issue 
                    dsFetched.Tables("SAM_tAddDetl").TableName = "ITEMDET"
                    dsFetched.DataSetName = "NewDataSet" 'Added to Support old functions
                    ' The address grid receives its rows through this hidden field, and
                    ' HdnReadOnly "Y" shows them read-only.
                    dsScreen.Tables("TBLCONTROL").Rows(0).Item("HdnControl") = objTDll.FnXMLInAttrFrmt(dsFetched)
                    dsScreen.Tables("TBLCONTROL").Rows(0).Item("HdnReadOnly") = "Y"
                    ' Code added for getting the recorde status
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, EntBrId, "Y", "N")
                    Dim dsstat As New DataSet
                    ' For approved records, status "1" means audit data was found. SendToEdit,
                    ' LstModBy and LstModDt are copied into the entity variables shown with the
                    ' record.
                    StrLclRet = objdal.FnFetchRecStat(struniqueid, BrId, AgentID)
                    If StrLclRet(0) = "1" Then
                        dsstat = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))

                    End If
                    ' Returns the assembled screen with the fixed status "-1".
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, strerrmsg)
                    StrRet(0) = "-1"
                    Return StrRet
                Else
                    ' Status "6" from the unauthorized lookup is reported with P010 and the
                    ' request dataset is sent back unchanged.
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                End If


                If StrLclRet(0) = "0" Then
                    GoTo LABELNEXT
                End If
                ''code ends here

                dsUnAuth = objTDll.FnXMLToDS(StrLclRet(1), "")
                ' Column 0 of the first row is the stored screen XML of the pending change, so the
                ' user sees the pending values rather than the approved ones.
                dss1 = objTDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0), "")
                'code here added on 05-02-2010 to popup exception event for nodata or data
                If ds.Tables(0).Rows.Count > 0 Then
                    'code added for getting the rec status
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, BrId, "N", "N")
                    Dim dsstat As New DataSet
                    ' For pending records the audit lookup signals found with "-1", unlike the "1"
                    ' used for approved records above.
                    StrRet = objdal.FnFetchUnRecStat(struniqueid, BrId, AgentID)
                    If StrRet(0) = "-1" Then
                        dsstat = objTDll.FnXMLToDS(StrRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss1, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf Mode = "N" Then

                objBL.ScrXmlSchema = Me._ScrXmlSchema
                objBL.ScrXmlCaption = Me._ScrXmlCaption
                ' Checks the branch using the request XML. The agent code is generated before the
                ' status is tested, so both returns below carry the new code in AgentID.
                StrLclRet = objBL.FnChkBranch(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                ' FuncGenAgentCode returns Nothing if the sequence result has no row, and that
                ' value is then written into AgentID.
                ds.Tables("INS_tAgentEnt").Rows(0).Item("AgentID") = FuncGenAgentCode(struniqueid, "AGENTID")
                ' Both "0" and "-1" return the BL's message XML with the dataset; any other status
                ' falls through and the method returns Nothing.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf Mode = "U" Then

                ' Reads the unauthorized record by strPKID; column 0 of its first row is the
                ' stored screen XML returned to the client.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)

                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                'code added for Record audit trail functionality
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, EntBrId, "N", "N")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet
            ElseIf Mode = "V" Then
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                objBL.ScrXmlCaption = Me._ScrXmlCaption
                ' Any status other than "1" is treated as data found, and the screen is built the
                ' same way as in the M path.
                StrLclRet = objdal.FuncSel_sAgent(struniqueid, AgentID, EntBrId)

                If StrLclRet(0) <> "1" Then

                    Dim dsFetched, dsScreen As New DataSet
                    Dim newtbl As New DataTable
                    dsFetched = objTDll.FnXMLToDS(StrLclRet(1), "")

                    dsScreen = dsFetched.Copy()
                    newtbl = ds.Tables("TBLCONTROL").Copy()
                    dsScreen.Tables.Add(newtbl)

                    newtbl = ds.Tables("TBLCONTROLDEF").Copy()
                    dsScreen.Tables.Add(newtbl)
                    newtbl = ds.Tables("TBLOMTASK").Copy()
                    dsScreen.Tables.Add(newtbl)
                    dsFetched.Tables.Remove("INS_tAgentEnt")
                    ' Code Added to resolve the draft-logid issue 
                    dsFetched.Tables("SAM_tAddDetl").TableName = "ITEMDET"
                    dsFetched.DataSetName = "NewDataSet" 'Added to Support old functions
                    dsScreen.Tables("TBLCONTROL").Rows(0).Item("HdnControl") = objTDll.FnXMLInAttrFrmt(dsFetched)
                    dsScreen.Tables("TBLCONTROL").Rows(0).Item("HdnReadOnly") = "Y"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, strerrmsg)
                    StrRet(0) = "-1"
                    Return StrRet
                Else

                    ' Status "1" means nothing to show; P019 is appended and status "1" returned
                    ' with the request dataset.
                    StrRet(0) = "1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                End If

            End If

LABELNEXT:
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the agent through FnsDelAgentEnty in a transaction keyed by user, menu and login
    ''' time, an order different from FnSetToDB's key. It commits on "-1" and otherwise rolls back,
    ''' and returns the DAL's own status array unchanged.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim StrRetVal(2), StrRet(2) As String
            Dim boloverride, insbool As String
            boloverride = "Y"
            insbool = "N"
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strconn = objBConfg.GetCnStr
            ' Key order here is user id, then menu id, then login time.
            struniqueid = strUsrID + strMnuID + LoginTime
            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadUnCommitted)
            strTxnFlg = "Y"
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            StrRetVal(0) = "-1"
            If StrRetVal(0) = "-1" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                ' The override flag is fixed at "Y" and insbool at "N"; the blnAllowOverride
                ' argument is not passed on.
                StrRetVal = objdal.FnsDelAgentEnty(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), "", boloverride, insbool, Mode)
                If StrRetVal(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    StrRet(0) = "0"
                End If
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                StrRet(0) = "0"
            End If

            ' The caller receives the DAL's array; the local StrRet set above is not returned.
            Return StrRetVal
        Catch
            ' Rolls back only when the transaction was begun; the connection is also closed again
            ' by Finally.
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Returns XML for a list selected by strPurpose. The request is parsed only to build the
    ''' unique key; ds is then replaced by the list dataset.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)


            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ' No connection is opened here; FuncInitComp is called on ObjWELNONO just before the
            ' list request.
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(ds)
        Catch
            Throw
        End Try
    End Function


    '*************************************************

    '*******************added for address part
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean) As Object
        ' Handles a UI event on the customer id. The customer must exist (FnFetchCusdet "1") and
        ' must not already be an agent in the branch. If both hold, the customer's addresses are
        ' copied into the hidden address control. Failures return status "1" with V025 (customer
        ' not found or empty) or V023 (already an agent) messages.
        Try
            Dim dscusadd As New DataSet
            Dim StrRet(2) As String
            Dim strCusID, strBrId As String
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)


            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Key order here is user id, then screen id, then date-time; no transaction is
            ' started, only a connection.
            struniqueid = strUsrID + strScrID + strDtTime

            strconn = objBbkConfig.GetCnStr()
            objtxn.FuncCreateConnection(struniqueid, strconn)

            strCusID = ds.Tables("INS_tAgentEnt").Rows(0).Item("CusID")
            strBrId = ds.Tables("INS_tAgentEnt").Rows(0).Item("BrID")

            ' The lookup runs before the empty check, so an empty CusID still reaches the DAL
            ' before being forced to status "0".
            StrLclRet = objdal.FnFetchCusdet(struniqueid, strCusID, strBrId)
            'code here added for validating the case when textbox is empty
            If strCusID = "" Or strCusID Is Nothing Then
                StrLclRet(0) = "0"
            End If
            ' An empty customer id is forced to status "0" and so takes the V025 path.
            If StrLclRet(0) = "1" Then

                StrLclRet = objdal.FnIScusIDAnAgent(struniqueid, strCusID, strBrId)
                If StrLclRet(0) = "1" Then
                    ' When the hidden button's ServerClick raises the event, an existing link
                    ' returns quietly with status "-1" and no message.
                    If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrRet
                    End If
                    Dim StrMsgParam, strerrmsg1 As String
                    StrMsgParam = clsXMLMessage.FnReadCaption(Me.ScrXmlCaption, "INS_tAgentEnt", "CusID")
                    strerrmsg1 = objTDll.FNReadResource("V023", "en-US", "MSG")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                    StrRet(0) = "1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrRet
                End If

                ' Loads addresses registered under purpose "CUS" for the customer id.
                StrRet = objadd.FuncFetchAddDetail(struniqueid, ds.Tables("INS_tAgentEnt").Rows(0).Item("CusID"), "CUS", "")

                ' Any status other than "0" is treated as addresses found. The rows are renamed
                ' ITEMDET and passed in attribute form, as in the fetch paths.
                If StrRet(0) <> "0" Then
                    dscusadd = objSys.FnXMLToDS(StrRet(1), "")

                    dscusadd.DataSetName = "NewDataSet"
                    dscusadd.Tables(0).TableName = "ITEMDET"
                    strXML = objSys.FnXMLInAttrFrmt(dscusadd)
                    ds.Tables("TBLCONTROL").Rows(0).Item("HdnReadOnly") = "Y"
                    ds.Tables("TBLCONTROL").Rows(0).Item("HdnControl") = strXML
                    StrRet(0) = "-1"
                Else
                    ' No addresses clears the hidden control, so rows from an earlier customer are
                    ' not kept.
                    ds.Tables("TBLCONTROL").Rows(0).Item("HdnControl") = ""
                    StrRet(0) = "-1"
                End If
            Else
                'code here added for validation
                Dim StrMsgParam, strerrmsg1 As String

                StrMsgParam = clsXMLMessage.FnReadCaption(Me.ScrXmlCaption, "INS_tAgentEnt", "CusID")
                ' The V025 text is read in "en-US" and captioned with the CusID field label.
                strerrmsg1 = objTDll.FNReadResource("V025", "en-US", "MSG")

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V025", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                StrRet(0) = "1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                objtxn.FuncCloseConnection(struniqueid)
                Return StrRet
            End If
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#Region "Pages Common Methods and Properties"
    ''' <summary>
    ''' Schema used to parse and build screen XML; it must be set before any public method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it on row 0. Columns.Add throws
    ''' if that column already exists, so each name can be added only once per dataset, which is why
    ''' callers work on copies of ds.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Code added for Collsteral Address----
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Builds address XML with audit and key columns chosen by operation. NC/GC adds approval
        ' flags and creation audit, MC adds modification audit, and every operation except MC adds
        ' PURPOSE, ID and SUBID.
        Try
            Dim dsAdds As New DataSet
            Dim strAdds As String
            Dim StrChk(2) As String


            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")
            ' For a new record FnChkApprv decides the flags. Status "0" gives auto-approved values
            ' (LSTAPPRVDBY "Auto", APPROVE "Y"). Otherwise the address is marked unapproved and
            ' SENDTOEDIT "Y".
            If Oprtn = "NC" Or Oprtn = "GC" Then

                StrChk = objuna.FnChkApprv(struniqueid, strScreen)

                If StrChk(0) = "0" Then
                    FnAssignToDSAdd(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(dsAdds, "APPROVE", "Y")
                    FnAssignToDSAdd(dsAdds, "REJECT", "N")
                    FnAssignToDSAdd(dsAdds, "SENDTOEDIT", "N")


                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdds, "APPROVE", "N")
                    FnAssignToDS(dsAdds, "REJECT", "")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                End If
                FnAssignToDSAdd(dsAdds, "CRTDBY", AccessdBy)
                FnAssignToDSAdd(dsAdds, "CRTDDT", AccessdDt)
            ElseIf Oprtn = "MC" Then

                FnAssignToDSAdd(dsAdds, "LSTMODBY", AccessdBy)
                FnAssignToDSAdd(dsAdds, "LSTMODDT", AccessdDt)
            End If

            ' MC leaves purpose and key columns as they arrived, adding only the modification
            ' audit.
            If Oprtn <> "MC" Then
                FnAssignToDSAdd(dsAdds, "PURPOSE", Purp)
                FnAssignToDSAdd(dsAdds, "ID", KeyFldID)
                FnAssignToDSAdd(dsAdds, "SUBID", SubID)

            End If


            ' Returns the address rows in the attribute format used by the hidden address control.
            strAdds = objTDll.FnXMLInAttrFrmt(dsAdds)

            Return strAdds
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same behaviour as FnAssignToDS: adds a string column to the first table and sets row 0; a
    ''' repeated column name throws.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    'End of change.---
#End Region
    ''' <summary>
    ''' Captions used to label fields in validation messages, such as the CusID and AgentID
    ''' captions; set before calls that report errors.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Asks the sequence for the next value under strpurpose and returns the Value column of the
    ''' first row. If the result has no table or no row, the function ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Public Function FuncGenAgentCode(ByVal strunqid As String, ByVal strpurpose As String) As String
        Try
            Dim ds As New DataSet
            With objseq
                ds = objSys.FnXMLToDS(.GetNextValue(strunqid, strpurpose, ""), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Return ds.Tables(0).Rows(0).Item("Value")
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence. If the result's Changed column is not "0", the id returned
    ''' in Value is used, so "A42" can come back as "A43". Otherwise strCurVal is kept. The result
    ''' must have at least one row.
    ''' </summary>
    Public Function FuncAgentIDChk(ByVal strunqid As String, ByVal strCurVal As String, ByVal strpurpose As String) As String
        Try
            Dim dscode As New DataSet
            Dim strRetVal As String
            With objseq
                dscode = objTDll.FnXMLToDS(.SetNextValue(strunqid, strCurVal, strpurpose, "", ""), "")
                If dscode.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strRetVal = dscode.Tables(0).Rows(0).Item("Value")
                Else
                    strRetVal = strCurVal
                End If
                Return strRetVal
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Menu id property backed by _ParentMnuId; no method in this class reads it.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
End Class
End Namespace
