''' <summary>
''' Checks folder handling in Connection against a fresh vault for each test: creating and finding
''' folders by path, listing what they hold, property names per folder type, and deletion. xUnit
''' builds a new instance for every fact, so the fields run again and each test gets its own vault.
''' Folders and documents made in one test never appear in another.
''' </summary>
Public Class FolderTests
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(NewVault())

    <Fact>
    Public Sub CreateNewFolderMakesEachFolderOnceAndSavesItsProperties()
        ' Creating a path that already exists returns the same ID rather than a second folder, and
        ' the repeated call still rewrites Site.Code, so the later read sees X2.
        Dim id = _conn.CreateNewFolder(_vault, "\A\B", "Site.Code", "X1")
        Assert.Equal(id, _conn.CreateNewFolder(_vault, "\A\B", "Site.Code", "X2"))
        Assert.Equal(id, _conn.GetFolderID(_vault, "\A\B"))
        Assert.True(_conn.FolderExists(_vault, id))
        ' Nothing as the property list returns the ID and the folder's own name, not its full
        ' path.
        Assert.Equal(New Object() {id, "B"}, _conn.GetFolderInformation(_vault, id, Nothing))
        Assert.Equal(New Object() {"X2"}, _conn.GetFolderInformation(_vault, id, "Site.Code"))
        ' AddDocument imports into \A, so \A\C is a document, and a folder path running through a
        ' document must throw.
        AddDocument(_conn, _vault, "C")
        Assert.ThrowsAny(Of Exception)(Function() _conn.CreateNewFolder(_vault, "\A\C\D"))
    End Sub

    <Fact>
    Public Sub ElementsAndNamesListWhatAFolderHolds()
        Dim a = _conn.CreateNewFolder(_vault, "\A")
        Dim b = _conn.CreateNewFolder(_vault, "\A\B")
        Dim doc = AddDocument(_conn, _vault)
        Assert.Equal(New Object() {doc}, _conn.GetFolderElements(_vault, a))
        ' Without the extra argument only the document is listed; with 2 the same call returns the
        ' subfolder B instead.
        Assert.Equal(New Object() {b}, _conn.GetFolderElements(_vault, a, 2))
        ' An empty folder gives Nothing rather than an empty array, and GetFolderNames does the
        ' same.
        Assert.Null(_conn.GetFolderElements(_vault, b))
        Assert.Equal(New Object() {"A"}, _conn.GetFolderNames(_vault))
        Assert.Equal(New Object() {"B"}, _conn.GetFolderNames(_vault, "\A"))
        Assert.Null(_conn.GetFolderNames(_vault, "\A\B"))
    End Sub

    <Fact>
    Public Sub PropertyNamesOfAFolderFollowItsType()
        Dim id = _conn.CreateNewFolder(_vault, "\P")
        ' An untyped folder lists the properties of both sets; once typed Project, only the Site
        ' set defined for Project remains.
        Assert.Equal(New Object() {"Site.Code", "Custom.Title", "Custom.Client", "Custom.Number"}, _conn.GetAllPropertyNames(_vault, id))
        _conn.ChangeFolderType(_vault, id, "Project")
        Assert.Equal(New Object() {"Site.Code"}, _conn.GetAllPropertyNames(_vault, id))
    End Sub

    <Fact>
    Public Sub DeleteFolderLeavesAFolderThatHoldsElements()
        Dim a = _conn.CreateNewFolder(_vault, "\A")
        Dim b = _conn.CreateNewFolder(_vault, "\A\B")
        ' A folder that still holds B is left in place without an exception; only the empty B is
        ' removed.
        _conn.DeleteFolder(_vault, a)
        Assert.True(_conn.FolderExists(_vault, a))
        _conn.DeleteFolder(_vault, b)
        Assert.False(_conn.FolderExists(_vault, b))
    End Sub

End Class
