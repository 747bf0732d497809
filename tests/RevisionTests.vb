''' <summary>
''' Covers the revision and workflow side of Connection: checkout, checkin, undo, versions,
''' migration between workflow states, and UI commands given by number. The class keeps the
''' BCRepository itself, not just its address. That lets tests switch WorkIsolationMode, adjust a
''' workflow definition, and read a document's workflow straight through Flow. Most tests address
''' the vault by path; the first hands Connection the repository and passes empty addresses. The
''' workflows come from Host: Review has a linear chain and Loose has no transitions.
''' </summary>
Public Class RevisionTests
    Private ReadOnly _repo As BCRepository = NewVault()
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(_repo)

    ''' <summary>
    ''' Reads the workflow from the repository by ID, bypassing Connection, so assertions see the
    ''' stored state. The cast expects the ID to name a document.
    ''' </summary>
    Private Function Flow(ByVal id As String) As BCDocumentWorkflow
        Return CType(_repo.GetFSObject(id), BCDocument).Workflow
    End Function

    <Fact>
    Public Sub CheckinEndsTheRevisionThatCheckoutBeginsThroughTheSharedRepository()
        ' With Repository set, an empty vault string is accepted throughout, and every call goes
        ' to that repository object.
        Dim conn As New Connection With {.Repository = _repo}
        Dim id = AddDocument(conn, "")
        conn.CheckoutDocument("", id)
        Assert.True(conn.IsDocumentCheckedOut("", id))
        conn.CheckinDocument("", id)
        Assert.False(conn.IsDocumentCheckedOut("", id))
        ' Checkout followed by checkin leaves two versions: the imported one and the one the
        ' checkin adds.
        Assert.Equal(2, conn.GetDocumentVersions("", id).Length)
    End Sub

    <Fact>
    Public Sub UndoCheckoutRestoresTheContentAndProperties()
        ' Named arguments keep the default name, text and type while setting Custom.Title to Kept.
        Dim id = AddDocument(_conn, _vault, properties:="Custom.Title", values:="Kept")
        _conn.CheckoutDocument(_vault, id)
        _conn.UpdateDocument(_vault, id, TempFile("changed"), "Custom.Title", "Changed")
        ' Undo discards both the new content and the property change made during the checkout.
        _conn.UndoCheckoutDocument(_vault, id)
        Assert.False(_conn.IsDocumentCheckedOut(_vault, id))
        Assert.Equal("content", ContentOf(_conn, _vault, id))
        Assert.Equal(New Object() {"Kept"}, _conn.GetDocumentInformation(_vault, id, "Custom.Title"))
    End Sub

    <Fact>
    Public Sub WorkIsolationModeAndQuickChangeUseDraftVersions()
        ' The flag lives on the shared repository and is switched off again before the
        ' quick-change checkout below.
        _repo.WorkIsolationMode = True
        Dim id = AddDocument(_conn, _vault)
        _conn.CheckoutDocument(_vault, id)
        Assert.True(_conn.IsDocumentCheckedOut(_vault, id))
        _conn.CheckinDocument(_vault, id)
        Assert.False(_conn.IsDocumentCheckedOut(_vault, id))
        Assert.Equal(2, _conn.GetDocumentVersions(_vault, id).Length)
        _conn.CheckoutDocument(_vault, id)
        _conn.UndoCheckoutDocument(_vault, id)
        Assert.False(_conn.IsDocumentCheckedOut(_vault, id))
        _repo.WorkIsolationMode = False
        ' The fourth argument True makes the document read as checked out and sets its raw
        ' workflow status to 1.
        _conn.CheckoutDocument(_vault, id, "", True)
        Assert.True(_conn.IsDocumentCheckedOut(_vault, id))
        Assert.Equal(1, CInt(Flow(id).Status))
    End Sub

    <Fact>
    Public Sub CheckinInAConfigurableWorkflowRunsTheTransitionIntoTheEndState()
        Dim id = AddDocument(_conn, _vault)
        ' With transition Start and no state, the document enters Review's chain. The following
        ' checkin carries it on to End and clears the checkout.
        _conn.MigrateDocument(_vault, id, "Review", transition:="Start")
        _conn.CheckinDocument(_vault, id)
        Assert.Equal("End", Flow(id).WorkflowState.Name)
        Assert.False(_conn.IsDocumentCheckedOut(_vault, id))
    End Sub

    <Fact>
    Public Sub DeleteDocumentUndoesTheCheckoutFirst()
        Dim id = AddDocument(_conn, _vault)
        _conn.CheckoutDocument(_vault, id)
        ' Deleting a checked-out document must not fail; the document is gone afterwards.
        _conn.DeleteDocument(_vault, id)
        Assert.False(_conn.DocumentExists(_vault, id))
    End Sub

    <Fact>
    Public Sub VersionsAreListedAndKeepTheirOwnProperties()
        Dim id = AddDocument(_conn, _vault, properties:="Custom.Title", values:="Old")
        ' A freshly imported document has exactly one version.
        Assert.Single(_conn.GetDocumentVersions(_vault, id))
        _conn.CheckoutDocument(_vault, id)
        ' An empty file argument changes properties only and keeps the content.
        _conn.UpdateDocument(_vault, id, "", "Custom.Title", "New")
        _conn.CheckinDocument(_vault, id)
        Dim versions = _conn.GetDocumentVersions(_vault, id)
        ' Nothing as the property list gives the version ID and the document name. Each version
        ' keeps the Custom.Title it had when made: Old in the first, New in the second.
        Assert.Equal(New Object() {versions(0), "plan.txt"}, _conn.GetDocumentVersionInformation(_vault, id, versions(0), Nothing))
        Assert.Equal(New Object() {"Old"}, _conn.GetDocumentVersionInformation(_vault, id, versions(0), "Custom.Title"))
        Assert.Equal(New Object() {"New"}, _conn.GetDocumentVersionInformation(_vault, id, versions(1), "Custom.Title"))
        ' A version is addressed by appending ";1" to the path. True gives the path inside the
        ' vault, and the default adds the vault address in front.
        Assert.Equal("\A\plan.txt;1", _conn.GetDocumentVersionLocation(_vault, id, versions(0), True))
        Assert.Equal(_vault & "\A\plan.txt;1", _conn.GetDocumentVersionLocation(_vault, id, versions(0)))
    End Sub

    <Fact>
    Public Sub MigrateDocumentWithoutStateRunsTheNamedTransitionWithToDoPersonsAndManagers()
        ' ManagerOption is set on the shared definition before migrating, and the test then
        ' expects the repository user as the only manager.
        _repo.Environment.WorkflowDefinitions("Review").ManagerOption = CType(1, WorkflowManagerOption)
        Dim id = AddDocument(_conn, _vault)
        ' Arguments: an empty target state, the text "go", one to-do person and transition Start.
        ' With no state given, the named transition decides the result, Draft.
        _conn.MigrateDocument(_vault, id, "Review", "", "go", "alice", "Start")
        Assert.Equal("Draft", Flow(id).WorkflowState.Name)
        Assert.Equal({"alice"}, Flow(id).ToDoPersons)
        Assert.Equal({_repo.User}, Flow(id).Managers)
        ' The status is compared as a raw integer, 4096 combined with 1.
        Assert.Equal(4096 Or 1, CInt(Flow(id).Status))
    End Sub

    <Fact>
    Public Sub MigrateDocumentUnderRevisionMigratesReroutesAndRevokes()
        Dim id = AddDocument(_conn, _vault)
        _conn.CheckoutDocument(_vault, id)
        ' While checked out, migrating straight to a named state works along the chain and back to
        ' Begin with no transition name.
        _conn.MigrateDocument(_vault, id, "Review", "Draft")
        Assert.Equal("Draft", Flow(id).WorkflowState.Name)
        _conn.MigrateDocument(_vault, id, "Review", "Review")
        Assert.Equal("Review", Flow(id).WorkflowState.Name)
        ' Moving into a state of another workflow while one is in progress throws. The message is
        ' matched by substring.
        Assert.Contains("another configurable workflow", Assert.ThrowsAny(Of Exception)(Sub() _conn.MigrateDocument(_vault, id, "Other", "Work")).Message)
        _conn.MigrateDocument(_vault, id, "Review", "Begin")
        Assert.Equal("Begin", Flow(id).WorkflowState.Name)
    End Sub

    <Fact>
    Public Sub MigrateDocumentUnderRevisionFindsAPathToTheEndState()
        Dim named = AddDocument(_conn, _vault, "a.txt")
        Dim searched = AddDocument(_conn, _vault, "b.txt")
        Dim stuck = AddDocument(_conn, _vault, "c.txt")
        _conn.MigrateDocument(_vault, named, "Review", transition:="Start")
        ' Two routes to End: naming Approve, or naming Submit and letting the rest of the path be
        ' found. Both land in End.
        _conn.MigrateDocument(_vault, named, "Review", "End", transition:="Approve")
        _conn.MigrateDocument(_vault, searched, "Review", transition:="Start")
        _conn.MigrateDocument(_vault, searched, "Review", "End", transition:="Submit")
        Assert.Equal("End", Flow(named).WorkflowState.Name)
        Assert.Equal("End", Flow(searched).WorkflowState.Name)
        ' Loose has no transitions, so once the document is checked out and placed in Doing, no
        ' path to Done exists and migration throws.
        _conn.CheckoutDocument(_vault, stuck)
        _conn.MigrateDocument(_vault, stuck, "Loose", "Doing")
        Assert.Contains("path to end state", Assert.ThrowsAny(Of Exception)(Sub() _conn.MigrateDocument(_vault, stuck, "Loose", "Done")).Message)
    End Sub

    <Fact>
    Public Sub MigrateDocumentNotUnderRevisionEntersThroughTheBeginState()
        Dim id = AddDocument(_conn, _vault)
        ' Outside revision, a direct jump to End in Review throws, and Loose cannot reach Doing
        ' because it has no transitions. The messages are matched by substring.
        Assert.Contains("begin or end state", Assert.ThrowsAny(Of Exception)(Sub() _conn.MigrateDocument(_vault, id, "Review", "End")).Message)
        Assert.Contains("path to begin state", Assert.ThrowsAny(Of Exception)(Sub() _conn.MigrateDocument(_vault, id, "Loose", "Doing")).Message)
        ' With a transition named, the migration to Review succeeds and leaves the document
        ' checked out.
        _conn.MigrateDocument(_vault, id, "Review", "Review", transition:="Approve")
        Assert.Equal("Review", Flow(id).WorkflowState.Name)
        Assert.True(_conn.IsDocumentCheckedOut(_vault, id))
    End Sub

    <Fact>
    Public Sub InvokeEDMUICommandTakesPutsDropsAndDeletes()
        Dim id = AddDocument(_conn, _vault)
        ' Commands are plain integers. The assertions show 102 checking out, 106 leaving the
        ' document not checked out, 105 discarding an update, and 101 deleting. An unknown number
        ' throws.
        _conn.InvokeEDMUICommand(_vault, id, 102)
        Assert.True(_conn.IsDocumentCheckedOut(_vault, id))
        _conn.InvokeEDMUICommand(_vault, id, 106)
        Assert.False(_conn.IsDocumentCheckedOut(_vault, id))
        _conn.InvokeEDMUICommand(_vault, id, 102)
        _conn.UpdateDocument(_vault, id, TempFile("changed"))
        _conn.InvokeEDMUICommand(_vault, id, 105)
        Assert.Equal("content", ContentOf(_conn, _vault, id))
        Assert.ThrowsAny(Of Exception)(Sub() _conn.InvokeEDMUICommand(_vault, id, 999))
        _conn.InvokeEDMUICommand(_vault, id, 101)
        Assert.False(_conn.DocumentExists(_vault, id))
    End Sub

End Class
