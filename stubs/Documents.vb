' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: folders, documents, references, hybrid
' parts, versions and workflow.
Namespace BlueCieloECM.InnoCielo.Meridian

    ''' <summary>
    ''' The stored record of a folder, document, hybrid part or version; the objects handed out are
    ''' views on it.
    ''' </summary>
    Friend Class FSData
        Private Shared ReadOnly Cycle As Integer() = {1, 2, 8, 16, 32, 64, 256}
        Public Vault As VaultData
        Public ID As String
        Public Name As String
        Public Parent As FSData
        Public IsFolder As Boolean
        Public ReadOnly Children As New List(Of FSData)
        Public Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public FolderType As BCFolderType
        Public ReadOnly Enclosure As New BCEnclosure()
        Public Content As Byte() = {}
        Public DocType As BCDocumentType
        Public ReadOnly Refs As New BCCollection(Of BCDocRef)
        Public ReadOnly Parts As New List(Of FSData)
        Public Main As FSData
        Public ReadOnly Versions As New List(Of FSData)
        Public VersionID As String
        Public VersionPath As String
        Public Flag As Integer = 1
        Public WfDef As BCWorkflowDef
        Public WfState As BCWorkflowState
        Public Draft As Boolean
        Public Lock As Client.LockKind
        Public ToDo As Object
        Public Managers As Object

        Public Function Value(ByVal fullName As String) As Object
            Dim found As Object = Nothing
            Props.TryGetValue(fullName, found)
            Return found
        End Function

        Public Function View() As BCFSObject
            If IsFolder Then Return New BCFolder(Me)
            If Main IsNot Nothing Then Return New BCHybridPartDocument(Me)
            If Parts.Count > 0 Then Return New BCHybridMainDocument(Me)
            Return New BCDocument(Me)
        End Function

        Public Function GetPath() As String
            If VersionPath IsNot Nothing Then Return VersionPath
            If Main IsNot Nothing Then Return Main.GetPath() & "\" & Name
            If Parent Is Nothing Then Return "\"
            Return Parent.GetPath().TrimEnd("\"c) & "\" & Name
        End Function

        Public ReadOnly Property UnderRevision As Boolean
            Get
                If Draft Then Return True
                If WfState IsNot Nothing Then Return WfState.Type = WorkflowStateKind.wskNormal
                Return Flag <> 1
            End Get
        End Property

        Public Function NextFlag() As Integer
            Return Cycle((Array.IndexOf(Cycle, Flag) + 1) Mod Cycle.Length)
        End Function

        ''' <summary>
        ''' A copy of the name, type, properties and content, as a version with an ID of its own.
        ''' </summary>
        Public Function Snapshot() As FSData
            Dim id = VaultData.NewID()
            Return New FSData With {.Vault = Vault, .ID = id, .VersionID = id, .Name = Name, .DocType = DocType, .Content = Content,
                .Props = New Dictionary(Of String, Object)(Props, StringComparer.OrdinalIgnoreCase), .VersionPath = GetPath() & ";" & (Versions.Count + 1)}
        End Function

        ''' <summary>
        ''' While the document is not under revision, its latest version is the document as it stands.
        ''' </summary>
        Public Sub SyncLatest()
            If Versions.Count = 0 Then
                Versions.Add(Snapshot())
            ElseIf Not UnderRevision Then
                Dim latest = Versions(Versions.Count - 1)
                latest.Name = Name
                latest.DocType = DocType
                latest.Content = Content
                latest.Props = New Dictionary(Of String, Object)(Props, StringComparer.OrdinalIgnoreCase)
            End If
        End Sub

        ''' <summary>
        ''' Every change of state comes here: a revision that reaches a released or end state adds a
        ''' version.
        ''' </summary>
        Public Sub Move(ByVal change As Action)
            Dim was = UnderRevision
            SyncLatest()
            change()
            If was AndAlso Not UnderRevision AndAlso (WfState Is Nothing OrElse WfState.Type = WorkflowStateKind.wskEnd) Then
                Versions.Add(Snapshot())
            End If
        End Sub

        ''' <summary>
        ''' Back to released, with the latest version's content and properties.
        ''' </summary>
        Public Sub Revoke()
            SyncLatest()
            Dim latest = Versions(Versions.Count - 1)
            Flag = 1
            WfDef = Nothing
            WfState = Nothing
            Draft = False
            Content = latest.Content
            Props = New Dictionary(Of String, Object)(latest.Props, StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Class BCFSObject
        Inherits BCObject
        Friend ReadOnly Data As FSData

        Friend Sub New(ByVal data As FSData)
            Me.Data = data
        End Sub

        Public Overrides ReadOnly Property ID As String
            Get
                Return Data.ID
            End Get
        End Property

        Public Overrides Property DisplayName As String
            Get
                Return Data.Name
            End Get
            Set(ByVal value As String)
                ' Paths must lead to one object, so a name that another element of the folder holds is refused.
                If Data.Parent IsNot Nothing AndAlso Data.Parent.Children.Any(Function(c) c IsNot Data AndAlso String.Equals(c.Name, value, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidOperationException("The folder already holds an element named " & value)
                End If
                Data.Name = value
            End Set
        End Property

        Public Overrides ReadOnly Property Path As String
            Get
                Return Data.GetPath()
            End Get
        End Property

        Public ReadOnly Property ParentFolder As BCFolder
            Get
                Return If(Data.Parent Is Nothing, Nothing, Data.Parent.View())
            End Get
        End Property

        ''' <summary>
        ''' False for a folder that still holds elements.
        ''' </summary>
        Public ReadOnly Property CanDelete As Boolean
            Get
                Return Data.Children.Count = 0
            End Get
        End Property
    End Class

    Public Class BCFolder
        Inherits BCFSObject

        Friend Sub New(ByVal data As FSData)
            MyBase.New(data)
        End Sub

        Public Function NewFolder() As BCFolder
            Return Data.Vault.Add(Data, True, "New Folder").View()
        End Function

        Public Function Elements(ByVal kind As FSObjectKind) As BCCollection(Of BCFSObject)
            Dim wanted = Data.Children.Where(Function(c) ((kind And FSObjectKind.fsoFolder) <> 0 AndAlso c.IsFolder) OrElse ((kind And FSObjectKind.fsoDocument) <> 0 AndAlso Not c.IsFolder))
            Return New BCCollection(Of BCFSObject)(wanted.Select(Function(c) c.View()))
        End Function

        Public Sub DeleteFSObjectWithID(ByVal id As String)
            Data.Vault.Remove(Data.Vault.Find(id))
        End Sub

        Public Property FolderType As BCFolderType
            Get
                Return Data.FolderType
            End Get
            Set(ByVal value As BCFolderType)
                Data.FolderType = value
            End Set
        End Property

        Public ReadOnly Property Enclosure As BCEnclosure
            Get
                Return Data.Enclosure
            End Get
        End Property
    End Class

    Public Class BCDocRef
        Inherits BCObject
        Friend ReadOnly Dest As FSData
        Friend ReadOnly RefType As BCDocRefType

        Friend Sub New(ByVal dest As FSData, ByVal refType As BCDocRefType)
            Me.Dest = dest
            Me.RefType = refType
        End Sub

        Public ReadOnly Property Destination As BCDocument
            Get
                Return Dest.View()
            End Get
        End Property
    End Class

    Public Class BCDocument
        Inherits BCFSObject

        Friend Sub New(ByVal data As FSData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Repository As BCRepository
            Get
                Return New BCRepository(Data.Vault)
            End Get
        End Property

        Public Property DocumentType As BCDocumentType
            Get
                Return Data.DocType
            End Get
            Set(ByVal value As BCDocumentType)
                Data.DocType = value
            End Set
        End Property

        Public ReadOnly Property Versionable As BCVersionable
            Get
                Return New BCVersionable(Data)
            End Get
        End Property

        Public ReadOnly Property Workflow As BCDocumentWorkflow
            Get
                Return New BCDocumentWorkflow(Data)
            End Get
        End Property

        Public Function OutgoingDocuments(ByVal refType As BCDocRefType) As BCReadOnlyCollection(Of BCDocument)
            Return Documents(OutgoingDocRefs(refType).Select(Function(r) r.Dest))
        End Function

        Public Sub NewDocRef(ByVal destId As String, ByVal refType As BCDocRefType)
            Data.Refs.Add(New BCDocRef(Data.Vault.Find(destId), refType))
        End Sub

        ''' <summary>
        ''' Without a type, the stored references themselves, so that Remove takes effect.
        ''' </summary>
        Public Function OutgoingDocRefs(Optional ByVal refType As BCDocRefType = Nothing, Optional ByVal flag As Boolean = False) As BCCollection(Of BCDocRef)
            If refType Is Nothing Then Return Data.Refs
            Return New BCCollection(Of BCDocRef)(Data.Refs.Where(Function(r) r.RefType Is refType))
        End Function

        Public Function GetReferencedDocuments(ByVal refType As BCDocRefType, ByVal flag As Boolean, ByVal incoming As Boolean) As BCReadOnlyCollection(Of BCDocument)
            If Not incoming Then Return OutgoingDocuments(refType)
            Return Documents(Data.Vault.Documents().Where(Function(d) d.Refs.Any(Function(r) r.RefType Is refType AndAlso r.Dest Is Data)))
        End Function

        Private Shared Function Documents(ByVal records As IEnumerable(Of FSData)) As BCReadOnlyCollection(Of BCDocument)
            Return New BCReadOnlyCollection(Of BCDocument)(records.Select(Function(d) DirectCast(d.View(), BCDocument)))
        End Function
    End Class

    Public Class BCHybridMainDocument
        Inherits BCDocument

        Friend Sub New(ByVal data As FSData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property HybridParts As BCCollection(Of BCHybridPartDocument)
            Get
                Return New BCCollection(Of BCHybridPartDocument)(Data.Parts.Select(Function(p) DirectCast(p.View(), BCHybridPartDocument)))
            End Get
        End Property

        Public Function NewHybridPart(ByVal name As String) As BCHybridPartDocument
            Dim part = Data.Vault.Add(Nothing, False, name)
            part.Main = Data
            Data.Parts.Add(part)
            Return part.View()
        End Function

        ''' <summary>
        ''' The part becomes a document of its own in the main document's folder.
        ''' </summary>
        Public Function DetachHybridPart(ByVal partId As String) As BCDocument
            Dim part = Data.Parts.First(Function(p) String.Equals(p.ID, partId, StringComparison.OrdinalIgnoreCase))
            Data.Parts.Remove(part)
            part.Main = Nothing
            part.Parent = Data.Parent
            Data.Parent.Children.Add(part)
            Return part.View()
        End Function
    End Class

    Public Class BCHybridPartDocument
        Inherits BCDocument

        Friend Sub New(ByVal data As FSData)
            MyBase.New(data)
        End Sub
    End Class

    Public Class BCVersionable
        Private ReadOnly Data As FSData

        Friend Sub New(ByVal data As FSData)
            Me.Data = data
        End Sub

        Public ReadOnly Property IsUnderRevisionByAnyone As Boolean
            Get
                Return Data.UnderRevision
            End Get
        End Property

        Public Sub BeginDraftVersion(ByVal comment As String)
            Data.Move(Sub() Data.Draft = True)
        End Sub

        ''' <summary>
        ''' The draft ends and becomes a version.
        ''' </summary>
        Public Sub EndDraftVersion(ByVal flag As Integer, Optional ByVal comment As String = "")
            Data.Move(Sub() Data.Draft = False)
        End Sub

        Public ReadOnly Property VersionCount As Integer
            Get
                Data.SyncLatest()
                Return Data.Versions.Count
            End Get
        End Property

        ''' <summary>
        ''' key is an Integer index or a String VersionID.
        ''' </summary>
        Public ReadOnly Property Versions(ByVal key As Object) As BCDocument
            Get
                Data.SyncLatest()
                If TypeOf key Is String Then
                    Return Data.Versions.First(Function(v) String.Equals(v.VersionID, CStr(key), StringComparison.OrdinalIgnoreCase)).View()
                End If
                Return Data.Versions(CInt(key)).View()
            End Get
        End Property

        Public ReadOnly Property VersionID As String
            Get
                If Data.VersionID IsNot Nothing Then Return Data.VersionID
                Data.SyncLatest()
                Return Data.Versions(Data.Versions.Count - 1).VersionID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The standard workflow cycles 1 (released) -> 2 -> 8 -> 16 -> 32 -> 64 -> 256 -> 1; a
    ''' configurable workflow is a WorkflowDef and one of its states.
    ''' </summary>
    Public Class BCDocumentWorkflow
        Private ReadOnly Data As FSData

        Friend Sub New(ByVal data As FSData)
            Me.Data = data
        End Sub

        Public ReadOnly Property PossibleNextStates As DocumentWorkflowFlags
            Get
                Return CType(Data.NextFlag(), DocumentWorkflowFlags)
            End Get
        End Property

        ''' <summary>
        ''' The current flag, plus 4096 while the document is in a configurable workflow.
        ''' </summary>
        Public ReadOnly Property Status As DocumentWorkflowFlags
            Get
                Return CType(Data.Flag Or If(Data.WfDef Is Nothing, 0, 4096), DocumentWorkflowFlags)
            End Get
        End Property

        Public ReadOnly Property WorkflowDef As BCWorkflowDef
            Get
                Return Data.WfDef
            End Get
        End Property

        Public ReadOnly Property WorkflowState As BCWorkflowState
            Get
                Return Data.WfState
            End Get
        End Property

        ''' <summary>
        ''' The to-do persons and managers handed with the last move.
        ''' </summary>
        Public ReadOnly Property ToDoPersons As Object
            Get
                Return Data.ToDo
            End Get
        End Property

        Public ReadOnly Property Managers As Object
            Get
                Return Data.Managers
            End Get
        End Property

        Public Sub ChangeState(ByVal flag As DocumentWorkflowFlags, ByVal comment As String, Optional ByVal user As String = "")
            If CInt(flag) <> Data.NextFlag() Then Throw New InvalidOperationException("State " & CInt(flag) & " cannot follow state " & Data.Flag)
            Data.Move(Sub() Data.Flag = CInt(flag))
        End Sub

        Public Sub Migrate(ByVal def As BCWorkflowDef, ByVal state As BCWorkflowState, ByVal comment As String)
            MoveTo(state, Nothing, Nothing, def)
        End Sub

        Public Sub RerouteToState(ByVal state As BCWorkflowState, Optional ByVal comment As String = "", Optional ByVal toDo As Object = Nothing)
            MoveTo(state, toDo, Data.Managers)
        End Sub

        Public Sub ExecuteTransition(ByVal transition As BCWorkflowTransition, Optional ByVal comment As String = "", Optional ByVal toDo As Object = Nothing, Optional ByVal managers As Object = Nothing)
            MoveTo(transition.TargetState, toDo, managers)
        End Sub

        ''' <summary>
        ''' Back to the begin state of the document's workflow.
        ''' </summary>
        Public Sub RevokeWorkflow(ByVal comment As String)
            MoveTo(Data.WfDef.WorkflowStates.First(Function(s) s.Type = WorkflowStateKind.wskBegin), Data.ToDo, Data.Managers)
        End Sub

        Public Sub Revoke()
            Data.Revoke()
        End Sub

        Private Sub MoveTo(ByVal state As BCWorkflowState, ByVal toDo As Object, ByVal managers As Object, Optional ByVal def As BCWorkflowDef = Nothing)
            Data.ToDo = toDo
            Data.Managers = managers
            Data.Move(Sub()
                          Data.WfDef = If(def, state.Def)
                          Data.WfState = state
                      End Sub)
        End Sub
    End Class

    Public Enum DocumentWorkflowFlags
        dwfReleased = 1
    End Enum

End Namespace
