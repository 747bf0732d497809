''' <summary>
''' Tests document search and value lookup over four documents imported in the constructor. xUnit
''' reruns the constructor for every fact, so each test starts from the same set. The _ids map turns
''' file names into the generated IDs, so expected arrays can be written by name. a.txt and b.txt
''' are Drawings, while c.txt and d.doc are Reports. Their Custom values differ in case, prefix and
''' number so that each criterion selects a distinct subset, and d.doc has no Title.
''' </summary>
Public Class SearchTests
    Private ReadOnly _conn As New Connection()
    Private ReadOnly _vault As String = Address(NewVault())
    Private ReadOnly _ids As New Dictionary(Of String, String)

    Public Sub New()
        Dim fields = {"Custom.Title", "Custom.Client", "Custom.Number"}
        _ids("a.txt") = AddDocument(_conn, _vault, "a.txt", properties:=fields, values:={"Bridge", "ACME", 5})
        ' Client acme differs from ACME on a.txt only in case, which the case checks below rely
        ' on.
        _ids("b.txt") = AddDocument(_conn, _vault, "b.txt", properties:=fields, values:={"Tunnel", "acme", 12})
        _ids("c.txt") = AddDocument(_conn, _vault, "c.txt", type:="Report", properties:=fields, values:={"Bridge deck", "Zeta", 20})
        _ids("d.doc") = AddDocument(_conn, _vault, "d.doc", type:="Report", properties:=fields, values:={Nothing, "Beta", 7})
    End Sub

    ''' <summary>
    ''' The names are given in the order results are expected, so each assertion also checks the
    ''' ordering of the search.
    ''' </summary>
    Private Function Ids(ByVal ParamArray names As String()) As Object()
        Return names.Select(Function(n) CObj(_ids(n))).ToArray()
    End Function

    <Fact>
    Public Sub FindDocumentsMatchesTheWildcardTypesAndProperties()
        Assert.Equal(Ids("a.txt", "b.txt", "c.txt"), _conn.FindDocuments(_vault, "*.txt"))
        Assert.Equal(Ids("c.txt"), _conn.FindDocuments(_vault, "*.txt", "Report"))
        ' An omitted argument keeps the default name pattern. The type filter accepts a single
        ' string or an array.
        Assert.Equal(Ids("c.txt", "d.doc"), _conn.FindDocuments(_vault, , {"Report"}))
        ' Filters are parallel arrays. "=" with acme matches ACME as well, so comparison ignores
        ' case. Criterion 4 on Number with 7 then keeps a.txt (5) and drops b.txt (12).
        Assert.Equal(Ids("a.txt"), _conn.FindDocuments(_vault, , Nothing, {"Custom.Client", "Custom.Number"}, {"=", 4}, {"acme", 7}))
        ' No match gives Nothing, not an empty array.
        Assert.Null(_conn.FindDocuments(_vault, "*.pdf"))
    End Sub

    <Fact>
    Public Sub EachCriterionFiltersAsItsNameSays()
        ' Each row gives a criterion, a property within Custom, a value, and the expected names
        ' separated by spaces. Criteria are spelled as symbols or words in any case. For example,
        ' "<" with 12 keeps a.txt (5) and d.doc (7) but drops b.txt (12) and c.txt (20). d.doc,
        ' with no Title, counts as EMPTY and passes NOT LIKE.
        Dim table = {
            ("EQ", "Number", "5", "a.txt"), ("<", "Number", "12", "a.txt d.doc"), ("MORE", "Number", "7", "b.txt c.txt"),
            ("LE", "Number", "7", "a.txt d.doc"), (">=", "Number", "12", "b.txt c.txt"), ("NE", "Number", "5", "b.txt c.txt d.doc"),
            ("like", "Title", "bridge*", "a.txt c.txt"), ("NOT LIKE", "Title", "Bridge*", "b.txt d.doc"), ("EMPTY", "Title", "", "d.doc"),
            ("NEM", "Title", "", "a.txt b.txt c.txt"), ("CONTAINS", "Title", "DECK", "c.txt"), ("NOT IN", "Title", "deck", "a.txt b.txt d.doc"),
            ("SW", "Title", "tun", "b.txt"), ("NOT STARTWITH", "Title", "b", "b.txt d.doc")}
        For Each row In table
            ' Single strings are passed instead of arrays for property, criterion and value, and
            ' each property is qualified by prefixing "Custom.".
            Assert.Equal(Ids(row.Item4.Split(" "c)), _conn.FindDocuments(_vault, , Nothing, "Custom." & row.Item2, row.Item1, row.Item3))
        Next
    End Sub

    <Fact>
    Public Sub FindDocumentsRejectsUnequalFiltersAndUnknownCriteria()
        ' A property with no criterion or value, or two properties with one criterion and one
        ' value, fails the equal-length check.
        Assert.Contains("same length", Assert.ThrowsAny(Of Exception)(Function() _conn.FindDocuments(_vault, , Nothing, "Custom.Title")).Message)
        Assert.Contains("same length", Assert.ThrowsAny(Of Exception)(Function() _conn.FindDocuments(_vault, , Nothing, {"Custom.Title", "Custom.Client"}, "=", "x")).Message)
        ' An unknown criterion word is refused, and the message names the accepted range 1 to 14.
        Assert.Contains("use 1 to 14", Assert.ThrowsAny(Of Exception)(Function() _conn.FindDocuments(_vault, , Nothing, "Custom.Title", "ABOUT", "x")).Message)
    End Sub

    <Fact>
    Public Sub GetUniqueValuesGivesDistinctSortedValues()
        ' Values come back distinct and sorted; acme and ACME collapse into one entry, kept as
        ' ACME.
        Assert.Equal(New Object() {"ACME", "Beta", "Zeta"}, _conn.GetUniqueValues(_vault, "Custom.Client"))
        ' An unqualified property name works too, and the type filter narrows the result to
        ' Reports.
        Assert.Equal(New Object() {"Beta", "Zeta"}, _conn.GetUniqueValues(_vault, "Client", , "Report"))
        ' Number with criterion 1 and value 12 leaves only b.txt, so only its lower-case acme
        ' remains.
        Assert.Equal(New Object() {"acme"}, _conn.GetUniqueValues(_vault, "Client", , Nothing, "Custom.Number", 1, 12))
        Assert.Null(_conn.GetUniqueValues(_vault, "Client", "*.pdf"))
    End Sub

    <Fact>
    Public Sub GetUniqueValuesRejectsAPropertyThatItsSetLacks()
        ' The message quotes the qualified name that was not found.
        Assert.Contains("Select Property name Custom.Nope not found", Assert.ThrowsAny(Of Exception)(Function() _conn.GetUniqueValues(_vault, "Custom.Nope")).Message)
        Assert.Contains("same length", Assert.ThrowsAny(Of Exception)(Function() _conn.GetUniqueValues(_vault, "Client", , Nothing, "Custom.Number")).Message)
    End Sub

    <Fact>
    Public Sub IsUniqueValueTellsWhetherAnyDocumentHoldsTheValue()
        ' The result is False when some document already holds the value (12, on b.txt) and True
        ' when none does.
        Assert.False(_conn.IsUniqueValue(_vault, "Custom.Number", 12))
        Assert.True(_conn.IsUniqueValue(_vault, "Custom.Number", 13))
    End Sub

End Class
