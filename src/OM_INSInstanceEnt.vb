' Handles an instance-entry screen whose whole state travels as XML. Each public entry point
' parses the XML into the shared dsOM data set and the ColnEntVar value collection. It opens a
' connection named by user, menu and log time, and returns a three-element string array: element 0
' holds "-1" or "0", element 1 the reserialized screen with its accumulated messages. Fetches send
' view, modify, draft and pending reads through FnView. Saves run new, modify, approve, reject and
' draft work in one transaction that the chosen helper commits or rolls back, keeping nominee IDs,
' addresses and pending-approval entries in step.
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Public Class OM_INSInstanceEnt
    ''' <summary>
    ''' Entity values parsed from the screen XML and read by key names such as evUsrId, evBrId and
    ''' evOprtnTag. Every entry point refills this collection and dsOM, and the private helpers read
    ''' both afterwards. The helpers therefore rely on an entry point having run first on the same
    ''' instance.
    ''' </summary>
    Private ColnEntVar As Collection()
    ''' <summary>
    ''' Holds the screen's tables, such as INS_tInstEnt, TBLCONTROL, TBLCONTROLDEF,
    ''' DEP_tApplntNomneeDetl and SAM_tAddDetl, nearly always read at row 0. Several helpers replace
    ''' it with a rebuilt data set. Whatever it holds when a method ends is what FuncSetXMLString
    ''' serializes back to the screen.
    ''' </summary>
    Private dsOM As DataSet
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Business-layer validator. Before each of its validation calls here it receives copies of
    ''' ScrXmlSchema and ScrXmlCaption.
    ''' </summary>
    Dim objBL As New clsBL_INSInstanceEnt
    Dim objdal As New clsDAL_INSInstanceEnt
    ''' <summary>
    ''' Connection and transaction holder. Each call names its connection by strUnqID, so create,
    ''' begin, commit, rollback and close must all use the same key within one request.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objAdds As New DAL_Address
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' strTxnFlg becomes "Y" once an entry point has opened its connection. The Catch blocks of
    ''' FnFetchFrmDB, FnDeleteFrmDB and FnInsINSInstanceEnt only close or roll back when it is "Y".
    ''' </summary>
    Dim StrMsgParam As String, strCusID As String, strTxnFlg As String = "N", strKeyID As String
    Dim strScrMVal As String
    ''' <summary>
    ''' strUnqID is strUsrID &amp; strMnuID &amp; strLogDt; for example user "u01", menu "m20" and
    ''' time "t5" give "u01m20t5". FnSetToDB and FnDeleteFrmDB take the time from evLogDt, while the
    ''' other entry points use evDateTime.
    ''' </summary>
    Dim strUsrID As String, strOPRTN As String, strMnuID As String, OprBrID As String, strLogDt As String, strUnqID As String
    ''' <summary>
    ''' When non-empty, FnSetUnAuthorize also files a pending entry under this menu, carrying
    ''' _ParentXML, before it files the screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Dim dsAdds As DataSet, dsAdds1 As DataSet
    Dim strerrmsg As String
    Dim strconn As String
    Dim strBrID As String, StrScrId As String
    Dim _ParentXML As String, stroprbrid As String
    Dim StrTableName As String, strlang As String
    Dim strPrdID As String, strAcctID As String, strXml As String

    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Schema text passed to every FuncGetXMLString call in this class. The caller sets it before
    ''' using an entry point; otherwise Nothing is passed.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Caption source used to name fields inside messages, such as the CusID label in V002 or the
    ''' NominID label in the new-nominee notice.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Runs server-side handling for one UI event named by ctrlname. After parsing, it stamps
    ''' branch and business-date defaults and opens the connection. The TXTCusID, TXTNominID and
    ''' BTNHIDDEN branches then validate or fill fields. The Finally closes the connection on every
    ''' exit, including the early V002 return.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
        Try

            ' Result arrays here and below have three slots (0 to 2). Element 0 is the status,
            ' "-1" for success and "0" for failure. Element 1 is the screen XML or message text,
            ' and element 2 carries extra data from some DAL calls.
            Dim SelReturn() As String = New String(2) {}
            Dim SelReturn1() As String = New String(2) {}
            Dim strChkCusName As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' BrID and InsStDt are overwritten from the user's branch and business date on every
            ' event, not only at page load, so a value typed on screen does not survive a round
            ' trip.
            dsOM.Tables("INS_tInstEnt").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INS_tInstEnt").Rows(0)("InsStDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CusID")
            Dim strCusBrID As String = dsOM.Tables("INS_tInstEnt").Rows(0)("CusBrID")

            ' The connection must exist before the customer and nominee lookups below. The Finally
            ' closes it under the same key.
            strUnqID = strUsrID & strMnuID & strLogDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            '--------------------------------VALIDATION
            If ctrlname = "TXTCusID" Then
                strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CusID")
                strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrID")
                strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
                ' The lookup runs only when both the customer ID and the account name are filled.
                ' If either is empty, nothing changes and the event just reserializes the screen.
                If strCusID <> "" And dsOM.Tables("INS_tInstEnt").Rows(0)("AcctLName") <> "" Then

                    ' If FnChkCusID answers "0", the event ends at once: element 0 is "0" and a
                    ' V002 message carries the CusID caption.
                    strChkCusName = objdal.FnChkCusID(strUnqID, strCusBrID, strCusID)
                    If strChkCusName = "0" Then
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "INS_tInstEnt", "CusID")
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam, "")
                        SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        SelReturn(0) = "0"
                        Return SelReturn
                    End If
                    ' For a found customer ("-1") the address list is fetched by customer ID under
                    ' "CUS". It is renamed ITEMDET inside NewDataSet and stored in
                    ' SAM_tAddDetl.ADDRESS. HdnRead is set to "Y" only on that path.
                    SelReturn = objdal.FnSelFrmCustmr(strUnqID, strCusBrID, strCusID)
                    If SelReturn(0) = "-1" Then
                        SelReturn1 = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "CUS", "")
                        If SelReturn1(0) = "-1" Then
                            dsAdds = New DataSet
                            dsAdds = objTTDepr.FnXMLToDS(SelReturn1(1), "")
                            dsAdds.Tables(0).TableName = "ITEMDET"
                            dsAdds.DataSetName = "NewDataSet"
                            strXml = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                            dsOM.Tables("TBLCONTROL").Rows(0)("HdnRead") = "Y"
                            dsOM.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = strXml
                            SelReturn(0) = "-1"
                        End If
                    Else
                        ' A failed customer read adds the same V002 message. Element 0 is set to
                        ' "0" here, but the common tail below sets it to "-1", so the screen
                        ' learns of the failure through the message alone.
                        SelReturn(0) = "0"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "INS_tInstEnt", "CusID")
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, objTTDepr.FNReadResource("V002", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam, "")
                    End If

                End If

            End If
            If ctrlname = "TXTNominID" Then
                Dim dsNom As New DataSet
                ' The nominee branch needs a row in DEP_tAcctNominLnk. An empty NominID skips
                ' every lookup below.
                Dim NomineeID As String = dsOM.Tables("DEP_tAcctNominLnk").Rows(0)("NominID")
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                objBL.ScrXmlCaption = Me._ScrXmlCaption
                If NomineeID <> "" Then
                    ' The business layer validates the nominee ID against the raw event XML. Its
                    ' string element 0 is compared with the number -1, which VB does by numeric
                    ' conversion.
                    SelReturn = objBL.FnNomineeIDValdn(strUnqID, XMLStr)
                    If SelReturn(0) = -1 Then
                        ' When the nominee row is found, its Title, Initial and ApplnLName fill
                        ' the applicant-nominee row. The address fetch below runs whether or not
                        ' this read succeeded.
                        SelReturn = objdal.FnSelFrmNominee(strUnqID, NomineeID)

                        If SelReturn(0) = "-1" Then
                            dsNom = objTTDepr.FnXMLToDS(SelReturn(1), "")
                            dsOM.Tables("DEP_tAcctNominLnk").Rows(0)("NominID") = NomineeID
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("Title") = dsNom.Tables(0).Rows(0)("Title")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("Initial") = dsNom.Tables(0).Rows(0)("initial")
                            dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("ApplnLName") = dsNom.Tables(0).Rows(0)("ApplnLName")
                        End If
                        ' The nominee address list loses its PURPOSE and ID columns before it is
                        ' stored as NomineeAdd XML. Both columns must exist, or Remove throws.
                        SelReturn = objAdds.FuncFetchAddDetail(strUnqID, NomineeID, "NOM", "")
                        If SelReturn(0) = "-1" Then
                            dsAdds = New DataSet
                            dsAdds = objTTDepr.FnXMLToDS(SelReturn(1), "")
                            dsAdds.Tables(0).Columns.Remove("PURPOSE")
                            dsAdds.Tables(0).Columns.Remove("ID")
                            dsAdds.Tables(0).TableName = "ITEMDET"
                            dsAdds.DataSetName = "NewDataSet"
                            dsOM.Tables("SAM_tAddDetl").Rows(0)("NomineeAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                            ' Each call appends a new TBLOMTASK row with ENABLE "n", VISIBLE "y",
                            ' READONLY "n", ROWHIDE "n", CLEARCTL "n" and no focus target: one row
                            ' per control, three rows in all.
                            FnTaskGroup(dsOM, "CBOTitle", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "TXTInitial", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "TXTApplnLName", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            SelReturn(0) = "-1"
                        End If

                    End If
                End If
            End If
            ' A hidden-button server click only reserializes the screen, and the common tail below
            ' does the same again.
            If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then
                SelReturn(0) = "-1"

                SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If
            ' Common tail for every control. Element 0 becomes "-1" and element 1 the current dsOM
            ' with all messages, whatever the branches above set, except after the early V002
            ' return.
            SelReturn(0) = "-1"
            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
    Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
    Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
    Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        '-----------------------------------------------------
        'Wrapper function is to Insert the Control ID and values 
        'sent by the server side to UI into DS.

        'Input Param   : DS
        '               : CtrID
        '               : yRnEnable
        '               : yRnVisible
        '               : yRnReadOnly
        '               : yRnRowHide
        '               : yRnClearCtl
        '               : FocusToCtlID

        'Returns       : DS
        '-----------------------------------------------------
        Try
            ' iPos points at the last existing row. Without IsNewDataRow that row is overwritten,
            ' so an empty TBLOMTASK gives index -1 and the write throws. With it, iPos becomes the
            ' row count, which is never below the count, so a row is appended; with 2 rows, iPos 2
            ' is the new third row.
            Dim iPos As Integer = dsTask.Tables("TBLOMTASK").Rows.Count() - 1
            If IsNewDataRow = True Then
                iPos = iPos + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iPos Then
                    Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iPos).Item("CTLID") = CtlID

            ' A Char equals Nothing when it is the null character, which is each optional flag's
            ' default. A flag left out is therefore written as "" rather than left DBNull.
            If yRnEnable <> Nothing Then

                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("CLEARCTL") = ""
            End If
            ' For a String, Nothing and "" compare equal in VB, so either one writes an empty
            ' FOCUSTOCTRL. The function returns no value; the caller sees the change through
            ' dsTask.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iPos).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen. It stamps branch and business date, then asks FnGetPrdID for the
    ''' product tied to the menu. The PrdID of the first row in that answer's XML becomes the
    ''' entity's product.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            Dim GenIDs() As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            dsOM.Tables("INS_tInstEnt").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INS_tInstEnt").Rows(0)("InsStDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0)("HdnBusnsDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strUnqID = strUsrID & strMnuID & strLogDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            GenIDs = objdal.FnGetPrdID(strUnqID, strMnuID)

            ' Element 1 of GenIDs is parsed directly; an answer without a table or row makes this
            ' line throw, and the Finally still closes the connection.
            dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") = objTTDepr.FnXMLToDS(GenIDs(1), "").Tables(0).Rows(0)("PrdID")
            SelReturn(0) = "-1"
            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Entry point for the key-fetch step. Tag N validates the key fields and generates a new
    ''' account ID. Tags V, U, M, H and G go through FnView. Any other tag returns element 0 "-1"
    ''' with only the message text, not screen XML, in element 1.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")

            strUnqID = strUsrID & strMnuID & strLogDt
            ' Default result for tags not handled below: success, with the raw message text.
            SelReturn(0) = "-1"
            SelReturn(1) = strerrmsg
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strTxnFlg = "Y"
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = Me._ScrXmlSchema
                    objBL.ScrXmlCaption = Me._ScrXmlCaption
                    ' Key validation gets the raw incoming XML. The ID is generated only when it
                    ' answers "-1"; otherwise its answer goes back unchanged.
                    SelReturn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If SelReturn(0) = "-1" Then
                        ' The new account ID comes from the sequence whose purpose is the product
                        ' ID, within the row's branch. At save time FnSetID passes the displayed
                        ' value back to SetNextValue.
                        dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID") = FnGenID(strUnqID, strPrdID, strBrID)
                        SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                Case "V", "U", "M", "H", "G"
                    SelReturn = FnView(strUnqID, XMLStr)
            End Select
            objtxn.FuncCloseConnection(strUnqID)
            Return SelReturn
        Catch
            ' On an exception the connection is closed only if it was opened, then the exception
            ' is rethrown unchanged.
            If strTxnFlg = "Y" Then objtxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function



    ''' <summary>
    ''' Asks the sequence store for the next value of strPurpose in strBrID and returns the Value of
    ''' the first row. With no table or no row, control falls off the end and the function returns
    ''' Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try


            Dim dsGen As New DataSet
            With objSeqGen
                dsGen = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsGen.Tables.Count > 0 Then
                    If dsGen.Tables(0).Rows.Count > 0 Then
                        Return dsGen.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Hands the displayed ID back to SetNextValue. It returns the stored Value when the answer's
    ''' Changed is not "0", and the given ID otherwise. Example: current "1001" with Changed "1" and
    ''' Value "1002" yields "1002"; Changed "0" yields "1001".
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try


            Dim dsSet As New DataSet
            ' The branch and the sequence purpose sent below come from the row's BrId and PrdId,
            ' whatever arguments were passed. The field strPrdID is overwritten as a side effect.
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdId")
            With objseq
                dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPrdID, "", strBrID), "")
                If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then
                    Return dsSet.Tables(0).Rows(0)("Value")
                Else
                    Return strCurVal
                End If
            End With

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Like FnGenID, except that the branch sent to GetNextValue is always the empty string,
    ''' whatever strBrID holds.
    ''' </summary>
    Private Function FnGenNOMID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try


            Dim dsGen As New DataSet
            With objSeqGen
                dsGen = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, ""), "")
                If dsGen.Tables.Count > 0 Then
                    If dsGen.Tables(0).Rows.Count > 0 Then
                        Return dsGen.Tables(0).Rows(0)("Value")
                    End If
                End If
            End With

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Like FnSetID, but strPurpose is sent as the sequence purpose. It still overwrites strBrID
    ''' and the strPrdID field from the row before the call.
    ''' </summary>
    Private Function FnSetNOMID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try


            Dim dsSet As New DataSet
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdId")
            With objseq
                dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then
                    Return dsSet.Tables(0).Rows(0)("Value")
                Else
                    Return strCurVal
                End If
            End With

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs both sequence calls in a row. It gets the next value for strPurpose, passes it straight
    ''' back to SetNextValue, and returns the new Value if Changed is not "0", else the fetched one.
    ''' The save paths call it with "NOM" to number new nominees. An empty first answer returns
    ''' Nothing.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsReturn As New DataSet
            Dim dsSet As New DataSet
            With objSeqGen
                dsReturn = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsReturn.Tables.Count > 0 Then
                    If dsReturn.Tables(0).Rows.Count > 0 Then
                        Dim curval As String = dsReturn.Tables(0).Rows(0)("Value")
                        dsSet = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, curval, strPurpose, "", strBrID), "")
                        If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then curval = dsSet.Tables(0).Rows(0)("Value")
                        Return curval
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Save entry point. After parsing and reading the context, it opens the connection and a
    ''' read-committed transaction that the chosen helper finishes. NC and GC confirm the account ID
    ''' and number new nominees before FnConfirm. MC, A and R go straight to FnConfirm, while NF and
    ''' GF store the screen as a draft.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim dsTotal As New DataSet
            Dim SelReturn() As String = New String(2) {}
            Dim i As Integer
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strUnqID = strUsrID & strMnuID & strLogDt
            ' PrdID and BrId read here feed the NC/GC numbering, the draft key and, through the
            ' shared fields, FnInsINSInstanceEnt, which does not re-read strBrID.
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")

            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The transaction opened here is committed or rolled back inside FnInsINSInstanceEnt,
            ' FnApprove or FnReject; NF and GF save the screen as a draft and commit or roll back
            ' in FnSetDraft.
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            Select Case strOPRTN
                Case "NC", "GC"
                    ' The displayed account ID is confirmed against the sequence first. dsTotal is
                    ' copied after that write, so it holds the confirmed ID.
                    strAcctID = FnSetID(strUnqID, dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID"), strPrdID, strBrID)
                    dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID") = strAcctID
                    dsTotal = dsOM.Copy()
                    Dim dsnom As New DataSet
                    Dim dsnomCopy As New DataSet
                    Dim dsNominee As New DataSet
                    ' The grid XML is parsed separately into dsNominee, which is edited, and
                    ' dsnomCopy, which is written back. Both come from the same XML, so row index
                    ' i refers to the same nominee in each.
                    If dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") <> "" Then
                        dsnom = New DataSet
                        dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")

                        If dsnom.Tables.Count > 0 Then
                            dsAdds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")

                            dsNominee = objTTDepr.FnXMLToDS(dsTotal.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                            dsnomCopy = dsNominee.Copy
                        End If
                    End If
                    dsnom = New DataSet
                    dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                    If dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") <> "" Then
                        If dsnom.Tables.Count > 0 Then
                            dsnom = New DataSet
                            dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                            For i = 0 To dsNominee.Tables(0).Rows.Count - 1

                                ' Only rows flagged IfExist "N" get an ID. Each assignment adds a
                                ' PROCESS message built from the NominID caption, whose parameter
                                ' is "| is : " followed by the new ID.
                                If dsNominee.Tables(0).Rows(i)("IfExist") = "N" Then
                                    dsNominee.Tables(0).Rows(i)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(Me._ScrXmlCaption, "DEP_tApplntNomneeDetl", "NominID")
                                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & dsNominee.Tables(0).Rows(i)("NominID"))
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                                    dsnomCopy.Tables(0).Rows(i)("NominID") = dsNominee.Tables(0).Rows(i)("NominID")
                                End If
                            Next i
                            ' The grid carrying the new IDs replaces NomineeDetails_GrdXml before
                            ' dsOM is serialized for FnConfirm, so the IDs reach both the stored
                            ' record and the screen.
                            dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsnomCopy)
                            XMLStr = objTDll.FnDSToXML(dsOM)
                        End If
                    End If

                    ' allowoverride is a String here, while FnConfirm takes a Boolean, so VB
                    ' converts it on the call. Only text VB can read as a Boolean, such as "true",
                    ' "false" or a number, gets through without an InvalidCastException.
                    SelReturn = FnConfirm(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), allowoverride)
                Case "MC", "A", "GC", "R"
                    SelReturn = FnConfirm(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg), allowoverride)
                Case "NF"
                    ' NF inserts a draft keyed by BrID|PrdID|AcctID, for example "01|SB|1001",
                    ' passing the account name and the full screen XML. FnSetDraft then commits or
                    ' rolls back.
                    SelReturn = FnSetDraft(objDrafts.FnInsertDraft(strUnqID, strMnuID, strBrID & "|" & strPrdID & "|" & dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID"), strBrID, dsOM.Tables("INS_tInstEnt").Rows(0)("AcctLName"), objTDll.FnDSToXML(dsOM), strUsrID, strLogDt))
                Case "GF"
                    ' GF updates the draft whose key is in TBLCONTROLDEF.HDU_PK_ID, replacing its
                    ' name and screen XML.
                    SelReturn = FnSetDraft(objDrafts.FnUpdateDraft(strUnqID, dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), dsOM.Tables("INS_tInstEnt").Rows(0)("AcctLName"), objTDll.FnDSToXML(dsOM), strUsrID, strLogDt))
            End Select
            objtxn.FuncCloseConnection(strUnqID)

            Return SelReturn
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' This ends the draft save of NF and GF: P005 and a commit when the draft store answered "-1",
    ''' otherwise E001 and a rollback. Element 1 is the screen XML.
    ''' </summary>
    Private Function FnSetDraft(ByVal DraftReturn() As String) As String()
        Dim SelReturn() As String = New String(2) {}
        If DraftReturn(0) = "-1" Then
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strlang, "MSG"), "")
            objtxn.FuncCommitTransaction(strUnqID)
        Else
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTTDepr.FNReadResource("E001", strlang, "MSG"), "")
            objtxn.FuncRollbackTransaction(strUnqID)
        End If
        SelReturn(0) = DraftReturn(0)
        SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
        Return SelReturn
    End Function
    ''' <summary>
    ''' Second step of a fetch. V and M must pass key validation before FnFetchRec reads the record.
    ''' G, U and H go to FnFetchHDU, which needs TBLCONTROLDEF.HDU_PK_ID. Any other tag returns an
    ''' array whose elements are all Nothing.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim SelReturn() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = Me._ScrXmlSchema
                    objBL.ScrXmlCaption = Me._ScrXmlCaption
                    SelReturn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If SelReturn(0) = "-1" Then
                        SelReturn = FnFetchRec(strUnqID, XMLStr, "false")


                    End If
                Case "G", "U", "H"
                    SelReturn = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return SelReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a record for view or modify. For M it first looks in the pending store and, if an
    ''' entry is there, uses it through FnChkRtnDS. Otherwise it reads the main tables, rebuilds the
    ''' nominee grid with each nominee's address, fetches the customer address, and rebuilds dsOM as
    ''' a DETAIL data set.
    ''' </summary>
    Private Function FnFetchRec(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            Dim dsFilter As New DataSet, dsFetch As New DataSet
            Dim objTEntity As New DataTable("INS_tInstEnt")
            Dim dtApplnt As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtNom As New DataTable("DEP_tApplntNomneeDetl")
            Dim objTControl As New DataTable("TBLCONTROL")
            Dim TblControlDef As New DataTable("TBLCONTROLDEF")
            Dim dsRetRecSts As New DataSet
            Dim SelRtnRecSts() As String = New String(2) {}
            Dim Retval() As String = New String(2) {}
            Dim SelReturn1() As String = New String(2) {}
            Dim strBrID As String
            Dim n As Integer
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' The connection is opened again under the same strUnqID, using the strconn that
            ' FnFetchFrmDB set before calling FnView.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            objTEntity = dsOM.Tables("INS_tInstEnt").Copy
            TblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' strScrMVal joins BrId, PrdID and AcctID with "|": "01", "SB" and "1001" give
            ' "01|SB|1001". It keys pending entries and the record-status call below.
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CUSID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            dtNom = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            dtApplnt = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            objTControl = dsOM.Tables("TBLCONTROL").Copy

            If strOPRTN = "M" Then    'Checking data in unauthorised table if operation is for modify
                SelReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                If SelReturn(0) = "-1" Then
                    SelReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(SelReturn(1), ""), XMLstr)
                End If
            End If
            ' The main tables are read when the operation is not M, or when it is M and the
            ' pending lookup answered "0". An M with a pending entry already carries FnChkRtnDS's
            ' result. An M whose lookup gave any other code goes straight to the message mapping.
            If (strOPRTN = "M" And SelReturn(0) = "0") Or strOPRTN <> "M" Then

                SelReturn = objdal.SelectEnty(strUnqID, strBrID, strPrdID, strAcctID, strCusID, StrScrId)
                If SelReturn(0) = "-1" Then

                    dsFetch = objTTDepr.FnXMLToDS(SelReturn(1), "")
                    objTEntity = New DataTable
                    objTEntity = dsFetch.Tables("INS_tInstEnt").Copy
                    objTEntity.TableName = "INS_tInstEnt"
                    ' Each nominee row gets a NomAdd column holding its address XML. The table is
                    ' renamed ITEMDET inside a NewDataSet and stored as NomineeDetails_GrdXml. A
                    ' row whose address fetch fails keeps no NomAdd value.
                    If dsFetch.Tables.Contains("DEP_tApplntNomneeDetl") Then
                        dtApplnt = dsFetch.Tables("DEP_tApplntNomneeDetl").Copy

                        dtApplnt.TableName = "DEP_tApplntNomneeDetl"
                        dtApplnt.Columns.Add("NomAdd", Type.GetType("System.String"))

                        For n = 0 To dtApplnt.Rows.Count - 1
                            SelReturn1 = objAdds.FuncFetchAddDetail(strUnqID, dsFetch.Tables("DEP_tApplntNomneeDetl").Rows(n)("NominID"), "NOM", "")
                            If SelReturn1(0) = "-1" Then
                                dsAdds = New DataSet
                                dsAdds = objTTDepr.FnXMLToDS(SelReturn1(1), "")
                                dtApplnt.Rows(n)("NomAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                            End If
                        Next
                        dtApplnt.TableName = "ITEMDET"

                        dsFilter = New Data.DataSet("NewDataSet")
                        dsFilter.Tables.Add(dtApplnt)

                        objTControl.Rows(0)("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsFilter)
                    End If


                    ' When the fetched CUSID equals "Y", addresses are loaded with
                    ' FuncViewAddDetail by the screen key under "DepCus", with row 0 STATUS "I".
                    ' Any other value is used as a customer ID. That address list, without PURPOSE
                    ' and ID and with row 0 STATUS "U", fills both CusAdd and
                    ' SAM_tAddDetl.ADDRESS.
                    If dsFetch.Tables("INS_tInstEnt").Rows(0)("CUSID") = "Y" Then
                        SelReturn1 = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")
                        If SelReturn1(0) = "-1" Then
                            dsAdds1 = New DataSet
                            dsAdds1 = objTTDepr.FnXMLToDS(SelReturn1(1), "")
                            dsAdds1.Tables(0).Rows(0)("STATUS") = "I"
                            objTControl.Rows(0)("CusAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)


                        Else
                            SelReturn1(0) = "-1"
                        End If

                    Else
                        strCusID = dsFetch.Tables("INS_tInstEnt").Rows(0)("CUSID")
                        SelReturn1 = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")

                        If SelReturn1(0) = "-1" Then
                            dsAdds1 = New DataSet


                            dsAdds1 = objTTDepr.FnXMLToDS(SelReturn1(1), "")


                            dsAdds1.Tables(0).Columns.Remove("PURPOSE")

                            dsAdds1.Tables(0).Columns.Remove("ID")
                            dsAdds1.Tables(0).Rows(0)("STATUS") = "U"
                            dsAdds1.Tables(0).TableName = "ITEMDET"
                            objTControl.Rows(0)("CusAdd") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)
                            dsOM.Tables("SAM_tAddDetl").Rows(0)("ADDRESS") = objTTDepr.FnXMLInAttrFrmt(dsAdds1)
                        Else
                            ' A failed address fetch is still marked "-1", so the screen is
                            ' rebuilt without the customer address rather than failing the fetch.
                            SelReturn1(0) = "-1"
                        End If
                    End If
                End If
                ' SelReturn1(0) is still Nothing when SelectEnty did not answer "-1", so dsOM is
                ' not rebuilt and the incoming screen is kept. On a rebuild, dsOM holds the
                ' fetched entity, the control row, the nominee table copied from the incoming
                ' screen, and the address table.
                Dim objTAdd As New DataTable
                objTAdd = dsOM.Tables("SAM_tAddDetl").Copy
                objTAdd.TableName = "SAM_tAddDetl"
                If SelReturn1(0) = "-1" Then
                    dsOM = New DataSet
                    dsOM.Tables.Add(objTEntity)
                    dsOM.Tables.Add(objTControl)
                    dsOM.Tables.Add(dtNom)
                    dsOM.Tables.Add(objTAdd)
                    dsOM.DataSetName = "DETAIL"
                    ' Record status for the key is loaded into ColnEntVar with the flags "Y","N".
                    ' FnChkRtnDS makes the same call with "N","N".
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")


                    SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If
                ' For M and V, the stored record's SendToEdit, LstModBy and LstModDt are copied
                ' into evRecModifiedStatus, evModifiedBy and evModifiedDate. The screen is then
                ' reserialized with ColnEntVar.
                If (strOPRTN = "M" Or strOPRTN = "V") Then    'Getting RecStatus
                    SelRtnRecSts = objdal.FnFetchRecStatus(strUnqID, strBrID, strPrdID, strAcctID)
                    If SelRtnRecSts(0) = "-1" Then
                        dsRetRecSts = objTTDepr.FnXMLToDS(SelRtnRecSts(1), "")
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRetRecSts.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRetRecSts.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRetRecSts.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If


            ' Mapping of the last status. "-1" passes through. A "6" from any call above becomes
            ' "0" with message P009. Every other value becomes "0" with P019.
            If SelReturn(0) = "-1" Then
                Retval(0) = "-1"
                Retval(1) = SelReturn(1)
            ElseIf SelReturn(0) = "6" Then
                Retval(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
                Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Else
                Retval(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
                Retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If
            Return Retval
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads by the key in TBLCONTROLDEF.HDU_PK_ID. G reads a draft and U a pending entry, both
    ''' unpacked by FnChkRtnDS. H reads the main tables into a DEP_tDDCEntity table, with the
    ''' customer address in a one-column TBLCONTROL.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            Dim dsFetchNew As New DataSet
            Dim objTEntity As New DataTable("EntityTbl")
            Dim objTControl As New DataTable("TBLCONTROL")
            Dim TblControlDef As New DataTable("TBLCONTROLDEF")
            Dim objRow As DataRow
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CUSID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            If strKeyID <> "" Then

                If strOPRTN = "G" Then

                    SelReturn = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If SelReturn(0) = "-1" Then
                        SelReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(SelReturn(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then

                    SelReturn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If SelReturn(0) = "-1" Then
                        SelReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(SelReturn(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                    ' The H path first copies DEP_tDDCEntity from the incoming screen, so that
                    ' table must exist there or the Copy call throws. The copy is replaced once
                    ' the main-table read succeeds.
                    objTEntity = dsOM.Tables("DEP_tDDCEntity").Copy
                    objTControl = dsOM.Tables("TBLCONTROL").Copy
                    TblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy

                    SelReturn = objdal.SelectEnty(strUnqID, strBrID, strPrdID, strAcctID, strCusID, StrScrId)

                    If SelReturn(0) = "-1" Then
                        dsFetchNew = objTTDepr.FnXMLToDS(SelReturn(1), "")

                        objTEntity = dsFetchNew.Tables(0).Copy
                        ' DBrID is added empty to the entity row. The rebuilt dsOM keeps the
                        ' incoming TBLCONTROLDEF, so the HDU key survives. If the address fetch
                        ' fails, dsOM is not rebuilt.
                        objTEntity.Columns.Add("DBrID", Type.GetType("System.String"))
                        objTEntity.Rows(0)("DBrID") = ""
                        objTEntity.TableName = "DEP_tDDCEntity"
                        SelReturn = objAdds.FuncFetchAddDetail_H(strUnqID, objTEntity.Rows(0)("CusID"), "CUS", "")
                        If SelReturn(0) = "-1" Then
                            dsFetchNew = New DataSet
                            dsFetchNew = objTTDepr.FnXMLToDS(SelReturn(1), "")
                            objTControl = New DataTable
                            objTControl.Columns.Add("Address", Type.GetType("System.String"))
                            objRow = objTControl.NewRow
                            objTControl.Rows.Add(objRow)
                            objTControl.Rows(0)("Address") = objTTDepr.FnXMLInAttrFrmt(dsFetchNew)
                            objTControl.TableName = "TBLCONTROL"

                            dsOM = New DataSet
                            dsOM.Tables.Add(objTEntity)
                            dsOM.Tables.Add(objTControl)
                            dsOM.Tables.Add(TblControlDef)
                            dsOM.DataSetName = "DETAIL"
                           
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                        End If
                    End If
                End If

            Else
                ' An empty key returns "0". The incoming XML placed in element 1 is then replaced
                ' by the screen plus V017 below.
                SelReturn(0) = "0"
                SelReturn(1) = XMLstr

            End If
            ' Any status other than "-1", whatever its source, adds V017 and reserializes dsOM.
            If SelReturn(0) <> "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If
            Return SelReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Delete entry point with its own read-committed transaction. Key validation runs first, then
    ''' removal of pending entries for BrId|PrdID|AcctID, then FnsUpdINSInstanceEnt with the final
    ''' argument False. P002 is added on success.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            Dim SelReturn1() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' StrTableName is the first table of the parsed screen, so the order of tables in the
            ' XML decides which name the DAL receives.
            StrTableName = dsOM.Tables(0).TableName

            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CusID")
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strconn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            objBL.ScrXmlSchema = Me._ScrXmlSchema
            objBL.ScrXmlCaption = Me._ScrXmlCaption
            SelReturn = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
            If SelReturn(0) = "-1" Then
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                objBL.ScrXmlCaption = Me._ScrXmlCaption
                SelReturn = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strlang)
                If SelReturn(0) = "-1" Then
                    SelReturn = objdal.FnsUpdINSInstanceEnt(strUnqID, XMLStr, strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, allowoverride, False)
                    If SelReturn(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTTDepr.FNReadResource("P002", strlang, "MSG"), "")
                    Else
                        ' On a DAL failure, its element 1 replaces the whole message text
                        ' accumulated so far.
                        strerrmsg = SelReturn(1)
                    End If
                    SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                Else
                    SelReturn(0) = "0"
                    strerrmsg = (SelReturn(1))
                    SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                End If
                ' The commit happens only when the key validation, the pending-entry removal and
                ' the main-table update all succeed. Otherwise the transaction is rolled back.
                If SelReturn(0) = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    SelReturn1(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    SelReturn1(0) = "0"
                End If

            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                SelReturn1(0) = "0"
            End If
            SelReturn1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn1
        Catch
            ' The rollback and close run only when strTxnFlg shows a connection was opened. The
            ' Finally closes under the same key afterwards.
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Dispatches a confirmed save by strOPRTN. NC, MC and GC go to FnInsINSInstanceEnt, A to
    ''' FnApprove and R to FnReject; each ends the transaction FnSetToDB opened. Any other tag
    ''' returns an array whose elements are all Nothing.
    ''' </summary>
    Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            objBL.ScrXmlSchema = Me._ScrXmlSchema
            objBL.ScrXmlCaption = Me._ScrXmlCaption

            ' The new array's element 0 is Nothing, which VB's string comparison treats as empty.
            ' It is therefore not equal to "0", and the dispatch runs.
            If SelReturn(0) <> "0" Then
                If strOPRTN = "NC" Then
                    SelReturn = FnInsINSInstanceEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
                    SelReturn = FnInsINSInstanceEnt(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    SelReturn = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    SelReturn = FnReject(strUnqID, XMLStr, AllowOverride)
                End If
            End If
            Return SelReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes a new or modified record and everything tied to it inside FnSetToDB's transaction.
    ''' That covers the main row (insert for NC/GC, update for MC), the nominee addresses and, when
    ''' the menu needs approval, a pending entry. Each step runs only while the previous one
    ''' answered "-1"; the final status decides commit or rollback.
    ''' </summary>
    Private Function FnInsINSInstanceEnt(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            Dim SelRet() As String = New String(2) {}
            Dim SelReturn1() As String = New String(2) {}
            Dim dsTotal As New DataSet, dsTotal1 As New DataSet
            Dim dsAdds As New DataSet
            Dim i As Integer
            Dim strAccessDt As String, strAcctNom As String
            Dim dsnom As New DataSet
            Dim dsnomCopy As New DataSet
            Dim dsNominee As New DataSet
            Dim dsAddsNom As DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strAccessDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CUSID")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            Dim strCusBrID As String = dsOM.Tables("INS_tInstEnt").Rows(0)("CusBrID")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            StrTableName = dsOM.Tables(0).TableName

            ' dsTotal is the copy that receives the audit columns. dsOM keeps the screen's shape,
            ' which is sent back and stored as the pending entry.
            dsTotal = dsOM.Copy()

            If strOPRTN = "NC" Or strOPRTN = "GC" Then  'Checking Approval Level if operartion is for insert
                SelRet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' "0" means the menu has no approval level. The record is stored approved, stamped
                ' as approved by "Auto"; otherwise the last-approver fields are left empty.
                If SelRet(0) = "0" Then
                    ' Both branches add the same thirteen columns. Only LSTAPPRVDBY, LSTAPPRVDDT,
                    ' Approve and SendtoEdit differ; DELETED and Reject are "N" either way.
                    FnAssignToDS(dsTotal, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTotal, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTotal, "Approve", "Y")
                    FnAssignToDS(dsTotal, "DELETED", "N")
                    FnAssignToDS(dsTotal, "Reject", "N")
                    FnAssignToDS(dsTotal, "SendtoEdit", "N")
                    FnAssignToDS(dsTotal, "RVERSION", strLogDt)
                    FnAssignToDS(dsTotal, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsTotal, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTotal, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsTotal, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsTotal, "CrtdBy", strUsrID)
                    FnAssignToDS(dsTotal, "CrtdDt", strLogDt)
                Else
                    FnAssignToDS(dsTotal, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTotal, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTotal, "Approve", "N")
                    FnAssignToDS(dsTotal, "DELETED", "N")
                    FnAssignToDS(dsTotal, "Reject", "N")
                    FnAssignToDS(dsTotal, "SendtoEdit", "Y")
                    FnAssignToDS(dsTotal, "RVERSION", strLogDt)
                    FnAssignToDS(dsTotal, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsTotal, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTotal, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsTotal, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsTotal, "CrtdBy", strUsrID)
                    FnAssignToDS(dsTotal, "CrtdDt", strLogDt)
                End If
                ' AccStatus "O" and the creator columns are added after either branch. Every name
                ' goes through FnAssignToDS, which adds a new column each time.
                FnAssignToDS(dsTotal, "AccStatus", "O")
                FnAssignToDS(dsTotal, "CRTDBY", strUsrID)
                FnAssignToDS(dsTotal, "CRTDDT", strLogDt)

                ' The whole dsTotal goes to the DAL as screen XML. Element 1 of the answer becomes
                ' the message text. Element 2, kept in strAcctNom, is the key under which the
                ' nominee addresses below are saved.
                SelReturn = objdal.FnsInsINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTotal, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, AllowOverride, strCusBrID)
                strerrmsg = SelReturn(1)
                strAcctNom = SelReturn(2)
                If strOPRTN = "GC" And SelReturn(0) = "-1" Then 'Delete draft record when saved
                    SelReturn = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    ' A failed draft delete ("0") adds Err007 and leaves element 0 at "0", which
                    ' also rolls back the insert. On success, element 1 is set back to the message
                    ' text.
                    If SelReturn(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strlang, "MSG"), "")
                    Else
                        SelReturn(1) = strerrmsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                dsnom = New DataSet
                dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                If dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") <> "" Then
                    If dsnom.Tables.Count > 0 Then
                        dsNominee = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                        dsnomCopy = dsNominee.Copy
                        For i = 0 To dsNominee.Tables(0).Rows.Count - 1
                            ' Only rows flagged IfExist "N" whose NominID is blank are numbered.
                            ' Nominees that already carry an ID, for example from an earlier NC
                            ' save, keep it.
                            If dsNominee.Tables(0).Rows(i)("IfExist") = "N" And Trim(dsNominee.Tables(0).Rows(i)("NominID")) = "" Then
                                dsNominee.Tables(0).Rows(i)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(Me._ScrXmlCaption, "DEP_tApplntNomneeDetl", "NominID")
                                StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & dsNominee.Tables(0).Rows(i)("NominID"))
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")
                                dsnomCopy.Tables(0).Rows(i)("NominID") = dsNominee.Tables(0).Rows(i)("NominID")
                            End If
                        Next i
                    End If
                    ' The grid is written back only when it was non-empty. dsTotal is copied after
                    ' that, so the update carries the new IDs.
                    dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsnomCopy)
                End If

                dsTotal = dsOM.Copy()
                FnAssignToDS(dsTotal, "AccStatus", "O")
                FnAssignToDS(dsTotal, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTotal, "LSTMODBY", strUsrID)
                SelReturn = objdal.FnsUpdINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTotal, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, strCusBrID, AllowOverride)
                strerrmsg = SelReturn(1)
                strAcctNom = SelReturn(2)
            End If

            If SelReturn(0) = "-1" Then
                ' The address pass works on fresh parses of the grid. dsAdds supplies each row's
                ' NomAdd, and dsNominee its NominID and IfExist, matched by row index.
                dsTotal1 = dsOM.Copy()
                If dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") <> "" Then
                    dsnom = New DataSet
                    dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                    If dsnom.Tables.Count > 0 Then
                        dsAdds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                        dsNominee = objTTDepr.FnXMLToDS(dsTotal1.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                        dsnomCopy = dsNominee.Copy
                    End If
                End If
                dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsnomCopy)
                If dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") <> "" Then
                    dsnom = New DataSet
                    dsnom = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                    If dsnom.Tables.Count > 0 Then
                        ' Each nominee with an address gets a data set from FnAssignAddsToDS
                        ' (purpose "NOM", sub-ID 1), saved under strAcctNom. The first "0" adds
                        ' Err008 and stops the loop, which leaves later nominees unsaved and the
                        ' transaction headed for rollback.
                        For i = 0 To dsAdds.Tables(0).Rows.Count - 1
                            If dsAdds.Tables(0).Rows(i)("NomAdd") <> "" Then
                                dsAddsNom = New DataSet
                                FnAssignAddsToDS(dsAddsNom, "NOM", dsNominee.Tables(0).Rows(i)("NominID"), 1, dsAdds.Tables(0).Rows(i)("NomAdd"), strAccessDt, strUsrID, strOPRTN, dsNominee.Tables(0).Rows(i)("IfExist"))
                                SelReturn = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAddsNom), strAcctNom, "")
                                If SelReturn(0) = "0" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err008", "Error", objTTDepr.FNReadResource("Err008", strlang, "MSG"), "")
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            If SelReturn(0) = "-1" Then
                ' The approval check is asked again. Only "-1" parks the screen in the pending
                ' store through FnSetUnAuthorize, and a failed park adds Err009. Any other answer
                ' counts as success.
                SelReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If SelReturn(0) = "-1" Then
                    SelReturn = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)
                    If SelReturn(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strlang, "MSG"), "")
                    End If
                Else
                    SelReturn(0) = "-1"
                End If
            End If
            ' For NC, GC and MC, FnSetToDB's transaction ends here.
            If SelReturn(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                SelReturn1(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                SelReturn1(0) = "0"
            End If
            SelReturn1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn1
        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Parses strAddsXml, renames its first table ITEMDET, and adds a stamped copy to dsAdds
    ''' according to Oprtn. NC/GC use FnAssignToDS, so the address XML must not already hold those
    ''' columns. MC and A use FnAssignToDSApp for purpose, ID and sub-ID. Any other Oprtn leaves
    ''' dsAdds unchanged.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        Dim i As Integer
        Try
            Dim dsGAdds As New DataSet
            Dim strData() As String = New String(2) {}
            Dim dtTAdds As New DataTable
            dsGAdds = objTTDepr.FnXMLToDS(strAddsXml, "")

            dsGAdds.Tables(0).TableName = "ITEMDET"
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' The approval question is asked for each address. "0" stamps it approved by
                ' "Auto" like the main row. Any other answer leaves it unapproved with SENDTOEDIT
                ' "Y" and an empty REJECT.
                strData = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strData(0) = "0" Then
                    FnAssignToDS(dsGAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsGAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsGAdds, "APPROVE", "Y")
                    FnAssignToDS(dsGAdds, "REJECT", "N")
                    FnAssignToDS(dsGAdds, "SENDTOEDIT", "N")
                    FnAssignToDS(dsGAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsGAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsGAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsGAdds, "ID", KeyFldID)
                    FnAssignToDS(dsGAdds, "SUBID", SubID)
                    ' Rows are marked STATUS "I" only for a new nominee (strExists "N") and only
                    ' when the shared strOPRTN is NC. A GC save therefore keeps the statuses that
                    ' came with the grid.
                    If strExists = "N" AndAlso strOPRTN = "NC" Then
                        For i = 0 To dsGAdds.Tables(0).Rows.Count - 1
                            dsGAdds.Tables(0).Rows(i)("STATUS") = "I"
                        Next i
                    End If
                    dtTAdds = dsGAdds.Tables(0).Copy()
                    dsAdds.Tables.Add(dtTAdds)
                Else
                    FnAssignToDS(dsGAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsGAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsGAdds, "APPROVE", "N")
                    FnAssignToDS(dsGAdds, "REJECT", "")
                    FnAssignToDS(dsGAdds, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsGAdds, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsGAdds, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsGAdds, "PURPOSE", Purp)
                    FnAssignToDS(dsGAdds, "ID", KeyFldID)
                    FnAssignToDS(dsGAdds, "SUBID", SubID)
                    If strExists = "N" AndAlso strOPRTN = "NC" Then
                        For i = 0 To dsGAdds.Tables(0).Rows.Count - 1
                            dsGAdds.Tables(0).Rows(i)("STATUS") = "I"
                        Next i
                    End If
                    dtTAdds = dsGAdds.Tables(0).Copy()
                    dsAdds.Tables.Add(dtTAdds)
                End If
            ElseIf Oprtn = "MC" Then
                ' MC adds the two modification columns with FnAssignToDS, so they must be absent
                ' from the address XML. The remaining columns go through FnAssignToDSApp, which
                ' accepts columns that are already present.
                FnAssignToDS(dsGAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsGAdds, "LSTMODDT", AccessdDt)
                FnAssignToDSApp(dsGAdds, "PURPOSE", Purp)
                FnAssignToDSApp(dsGAdds, "ID", KeyFldID)
                FnAssignToDSApp(dsGAdds, "SUBID", SubID)

                FnAssignToDSApp(dsGAdds, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsGAdds, "CRTDDT", AccessdDt)
                If Purp = "DepCus" Then
                    If dsGAdds.Tables(0).Rows(i)("STATUS") = "I" Then
                        FnAssignToDSApp(dsGAdds, "PURPOSE", Purp)
                        FnAssignToDSApp(dsGAdds, "ID", KeyFldID)
                        FnAssignToDSApp(dsGAdds, "SUBID", SubID)

                    End If
                Else
                    If strExists = "N" Then
                        For i = 0 To dsGAdds.Tables(0).Rows.Count - 1
                            If dsGAdds.Tables(0).Rows(i)("STATUS") = "I" Then
                            End If
                        Next i
                    End If
                End If
                dtTAdds = dsGAdds.Tables(0).Copy()
                dsAdds.Tables.Add(dtTAdds)
            ElseIf Oprtn = "A" Then
                FnAssignToDSApp(dsGAdds, "PURPOSE", Purp)
                FnAssignToDSApp(dsGAdds, "ID", KeyFldID)
                FnAssignToDSApp(dsGAdds, "SUBID", SubID)
                dtTAdds = dsGAdds.Tables(0).Copy()
                dsAdds.Tables.Add(dtTAdds)
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Makes sure strItmName exists in the first table, adding it as a String column if missing,
    ''' then writes strItmVal into every row. An empty value writes nothing, so existing cells keep
    ''' their contents.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim blnColFound As Boolean = False, i As Integer
        Try
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = strItmName Then
                    blnColFound = True
                    Exit For
                End If
            Next
            If blnColFound = False Then DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If strItmVal <> "" Then

                    DSet.Tables(0).Rows(i)(strItmName) = strItmVal
                End If
            Next i
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Applies a pending entry on approval, inside FnSetToDB's transaction. objUnAuth.FnApprove
    ''' answers with a code. "1" returns the pending screen, which is written to the main tables
    ''' here. "2" to "5" count as success with messages P003, P007, P010 and P008, and any other
    ''' code rolls back.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsFetch, dsFetPrim, dsOMcopy As DataSet
            Dim ApMsgID As String, UnAuthSelReturn() As String = New String(2) {}
            Dim i As Integer
            Dim SelReturn() As String = New String(2) {}
            Dim DALReturn() As String = New String(2) {}
            dsFetPrim = New DataSet
            dsFetch = New DataSet
            dsOMcopy = New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CusID")
            StrTableName = dsOM.Tables(0).TableName
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            Dim strCusBrID As String = dsOM.Tables("INS_tInstEnt").Rows(0)("CusBrID")
            With objUnAuth
                UnAuthSelReturn = .FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)
                If UnAuthSelReturn(0) = "1" Then

                    ' Row 0 of the answer's first table carries the pending screen XML in column 0
                    ' and further values in the remaining columns.
                    dsFetPrim = objTTDepr.FnXMLToDS(UnAuthSelReturn(1), "")
                    dsFetch = objTTDepr.FnXMLToDS(dsFetPrim.Tables(0).Rows(0)(0), "")  'unauth table ka record dataset mai

                    ' dsOM becomes the pending screen, which is what goes back to the approver.
                    ' dsOMcopy is the copy that gets stamped and written.
                    dsOM = dsFetch.Copy()
                    dsOMcopy = dsFetch.Copy()

                    Dim dsnomCopy As New DataSet


                    ' The nominee grid must have NominID and GrdRecStatus columns.
                    dsnomCopy = objTTDepr.FnXMLToDS(dsOMcopy.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")


                    ' Each nominee is checked against the stored nominees. Element 1 "-1" from
                    ' chkNomneID marks the row "U", anything else "NI"; FnChkRtnDS applies the
                    ' same rule when a pending entry is opened.
                    For i = 0 To dsnomCopy.Tables(0).Rows.Count - 1
                        DALReturn = objdal.chkNomneID(strUnqID, dsnomCopy.Tables(0).Rows(i)("NominID"))
                        If DALReturn(1) = "-1" Then
                            dsnomCopy.Tables(0).Rows(i)("GrdRecStatus") = "U"
                        Else
                            dsnomCopy.Tables(0).Rows(i)("GrdRecStatus") = "NI"
                        End If
                    Next
                    dsOMcopy.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") = objTDll.FnDSToXML(dsnomCopy)


                    ' Columns 1 onward of the pending row become new columns on dsOMcopy's first
                    ' table; column 0, the screen XML itself, is skipped. FnAssignToDS adds each
                    ' column, so a name already present there throws.
                    For i = 1 To dsFetPrim.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsOMcopy, dsFetPrim.Tables(0).Columns(i).ToString, dsFetPrim.Tables(0).Rows(0)(i))
                    Next
                    FnAssignToDS(dsOMcopy, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsOMcopy, "APPRVDDT", strLogDt)
                    FnAssignToDS(dsOMcopy, "CrtdBy", strUsrID)
                    FnAssignToDS(dsOMcopy, "CrtdDt", strLogDt)



                    ' On a successful update the pending entry is deleted. P003 follows only when
                    ' both steps answer "-1"; otherwise Err014 and the rollback below.
                    UnAuthSelReturn = objdal.FnsUpdINSInstanceEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMcopy, strerrmsg), strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, strCusBrID, AllowOverride)
                    strerrmsg = UnAuthSelReturn(1)
                    If UnAuthSelReturn(0) = "-1" Then
                        UnAuthSelReturn = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                        If UnAuthSelReturn(0) = "-1" Then
                            ApMsgID = "P003"
                        Else
                            ApMsgID = "Err014"
                        End If
                    Else
                        ApMsgID = "Err014"
                    End If
                ElseIf UnAuthSelReturn(0) = "2" Then
                    ApMsgID = "P003"
                    UnAuthSelReturn(0) = "-1"
                ElseIf UnAuthSelReturn(0) = "3" Then
                    ApMsgID = "P007"
                    UnAuthSelReturn(0) = "-1"
                ElseIf UnAuthSelReturn(0) = "4" Then
                    ApMsgID = "P010"
                    UnAuthSelReturn(0) = "-1"
                ElseIf UnAuthSelReturn(0) = "5" Then
                    ApMsgID = "P008"
                    UnAuthSelReturn(0) = "-1"
                End If
            End With
            ' The chosen message is appended before the commit or rollback, so the approver sees
            ' it either way.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ApMsgID, "PROCESS", objTTDepr.FNReadResource(ApMsgID, strlang, "MSG"), "")
            If UnAuthSelReturn(0) = "-1" Then
                SelReturn(0) = "-1"
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                SelReturn(0) = "0"
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending entry. objUnAuth.FnReject is asked first. On any answer other than "0",
    ''' the main tables are updated from the incoming screen with the final argument False. P004 and
    ''' a commit follow "-1"; anything else gives Err006 and a rollback.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim SelReturn() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")

            strCusID = dsOM.Tables("INS_tInstEnt").Rows(0)("CusID")

            StrTableName = dsOM.Tables(0).TableName
            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")

            SelReturn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)

            If SelReturn(0) <> "0" Then

                SelReturn = objdal.FnsUpdINSInstanceEnt(strUnqID, Xmlstr, strCusID, strBrID, strPrdID, strAcctID, StrScrId, StrTableName, AllowOverride, False)
                strerrmsg = SelReturn(1)
            End If
            If SelReturn(0) = "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return SelReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Files or refreshes the pending-approval entry keyed by BrId|PrdID|AcctID, named by the
    ''' account name. For MC, an existing entry under this menu is updated with FnUpdateUnAuth.
    ''' Otherwise a new entry is inserted. Every insert answer other than "-1" is normalized to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, _
    ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim SelReturn1() As String = New String(2) {}
            Dim CusName As String
            CusName = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctLName")
            With objUnAuth
                .FuncInitComp()
                ' The update path is taken when the MC lookup answers anything but "0", not only
                ' when it finds an entry.
                If Oprtn = "MC" Then  'Checking data in unauthorised table if operation is for modify
                    SelReturn1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If SelReturn1(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            SelReturn1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If SelReturn1(0) = "0" Then
                                ' When a parent menu is set and has no entry yet, the parent entry
                                ' holding _ParentXML is inserted first, and the screen's own entry
                                ' only if that worked. This MC path gives the parent an empty
                                ' name; the other path passes the account name.
                                SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, "", strUsrID, strLogDt, _ParentXML)
                                If SelReturn1(0) = "-1" Then
                                    SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                                    If SelReturn1(0) <> "-1" Then
                                        SelReturn1(0) = "0"
                                    End If
                                Else
                                    SelReturn1(0) = "0"
                                End If
                            Else
                                '1 record of same data..present in unauth..then update
                                SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                                If SelReturn1(0) <> "-1" Then
                                    SelReturn1(0) = "0"
                                End If
                            End If
                        Else
                            SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                            If SelReturn1(0) <> "-1" Then
                                SelReturn1(0) = "0"
                            End If
                        End If
                    Else
                        SelReturn1 = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Non-MC operations follow the same parent-first rule but never update an
                    ' existing entry.
                    If _ParentMnuId <> "" Then
                        SelReturn1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If SelReturn1(0) = "0" Then
                            SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, _ParentXML)
                            If SelReturn1(0) = "-1" Then
                                SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                                If SelReturn1(0) <> "-1" Then
                                    SelReturn1(0) = "0"
                                End If
                            Else
                                SelReturn1(0) = "0"
                            End If
                        Else
                            SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                            If SelReturn1(0) <> "-1" Then
                                SelReturn1(0) = "0"
                            End If
                        End If
                    Else
                        SelReturn1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, CusName, strUsrID, strLogDt, Xmlstr)
                        If SelReturn1(0) <> "-1" Then
                            SelReturn1(0) = "0"
                        End If
                    End If

                End If
            End With

            Return SelReturn1
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a new String column on the first table and writes ItmVal into every row.
    ''' Columns.Add throws a DuplicateNameException when the name already exists, so each name can
    ''' be stamped once per table. An empty ItmVal leaves the new cells DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal
                End If
            Next i
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unpacks a draft or pending entry. Cell (0,0) of DS's first table is itself screen XML, which
    ''' replaces dsOM. Nominee rows are re-marked "U" or "NI", record-status values are loaded into
    ''' ColnEntVar, and element 0 is "-1". If the outer DS has no table or row, every element is
    ''' Nothing; an empty inner data set gives "0".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsRetRecSts As New DataSet
            Dim SelReturn() As String = New String(2) {}
            Dim strCurPKID As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' The key is read before dsOM is replaced and written back afterwards, so the reloaded
            ' screen keeps the HDU key it was opened with.
            strCurPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' strScrMVal comes from the incoming screen, not the unpacked one, and keys the
            ' record-status call below.
            strScrMVal = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    DS = objTTDepr.FnXMLToDS(DS.Tables(0).Rows(0)(0), "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strCurPKID


                            'Transfer of Nominee SignatoryDetails
                            SelReturn(0) = "-1"
                            Dim i As Integer

                            Dim dsProc As New DataSet

                            Dim DALReturn() As String = New String(2) {}
                            ' The unpacked grid must have NominID and GrdRecStatus columns. It is
                            ' written back with FnDSToXML, as FnApprove does.
                            dsProc = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml"), "")
                            For i = 0 To dsProc.Tables(0).Rows.Count - 1
                                DALReturn = objdal.chkNomneID(strUnqID, dsProc.Tables(0).Rows(i)("NominID"))
                                If DALReturn(1) = "-1" Then
                                    dsProc.Tables(0).Rows(i)("GrdRecStatus") = "U"
                                Else
                                    dsProc.Tables(0).Rows(i)("GrdRecStatus") = "NI"
                                End If
                            Next
                            dsOM.Tables("TBLCONTROL").Rows(0)("NomineeDetails_GrdXml") = objTDll.FnDSToXML(dsProc)


                            ' stroprbrid is the branch that FnFetchRec or FnFetchHDU set before
                            ' calling here.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")

                            strBrID = dsOM.Tables("INS_tInstEnt").Rows(0)("BrId")
                            strPrdID = dsOM.Tables("INS_tInstEnt").Rows(0)("PrdID")
                            strAcctID = dsOM.Tables("INS_tInstEnt").Rows(0)("AcctID")
                            DALReturn = objdal.FnFetchRecStatus(strUnqID, strBrID, strPrdID, strAcctID)
                            If DALReturn(0) = "-1" Then
                                dsRetRecSts = objTTDepr.FnXMLToDS(DALReturn(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRetRecSts.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRetRecSts.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRetRecSts.Tables(0).Rows(0)("LstModDt"))
                            End If
                            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        Else
                            SelReturn(0) = "0"
                            SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        End If
                    Else
                        SelReturn(0) = "0"
                        SelReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                End If
            End If
            Return SelReturn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose as XML. The menu and branch entity values are sent as
    ''' parameters p_MnuID and p_BrID, paired with their values by position in the two collections,
    ''' so both Add orders must stay aligned. dsOM is replaced by the list data set.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try
            dsOM = New DataSet
            Dim colval As New Collection
            Dim key As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDt
            colval.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            colval.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))


            key.Add("p_MnuID")
            key.Add("p_BrID")

            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colval, key)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

    
End Class
