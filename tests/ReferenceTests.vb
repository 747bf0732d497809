''' <summary>
''' Exercises document references and hybrid parts through Connection, using documents imported into
''' \A of a fresh vault per test. The reference tests check that an XRef link shows from its source
''' and, reversed, from its target, that repeats add nothing, and that an unknown type throws. The
''' hybrid part tests follow a part through creation, its own location and content, and finally
''' detaching it into a separate document.
''' </summary>
Public Class ReferenceTests
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(NewVault())

    <Fact>
    Public Sub ReferencesAreListedBothWaysAndDeleted()
        Dim a = AddDocument(_conn, _vault, "a.txt")
        Dim b = AddDocument(_conn, _vault, "b.txt")
        _conn.CreateReference(_vault, a, b, "XRef")
        Assert.Equal(New Object() {b}, _conn.GetReferences(_vault, a, "XRef"))
        ' True reverses the direction, so from b it lists the documents that refer to b.
        Assert.Equal(New Object() {a}, _conn.GetReferences(_vault, b, "XRef", True))
        ' Lowercasing the target ID still deletes the link, so IDs are matched without regard to
        ' case.
        _conn.DeleteReference(_vault, a, b.ToLowerInvariant(), "XRef")
        Assert.Empty(_conn.GetReferences(_vault, a, "XRef"))
    End Sub

    <Fact>
    Public Sub ReferencesAreMadeOnceAndOnlyOfAKnownType()
        Dim a = AddDocument(_conn, _vault, "a.txt")
        Dim b = AddDocument(_conn, _vault, "b.txt")
        _conn.CreateReference(_vault, a, b, "XRef")
        ' The repeated call must not add a duplicate. Deleting a link that does not exist (a to a)
        ' is ignored rather than thrown.
        _conn.CreateReference(_vault, a, b, "XRef")
        _conn.DeleteReference(_vault, a, a, "XRef")
        Assert.Equal(New Object() {b}, _conn.GetReferences(_vault, a, "XRef"))
        Assert.ThrowsAny(Of Exception)(Sub() _conn.CreateReference(_vault, b, a, "Nope"))
    End Sub

    <Fact>
    Public Sub HybridPartsAreAddedLocatedLoadedAndDetached()
        Dim id = AddDocument(_conn, _vault)
        _conn.AddHybridPart(_vault, id, "Sheet1")
        _conn.AddHybridPart(_vault, id, "Sheet2")
        Assert.Equal(New Object() {"Sheet1", "Sheet2"}, _conn.EnumHybridParts(_vault, id))
        ' A part sits under its document's path like a child, so its location is the vault address
        ' plus \A\plan.txt\Sheet1, and GetDocumentID finds it by that path.
        Assert.Equal(_vault & "\A\plan.txt\Sheet1", _conn.GetHybridPartLocation(_vault, id, "Sheet1"))
        _conn.UpdateHybridPart(_vault, id, "Sheet1", TempFile("sheet"))
        Assert.Equal("sheet", ContentOf(_conn, _vault, _conn.GetDocumentID(_vault, "\A\plan.txt\Sheet1")))
        ' Detaching returns the new document's ID, and that document is placed in \A under the
        ' part's name.
        Dim detached = _conn.DetachHybridPart(_vault, id, "Sheet2")
        Assert.Equal(New Object() {"Sheet1"}, _conn.EnumHybridParts(_vault, id))
        Assert.Equal("\A\Sheet2", _conn.GetDocumentLocation(_vault, detached, True))
    End Sub

    <Fact>
    Public Sub ADocumentWithoutPartsHasNoneToListOrDetach()
        Dim id = AddDocument(_conn, _vault)
        ' A document with no parts lists Nothing, and detaching a part it lacks returns an empty
        ' string instead of throwing.
        Assert.Null(_conn.EnumHybridParts(_vault, id))
        Assert.Equal("", _conn.DetachHybridPart(_vault, id, "Sheet1"))
    End Sub

End Class
