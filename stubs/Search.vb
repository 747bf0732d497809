' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: search queries.
Namespace BlueCieloECM.InnoCielo.Meridian

    ''' <summary>
    ''' Finds the documents whose DisplayName fits the Like pattern, whose type is one of the type
    ''' filters when there are any, and that pass every property filter.
    ''' </summary>
    Public Class BCSearchQuery
        Inherits DisposableObject
        Private ReadOnly _filters As New List(Of BCPropertyFilter)

        Public Property DisplayNameWildCard As String = "*"
        Public ReadOnly Property DocumentTypeFilters As New BCCollection(Of BCDocumentType)

        ''' <summary>
        ''' Adds a filter to the query and returns it.
        ''' </summary>
        Public Function NewPropertyFilter() As BCPropertyFilter
            Dim filter As New BCPropertyFilter()
            _filters.Add(filter)
            Return filter
        End Function

        Friend Function Matches(ByVal d As FSData) As Boolean
            Return d.Name Like DisplayNameWildCard AndAlso
                (DocumentTypeFilters.Count = 0 OrElse DocumentTypeFilters.Contains(d.DocType)) AndAlso
                _filters.All(Function(f) f.Passes(d))
        End Function
    End Class

    ''' <summary>
    ''' Numbers compare as numbers, everything else as text ignoring case; empty means no value or "".
    ''' A filter without a property passes everything.
    ''' </summary>
    Public Class BCPropertyFilter
        Public Property [Operator] As OperatorKind
        Public Property Value As Object
        Public Property [Property] As BCPropertyDef

        Friend Function Passes(ByVal d As FSData) As Boolean
            If [Property] Is Nothing Then Return True
            Dim stored = CStr(If(d.Value([Property].FullName), ""))
            Dim wanted = CStr(If(Value, ""))
            Dim order = If(IsNumeric(stored) AndAlso IsNumeric(wanted), CDbl(stored).CompareTo(CDbl(wanted)), String.Compare(stored, wanted, True))
            Dim fits = UCase(stored) Like UCase(wanted).Replace("%", "*")
            Dim holds = stored.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0
            Dim starts = stored.StartsWith(wanted, StringComparison.OrdinalIgnoreCase)
            Select Case [Operator]
                Case OperatorKind.opEquals : Return order = 0
                Case OperatorKind.opLess : Return order < 0
                Case OperatorKind.opMore : Return order > 0
                Case OperatorKind.opLessEqual : Return order <= 0
                Case OperatorKind.opMoreEqual : Return order >= 0
                Case OperatorKind.opNotEqual : Return order <> 0
                Case OperatorKind.opLike : Return fits
                Case OperatorKind.opNotLike : Return Not fits
                Case OperatorKind.opEmpty : Return stored = ""
                Case OperatorKind.opNotEmpty : Return stored <> ""
                Case OperatorKind.opContains : Return holds
                Case OperatorKind.opNotContains : Return Not holds
                Case OperatorKind.opStartsWith : Return starts
                Case OperatorKind.opNotStartsWith : Return Not starts
            End Select
            Throw New ArgumentException("Unknown operator " & CInt([Operator]))
        End Function
    End Class

End Namespace
