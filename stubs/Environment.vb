' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: a vault's environment, which the host's
' part (the example, the tests) fills with Add.
Namespace BlueCieloECM.InnoCielo.Meridian

    Public Class BCEnvironment
        Inherits DisposableObject
        Private ReadOnly _attached As New List(Of KeyValuePair(Of Extensions.ObjectKind, Extensions.BCExtension))

        Public ReadOnly Property DocumentTypes As New BCCollection(Of BCDocumentType)
        Public ReadOnly Property FolderTypes As New BCCollection(Of BCFolderType)
        Public ReadOnly Property DocRefTypes As New BCCollection(Of BCDocRefType)
        Public ReadOnly Property PropertySets As New BCCollection(Of BCPropertySet)
        Public ReadOnly Property WorkflowDefinitions As New BCCollection(Of BCWorkflowDef)
        Public ReadOnly Property UserRoles As New BCCollection(Of BCUserRole)

        ''' <summary>
        ''' The definitions of the sets of all document types.
        ''' </summary>
        Public ReadOnly Property AllDocumentProperties As BCReadOnlyCollection(Of BCPropertyDef)
            Get
                Return DefinitionsOf(DocumentTypes.SelectMany(Function(t) t.AllPropertySets))
            End Get
        End Property

        ''' <summary>
        ''' The definitions of the sets of all folder types.
        ''' </summary>
        Public ReadOnly Property AllFolderProperties As BCReadOnlyCollection(Of BCPropertyDef)
            Get
                Return DefinitionsOf(FolderTypes.SelectMany(Function(t) t.PropertySets))
            End Get
        End Property

        Private Shared Function DefinitionsOf(ByVal sets As IEnumerable(Of BCPropertySet)) As BCReadOnlyCollection(Of BCPropertyDef)
            Return New BCReadOnlyCollection(Of BCPropertyDef)(sets.Distinct().SelectMany(Function(s) s.PropertyDefs))
        End Function

        Friend Sub Attach(ByVal kind As Extensions.ObjectKind, ByVal extension As Extensions.BCExtension)
            _attached.Add(New KeyValuePair(Of Extensions.ObjectKind, Extensions.BCExtension)(kind, extension))
        End Sub

        ''' <summary>
        ''' Setup: the extensions attached to an object kind.
        ''' </summary>
        Public Function ExtensionsOf(ByVal kind As Extensions.ObjectKind) As List(Of Extensions.BCExtension)
            Return _attached.Where(Function(p) p.Key = kind).Select(Function(p) p.Value).ToList()
        End Function
    End Class

    Public Class BCDocumentType
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public ReadOnly Property AllPropertySets As New BCCollection(Of BCPropertySet)
        Public ReadOnly Property DocumentTemplates As New BCCollection(Of BCDocumentTemplate)
    End Class

    Public Class BCFolderType
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public ReadOnly Property PropertySets As New BCCollection(Of BCPropertySet)
    End Class

    Public Class BCDocRefType
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

    Public Class BCPropertySet
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            PropertyDefs.Added = Sub(d) d.SetName = name
        End Sub

        Public ReadOnly Property PropertyDefs As New BCCollection(Of BCPropertyDef)
    End Class

    Public Class BCPropertyDef
        Inherits BCObject
        Friend SetName As String

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return SetName & "." & Name
            End Get
        End Property
    End Class

    Public Class BCDocumentTemplate
        Inherits BCObject
        Friend ReadOnly Content As Byte()

        Public Sub New(ByVal name As String, ByVal content As String)
            MyBase.New(name)
            Me.Content = Text.Encoding.UTF8.GetBytes(content)
        End Sub
    End Class

    Public Class BCUserRole
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>
    ''' Its Name is the user's.
    ''' </summary>
    Public Class BCUserRoleAssignment
        Inherits BCObject

        Friend Sub New(ByVal user As String, ByVal role As BCUserRole)
            MyBase.New(user)
            UserRole = role
        End Sub

        Public ReadOnly Property UserRole As BCUserRole
    End Class

    ''' <summary>
    ''' The role assignments of a folder.
    ''' </summary>
    Public Class BCEnclosure
        Public Property InheritFromParent As Boolean = True
        Public ReadOnly Property Assignments As New BCCollection(Of BCUserRoleAssignment)

        ''' <summary>
        ''' A new assignment, not yet added.
        ''' </summary>
        Public Function NewAssignment(ByVal user As String, ByVal role As BCUserRole) As BCUserRoleAssignment
            Return New BCUserRoleAssignment(user, role)
        End Function
    End Class

    Public Class BCWorkflowDef
        Inherits BCObject

        Public Sub New(ByVal name As String)
            MyBase.New(name)
            WorkflowStates.Added = Sub(s) s.Def = Me
        End Sub

        Public Property ManagerOption As WorkflowManagerOption
        Public ReadOnly Property WorkflowStates As New BCCollection(Of BCWorkflowState)
        Public ReadOnly Property WorkflowTransitions As New BCCollection(Of BCWorkflowTransition)
    End Class

    Public Class BCWorkflowState
        Inherits BCObject
        Friend Def As BCWorkflowDef

        Public Sub New(ByVal name As String, ByVal kind As WorkflowStateKind)
            MyBase.New(name)
            Type = kind
        End Sub

        Public ReadOnly Property Type As WorkflowStateKind
    End Class

    Public Class BCWorkflowTransition
        Inherits BCObject

        Public Sub New(ByVal name As String, ByVal source As BCWorkflowState, ByVal target As BCWorkflowState)
            MyBase.New(name)
            SourceState = source
            TargetState = target
        End Sub

        Public ReadOnly Property SourceState As BCWorkflowState
        Public ReadOnly Property TargetState As BCWorkflowState
    End Class

    Public Enum WorkflowStateKind
        wskNormal = 0
        wskBegin = 1
        wskEnd = 2
    End Enum

    Public Enum WorkflowManagerOption
        wfManagerNotUsed = 0
    End Enum

End Namespace
