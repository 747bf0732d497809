' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: base objects, collections and enums.
Namespace BlueCieloECM.InnoCielo.Meridian

    ''' <summary>
    ''' Base of the host's objects. Dispose releases nothing that a later call needs, but a
    ''' service provider's.
    ''' </summary>
    Public Class DisposableObject
        Implements IDisposable

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' An object that collections list by ID, Path, Name and DisplayName.
    ''' </summary>
    Public Class BCObject
        Inherits DisposableObject
        Private _id As String
        Private _name As String

        Public Sub New(Optional ByVal name As String = "")
            _name = name
        End Sub

        Public Overridable ReadOnly Property ID As String
            Get
                If _id Is Nothing Then _id = VaultData.NewID()
                Return _id
            End Get
        End Property

        Public Overridable Property DisplayName As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property Name As String
            Get
                Return DisplayName
            End Get
        End Property

        Public Overridable ReadOnly Property Path As String
            Get
                Return ""
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Rows hold 0 the ID, 1 the path, 2 the Name, 3 the DisplayName, then the values of Columns.
    ''' </summary>
    Public Class BCCollectionBase
        Inherits DisposableObject
        Friend ReadOnly Items As New List(Of BCObject)
        Friend Columns As IEnumerable(Of BCPropertyDef)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function IndexOf(ByVal id As String) As Integer
            Return Items.FindIndex(Function(o) String.Equals(o.ID, id, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetMultipleRowColumns(ByVal first As Integer, ByVal count As Integer) As Array
            If count < 0 Then count = Items.Count - first
            Return Items.Skip(first).Take(count).Select(AddressOf Row).ToArray()
        End Function

        Private Function Row(ByVal o As BCObject) As Object()
            Dim cells As New List(Of Object) From {o.ID, o.Path, o.Name, o.DisplayName}
            If Columns IsNot Nothing Then
                cells.AddRange(Columns.Select(Function(d) DirectCast(o, BCFSObject).Data.Value(d.FullName)))
            End If
            Return cells.ToArray()
        End Function

        ''' <summary>
        ''' An Integer is an index; a String is a Name or an ID, ignoring case. Either throws when
        ''' no element has it.
        ''' </summary>
        Friend Function Find(ByVal key As Object) As Integer
            If TypeOf key Is String Then
                Dim i = Items.FindIndex(Function(o) String.Equals(o.Name, CStr(key), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(o.ID, CStr(key), StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ArgumentException("No element named " & CStr(key))
                Return i
            End If
            If CInt(key) < 0 OrElse CInt(key) >= Items.Count Then Throw New ArgumentOutOfRangeException(NameOf(key))
            Return CInt(key)
        End Function
    End Class

    Public Class BCReadOnlyCollection(Of T As BCObject)
        Inherits BCCollectionBase
        Implements IEnumerable(Of T)

        Public Sub New(Optional ByVal elements As IEnumerable(Of T) = Nothing)
            If elements IsNot Nothing Then Items.AddRange(elements.Cast(Of BCObject)())
        End Sub

        Default Public ReadOnly Property Item(ByVal key As Object) As T
            Get
                Return DirectCast(Items(Find(key)), T)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items.Cast(Of T)().GetEnumerator()
        End Function

        Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BCCollection(Of T As BCObject)
        Inherits BCReadOnlyCollection(Of T)
        Friend Added As Action(Of T)

        Public Sub New(Optional ByVal elements As IEnumerable(Of T) = Nothing)
            MyBase.New(elements)
        End Sub

        Public Sub Add(ByVal element As T)
            Items.Add(element)
            If Added IsNot Nothing Then Added(element)
        End Sub

        ''' <summary>
        ''' Removes the first element of that name or ID.
        ''' </summary>
        Public Sub Remove(ByVal key As Object)
            Items.RemoveAt(Find(key))
        End Sub
    End Class

    Public Class BCServiceProvider
        Inherits DisposableObject
        Private ReadOnly _services As New Dictionary(Of Guid, Object)
        Friend Disposed As Boolean

        Public Sub New(ByVal repository As BCRepository)
        End Sub

        Public Overrides Sub Dispose()
            Disposed = True
        End Sub

        ''' <summary>
        ''' Setting Nothing removes the service.
        ''' </summary>
        Default Public Property Item(ByVal service As Guid) As Object
            Get
                Dim found As Object = Nothing
                _services.TryGetValue(service, found)
                Return found
            End Get
            Set(ByVal value As Object)
                If value Is Nothing Then _services.Remove(service) Else _services(service) = value
            End Set
        End Property
    End Class

    Public Enum FSObjectKind
        fsoDocument = 1
        fsoFolder = 2
    End Enum

    Public Enum PropertyDefFlags
        pdfFinal = 1
    End Enum

    Public Enum OperatorKind
        opEquals = 1
        opLess = 2
        opMore = 3
        opLessEqual = 4
        opMoreEqual = 5
        opNotEqual = 6
        opLike = 7
        opNotLike = 8
        opEmpty = 9
        opNotEmpty = 10
        opContains = 11
        opNotContains = 12
        opStartsWith = 13
        opNotStartsWith = 14
    End Enum

End Namespace
