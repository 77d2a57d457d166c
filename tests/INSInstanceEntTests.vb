''' <summary>
''' The jobs of the insurance instance entity screen, run through OM_INSInstanceEnt as the engine
''' calls it. INS01 (product P01) needs no approval, INS02 (product P02) two levels.
''' </summary>
Public Class INSInstanceEntTests
    Inherits ScreenTest

    ''' <summary>
    ''' Name/value pairs that move a request onto menu INS02 and product P02, the two-level approval
    ''' case. Req reads its pairs two at a time, so the array must keep an even length.
    ''' </summary>
    Private Shared ReadOnly Approval() As String = {"evMnuId", "INS02", "PrdID", "P02"}

    Private Shared Function OnApproval(ByVal ParamArray pairs() As String) As String()
        ' Approval comes first. Req applies pairs in order, so a later pair naming evMnuId or
        ' PrdID again overrides the approval value.
        Return Approval.Concat(pairs).ToArray()
    End Function

    Private Shared Function Screen() As OM_INSInstanceEnt
        ' A new screen object is made for every call, so nothing carries over between calls except
        ' what the database holds. The caption is read from INSInstanceEnt.caption.xml beside the
        ' test assembly.
        Return New OM_INSInstanceEnt() With {.ScrXmlSchema = "", .ScrXmlCaption = Caption("INSInstanceEnt")}
    End Function

    Private Shared Function Request(ByVal pairs() As String) As String
        ' Every request starts from the INSInstanceEnt.xml sample, and any field not named keeps
        ' the sample's value. So SetToDB() with no pairs commits the sample instance: account 1 of
        ' P01, account name Asha Rao, nominee Kiran Rao.
        Return Req("INSInstanceEnt.xml", pairs)
    End Function

    Private Shared Function SetToDB(ByVal ParamArray pairs() As String) As String()
        ' The tests read the result as follows: element 0 is "-1" on success and "0" on failure,
        ' and element 1 is the screen XML with fields and MESSAGE elements.
        Return Screen().FnSetToDB(Request(pairs), "False")
    End Function

    Private Shared Function Fetch(ByVal ParamArray pairs() As String) As String()
        Return Screen().FnFetchFrmDB(Request(pairs), "False")
    End Function

    Private Shared Function Inst(ByVal strColumn As String, Optional ByVal strPrdID As String = "P01", Optional ByVal strAcctID As String = "1") As String
        ' strColumn is put into the SQL text, so callers pass expressions joined with '||' to
        ' check several columns in one string. The branch is fixed at 001, and the defaults P01
        ' and 1 are the sample instance's key.
        Return Sql("SELECT " & strColumn & " FROM INS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", "001", strPrdID, strAcctID)
    End Function

    ''' <summary>
    ''' A nominee grid of one row per nominee given as "NominID,IfExist,ApplnLName".
    ''' </summary>
    Private Shared Function Grid(ByVal ParamArray strNominees() As String) As String
        ' Each nominee string is split on commas into NominID, IfExist and ApplnLName. An empty
        ' first field, as in ",N,Lata Rao", gives a blank NominID, which the commit then numbers.
        ' A string with fewer than three fields throws. Every other attribute is fixed.
        Return New XElement("NewDataSet", strNominees.Select(Function(n) New XElement("ITEMDET",
            New XAttribute("NominID", n.Split(","c)(0)), New XAttribute("IfExist", n.Split(","c)(1)), New XAttribute("Title", "Ms"),
            New XAttribute("Initial", "L"), New XAttribute("ApplnLName", n.Split(","c)(2)), New XAttribute("BrId_SAM_tBrMst", "001"),
            New XAttribute("GrdRecStatus", ""), New XAttribute("NomAdd", "")))).ToString()
    End Function

    Private Shared Function GridRows(ByVal strXml As String) As IEnumerable(Of XElement)
        ' Takes the NomineeDetails_GrdXml field, loads it with FnXMLToDS, and rebuilds each row of
        ' the first table as an ITEMDET element with one attribute per column. Tests can then read
        ' @NominID or @GrdRecStatus.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Field(strXml, "NomineeDetails_GrdXml"), "").Tables(0).Rows.Cast(Of DataRow)().
            Select(Function(row) New XElement("ITEMDET", row.Table.Columns.Cast(Of DataColumn)().Select(Function(c) New XAttribute(c.ColumnName, row(c)))))
    End Function

    <Fact>
    Public Sub InitPageTakesTheSessionAndTheMenusProduct()
        ' PrdID is blank, yet P02 is expected back: the product comes from menu INS02. The
        ' business date fills both InsStDt and HdnBusnsDt.
        Dim r() As String = Screen().FnInitPage(Request({"evBrId", "002", "evBusnsDt", "2026-12-20", "evMnuId", "INS02", "PrdID", ""}))
        Assert.Equal("-1", r(0))
        Assert.Equal({"002", "2026-12-20", "2026-12-20", "P02"}, {Field(r(1), "BrID"), Field(r(1), "InsStDt"), Field(r(1), "HdnBusnsDt"), Field(r(1), "PrdID")})
    End Sub

    <Fact>
    Public Sub UIEventsFillTheCustomerAndNominee()
        Dim r() As String = Screen().FnCallFrmUIEvent(Request({"CusID", "C002"}), "TXTCusID", "TextChanged", "False")
        Assert.Equal("-1", r(0))
        Assert.Equal("Y", Field(r(1), "HdnRead"))
        Assert.Equal("4 Hill Street", XDocument.Parse(Field(r(1), "ADDRESS")).Root.Element("ITEMDET").@ADDRESS1)

        ' An unknown customer gives "0" and a V002 message instead of a filled customer.
        r = Screen().FnCallFrmUIEvent(Request({"CusID", "C999"}), "TXTCusID", "TextChanged", "False")
        Assert.Equal("0", r(0))
        Assert.Equal("V002:Customer ID is not found.", Msgs(r(1)))

        r = Screen().FnCallFrmUIEvent(Request({"NominID", "1"}), "TXTNominID", "TextChanged", "False")
        Assert.Equal("-1", r(0))
        Assert.Equal({"Mrs", "S", "Sita Rao"}, {Field(r(1), "Title"), Field(r(1), "Initial"), Field(r(1), "ApplnLName")})
        Assert.Equal("7 Temple Road", XDocument.Parse(Field(r(1), "NomineeAdd")).Root.Element("ITEMDET").@ADDRESS1)
        ' Skip(1) drops the first TBLOMTASK. The remaining three must leave title, initial and
        ' name shown but not enabled once nominee 1 has filled them.
        Dim tasks = XDocument.Parse(r(1)).Descendants("TBLOMTASK").Skip(1)
        Assert.Equal({"CBOTitle|n|y", "TXTInitial|n|y", "TXTApplnLName|n|y"}, tasks.Select(Function(t) t.<CTLID>.Value & "|" & t.<ENABLE>.Value & "|" & t.<VISIBLE>.Value))

        r = Screen().FnCallFrmUIEvent(Request({}), "BTNHIDDEN", "ServerClick", "False")
        Assert.Equal("-1", r(0))
    End Sub

    <Fact>
    Public Sub NewInstancePreviewsTheProductsNextAccount()
        ' Previewing twice gives account 1 both times. The check below reads "" because FRW_tSeq
        ' has no P01 row, so a preview does not use up a sequence value.
        For i As Integer = 1 To 2
            Dim r() As String = Fetch("evOprtnTag", "N", "AcctID", "")
            Assert.Equal("-1", r(0))
            Assert.Equal("1", Field(r(1), "AcctID"))
        Next
        Assert.Equal("", Sql("SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0", "P01"))

        ' A bad branch and a bad product are both reported in one reply, branch first.
        Dim rInvalid() As String = Fetch("evOprtnTag", "N", "PrdID", "P99", "BrID", "009")
        Assert.Equal("0", rInvalid(0))
        Assert.Equal("V001:Branch ID is not valid. / V001:Product ID is not valid.", Msgs(rInvalid(1)))
    End Sub

    <Fact>
    Public Sub CommitNumbersNomineesAndStoresTheInstance()
        Dim r() As String = SetToDB()
        Assert.Equal("-1", r(0))
        ' The nominee-number message has an empty ID and comes before P006. The grid row carries
        ' the same number, 2, which also keys the detail, link and address rows checked below.
        Assert.Equal(":Nominee ID is : 2 / P006:Record saved successfully.", Msgs(r(1)))
        Assert.Equal("2", GridRows(r(1)).Single().@NominID)
        ' P01 needs no approval, so the commit is approved at once, with LstApprvdBy "Auto".
        Assert.Equal("O|MAKER1|Auto|N|Y|N", Inst("AccStatus || '|' || CrtdBy || '|' || LstApprvdBy || '|' || DELETED || '|' || Approve || '|' || SendtoEdit"))
        Assert.Equal("Kiran Rao", Sql("SELECT ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = @p0", "2"))
        Assert.Equal("2", Sql("SELECT NominID FROM DEP_tAcctNominLnk WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", "001", "P01", "1"))
        Assert.Equal("5 Park Lane|001|P01|1|Y", Sql("SELECT ADDRESS1 || '|' || REFID || '|' || APPROVE FROM SAM_tAddDetl WHERE PURPOSE = @p0 AND ID = @p1", "NOM", "2"))

        ' A stale account number is replaced by the next one the product's sequence gives.
        r = SetToDB("CusID", "C002")
        ' The sample still carries AcctID 1, so the commit takes 2. Its nominee gets 3, so nominee
        ' numbers run on across accounts.
        Assert.Equal("2", Field(r(1), "AcctID"))
        Assert.Equal("C002", Inst("CusID", "P01", "2"))
        Assert.Equal("3", GridRows(r(1)).Single().@NominID)

        ' On a menu that needs approval the screen is also queued.
        SetToDB(Approval)
        ' ScrMnVal joins branch, product and account with "|". P02 starts at account 1 although
        ' P01 has used 1 and 2, so accounts are numbered per product.
        Assert.Equal("001|P02|1", Sql("SELECT ScrMnVal FROM FRW_tUnAuth WHERE MnuID = @p0", "INS02"))
    End Sub

    <Fact>
    Public Sub TwoLevelApprovalNeedsTwoCheckers()
        SetToDB(Approval)
        ' Re-sends the queued P02 commit with tag A as the given user.
        Dim ApproveAs = Function(strUsr As String) SetToDB(OnApproval("evOprtnTag", "A", "evUsrId", strUsr))

        Assert.Equal("P010:The | is already in use; a new | is given", Msgs(ApproveAs("MAKER1")(1)))
        Assert.Equal("P003:Record approved successfully.", Msgs(ApproveAs("CHECKER1")(1)))
        ' After one checker the instance is still unapproved, and the queued entry stays with
        ' ApprvLvl 1.
        Assert.Equal("N|1", Inst("Approve", "P02") & "|" & Sql("SELECT ApprvLvl FROM FRW_tUnAuth"))
        ' The same checker cannot approve a second level.
        Assert.Equal("P008:You have already approved this entry at an earlier level.", Msgs(ApproveAs("CHECKER1")(1)))

        Dim r() As String = ApproveAs("CHECKER2")
        Assert.Equal("-1", r(0))
        Assert.Equal("P003:Record approved successfully.", Msgs(r(1)))
        ' The second checker completes approval: Approve becomes Y, the checker is recorded, and
        ' the queue entry goes.
        Assert.Equal("Y|N|CHECKER2", Inst("Approve || '|' || SendtoEdit || '|' || LstApprvdBy", "P02"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
        ' With nothing queued, a further approval only gets P007.
        Assert.Equal("P007:No entry is waiting for approval.", Msgs(ApproveAs("CHECKER2")(1)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheQueuedInstanceRejected()
        SetToDB(Approval)
        Dim r() As String = SetToDB(OnApproval("evOprtnTag", "R", "evUsrId", "CHECKER1"))
        Assert.Equal("-1", r(0))
        Assert.Equal("P004:Record rejected successfully.", Msgs(r(1)))
        Assert.Equal("Y|N", Inst("Reject || '|' || SendtoEdit", "P02"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))

        r = SetToDB(OnApproval("evOprtnTag", "R", "evUsrId", "CHECKER1"))
        Assert.Equal("0", r(0))
        Assert.Equal("Err006:The entry could not be rejected.", Msgs(r(1)))
    End Sub

    <Fact>
    Public Sub ModifyCommitUpdatesTheInstanceAndNumbersANewNominee()
        SetToDB()
        ' Modify-commit keeps nominee 2 (IfExist Y) and adds a new one with a blank ID. The reply
        ' has only the nominee message, numbering the new one 3.
        Dim r() As String = SetToDB("evOprtnTag", "MC", "evUsrId", "MAKER2", "evDateTime", "2026-12-17T09:00:00", "AcctLName", "Asha R",
                                    "NomineeDetails_GrdXml", Grid("2,Y,Kiran Rao", ",N,Lata Rao"))
        Assert.Equal("-1", r(0))
        Assert.Equal(":Nominee ID is : 3", Msgs(r(1)))
        Assert.Equal("Asha R|MAKER2|2026-12-17T09:00:00|O", Inst("AcctLName || '|' || LstModBy || '|' || LstModDt || '|' || AccStatus"))
        ' The link table ends with 2 and 3, so the existing nominee's link is kept once, not added
        ' again.
        Assert.Equal("2,3", Sql("SELECT group_concat(NominID) FROM DEP_tAcctNominLnk"))
        Assert.Equal("Lata Rao", Sql("SELECT ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID = @p0", "3"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedOverwrittenOpenedAndCommitted()
        ' NF stores a draft without writing the instance. The draft is keyed by ScrMnVal
        ' "001|P01|1" and named by the account name.
        Dim r() As String = SetToDB("evOprtnTag", "NF")
        Assert.Equal("-1", r(0))
        Assert.Equal("P005:Draft saved successfully.", Msgs(r(1)))
        Assert.Equal("001|P01|1|Asha Rao", Sql("SELECT ScrMnVal || '|' || Name FROM FRW_tDraft"))
        Dim strPKID As String = Sql("SELECT PKID FROM FRW_tDraft")

        ' GF with the draft's PKID overwrites that same draft and reports the same message as a
        ' new draft.
        r = SetToDB("evOprtnTag", "GF", "HDU_PK_ID", strPKID, "AcctLName", "Draft two", "NomineeDetails_GrdXml", Grid("1,Y,Sita Rao"))
        Assert.Equal("P005:Draft saved successfully.", Msgs(r(1)))

        ' AcctLName is blanked in the request, so "Draft two" can only come from the stored draft.
        ' Its grid row comes back marked U.
        r = Fetch("evOprtnTag", "G", "HDU_PK_ID", strPKID, "AcctLName", "")
        Assert.Equal("-1", r(0))
        Assert.Equal("Draft two", Field(r(1), "AcctLName"))
        Assert.Equal("U", GridRows(r(1)).Single().@GrdRecStatus)

        ' GC commits the draft to the instance and removes the draft row.
        r = SetToDB("evOprtnTag", "GC", "HDU_PK_ID", strPKID, "AcctLName", "Draft two", "NomineeDetails_GrdXml", Grid("1,Y,Sita Rao"))
        Assert.Equal("-1", r(0))
        Assert.Equal("Draft two", Inst("AcctLName"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))

        ' The committed draft claimed its account number, so the next new instance gets the next one.
        r = SetToDB()
        Assert.Equal("-1", r(0))
        Assert.Equal("2", Field(r(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub ViewAndModifyReturnTheStoredOrQueuedInstance()
        SetToDB()
        ' AcctLName and the grid are blanked so every value checked comes from the stored
        ' instance.
        Dim r() As String = Fetch("evOprtnTag", "V", "AcctLName", "", "NomineeDetails_GrdXml", "")
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "AcctLName"))
        Dim nominee As XElement = GridRows(r(1)).Single()
        Assert.Equal("Kiran Rao", nominee.@ApplnLName)
        ' The nominee address is XML with SAM_tAddDetl elements, while the customer address uses
        ' ITEMDET.
        Assert.Equal("5 Park Lane", XDocument.Parse(nominee.@NomAdd).Root.Element("SAM_tAddDetl").@ADDRESS1)
        Assert.Equal("12 Lake Road", XDocument.Parse(Field(r(1), "CusAdd")).Root.Element("ITEMDET").@ADDRESS1)
        Assert.Equal("AUTHORISED|N", Field(r(1), "evRecStatus") & "|" & Field(r(1), "evRecModifiedStatus"))

        SetToDB(Approval)
        ' M on the queued P02 instance returns it with evRecStatus PENDING and its grid row marked
        ' U.
        r = Fetch(OnApproval("evOprtnTag", "M", "AcctLName", ""))
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "AcctLName"))
        Assert.Equal("U", GridRows(r(1)).Single().@GrdRecStatus)
        Assert.Equal("PENDING", Field(r(1), "evRecStatus"))

        ' The same open from session branch 002 is refused with P009.
        r = Fetch(OnApproval("evOprtnTag", "M", "evBrId", "002"))
        Assert.Equal("0", r(0))
        Assert.Equal("P009:The record is waiting for approval in another branch.", Msgs(r(1)))

        ' Account 9 was never stored, so View returns "0" and P019.
        r = Fetch("evOprtnTag", "V", "AcctID", "9")
        Assert.Equal("0", r(0))
        Assert.Equal("P019:Record not found.", Msgs(r(1)))
    End Sub

    <Fact>
    Public Sub OpenByKeyReturnsTheQueuedEntryOrTheInstanceForDDC()
        SetToDB(Approval)
        ' U opens the queued entry by the PKID read from FRW_tUnAuth.
        Dim r() As String = Fetch(OnApproval("evOprtnTag", "U", "HDU_PK_ID", Sql("SELECT PKID FROM FRW_tUnAuth"), "AcctLName", ""))
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "AcctLName"))

        ' An empty DEP_tDDCEntity block is inserted into DETAIL. H fills it with the instance's
        ' AcctLName and also returns an Address grid.
        r = Screen().FnFetchFrmDB(Request(OnApproval("evOprtnTag", "H", "HDU_PK_ID", "1")).Replace("<DETAIL>", "<DETAIL><DEP_tDDCEntity><DBrID /></DEP_tDDCEntity>"), "False")
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", XDocument.Parse(r(1)).Descendants("DEP_tDDCEntity").Single().<AcctLName>.Value)
        Assert.Equal("12 Lake Road", XDocument.Parse(Field(r(1), "Address")).Root.Element("ITEMDET").@ADDRESS1)

        ' G with an empty key returns "0" and V017.
        r = Fetch("evOprtnTag", "G", "HDU_PK_ID", "")
        Assert.Equal("0", r(0))
        Assert.Equal("V017:The entry to open was not found.", Msgs(r(1)))
    End Sub

    <Fact>
    Public Sub DeleteMarksTheInstanceDeletedAndDropsItsQueuedEntries()
        SetToDB(Approval)
        ' A delete that updates no row fails and keeps the queued entry.
        Dim r() As String = Screen().FnDeleteFrmDB(Request(OnApproval("evOprtnTag", "N")), "False")
        Assert.Equal("0", r(0))
        Assert.Equal("E001:The record could not be saved.", Msgs(r(1)))
        Assert.Equal("N|1", Inst("DELETED", "P02") & "|" & Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))

        ' D marks the instance deleted and drops its queued entry.
        r = Screen().FnDeleteFrmDB(Request(OnApproval("evOprtnTag", "D")), "False")
        Assert.Equal("-1", r(0))
        Assert.Equal("P002:Record deleted successfully.", Msgs(r(1)))
        Assert.Equal("Y", Inst("DELETED", "P02"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
        ' A repeated delete also returns "0".
        Assert.Equal("0", Screen().FnDeleteFrmDB(Request(OnApproval("evOprtnTag", "D")), "False")(0))
    End Sub

    <Fact>
    Public Sub ListItemIsBoundToTheMenu()
        ' Under menu INS02 the PRODUCT list holds exactly one row, P02. Single throws if the list
        ' is not narrowed to the menu's product.
        Dim dsList As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Screen().FnRtnListItem("PRODUCT", Request(Approval)), "")
        Assert.Equal("P02", dsList.Tables(0).Rows.Cast(Of DataRow)().Single()("PrdID").ToString())
    End Sub
End Class
