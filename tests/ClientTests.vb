''' <summary>
''' Tests the client-side Connection methods against an in-memory vault: wizard dialogs, calls into
''' the vault's script, and folder role assignments. xUnit builds a new instance for each test, so
''' every test gets its own vault from NewVault, and _conn reaches it by its address string. A
''' Connection with Repository and Services set works on that session instead, and is passed "" as
''' the address.
''' </summary>
Public Class ClientTests
    Private ReadOnly _repo As BCRepository = NewVault()
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(_repo)

    ''' <summary>
    ''' Plays the vault's VBScript.
    ''' </summary>
    Public Class VaultScript
        ''' <summary>
        ''' Late-bound, so it runs on whatever object CallVBScript hands over;
        ''' BCSMetadata.EvaluateScriptExpression calls it by name with (object, args), so for
        ''' plan.txt and "x" it returns "plan.txt/x".
        ''' </summary>
        Public Function Describe(ByVal obj As Object, ByVal args As Object) As String
            Return obj.DisplayName & "/" & args
        End Function
    End Class

    <Fact>
    Public Sub ShowWizardOpensTheDialogForTheDocumentUntilItIsClosedWithOkOrCancel()
        Dim id = AddDocument(_conn, _vault)
        Dim titles As New List(Of String)
        ' The first dialog gets OK and the second gets Cancel; a third open form would make
        ' Dequeue throw on the empty queue.
        Dim answers As New Queue(Of DialogResult)({DialogResult.OK, DialogResult.Cancel})
        ' This Windows Forms timer ticks on this thread, so it runs while the wizard's dialog
        ' holds the thread, and setting DialogResult closes that dialog.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' A copy is taken so that closing forms does not change the
                                       ' collection being enumerated.
                                       For Each wizard In Application.OpenForms.Cast(Of Form)().ToList()
                                           titles.Add(wizard.Text)
                                           wizard.DialogResult = answers.Dequeue()
                                       Next
                                   End Sub
            timer.Start()
            _conn.ShowWizard(_vault, id)
            Dim scripted As New Connection With {.Repository = _repo, .Services = New BCServiceProvider(_repo)}
            scripted.ShowWizard("", id)
            Assert.NotEmpty(scripted.CreateNewDocumentLocal("\A", "next.txt"))
        End Using
        ' One title for each ShowWizard call, both named after the document.
        Assert.Equal({"plan.txt", "plan.txt"}, titles)
        Assert.ThrowsAny(Of Exception)(Sub() _conn.ShowWizard(_vault, ""))
    End Sub

    <Fact>
    Public Sub CallVBScriptRunsTheVaultScriptsFunction()
        ' The script is stored on the vault, not on _repo, so _conn also sees it when it opens the
        ' vault by address.
        _repo.VaultScript = New VaultScript()
        Dim id = AddDocument(_conn, _vault)
        Assert.Equal("plan.txt/x", _conn.CallVBScript(_vault, id, "Describe", "x"))
        Assert.Equal("/y", _conn.CallVBScript(_vault, Nothing, "Describe", "y"))
        ' VaultScript has no public function with this name, so the late-bound call fails.
        Assert.ThrowsAny(Of Exception)(Function() _conn.CallVBScript(_vault, id, "Nope", "x"))
    End Sub

    <Fact>
    Public Sub AssignRolesGivesEachUserEachRoleAndStopsInheritance()
        Dim id = _conn.CreateNewFolder(_vault, "\R")
        Dim inherited As Boolean
        _conn.AssignRoles(_vault, id, {"alice", "bob"}, "Editor")
        _conn.AssignRoles(_vault, id, "carol", {"Editor", "Reviewer"})
        Dim pairs = _conn.GetRoleAssignments(_vault, id, inherited).Select(Function(a) a(0) & ":" & a(1))
        ' Assignments keep the order they were made in, with one pair for each user and role.
        Assert.Equal({"alice:Editor", "bob:Editor", "carol:Editor", "carol:Reviewer"}, pairs)
        Assert.False(inherited)
        ' A role name the vault lacks makes the call throw.
        Assert.ThrowsAny(Of Exception)(Sub() _conn.AssignRoles(_vault, id, "alice", "Nope"))
    End Sub

    <Fact>
    Public Sub RemovingAllRolesLeavesInheritanceOffAndResettingTurnsItOn()
        Dim id = _conn.CreateNewFolder(_vault, "\R")
        ' Starts as True, so the check below shows that GetRoleAssignments wrote False.
        Dim inherited = True
        _conn.AssignRoles(_vault, id, "alice", "Editor")
        ' With no users or roles given, every assignment is removed, and inheritance stays off.
        _conn.AssignRoles(_vault, id)
        Assert.Empty(_conn.GetRoleAssignments(_vault, id, inherited))
        Assert.False(inherited)
        _conn.AssignRoles(_vault, id, "alice", "Editor")
        _conn.ResetRoleAssignments(_vault, id)
        Assert.Empty(_conn.GetRoleAssignments(_vault, id, inherited))
        Assert.True(inherited)
    End Sub

End Class
