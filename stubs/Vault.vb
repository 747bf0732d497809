' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: vaults, held in memory for the life of the
' process, and sessions on them.
Namespace BlueCieloECM.InnoCielo.Meridian

    Friend Class VaultData
        Private Shared ReadOnly Vaults As New Dictionary(Of String, VaultData)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly MachineName As String
        Public ReadOnly DataStoreName As String
        Public ReadOnly VaultName As String
        Public ReadOnly Environment As New BCEnvironment()
        Public ReadOnly Objects As New Dictionary(Of String, FSData)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Root As FSData
        Public WorkIsolationMode As Boolean
        Public Script As Object

        Private Sub New(ByVal link As BCVaultLink)
            MachineName = If(String.IsNullOrEmpty(link.MachineName), System.Environment.MachineName, link.MachineName)
            DataStoreName = link.DataStoreName
            VaultName = If(link.VaultName, "")
            Root = Add(Nothing, True, "")
        End Sub

        Public Shared Function NewID() As String
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function

        ''' <summary>
        ''' The vault added under the link's data store and vault name; with create it is added first.
        ''' </summary>
        Public Shared Function Open(ByVal link As BCVaultLink, ByVal create As Boolean) As VaultData
            Dim key = link.DataStoreName & "\" & link.VaultName
            SyncLock Vaults
                If create Then
                    If Vaults.ContainsKey(key) Then Throw New InvalidOperationException("A vault " & key & " exists already")
                    Vaults(key) = New VaultData(link)
                End If
                If Not Vaults.ContainsKey(key) Then Throw New ArgumentException("No vault " & key)
                Return Vaults(key)
            End SyncLock
        End Function

        Public Function Add(ByVal parent As FSData, ByVal isFolder As Boolean, ByVal name As String) As FSData
            Dim d As New FSData With {.Vault = Me, .ID = NewID(), .Name = name, .Parent = parent, .IsFolder = isFolder}
            Objects(d.ID) = d
            If parent IsNot Nothing Then parent.Children.Add(d)
            Return d
        End Function

        Public Function Find(ByVal id As String) As FSData
            If id Is Nothing OrElse Not Objects.ContainsKey(id) Then Throw New ArgumentException("No object with ID " & id)
            Return Objects(id)
        End Function

        ''' <summary>
        ''' Removes d and all under it.
        ''' </summary>
        Public Sub Remove(ByVal d As FSData)
            If d.Parent IsNot Nothing Then d.Parent.Children.Remove(d)
            If d.Main IsNot Nothing Then d.Main.Parts.Remove(d)
            For Each x In Under(d).ToList()
                Objects.Remove(x.ID)
            Next
        End Sub

        ''' <summary>
        ''' d and every folder, document and hybrid part below it.
        ''' </summary>
        Public Iterator Function Under(ByVal d As FSData) As IEnumerable(Of FSData)
            Yield d
            For Each c In d.Children.Concat(d.Parts).ToList()
                For Each x In Under(c)
                    Yield x
                Next
            Next
        End Function

        Public Function Documents() As IEnumerable(Of FSData)
            Return Under(Root).Where(Function(x) Not x.IsFolder AndAlso x.Main Is Nothing)
        End Function
    End Class

    Public Class BCVaultLink
        Implements IDisposable

        Public Property MachineName As String = ""
        Public Property DataStoreName As String = ""
        Public Property VaultName As String = ""

        Public Function CreateVault() As BCRepository
            Return New BCRepository(VaultData.Open(Me, False))
        End Function

        ''' <summary>
        ''' Setup: adds an empty vault under the link's names and returns a session on it.
        ''' </summary>
        Public Function AddVault() As BCRepository
            Return New BCRepository(VaultData.Open(Me, True))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A session on a vault. Writes take effect at once, so Commit changes nothing.
    ''' </summary>
    Public Class BCRepository
        Inherits DisposableObject
        Friend ReadOnly Vault As VaultData

        Friend Sub New(ByVal vault As VaultData)
            Me.Vault = vault
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(Vault.VaultName <> "", Vault.VaultName, Vault.DataStoreName)
            End Get
        End Property

        Public ReadOnly Property User As String
            Get
                Return System.Environment.UserName
            End Get
        End Property

        Public ReadOnly Property AMServer As Server.BCServer
            Get
                Return New Server.BCServer(Vault.MachineName)
            End Get
        End Property

        Public Function Path(ByVal includeMachine As Boolean) As String
            Dim p = "\" & Vault.DataStoreName & If(Vault.VaultName = "", "", "\" & Vault.VaultName)
            Return If(includeMachine, "\\" & Vault.MachineName & p, p)
        End Function

        Public ReadOnly Property Root As BCFolder
            Get
                Return Vault.Root.View()
            End Get
        End Property

        Public ReadOnly Property Environment As BCEnvironment
            Get
                Return Vault.Environment
            End Get
        End Property

        ''' <summary>
        ''' Set up per vault.
        ''' </summary>
        Public Property WorkIsolationMode As Boolean
            Get
                Return Vault.WorkIsolationMode
            End Get
            Set(ByVal value As Boolean)
                Vault.WorkIsolationMode = value
            End Set
        End Property

        ''' <summary>
        ''' Setup: the object that plays the vault's VBScript; its public functions are the script's.
        ''' </summary>
        Public Property VaultScript As Object
            Get
                Return Vault.Script
            End Get
            Set(ByVal value As Object)
                Vault.Script = value
            End Set
        End Property

        Public ReadOnly Property IsRevoked As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub Commit()
        End Sub

        Public Function GetFSObject(ByVal id As String) As BCFSObject
            If String.IsNullOrEmpty(id) Then Return Nothing
            Return Vault.Find(id).View()
        End Function

        Public Function FSObjectExists(ByVal id As String) As Boolean
            Return id IsNot Nothing AndAlso Vault.Objects.ContainsKey(id)
        End Function

        ''' <summary>
        ''' A path from the vault root, also with the Path(True) prefix; "" where nothing is.
        ''' </summary>
        Public Function PathToID(ByVal fullPath As String) As String
            If fullPath.StartsWith(Path(True), StringComparison.OrdinalIgnoreCase) Then fullPath = fullPath.Substring(Path(True).Length)
            Dim current = Vault.Root
            For Each part In fullPath.Split("\"c).Where(Function(s) s <> "")
                current = current.Children.Concat(current.Parts).FirstOrDefault(Function(c) String.Equals(c.Name, part, StringComparison.OrdinalIgnoreCase))
                If current Is Nothing Then Return ""
            Next
            Return current.ID
        End Function

        Public Function ConvertToHybrid(ByVal doc As BCDocument) As BCHybridMainDocument
            Return If(TryCast(doc, BCHybridMainDocument), New BCHybridMainDocument(doc.Data))
        End Function

        Public Function NewSearchQuery() As BCSearchQuery
            Return New BCSearchQuery()
        End Function

        ''' <summary>
        ''' The documents that pass the query; rows carry the values of propertyDefs from column 4.
        ''' </summary>
        Public Function ExecuteQuery(ByVal query As BCSearchQuery, Optional ByVal propertyDefs As IEnumerable(Of BCPropertyDef) = Nothing) As BCReadOnlyCollection(Of BCDocument)
            Dim found = Vault.Documents().Where(AddressOf query.Matches).Select(Function(d) DirectCast(d.View(), BCDocument))
            Return New BCReadOnlyCollection(Of BCDocument)(found) With {.Columns = propertyDefs}
        End Function

        ''' <summary>
        ''' A values array of Nothing, or a value of Nothing, clears the named property.
        ''' </summary>
        Public Sub SavePropertyValues(ByVal obj As BCFSObject, ByVal names As String(), ByVal values As Object(), Optional ByVal flags As PropertyDefFlags = Nothing)
            For i = 0 To UBound(names)
                If values Is Nothing OrElse values(i) Is Nothing Then
                    obj.Data.Props.Remove(names(i))
                Else
                    obj.Data.Props(names(i)) = values(i)
                End If
            Next
        End Sub

        Public Function LoadPropertyValues(ByVal obj As BCFSObject, ByVal names As String(), ByVal flags As PropertyDefFlags) As Object()
            Return names.Select(Function(n) obj.Data.Value(n)).ToArray()
        End Function

        ''' <summary>
        ''' True when no folder or document of the vault holds the value, compared as text ignoring case.
        ''' </summary>
        Public Function IsUniqueValue(ByVal fullName As String, ByVal value As Object) As Boolean
            Return Not Vault.Under(Vault.Root).Any(Function(d) d.Value(fullName) IsNot Nothing AndAlso String.Equals(CStr(d.Value(fullName)), CStr(value), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
