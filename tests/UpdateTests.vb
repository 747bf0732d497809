''' <summary>
''' Tests how Connection writes into stored documents. It covers replacing content from a file or
''' from a template of the document's type, saving properties, copying content to and from a local
''' workspace file together with its lock, and moving property values between a document and its
''' text. The class keeps the repository so it can read a document's lock through BCDocumentUI.
''' </summary>
Public Class UpdateTests
    Private ReadOnly _repo As BCRepository = NewVault()
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(_repo)

    <Fact>
    Public Sub UpdateDocumentLoadsAFileOrATemplateOfTheDocumentsType()
        Dim id = AddDocument(_conn, _vault)
        _conn.UpdateDocument(_vault, id, TempFile("new content"))
        Assert.Equal("new content", ContentOf(_conn, _vault, id))
        ' A leading "%" names a template of the document's type instead of a file. Drawing's Title
        ' Sheet holds "Drawing sheet", and a template the type lacks throws.
        _conn.UpdateDocument(_vault, id, "%Title Sheet")
        Assert.Equal("Drawing sheet", ContentOf(_conn, _vault, id))
        Assert.ThrowsAny(Of Exception)(Sub() _conn.UpdateDocument(_vault, id, "%No Sheet"))
    End Sub

    <Fact>
    Public Sub UpdateDocumentSavesPropertiesGivenAsArraysOrSingleValues()
        Dim id = AddDocument(_conn, _vault)
        _conn.UpdateDocument(_vault, id, "", {"Custom.Title", "Custom.Client"}, {"T", "C"})
        ' Names and values may be parallel arrays or single values, and a number reads back as a
        ' number.
        _conn.UpdateDocument(_vault, id, "", "Custom.Number", 7)
        Assert.Equal(New Object() {"T", "C", 7}, _conn.GetDocumentInformation(_vault, id, {"Custom.Title", "Custom.Client", "Custom.Number"}))
    End Sub

    <Fact>
    Public Sub SynchronizeLocalWorkspaceWritesTheContentAndSetsOrClearsTheLock()
        Dim id = AddDocument(_conn, _vault)
        ' With True the workspace file receives the content and the document shows a temporary
        ' lock. Passing False clears the lock again.
        Dim file = _conn.SynchronizeLocalWorkspace(_vault, id, True)
        Assert.Equal("content", IO.File.ReadAllText(file))
        Assert.Equal(LockKind.lkTemporary, New BCDocumentUI(_repo.GetFSObject(id)).Lock)
        IO.File.WriteAllText(file, "stale")
        ' The second call returns the same path and overwrites the local edit with the stored
        ' content.
        Assert.Equal(file, _conn.SynchronizeLocalWorkspace(_vault, id, False))
        Assert.Equal("content", IO.File.ReadAllText(file))
        Assert.Equal(LockKind.lkNone, New BCDocumentUI(_repo.GetFSObject(id)).Lock)
    End Sub

    <Fact>
    Public Sub SynchronizeLocalWorkspaceKeepsTheWorkingCopyOfADocumentUnderRevision()
        Dim id = AddDocument(_conn, _vault)
        _conn.CheckoutDocument(_vault, id)
        ' When the document is checked out, a later sync leaves the local file as it is, so
        ' ContentOf reads the edit back.
        IO.File.WriteAllText(_conn.SynchronizeLocalWorkspace(_vault, id), "edited")
        Assert.Equal("edited", ContentOf(_conn, _vault, id))
    End Sub

    <Fact>
    Public Sub SynchronizePropertiesFromFileReadsTheTitleBlock()
        ' The text "Custom.Title=Bridge" is the property=value line that the sync reads into the
        ' document.
        Dim id = AddDocument(_conn, _vault, text:="Custom.Title=Bridge")
        _conn.SynchronizePropertiesFromFile(_vault, id)
        Assert.Equal(New Object() {"Bridge"}, _conn.GetDocumentInformation(_vault, id, "Custom.Title"))
    End Sub

    <Fact>
    Public Sub SynchronizePropertiesToFileWritesTheTitleBlock()
        Dim id = AddDocument(_conn, _vault, text:="Custom.Title=Bridge")
        _conn.UpdateDocument(_vault, id, "", "Custom.Title", "Tunnel")
        _conn.SynchronizePropertiesToFile(_vault, id)
        ' Writing back replaces the value in that line. Trim allows for a trailing line break.
        Assert.Equal("Custom.Title=Tunnel", ContentOf(_conn, _vault, id).Trim())
    End Sub

End Class
