''' <summary>
''' Tests document creation, lookup, properties, type change and deletion through Connection, each
''' test on a fresh vault that is reached by its address string.
''' </summary>
Public Class DocumentTests
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(NewVault())

    <Fact>
    Public Sub CreateNewDocumentImportsTheFileWithItsProperties()
        Dim id = AddDocument(_conn, _vault, properties:={"Custom.Title", "Custom.Client"}, values:={"Bridge", "ACME"})
        Assert.Equal("content", ContentOf(_conn, _vault, id))
        Assert.Equal(New Object() {"Bridge", "ACME"}, _conn.GetDocumentInformation(_vault, id, {"Custom.Title", "Custom.Client"}))
        ' A single name gives a one-element array, and Nothing gives the ID and the name.
        Assert.Equal(New Object() {"ACME"}, _conn.GetDocumentInformation(_vault, id, "Custom.Client"))
        Assert.Equal(New Object() {id, "plan.txt"}, _conn.GetDocumentInformation(_vault, id, Nothing))
        Assert.True(_conn.DocumentExists(_vault, id))
        Assert.False(_conn.FolderExists(_vault, id))
        ' A folder's ID does not count as a document.
        Assert.False(_conn.DocumentExists(_vault, _conn.GetFolderID(_vault, "\A")))
    End Sub

    <Fact>
    Public Sub CreateNewDocumentLocalWorksThroughTheSharedRepository()
        Dim repo = NewVault()
        ' A connection bound to a session; "" as the address selects that session.
        Dim conn As New Connection With {.Repository = repo, .Services = New BCServiceProvider(repo)}
        Dim id = conn.CreateNewDocumentLocal("\L", "local.txt", "Report", TempFile("local"), "Custom.Title", "Here")
        Assert.Equal("\L\local.txt", conn.GetDocumentLocation("", id, True))
        Assert.Equal(New Object() {"Here"}, conn.GetDocumentInformation("", id, "Custom.Title"))
        Assert.Equal("local", ContentOf(conn, "", id))
    End Sub

    <Fact>
    Public Sub PathsAndIDsOfADocumentLeadToEachOther()
        Dim id = AddDocument(_conn, _vault)
        Assert.Equal(id, _conn.GetDocumentID(_vault, "\A\plan.txt"))
        ' A path prefixed with the vault's address resolves to the same ID as the bare path.
        Assert.Equal(id, _conn.GetDocumentID(_vault, _vault & "\A\plan.txt"))
        Assert.Equal("", _conn.GetDocumentID(_vault, "\A\none.txt"))
        ' True leaves out the vault address, and the default below includes it.
        Assert.Equal("\A\plan.txt", _conn.GetDocumentLocation(_vault, id, True))
        Assert.Equal(_vault & "\A\plan.txt", _conn.GetDocumentLocation(_vault, id))
    End Sub

    <Fact>
    Public Sub ChangeDocumentTypeChangesThePropertyNames()
        Dim id = AddDocument(_conn, _vault)
        Assert.Equal(New Object() {"Custom.Title", "Custom.Client", "Custom.Number"}, _conn.GetAllPropertyNames(_vault, id))
        _conn.ChangeDocumentType(_vault, id, "Report")
        ' Report adds the Site set to the three Custom names.
        Assert.Equal(New Object() {"Custom.Title", "Custom.Client", "Custom.Number", "Site.Code"}, _conn.GetAllPropertyNames(_vault, id))
        Assert.ThrowsAny(Of Exception)(Sub() _conn.ChangeDocumentType(_vault, id, "Nope"))
    End Sub

    <Fact>
    Public Sub GetAllPropertyNamesWithoutIdListsAllDocumentProperties()
        ' DefinitionsOf drops duplicate sets, so Custom, shared by both types, adds three names
        ' and Site adds one, four in all.
        Assert.Equal(New Object() {"Custom.Title", "Custom.Client", "Custom.Number", "Site.Code"}, _conn.GetAllPropertyNames(_vault))
    End Sub

    <Fact>
    Public Sub DeleteDocumentRemovesIt()
        Dim id = AddDocument(_conn, _vault)
        _conn.DeleteDocument(_vault, id)
        Assert.False(_conn.DocumentExists(_vault, id))
    End Sub

End Class
