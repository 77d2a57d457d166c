''' <summary>
''' The jobs of the agent master screen, run through OM_AgentEntity as the engine calls it.
''' AGT01 needs no approval, AGT02 one level.
''' </summary>
Public Class AgentEntityTests
    Inherits ScreenTest

    ''' <summary>
    ''' Every helper builds a new screen object with an empty schema and the captions read for
    ''' AgentEntity, so the only state the calls in a test share is what they store in the database.
    ''' </summary>
    Private Shared Function Screen() As OM_AgntEnt.OM_AgentEntity
        Return New OM_AgntEnt.OM_AgentEntity() With {.ScrXmlSchema = "", .ScrXmlCaption = Caption("AgentEntity")}
    End Function

    ''' <summary>
    ''' Pairs alternate name and value, such as "CusID", "C002", and change the named fields of the
    ''' AgentEntity.xml request; with no pairs the request goes as it stands.
    ''' </summary>
    Private Shared Function SetToDB(ByVal ParamArray pairs() As String) As String()
        Return Screen().FnSetToDB(Req("AgentEntity.xml", pairs), "False")
    End Function

    Private Shared Function Fetch(ByVal ParamArray pairs() As String) As String()
        Return Screen().FnFetchFrmDB(Req("AgentEntity.xml", pairs), False)
    End Function

    Private Shared Function UIEvent(ByVal strCusID As String, ByVal strCtrl As String, ByVal strEvent As String) As String()
        Return Screen().FnCallFrmUIEvent(Req("AgentEntity.xml", "CusID", strCusID), strCtrl, strEvent, False)
    End Function

    ''' <summary>
    ''' Reads one column or SQL expression of an agent in branch 001; callers join several columns
    ''' with '||' so that one assertion checks them together.
    ''' </summary>
    Private Shared Function Agent(ByVal strColumn As String, ByVal strAgentID As String) As String
        Return Sql("SELECT " & strColumn & " FROM INS_tAgentEnt WHERE BrId = @p0 AND AgentID = @p1", "001", strAgentID)
    End Function

    ''' <summary>
    ''' The session branch "002" fills both BrId and OprBrID, and the session business date fills
    ''' BusinessDate.
    ''' </summary>
    <Fact>
    Public Sub InitPageTakesTheSessionBranchAndDate()
        Dim r() As String = Screen().FnInitPage(Req("AgentEntity.xml", "evBrId", "002", "evBusnsDt", "2026-12-20"), False)
        Assert.Equal("-1", r(0))
        Assert.Equal("002", Field(r(1), "BrId"))
        Assert.Equal("002", Field(r(1), "OprBrID"))
        Assert.Equal("2026-12-20", Field(r(1), "BusinessDate"))
        Assert.Equal("LowLevel", Field(r(1), "evTASKNAME"))
    End Sub

    ''' <summary>
    ''' A known customer comes back read-only with its address in the ITEMDET element of HdnControl,
    ''' while an unknown or empty customer ID gives "1" and V025.
    ''' </summary>
    <Fact>
    Public Sub CustomerEventShowsAddressesOrRefusesTheCustomer()
        Dim r() As String = UIEvent("C002", "TXTCusID", "TextChanged")
        Assert.Equal("-1", r(0))
        Assert.Equal("Y", Field(r(1), "HdnReadOnly"))
        Assert.Equal("4 Hill Street", XDocument.Parse(Field(r(1), "HdnControl")).Root.Element("ITEMDET").@ADDRESS1)

        For Each strCusID As String In {"C999", ""}
            r = UIEvent(strCusID, "TXTCusID", "TextChanged")
            Assert.Equal("1", r(0))
            Assert.Equal("V025:Customer ID is not a known customer.", Msgs(r(1)))
        Next

        ' The default request stores an agent for C001, so typing C001 again is refused with V023,
        ' but the hidden button's ServerClick for the same customer answers with no messages.
        SetToDB()
        r = UIEvent("C001", "TXTCusID", "TextChanged")
        Assert.Equal("1", r(0))
        Assert.Equal("V023:Customer ID is already linked to an agent.", Msgs(r(1)))
        r = UIEvent("C001", "BTNHIDDEN", "ServerClick")
        Assert.Equal("-1", r(0))
        Assert.Equal("", Msgs(r(1)))
    End Sub

    ''' <summary>
    ''' The New preview gives AgentID 1 both times and leaves FRW_tSeq with no row, because
    ''' previewing a sequence value stores nothing.
    ''' </summary>
    <Fact>
    Public Sub NewAgentPreviewsTheNextAgentIDOfAKnownBranch()
        For i As Integer = 1 To 2
            Dim r() As String = Fetch("evOprtnTag", "N", "AgentID", "")
            Assert.Equal("-1", r(0))
            Assert.Equal("1", Field(r(1), "AgentID"))
        Next
        Assert.Equal("", Sql("SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0", "AGENTID"))

        ' Branch 009 is not a known branch, so the preview answers "0" with V001.
        Dim rInvalid() As String = Fetch("evOprtnTag", "N", "BrId", "009")
        Assert.Equal("0", rInvalid(0))
        Assert.Equal("V001:Branch ID is not valid.", Msgs(rInvalid(1)))
    End Sub

    ''' <summary>
    ''' AGT01 needs no approval, so the agent is stored already approved by AUTO, and its ID 1 is
    ''' claimed in FRW_tSeq.
    ''' </summary>
    <Fact>
    Public Sub CommitStoresTheAgentApprovedAndClaimsItsID()
        Dim r() As String = SetToDB()
        Assert.Equal("-1", r(0))
        Assert.Equal("P006:Record saved successfully.", Msgs(r(1)))
        Assert.Equal("AUTO|Y|N|MAKER1", Agent("LstApprvdBy || '|' || Approve || '|' || SendToEdit || '|' || CrtdBy", "1"))
        Assert.Equal("1", Sql("SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0", "AGENTID"))

        ' A stale AgentID is replaced by the next free one, and the message names the caption.
        r = SetToDB("CusID", "C002", "AgentID", "1")
        ' The last claimed value is 1, so the next is 2; the request's "1" differs from it, so ID
        ' 2 is given and P010 names the caption "Agent ID".
        Assert.Equal("2", Field(r(1), "AgentID"))
        Assert.Equal("P010:The Agent ID is already in use; a new Agent ID is given : 2 / P006:Record saved successfully.", Msgs(r(1)))
        Assert.Equal("C002", Agent("CusID", "2"))

        ' A second agent for the same customer in the branch is refused before anything is stored.
        r = SetToDB("AgentID", "3")
        ' The default customer already has an agent, so the save is refused before either the
        ' agent or the sequence claim is stored; the count and LastValue both stay 2.
        Assert.Equal("1", r(0))
        Assert.Equal("V023:Customer ID is already linked to an agent.", Msgs(r(1)))
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM INS_tAgentEnt"))
        Assert.Equal("2", Sql("SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0", "AGENTID"))

        ' An agent stored outside the sequence under the claimed ID fails the insert, and the answer says so.
        Sql("INSERT INTO INS_tAgentEnt (BrId, AgentID, CusID) VALUES (@p0, @p1, @p2)", "001", "3", "C900")
        ' The claim of 3 matches the request's AgentID, but the insert collides with the row added
        ' by hand, so the answer is "0" with E001. The stored row keeps C900, and LastValue stays
        ' 2 because the claim made during the failed save does not persist.
        r = SetToDB("CusID", "C003", "AgentID", "3")
        Assert.Equal("0", r(0))
        Assert.Equal("E001:The record could not be saved.", Msgs(r(1)))
        Assert.Equal("C900", Agent("CusID", "3"))
        Assert.Equal("2", Sql("SELECT LastValue FROM FRW_tSeq WHERE Purpose = @p0", "AGENTID"))
    End Sub

    <Fact>
    Public Sub ApprovalMenuQueuesTheAgentForAnotherUserToApproveOrReject()
        ' AGT02 needs one approval level, so the agent is stored unapproved and marked to send to
        ' edit, and the screen XML is queued under ScrMnVal "001|1" (branch, then agent ID).
        SetToDB("evMnuId", "AGT02")
        Assert.Equal("N|Y", Agent("Approve || '|' || SendToEdit", "1"))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMnVal = @p1", "AGT02", "001|1"))

        ' The request's user is the maker of the entry, so the approval is refused with V040 and
        ' Approve stays N.
        Dim r() As String = SetToDB("evMnuId", "AGT02", "evOprtnTag", "A")
        Assert.Equal("V040:The maker of an entry cannot approve it.", Msgs(r(1)))
        Assert.Equal("N", Agent("Approve", "1"))

        ' A different user gives the only level AGT02 needs, so this approval is the last: the
        ' agent becomes approved with that user and date, and the queue empties.
        r = SetToDB("evMnuId", "AGT02", "evOprtnTag", "A", "evUsrId", "CHECKER1", "evLogDt", "2026-12-17")
        Assert.Equal("-1", r(0))
        Assert.Equal("P003:Record approved successfully.", Msgs(r(1)))
        Assert.Equal("Y|N|CHECKER1|2026-12-17", Agent("Approve || '|' || SendToEdit || '|' || LstApprvdBy || '|' || LstApprvdDt", "1"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))

        ' With nothing left in the queue, approving again answers P007.
        r = SetToDB("evMnuId", "AGT02", "evOprtnTag", "A", "evUsrId", "CHECKER1")
        Assert.Equal("P007:No entry is waiting for approval.", Msgs(r(1)))

        SetToDB("evMnuId", "AGT02", "CusID", "C002", "AgentID", "2")
        ' Rejecting a queued second agent marks it rejected and removes its queue entry.
        r = SetToDB("evMnuId", "AGT02", "evOprtnTag", "R", "evUsrId", "CHECKER1", "AgentID", "2")
        Assert.Equal("-1", r(0))
        Assert.Equal("P004:Record rejected successfully.", Msgs(r(1)))
        Assert.Equal("Y|N", Agent("Reject || '|' || SendToEdit", "2"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub CheckerWhoApprovedAnEarlierLevelCannotApproveAgain()
        ' AGT03 needs two levels, so the first approval is not the last: P003 is shown, but
        ' Approve stays N.
        Sql("INSERT INTO FRW_tApprvLvl (MnuID, Levels) VALUES (@p0, @p1)", "AGT03", 2)
        SetToDB("evMnuId", "AGT03")
        Dim r() As String = SetToDB("evMnuId", "AGT03", "evOprtnTag", "A", "evUsrId", "CHECKER1")
        Assert.Equal("P003:Record approved successfully.", Msgs(r(1)))
        Assert.Equal("N", Agent("Approve", "1"))
        ' The same checker already appears among the entry's approvers, so the second level is
        ' refused with P008 and the entry stays queued.
        r = SetToDB("evMnuId", "AGT03", "evOprtnTag", "A", "evUsrId", "CHECKER1")
        Assert.Equal("P008:You have already approved this entry at an earlier level.", Msgs(r(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
    End Sub

    <Fact>
    Public Sub ModifyCommitUpdatesTheAgentOrItsQueuedEntry()
        ' On AGT01 a modify-commit updates the stored agent directly and records the modifier and
        ' date.
        SetToDB()
        Dim r() As String = SetToDB("evOprtnTag", "MC", "AgentLName", "Asha R", "evUsrId", "MAKER2", "evLogDt", "2026-12-17")
        Assert.Equal("-1", r(0))
        Assert.Equal("P001:Record modified successfully.", Msgs(r(1)))
        Assert.Equal("Asha R|MAKER2|2026-12-17", Agent("AgentLName || '|' || LstModBy || '|' || LstModDt", "1"))

        ' Two modify-commits on AGT02 leave a single queue entry, and it holds the second screen
        ' XML, so a queued entry is overwritten rather than added to.
        SetToDB("evMnuId", "AGT02", "evOprtnTag", "MC", "AgentLName", "First")
        SetToDB("evMnuId", "AGT02", "evOprtnTag", "MC", "AgentLName", "Second")
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM FRW_tUnAuth"))
        Assert.Contains("Second", Sql("SELECT ScrXml FROM FRW_tUnAuth"))

        ' Modifying an agent that is not stored changes nothing.
        r = SetToDB("evOprtnTag", "MC", "AgentID", "9")
        Assert.Equal("E001:The record could not be saved.", Msgs(r(1)))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM INS_tAgentEnt"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedOverwrittenAndCommitted()
        ' NF stores a new draft; GF then overwrites the draft named by HDU_PK_ID, and GC commits
        ' it as agent 1 and deletes the draft.
        Dim r() As String = SetToDB("evOprtnTag", "NF", "AgentLName", "Draft one")
        Assert.Equal("-1", r(0))
        Assert.Equal("P005:Draft saved successfully.", Msgs(r(1)))
        Dim strPKID As String = Sql("SELECT PKID FROM FRW_tDraft")

        r = SetToDB("evOprtnTag", "GF", "HDU_PK_ID", strPKID, "AgentLName", "Draft two")
        Assert.Equal("P005:Draft saved successfully.", Msgs(r(1)))
        Assert.Contains("Draft two", Sql("SELECT ScrXml FROM FRW_tDraft WHERE PKID = @p0", strPKID))

        r = SetToDB("evOprtnTag", "GC", "HDU_PK_ID", strPKID, "AgentLName", "Draft two")
        Assert.Equal("-1", r(0))
        Assert.Equal("Draft two", Agent("AgentLName", "1"))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM FRW_tDraft"))
    End Sub

    <Fact>
    Public Sub FetchReturnsTheStoredQueuedOrPendingAgent()
        ' A modify fetch of the stored agent returns it read-only, with the customer's address,
        ' AUTHORISED status and no pending change.
        SetToDB()
        Dim r() As String = Fetch("evOprtnTag", "M", "AgentLName", "")
        Assert.Equal("-1", r(0))
        Assert.Equal("Asha Rao", Field(r(1), "AgentLName"))
        Assert.Equal("Y", Field(r(1), "HdnReadOnly"))
        Assert.Equal("12 Lake Road", XDocument.Parse(Field(r(1), "HdnControl")).Root.Element("ITEMDET").@ADDRESS1)
        Assert.Equal("AUTHORISED", Field(r(1), "evRecStatus"))
        Assert.Equal("N", Field(r(1), "evRecModifiedStatus"))

        r = Fetch("evOprtnTag", "V", "AgentLName", "")
        Assert.Equal("Asha Rao", Field(r(1), "AgentLName"))
        ' Viewing an agent that is not stored answers "1" with P019.
        r = Fetch("evOprtnTag", "V", "AgentID", "9")
        Assert.Equal("1", r(0))
        Assert.Equal("P019:Record not found.", Msgs(r(1)))

        ' While a change is queued on AGT02, a modify fetch returns the queued values with the
        ' status PENDING.
        SetToDB("evMnuId", "AGT02", "evOprtnTag", "MC", "AgentLName", "Queued")
        r = Fetch("evMnuId", "AGT02", "evOprtnTag", "M", "AgentLName", "")
        Assert.Equal("-1", r(0))
        Assert.Equal("Queued", Field(r(1), "AgentLName"))
        Assert.Equal("PENDING", Field(r(1), "evRecStatus"))

        ' The entry was queued from branch 001, so fetching it from session branch 002 answers
        ' with a P010 message.
        r = Fetch("evMnuId", "AGT02", "evOprtnTag", "M", "evBrId", "002")
        Assert.StartsWith("P010:", Msgs(r(1)))

        ' U reads a queued entry straight from its PKID in FRW_tUnAuth.
        r = Fetch("evOprtnTag", "U", "HDU_PK_ID", Sql("SELECT PKID FROM FRW_tUnAuth"), "AgentLName", "")
        Assert.Equal("-1", r(0))
        Assert.Equal("Queued", Field(r(1), "AgentLName"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheAgent()
        SetToDB()
        ' The default request names agent 1, so the first delete removes it and a second delete of
        ' the same agent answers "0".
        Dim r() As String = Screen().FnDeleteFrmDB(Req("AgentEntity.xml", "evOprtnTag", "D"))
        Assert.Equal("-1", r(0))
        Assert.Equal("P002:Record deleted successfully.", Msgs(r(1)))
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM INS_tAgentEnt"))
        Assert.Equal("0", Screen().FnDeleteFrmDB(Req("AgentEntity.xml", "evOprtnTag", "D"))(0))
    End Sub

    <Fact>
    Public Sub ListItemReturnsTheStoredList()
        ' The BRANCH list comes back as XML that FnXMLToDS reads; its rows give the branch IDs in
        ' stored order.
        Dim dsList As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Screen().FnRtnListItem("BRANCH", Req("AgentEntity.xml")), "")
        Assert.Equal({"001", "002"}, dsList.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row("BrId").ToString()))
    End Sub
End Class
