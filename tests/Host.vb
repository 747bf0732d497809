<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host's part: adds a vault under a unique data store name with a few definitions.
''' </summary>
Friend Module Host

    ''' <summary>
    ''' Each call makes a separate data store named with a fresh GUID, so no two tests share
    ''' contents. VaultTests passes a vault name to check that GetVaultName reports it, and uses the
    ''' default empty name to check that the repository's Name works as an address.
    ''' </summary>
    Friend Function NewVault(Optional ByVal vaultName As String = "") As BCRepository
        Dim repo As BCRepository
        ' The link is disposed right after AddVault, and the repository it returned is used on its
        ' own from then on.
        Using link As New BCVaultLink With {.MachineName = "host", .DataStoreName = "S" & Guid.NewGuid().ToString("N"), .VaultName = vaultName}
            repo = link.AddVault()
        End Using
        Dim env = repo.Environment
        Dim custom As New BCPropertySet("Custom")
        ' Tests refer to these as Set.Property, for example Custom.Title or Site.Code.
        For Each name In {"Title", "Client", "Number"}
            custom.PropertyDefs.Add(New BCPropertyDef(name))
        Next
        Dim site As New BCPropertySet("Site")
        site.PropertyDefs.Add(New BCPropertyDef("Code"))
        env.PropertySets.Add(custom)
        env.PropertySets.Add(site)
        For Each name In {"Drawing", "Report"}
            Dim type As New BCDocumentType(name)
            ' Each document type gets Custom plus a Title Sheet template whose content is the type
            ' name followed by " sheet". UpdateTests loads it with "%Title Sheet" and expects
            ' "Drawing sheet".
            type.AllPropertySets.Add(custom)
            type.DocumentTemplates.Add(New BCDocumentTemplate("Title Sheet", name & " sheet"))
            env.DocumentTypes.Add(type)
        Next
        ' Only Report also carries Site, so the two document types differ in their property sets.
        env.DocumentTypes("Report").AllPropertySets.Add(site)
        ' Project folders carry Site and Archive folders carry Custom. FolderTests relies on this
        ' when it retypes a folder.
        env.FolderTypes.Add(New BCFolderType("Project"))
        env.FolderTypes("Project").PropertySets.Add(site)
        env.FolderTypes.Add(New BCFolderType("Archive"))
        env.FolderTypes("Archive").PropertySets.Add(custom)
        env.DocRefTypes.Add(New BCDocRefType("XRef"))
        env.UserRoles.Add(New BCUserRole("Editor"))
        env.UserRoles.Add(New BCUserRole("Reviewer"))
        ' Review has a full Start, Submit, Approve chain. Other is a second workflow for the
        ' cross-workflow error. Loose has states but no transitions, which is what makes migration
        ' fail to find a path.
        env.WorkflowDefinitions.Add(Workflow("Review", "Begin=1,Draft=0,Review=0,End=2", "Start=Begin>Draft,Submit=Draft>Review,Approve=Review>End"))
        env.WorkflowDefinitions.Add(Workflow("Other", "Open=1,Work=0,Closed=2", "Go=Open>Work,Finish=Work>Closed"))
        env.WorkflowDefinitions.Add(Workflow("Loose", "Start=1,Doing=0,Done=2", ""))
        Return repo
    End Function

    ''' <summary>
    ''' A workflow from "Name=kind" states and "Name=Source>Target" transitions.
    ''' </summary>
    Private Function Workflow(ByVal name As String, ByVal states As String, ByVal transitions As String) As BCWorkflowDef
        Dim def As New BCWorkflowDef(name)
        ' Each entry is split on "=" and its number is cast straight to WorkflowStateKind, so a
        ' malformed entry throws while the vault is being built.
        For Each s In states.Split(","c)
            def.WorkflowStates.Add(New BCWorkflowState(s.Split("="c)(0), CType(CInt(s.Split("="c)(1)), WorkflowStateKind)))
        Next
        ' RemoveEmptyEntries makes an empty transitions string yield no entries. Otherwise one
        ' blank entry would split into a single part and indexing the source state would fail.
        For Each t In transitions.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            ' Splitting on both "=" and ">" turns "Submit=Draft>Review" into name, source and
            ' target. The states are looked up by name, so they must be added first.
            Dim p = t.Split("="c, ">"c)
            def.WorkflowTransitions.Add(New BCWorkflowTransition(p(0), def.WorkflowStates(p(1)), def.WorkflowStates(p(2))))
        Next
        Return def
    End Function

    ''' <summary>
    ''' Connection methods take this string as the vault address, and tests build expected locations
    ''' by appending \A\... to it.
    ''' </summary>
    Friend Function Address(ByVal repo As BCRepository) As String
        Return repo.Path(True)
    End Function

    ''' <summary>
    ''' Returns the path of a new temporary file holding the text, for Connection to import or load.
    ''' </summary>
    Friend Function TempFile(ByVal text As String) As String
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>
    ''' Imports a file holding text into \A.
    ''' </summary>
    Friend Function AddDocument(ByVal conn As Connection, ByVal vault As String, Optional ByVal name As String = "plan.txt", Optional ByVal text As String = "content", Optional ByVal type As String = "Drawing", Optional ByVal properties As Object = Nothing, Optional ByVal values As Object = Nothing) As String
        ' Every document lands in \A, named plan.txt and typed Drawing unless told otherwise.
        ' Properties and values pass through as given, either single values or arrays.
        Return conn.CreateNewDocument(vault, "\A", name, type, TempFile(text), properties, values)
    End Function

    ''' <summary>
    ''' SynchronizeLocalWorkspace returns a local file path, so reading that file shows the stored
    ''' content.
    ''' </summary>
    Friend Function ContentOf(ByVal conn As Connection, ByVal vault As String, ByVal id As String) As String
        Return File.ReadAllText(conn.SynchronizeLocalWorkspace(vault, id))
    End Function

End Module
