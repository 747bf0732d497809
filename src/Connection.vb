Imports BlueCieloECM.InnoCielo
Imports BlueCieloECM.InnoCielo.Meridian
Imports BlueCieloECM.InnoCielo.Meridian.Client
Imports BlueCieloECM.InnoCielo.Meridian.Server

' Respect struct types before calling AMCreateConnection to avoid following error:
' "Type 'ICMeridianAPI.Connection' has no default member."

''' <summary>
''' COM-visible with a fixed GUID and ProgId so that scripts can create it by name. The AutoDual
''' class interface exposes every public member, so changing the GUID, the ProgId, or the order and
''' signatures of public members affects clients already bound to it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("37f3a136-7f12-4963-baf1-941bbcfc396d")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
<System.Runtime.InteropServices.ProgId("ICMeridianAPI.Connection")>
Public Class Connection
    Inherits Server.BCScriptCallableObject
    Implements BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMImportHost2, BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMClientApp

    'copied from .Net barcode project including constructor
    'raised with syntax example '\\{machine}\{vault}' or '\\{machine}\{datastore}\{vault}' or '{vault}'
    Private Function GetRepositoryFromAddress(ByVal vaultaddress As String) As BCRepository
        Try

            ' Split keeps empty entries. "\\vmdemo\myvault" gives {"", "", "vmdemo", "myvault"}
            ' with upper bound 3, "\\m\ds\v" gives five entries with upper bound 4, and a name
            ' with no backslash gives one entry.
            Dim addr() As String = Split(vaultaddress, "\", -1)

            Using vaultLink As New BCVaultLink()
                ' A single entry is a bare name, which is set as the data store name with no
                ' machine.
                If UBound(addr) = 0 Then
                    vaultLink.DataStoreName = addr(0)
                Else
                    ' With five entries, VaultName comes from the last segment and the data store
                    ' from the fourth. With four entries, the fourth segment becomes the data
                    ' store and VaultName stays empty, so "\\vmdemo\myvault" gives machine
                    ' "vmdemo" and data store "myvault".
                    If UBound(addr) = 4 Then
                        vaultLink.VaultName = addr(4)
                    Else
                        vaultLink.VaultName = "" 'may to be set?
                    End If
                    vaultLink.DataStoreName = addr(3)
                    vaultLink.MachineName = addr(2)
                End If
                ' The link is disposed when the Using block ends; only the repository it created
                ' is handed back.
                Return vaultLink.CreateVault()
            End Using
        Catch ex As Exception
            ' Any other entry count makes the indexing above throw. That error, and any failure of
            ' CreateVault, surfaces here as one ApplicationException that carries the original as
            ' its inner exception.
            Throw New ApplicationException("Invalid vault address or vault not found, use syntax '\\{machine}\{vault}' or '\\{machine}\{datastore}\{vault}' or '{vault}', eg. \\vmdemo\myvault :", ex)
        End Try
    End Function

    ''' <summary>
    ''' An empty identifier returns the shared Repository and throws if it is Nothing. Any other
    ''' value opens a new repository from the address.
    ''' </summary>
    Private Function GetRepository(ByVal vaultidentifier As String) As BCRepository
        If String.IsNullOrEmpty(vaultidentifier) Then
            GetRepository = Repository
            If Repository Is Nothing Then _
                Throw New ApplicationException("repository is nothing, provide vaultid or use AMCreateObject")
        Else
            GetRepository = GetRepositoryFromAddress(vaultidentifier)
        End If
    End Function

    ''' <summary>
    ''' Passes True only for a repository opened here from an address, and False for the shared
    ''' Repository. Every public method wraps its work in a Using on this holder.
    ''' </summary>
    Private Function GetRepositoryHolder(ByVal vaultidentifier As String) As RepositoryHolder
        If String.IsNullOrEmpty(vaultidentifier) Then
            If Repository Is Nothing Then _
                Throw New ApplicationException("repository is nothing, provide vaultid or use AMCreateObject")
            GetRepositoryHolder = New RepositoryHolder(Repository, False)
        Else
            GetRepositoryHolder = New RepositoryHolder(GetRepositoryFromAddress(vaultidentifier), True)
        End If
    End Function

    ''' <summary>
    ''' Commits and then disposes only a repository opened from an identifier. With an empty
    ''' identifier the shared Repository is left open and uncommitted here.
    ''' </summary>
    Private Sub CloseRepository(ByVal vaultidentifier As String, ByVal dr As BCRepository)
        If Not String.IsNullOrEmpty(vaultidentifier) Then
            Try
                dr.Commit()
            Finally
                dr.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts editing. In work isolation mode, or when quickchange is set, a draft version is
    ''' begun. Otherwise the workflow is moved with flags 2, 8 and 16 in that order, and
    ''' PossibleNextStates is read again before each step because each change alters what may
    ''' follow.
    ''' </summary>
    Private Function CreateWorkingCopy(ByVal hwnd As Long, ByVal doc As BCDocument, Optional ByVal comment As String = "", Optional ByVal quickchange As Boolean = False) As Boolean
        Dim dr As BCRepository = doc.Repository
        'Construct File Comment
        If dr.WorkIsolationMode Or quickchange Then
            doc.Versionable.BeginDraftVersion(comment)
        Else
            With doc.Workflow
                If (CInt(.PossibleNextStates) And 2) = 2 Then
                    .ChangeState(CType(2, DocumentWorkflowFlags), comment, dr.User)
                End If
                If (CInt(.PossibleNextStates) And 8) = 8 Then
                    .ChangeState(CType(8, DocumentWorkflowFlags), comment, dr.User)
                End If
                If (CInt(.PossibleNextStates) And 16) = 16 Then
                    .ChangeState(CType(16, DocumentWorkflowFlags), comment, dr.User)
                End If
            End With
        End If
        ' Exceptions from the calls above are not caught and reach the caller; this value only
        ' reflects the Err object.
        CreateWorkingCopy = (Err.Number = 0)
    End Function

    ''' <summary>
    ''' Ends editing. In work isolation mode the draft version is closed. Otherwise, with bit 4096
    ''' of the status set, the first transition whose target state is an end state is run. Without
    ''' that bit, flags 32, 64, 256 and 1 are tried in that order, each checked afresh.
    ''' </summary>
    Private Function SubmitWorkingCopy(ByVal hwnd As Long, ByVal doc As BCDocument, Optional ByVal comment As String = "") As Boolean
        If doc.Repository.WorkIsolationMode Then
            doc.Versionable.EndDraftVersion(0, comment)
            SubmitWorkingCopy = (Err.Number = 0)
        Else
            With doc.Workflow
                'Construct File Comment
                If (CInt(.Status) And 4096) <> 0 Then
                    ' we can leave the currently endstate
                    With doc.Workflow
                        ' Collection order decides which transition is used when several qualify.
                        ' If none qualifies, the result is taken from the Err object below.
                        For Each trans As BCWorkflowTransition In .WorkflowDef.WorkflowTransitions
                            If trans.TargetState.Type = WorkflowStateKind.wskEnd Then
                                ' Rerouting to the source state first puts the document where the
                                ' transition starts, so the transition can be executed from any
                                ' current state.
                                .RerouteToState(trans.SourceState)
                                .ExecuteTransition(trans)
                                Return True
                            End If
                        Next
                    End With
                Else
                    If (CInt(.PossibleNextStates) And 32) = 32 Then
                        .ChangeState(CType(32, DocumentWorkflowFlags), comment)
                    End If
                    If (CInt(.PossibleNextStates) And 64) = 64 Then
                        .ChangeState(CType(64, DocumentWorkflowFlags), comment)
                    End If
                    If (CInt(.PossibleNextStates) And 256) = 256 Then
                        .ChangeState(CType(256, DocumentWorkflowFlags), comment)
                    End If
                    If (CInt(.PossibleNextStates) And 1) = 1 Then
                        .ChangeState(CType(1, DocumentWorkflowFlags), comment)
                    End If
                End If
                SubmitWorkingCopy = (Err.Number = 0)
            End With
        End If
    End Function

    Public Sub AddHybridPart(ByVal vaultidentifier As String, ByVal docid As String, ByVal Name As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                rd.Repository.ConvertToHybrid(doc).NewHybridPart(Name)
            End Using
        End Using
    End Sub

    Public Sub ChangeDocumentType(ByVal vaultidentifier As String, ByVal docid As String, ByVal dtname As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                doc.DocumentType = rd.Repository.Environment.DocumentTypes(dtname)
            End Using
        End Using
    End Sub

    Public Sub ChangeFolderType(ByVal vaultidentifier As String, ByVal folderid As String, ByVal ftname As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(folderid)
                fld.FolderType = rd.Repository.Environment.FolderTypes(ftname)
            End Using
        End Using
    End Sub

    Public Sub CheckoutDocument(ByVal vaultidentifier As String, ByVal docid As String, Optional ByVal comment As String = "", Optional ByVal quickchange As Boolean = False)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                CreateWorkingCopy(0, doc, comment, quickchange)
            End Using
        End Using
    End Sub

    Public Sub CheckinDocument(ByVal vaultidentifier As String, ByVal docid As String, Optional ByVal comment As String = "")
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                SubmitWorkingCopy(0, doc, comment)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Imports a file into documentpath, creating any missing folders, and returns the new
    ''' document's ID. documentpath follows the CreatePath rule and must start with "\".
    ''' </summary>
    Public Function CreateNewDocument(ByVal vaultidentifier As String, ByVal documentpath As String, ByVal filename As String, Optional ByVal doctypename As String = "", Optional ByVal sourcefilefullpath As String = "", Optional ByVal properties As Object = Nothing, Optional ByVal values As Object = Nothing) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = CreatePath(rd.Repository, documentpath)

                Using svp As New BCServiceProvider(rd.Repository)
                    ' This object is registered as client app and import host, so the folder UI's
                    ' host calls reach the stub members of this class.
                    svp(GetType(BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMClientApp).GUID) = Me
                    svp(GetType(BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMImportHost).GUID) = Me

                    Using fui As New BCFolderUI(fld, svp)
                        If doctypename <> "" Then
                            'If doc type specified, then load it
                            Dim selectedType As BCDocumentType = rd.Repository.Environment.DocumentTypes(doctypename)
                        End If
                        'pros 8448 -perform import agains script node: PerformCheckIn, otherwise import will fail
                        'User might already by a created revision, no need to check out
                        fui.SetOptions(ItemOptionFlags.OPTION_PERFORMCHECKIN)
                        Using doc As BCDocument = fui.NewDocument(Nothing, filename, doctypename, "", sourcefilefullpath)
                            CreateNewDocument = doc.ID
                            'update new document and folder properties
                            If properties IsNot Nothing Then
                                'update or insert properties
                                Dim bstrPropertyNames() As String = ConvertToStringArray(properties)
                                ' Names and values are paired by index. A scalar for each
                                ' gives one pair, and if values is omitted, Nothing is passed
                                ' as the values array.
                                Dim bstrValues() As Object = ConvertToVariantArray(values)
                                'now call SavePropertyValues
                                rd.Repository.SavePropertyValues(doc, bstrPropertyNames, bstrValues)
                            End If
                        End Using

                    End Using

                    ' The registrations are cleared after the folder UI is disposed and before the
                    ' provider is.
                    svp(GetType(BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMImportHost).GUID) = Nothing
                    svp(GetType(BlueCieloECM.InnoCielo.Interop.AMEdmUI.IAMClientApp).GUID) = Nothing

                End Using

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Existing folders on the path are reused, so calling twice with the same path returns the
    ''' same ID and saves the properties again.
    ''' </summary>
    Public Function CreateNewFolder(ByVal vaultidentifier As String, ByVal folderpath As String, Optional ByVal properties As Object = Nothing, Optional ByVal values As Object = Nothing) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = CreatePath(rd.Repository, folderpath)
                'update new document and folder properties
                If properties IsNot Nothing Then
                    'update or insert properties
                    Dim bstrPropertyNames() As String = ConvertToStringArray(properties)
                    Dim bstrValues() As Object = ConvertToVariantArray(values)
                    'now call SavePropertyValues
                    rd.Repository.SavePropertyValues(fld, bstrPropertyNames, bstrValues)
                End If
                CreateNewFolder = fld.ID
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Adds a reference of the named type from source to destination unless one to the same
    ''' destination already exists, so repeated calls create it only once.
    ''' </summary>
    Public Sub CreateReference(ByVal vaultidentifier As String, ByVal sourcedocid As String, ByVal destdocid As String, ByVal reftypename As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using srcdoc As BCDocument = rd.Repository.GetFSObject(sourcedocid)
                Using drt As BCDocRefType = rd.Repository.Environment.DocRefTypes(reftypename)
                    Using dstdoc As BCDocument = rd.Repository.GetFSObject(destdocid)
                        ' Replaces the caller's identifier with the object's own ID so that the
                        ' duplicate check and the new reference use the same form.
                        destdocid = dstdoc.ID
                    End Using
                    Using references = srcdoc.OutgoingDocuments(drt)
                        If references.Count = 0 Then
                            srcdoc.NewDocRef(destdocid, drt)
                        Else
                            If references.IndexOf(destdocid) < 0 Then
                                srcdoc.NewDocRef(destdocid, drt)
                            End If
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Also used for folders. A document under revision by anyone has its checkout undone first,
    ''' through a second holder opened with the same identifier. If CanDelete is then False, nothing
    ''' is deleted and no error is raised.
    ''' </summary>
    Public Sub DeleteDocument(ByVal vaultidentifier As String, ByVal docid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fb As BCFSObject = rd.Repository.GetFSObject(docid)
                Dim bw As BCDocument = TryCast(fb, BCDocument)
                If bw IsNot Nothing Then
                    'For a versioned document: if the document is under revision by anyone, then revoke checkout
                    If bw.Versionable.IsUnderRevisionByAnyone Then UndoCheckoutDocument(vaultidentifier, docid)
                End If
                If fb.CanDelete Then
                    fb.ParentFolder.DeleteFSObjectWithID((fb.ID))
                End If
            End Using
        End Using
    End Sub

    Public Sub DeleteFolder(ByVal vaultidentifier As String, ByVal folderid As String)
        DeleteDocument(vaultidentifier, folderid)
    End Sub

    Public Sub DeleteReference(ByVal vaultidentifier As String, ByVal sourcedocid As String, ByVal destdocid As String, ByVal reftype As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using srcdoc As BCDocument = rd.Repository.GetFSObject(sourcedocid)
                Using drt As BCDocRefType = rd.Repository.Environment.DocRefTypes(reftype)
                    ' Matching ignores case and stops at the first reference to destdocid. When
                    ' none matches, nothing is removed.
                    For Each dr In srcdoc.OutgoingDocRefs(drt, False)
                        If String.Compare(dr.Destination.ID, destdocid, True) = 0 Then
                            srcdoc.OutgoingDocRefs.Remove(dr.ID)
                            ' Leaving the loop right after Remove means the enumerated collection
                            ' is not read again after it changes.
                            Exit For
                            'Commit automatically
                        End If
                    Next
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns "" when the document has no hybrid parts. Otherwise returns the ID of the document
    ''' the named part becomes.
    ''' </summary>
    Public Function DetachHybridPart(ByVal vaultidentifier As String, ByVal docid As String, ByVal partname As String) As String
        DetachHybridPart = ""
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Dim mainDoc As BCHybridMainDocument = rd.Repository.ConvertToHybrid(doc)
                If Not (mainDoc.HybridParts Is Nothing) AndAlso mainDoc.HybridParts.Count > 0 Then
                    Dim oldpartid As String = mainDoc.HybridParts(partname).ID
                    'New part is converted to a document. The writing reference goes to this extracted document.
                    Using oldPart As BCDocument = mainDoc.DetachHybridPart(oldpartid)
                        DetachHybridPart = oldPart.ID
                    End Using
                End If
            End Using
        End Using
    End Function

    Public Function DocumentExists(ByVal vaultidentifier As String, ByVal docid As String) As Boolean
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            ' Checked first so that a missing ID gives False without calling GetFSObject. The type
            ' test then makes a folder ID give False as well.
            DocumentExists = rd.Repository.FSObjectExists(docid)
            If DocumentExists Then
                Using fb As BCFSObject = rd.Repository.GetFSObject(docid)
                    DocumentExists = TypeOf (fb) Is BCDocument
                End Using
            End If
        End Using
    End Function

    Public Function FolderExists(ByVal vaultidentifier As String, ByVal folderid As String) As Boolean
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            ' Same pattern as DocumentExists, so a document ID gives False.
            FolderExists = rd.Repository.FSObjectExists(folderid)
            If FolderExists Then
                Using fb As BCFSObject = rd.Repository.GetFSObject(folderid)
                    FolderExists = TypeOf (fb) Is BCFolder
                End Using
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns the display names of the hybrid parts, or Nothing when HybridParts is Nothing or
    ''' empty, so script callers get Nothing instead of an empty array.
    ''' </summary>
    Private Function EnumHybrids(ByVal doc As BCDocument) As Object
        'With hybrid doc, this function returns the list of hybrid parts
        Dim mainDoc As BCHybridMainDocument = doc.Repository.ConvertToHybrid(doc)
        If Not (mainDoc.HybridParts Is Nothing) Then
            If mainDoc.HybridParts.Count > 0 Then
                Dim bstrHybrids(0 To mainDoc.HybridParts.Count - 1) As Object
                Dim hb As BCHybridPartDocument
                Dim i As Integer = 0
                For Each hb In mainDoc.HybridParts
                    bstrHybrids(i) = hb.DisplayName
                    i = i + 1
                Next
                EnumHybrids = ConvertToVariantArray(bstrHybrids)
            Else
                EnumHybrids = Nothing
            End If
        Else
            EnumHybrids = Nothing
        End If
    End Function

    Public Function EnumHybridParts(ByVal vaultidentifier As String, ByVal docid As String) As Object
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Return EnumHybrids(doc)
            End Using
        End Using
    End Function

    'To speedup query initial values can be passed to limit number of returned documents:
    'F1 documentation does not describe the parameters types correctly to code in VBS
    Public Function FindDocuments(ByVal vaultidentifier As String, Optional ByVal Wildcard As String = "*.*", Optional ByVal documenttypenames As Object = Nothing, Optional ByVal properties As Object = Nothing, Optional ByVal criterias As Object = Nothing, Optional ByVal values As Object = Nothing) As Object
        Dim currentDoctypes() As Object = ConvertToVariantArray(documenttypenames)
        Dim propertyNames() As String = ConvertToStringArray(properties)
        Dim vCriteria() As Object = ConvertToVariantArray(criterias)
        Dim vValues() As Object = ConvertToVariantArray(values)
        ' Property filters are all or nothing: properties, criteria and values must all be Nothing
        ' or all be given with equal upper bounds. Scalars count as one-element arrays, so
        ' "Custom.Title", "EQ", "X" is accepted, while two properties with one value raises.
        If Not (propertyNames Is Nothing And vCriteria Is Nothing And vValues Is Nothing) Then

            If propertyNames Is Nothing Or vCriteria Is Nothing Or vValues Is Nothing Then
                ' Err.Raise throws here, so mismatched input never reaches the query.
                Err.Raise(-1, , "The arrays of properties, criteria and values should be the same length" & Err.Description)
            ElseIf Not (UBound(propertyNames) = UBound(vCriteria)) Or Not (UBound(propertyNames) = UBound(vValues)) Then
                Err.Raise(-1, , "The arrays of properties, criteria and values should be the same length" & Err.Description)
            End If
            ' Criteria given as strings are turned into OperatorKind values before the filters are
            ' built.
            AllowFlexibleCriteria(vCriteria)
        End If

        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using sq As BCSearchQuery = rd.Repository.NewSearchQuery
                'Name wildcard
                sq.DisplayNameWildCard = Wildcard
                'Add Doc Type filter
                AddDocumentTypesFiltersToSQ(rd.Repository, sq, currentDoctypes)
                'Add Property filters
                AddPropertyFiltersToSQ(rd.Repository, sq, propertyNames, vCriteria, vValues)
                'Execute query with simple sort order
                Using tv As BCReadOnlyCollection(Of BCDocument) = rd.Repository.ExecuteQuery(sq)
                    'Construct return value with code here
                    FindDocuments = ConvertToVariantArray(GetResultIDS(tv))

                End Using
            End Using
        End Using
    End Function

    'returns the id of the doc at specified fullpath relative to datastore root (includes machine, datastore and vault name)
    'caller needs to pass proper vaultidentifier
    Public Function GetDocumentID(ByVal vaultidentifier As String, ByVal fullpath As String) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Return rd.Repository.PathToID(fullpath)
        End Using
    End Function

    Public Function GetFolderID(ByVal vaultidentifier As String, ByVal fullpath As String) As String
        ' The path lookup does not tell folders from documents, so this returns whatever ID the
        ' path resolves to.
        Return GetDocumentID(vaultidentifier, fullpath)
    End Function

    ''' <summary>
    ''' Without properties, returns {ID, DisplayName}. Otherwise returns the final values of the
    ''' named properties in the order given, and a single name may be passed as a plain string.
    ''' </summary>
    Public Function GetDocumentInformation(ByVal vaultidentifier As String, ByVal docid As String, ByVal properties As Object) As Object()
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                If properties Is Nothing Then
                    GetDocumentInformation = {doc.ID, doc.DisplayName}
                Else
                    Dim bstrProperty() As String = ConvertToStringArray(properties)
                    Dim bstrValue() As Object = rd.Repository.LoadPropertyValues(doc, bstrProperty, PropertyDefFlags.pdfFinal)
                    Return ConvertToVariantArray(bstrValue)
                End If
            End Using
        End Using
    End Function

    Public Function GetFolderInformation(ByVal vaultidentifier As String, ByVal folderid As String, ByVal properties As Object) As Object()
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(folderid)
                If properties Is Nothing Then
                    GetFolderInformation = {fld.ID, fld.DisplayName}
                Else
                    Dim bstrProperty() As String = ConvertToStringArray(properties)
                    Dim bstrValue() As Object = rd.Repository.LoadPropertyValues(fld, bstrProperty, PropertyDefFlags.pdfFinal)
                    Return ConvertToVariantArray(bstrValue)
                End If
            End Using
        End Using
    End Function

    Public Function GetDocumentLocation(ByVal vaultidentifier As String, ByVal docid As String, Optional ByVal relativepath As Boolean = False) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCFSObject = rd.Repository.GetFSObject(docid)
                If relativepath Then
                    Return doc.Path
                Else
                    ' The repository path and the document path are concatenated as they are, with
                    ' no separator added between them.
                    Return rd.Repository.Path(True) & doc.Path
                End If
            End Using
        End Using
    End Function

    ''' <summary>
    ''' iOptions is cast unchecked to FSObjectKind to choose which elements are listed. An empty
    ''' result gives Nothing.
    ''' </summary>
    Public Function GetFolderElements(ByVal vaultidentifier As String, ByVal fldid As String, Optional ByVal iOptions As Integer = 1) As Object()
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(fldid)
                Using fsocoll As BCCollection(Of BCFSObject) = fld.Elements(CType(iOptions, FSObjectKind))
                    'Return collection ids
                    Return ConvertToVariantArray(GetResultIDS(fsocoll))
                End Using
            End Using
        End Using
    End Function

    Public Function GetFolderNames(ByVal vaultidentifier As String, Optional ByVal folderpath As String = "\") As Object
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(rd.Repository.PathToID(folderpath))
                If fld Is Nothing Then
                    GetFolderNames = Nothing
                Else
                    Dim newfld As BCCollection(Of BCFSObject) = fld.Elements(FSObjectKind.fsoFolder)
                    If newfld.Count > 0 Then
                        Dim b As Array = newfld.GetMultipleRowColumns(0, -1)
                        Dim x(UBound(b)) As Object
                        Dim j As Integer
                        For j = LBound(b) To UBound(b)
                            ' Column 3 of each row is the value returned for a folder.
                            x(j) = b(j)(3)
                        Next
                        GetFolderNames = x
                    Else
                        'Vbs cannot handle empty array
                        GetFolderNames = Nothing
                    End If
                End If
            End Using
        End Using
    End Function

    Public Function GetHybridPartLocation(ByVal vaultidentifier As String, ByVal docid As String, ByVal hybridname As String) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Dim mainDoc As BCHybridMainDocument = rd.Repository.ConvertToHybrid(doc)
                If Not (mainDoc.HybridParts Is Nothing) Then
                    Using hybdoc As BCHybridPartDocument = (mainDoc.HybridParts(hybridname))
                        Return rd.Repository.Path(True) & hybdoc.Path
                    End Using
                End If
                Return Nothing
            End Using
        End Using
    End Function

    Public Function GetReferences(ByVal vaultidentifier As String, ByVal docid As String, ByVal reftypename As String, Optional ByVal bIncoming As Boolean = False) As Object()
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using drt As BCDocRefType = rd.Repository.Environment.DocRefTypes(reftypename)
                    Using refdocs As BCReadOnlyCollection(Of BCDocument) = doc.GetReferencedDocuments(drt, False, bIncoming)
                        Dim b As Array = refdocs.GetMultipleRowColumns(0, -1)
                        Dim j As Integer = 0
                        ' With no references, UBound is -1 and an empty array is returned, whereas
                        ' FindDocuments returns Nothing.
                        Dim referencelist(UBound(b)) As Object
                        For Each it In b
                            referencelist(j) = CStr(it(0))
                            j = j + 1
                        Next
                        Return referencelist
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the distinct non-empty values of one property over the documents matched by the same
    ''' filters as FindDocuments, sorted. Returns Nothing when nothing matches.
    ''' </summary>
    Public Function GetUniqueValues(ByVal vaultidentifier As String, ByVal SelectCustomPropertyName As String, Optional ByVal Wildcard As String = "*.*", Optional ByVal documenttypenames As Object = Nothing, Optional ByVal properties As Object = Nothing, Optional ByVal criterias As Object = Nothing, Optional ByVal values As Object = Nothing) As Object
        Dim currentDoctypes() As Object = ConvertToVariantArray(documenttypenames)
        Dim propertyNames() As String = ConvertToStringArray(properties)
        Dim vCriteria() As Object = ConvertToVariantArray(criterias)
        Dim vValues() As Object = ConvertToVariantArray(values)
        ' Follows the same rule as FindDocuments: properties, criteria and values are either all
        ' Nothing or all given with equal upper bounds. Criteria are not passed through
        ' AllowFlexibleCriteria here, so they must be values that convert to OperatorKind.
        If propertyNames Is Nothing Or vCriteria Is Nothing Or vValues Is Nothing Then
            If Not (propertyNames Is Nothing And vCriteria Is Nothing And vValues Is Nothing) Then
                Err.Raise(-1, , "The arrays of properties, criteria and values should be the same length" & Err.Description)
            End If
        ElseIf Not (UBound(propertyNames) = UBound(vCriteria)) Or Not (UBound(propertyNames) = UBound(vValues)) Then
            Err.Raise(-1, , "The arrays of properties, criteria and values should be the same length" & Err.Description)
        End If

        ' Splits at the first dot only. "Title" gives set "Custom" and name "Title",
        ' "Statistics.Title" gives "Statistics" and "Title", and "A.B.C" gives "A" and "B.C".
        Dim psname As String = "Custom"
        Dim propname As String = SelectCustomPropertyName
        Dim dotIndex As Integer = SelectCustomPropertyName.IndexOf(".")
        If dotIndex >= 0 Then
            psname = SelectCustomPropertyName.Substring(0, dotIndex)
            propname = SelectCustomPropertyName.Substring(dotIndex + 1)
        End If
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using sq As BCSearchQuery = rd.Repository.NewSearchQuery
                'Name wildcard
                sq.DisplayNameWildCard = Wildcard
                'Add Doc Type filter
                AddDocumentTypesFiltersToSQ(rd.Repository, sq, currentDoctypes)
                'Add Property filters
                AddPropertyFiltersToSQ(rd.Repository, sq, propertyNames, vCriteria, vValues)
                'Execute query with simple sort order
                Using pset As BCPropertySet = rd.Repository.Environment.PropertySets(psname)
                    'Get index returned by LoadPropertyValues function. SelectCustom name is created without psname
                    Dim pindex As Integer = GetPropertyIndex(pset, propname)

                    ' -1 means the name is not a definition of the set, which raises the error
                    ' below instead of returning a result.
                    If pindex <> -1 Then
                        ' The filters on the property are added once it is known to be in the set,
                        ' so that a missing name reaches the error below.
                        'Unique values add criteria for non empty property
                        AddPropertyFilterSQ(rd.Repository, sq, psname & "." & propname, OperatorKind.opNotEmpty, "")
                        AddPropertyFilterSQ(rd.Repository, sq, psname & "." & propname, OperatorKind.opNotEqual, "")
                        '9274 replace tableview-based property result to BCReadOnlyCollection
                        Using tv As BCReadOnlyCollection(Of BCDocument) = rd.Repository.ExecuteQuery(sq, pset.PropertyDefs)
                            ' The value is read from column 4 + pindex of a query run with all
                            ' definitions of the set. For example, the third definition (pindex 2)
                            ' is read from column 6.
                            Return GetUniqueValuesFromTableView(tv, 4 + pindex)
                        End Using
                    End If
                    Err.Raise(-2147024809, , "Select Property name " & SelectCustomPropertyName & " not found")
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of Name among the set's definitions, compared case-insensitively with
    ''' column 2 of each row. The first match wins, and -1 is returned when there is no match or the
    ''' set has no definitions. This index must stay aligned with the column order ExecuteQuery uses
    ''' for pset.PropertyDefs.
    ''' </summary>
    Private Function GetPropertyIndex(ByVal ps As BCPropertySet, ByVal Name As String) As Integer
        'Return BCPropertySet.PropertyDefs index
        'same number should be used for loadpropertyvalues or based for tableview index.
        GetPropertyIndex = -1
        Dim pds As BCCollection(Of BCPropertyDef) = ps.PropertyDefs
        If pds.RowCount > 0 Then
            Dim b As Array = pds.GetMultipleRowColumns(0, -1)
            Dim i As Integer
            For i = LBound(b) To UBound(b)
                'Property name is fullname or shortname?
                If UCase(CStr(b(i)(2))) = UCase(Name) Then
                    GetPropertyIndex = i
                    Exit For
                End If
            Next

        End If
    End Function

    Private Function WithNull(ByVal v As Object) As Object
        WithNull = IIf(v Is Nothing, "", v)
    End Function

    ''' <summary>
    ''' Builds the distinct values from column pindex of every row. Duplicates are found
    ''' case-insensitively on the string form, so "abc" after "ABC" is dropped and the first
    ''' spelling is kept. For example, "b", "A", "a", "" gives {"A", "b"} after sorting. No rows
    ''' gives Nothing, and if every value is empty, the single Nothing slot of x is returned.
    ''' </summary>
    Private Function GetUniqueValuesFromTableView(ByVal tv As BCReadOnlyCollection(Of BCDocument), ByVal pindex As Integer) As Object
        Dim iRow As Integer
        Dim idx As Integer = 0
        Dim x() As Object
        ReDim x(0)
        Dim curprop As Object

        If tv.RowCount = 0 Then
            Return Nothing
        End If
        Dim a As Array = tv.GetMultipleRowColumns(0, -1)
        For iRow = LBound(a) To UBound(a)
            'pset: bcproperty.propertysets(ps)
            'Nothing: record deleted?
            curprop = WithNull(a(iRow)(pindex))
            If Len(CStr(curprop)) > 0 Then
                If idx = 0 Then
                    ReDim x(0)
                    x(0) = a(iRow)(pindex)
                    idx = idx + 1
                Else
                    If Not InArray(x, CStr(curprop)) Then
                        'This line will cause error in case non empty value key is not found
                        ReDim Preserve x(0 To idx)
                        x(idx) = curprop
                        idx = idx + 1
                    End If
                End If
            End If
        Next
        ' Sorts with the default comparer, so values of types that cannot be compared with each
        ' other make the sort throw.
        Array.Sort(x)
        Return x
    End Function

    ''' <summary>
    ''' A linear, case-insensitive search on the string form of each element. An element that is
    ''' Nothing compares as "".
    ''' </summary>
    Private Function InArray(ByVal arrayname As Array, ByVal value As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(arrayname)
            If UCase(CStr(arrayname(i))) = UCase(value) Then
                InArray = True
                Exit Function
            End If
        Next
        InArray = False
    End Function

    Public Function GetVaultName(Optional ByVal vaultidentifier As String = "") As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            GetVaultName = rd.Repository.Name
        End Using
    End Function

    Public Function IsDocumentCheckedOut(ByVal vaultidentifier As String, ByVal docid As String) As Boolean
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Return doc.Versionable.IsUnderRevisionByAnyone
            End Using
        End Using
    End Function

    Public Function IsUniqueValue(ByVal vaultidentifier As String, ByVal propertyname As String, ByVal value As Object) As Boolean
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Return rd.Repository.IsUniqueValue(propertyname, value)
        End Using
    End Function

    ''' <summary>
    ''' Moves a document into workflow wfdef. With no wfstate, the transition named by transition is
    ''' executed directly. Otherwise the path taken depends on whether the document is under
    ''' revision and on bit 4096 of its workflow status.
    ''' </summary>
    Public Sub MigrateDocument(ByVal vaultidentifier As String, ByVal docid As String, ByVal wfdef As String, Optional ByVal wfstate As String = "", Optional ByVal comments As String = "", Optional ByVal todopersons As Object = Nothing, Optional ByVal transition As String = "")
        ' A single script value is wrapped into a one-element string array; Nothing stays Nothing.
        If todopersons IsNot Nothing AndAlso Not IsArray(todopersons) Then
            'Vbsontrol version 1.0.4.8 
            'pros 8751 -todopersons(0) not working
            todopersons = New String() {CStr(todopersons)}
        End If

        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using env As BCEnvironment = rd.Repository.Environment
                Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                    Dim ver As BCVersionable = doc.Versionable
                    With doc.Workflow
                        Using wf As BCWorkflowDef = env.WorkflowDefinitions(wfdef)
                            Dim dpersons() As String = Nothing
                            'configurable wf needs a person(user or group) in dpersons
                            'pros 8751, pass current user to dpersons if the wf manager option is set
                            'this is not backward compatible for vbs scripts which uses the api and does not setup dpersons
                            'but passing the current user can save steps after migration, customer can change it later or pass it, we can allow this to be customized in future, a better way is to enable a script parameter for this to avoid modifying scripts on thousands of servers which uses this api
                            If wf.ManagerOption <> WorkflowManagerOption.wfManagerNotUsed Then
                                ' dpersons stays Nothing when the workflow has no manager, and it
                                ' is passed with every transition executed below.
                                dpersons = New String() {rd.Repository.User}
                            End If

                            'no transition supplied, rerouting does not check the transitions and does not handle recipients in transitions 
                            If String.IsNullOrEmpty(wfstate) Then
                                ' This branch needs a valid transition name. Its source state is
                                ' not compared with the document's current state before it is
                                ' executed.
                                Dim trans As BCWorkflowTransition = wf.WorkflowTransitions(transition)
                                'here we need transition TargetState.Type = wskEnd
                                'reroute to needs a transition sometimes
                                'SourceState should be substituted with current state during rerouting, configurable docs are easy, we seem not bypass workflow in this case
                                'such naive code does not consider doc migrated from standard workflow
                                'rerouting to endstate causes a file version when a standard wf doc is migrated
                                'workaround for now
                                doc.Workflow.ExecuteTransition(trans, comments, todopersons, dpersons)
                                Return
                            End If
                            Dim targetState As BCWorkflowState = wf.WorkflowStates(wfstate)
                            If ver.IsUnderRevisionByAnyone Then
                                ' With bit 4096 clear, Migrate is called directly, whichever
                                ' workflow targetState belongs to.
                                If (CInt(doc.Workflow.Status) And 4096) = 0 Then
                                    'pros bug 5219 Uncheckout is only allowed if in a revision state and priv to, looks like state changing is simplified here
                                    'since full state change path is not provided, upon rerouting to a state from different wf, we can only change to a state in the same wf
                                    .Migrate(wf, targetState, comments)
                                Else
                                    'modify from version 1.0.6.0 to support configurable workflows
                                    If .WorkflowDef.ID = wf.ID Then
                                        'State in the same workflow
                                        If targetState.Type = CType(0, WorkflowStateKind) Then
                                            'for begin state it's better to reroute through
                                            .RerouteToState(targetState, comments, todopersons)
                                            Return
                                        End If
                                        ' For a type 1 target, RevokeWorkflow is called instead of
                                        ' a state change.
                                        If targetState.Type = CType(1, WorkflowStateKind) Then
                                            .RevokeWorkflow(comments)
                                            Return
                                        End If
                                        'if transition name is valid execute it
                                        If Not (String.IsNullOrEmpty(transition)) Then
                                            Dim trans = wf.WorkflowTransitions(transition)
                                            ' The named transition is used only when it leads
                                            ' into the target state (its target state's name
                                            ' equals the target state's name). Names are compared,
                                            ' not IDs, and a mismatch falls through to the search
                                            ' below.
                                            If trans.TargetState.Name = targetState.Name Then
                                                .ExecuteTransition(trans, comments, todopersons, dpersons)
                                                Return
                                            End If
                                        End If
                                        'try to find transition with target state
                                        Dim transitions As BCCollection(Of BCWorkflowTransition) = wf.WorkflowTransitions
                                        ' Takes the first transition, in collection order, whose
                                        ' target state is an end state. The document is rerouted to
                                        ' that transition's source and the transition is executed,
                                        ' whichever targetState was requested.
                                        For index = 0 To transitions.Count - 1
                                            Dim trans = transitions(index)
                                            If trans.TargetState.Type = WorkflowStateKind.wskEnd Then
                                                .RerouteToState(trans.SourceState, comments, todopersons)
                                                .ExecuteTransition(trans, comments, todopersons, dpersons)
                                                Return
                                            End If
                                        Next
                                        Err.Raise(-1, , "Could not find a path to end state")
                                        Return
                                    End If
                                    'not allowed to change state of doc in another workflow.
                                    Err.Raise(-1, , "Cannot switch to state in another configurable workflow")
                                End If
                            Else
                                ' When the document is not under revision, only a target of type 0
                                ' is accepted; any other type raises.
                                If targetState.Type <> CType(0, WorkflowStateKind) Then
                                    Err.Raise(-1, , "Cannot move to a begin or end state when document is not under revision")
                                End If
                                Dim noMatchedTransition As Boolean = True
                                If Not (String.IsNullOrEmpty(transition)) Then
                                    Dim trans = wf.WorkflowTransitions(transition)
                                    ' Same name rule as in the revision branch. On a match, the
                                    ' search for a starting transition below is skipped.
                                    If trans.TargetState.Name = targetState.Name Then
                                        .ExecuteTransition(trans, comments, todopersons, dpersons)
                                        noMatchedTransition = False
                                    End If
                                End If
                                If noMatchedTransition Then
                                    Dim transitions As BCCollection(Of BCWorkflowTransition) = wf.WorkflowTransitions
                                    ' Uses the first transition whose source state has type 1.
                                    ' After it runs, the document is rerouted to targetState
                                    ' unless the transition already left it there.
                                    For index = 0 To transitions.Count - 1
                                        Dim trans = transitions(index)
                                        If trans.SourceState.Type = CType(1, WorkflowStateKind) Then
                                            'first line changes to start state 
                                            .ExecuteTransition(trans, comments, todopersons, dpersons)
                                            'then reroute to target state  
                                            If (.WorkflowState.ID = targetState.ID) Then Return
                                            .RerouteToState(targetState, comments, todopersons)
                                            Return
                                        End If
                                    Next
                                    'In case no starttransition found
                                    Err.Raise(-1, , "Could not find a path to begin state")

                                End If
                            End If
                        End Using
                    End With
                End Using
            End Using
        End Using
    End Sub

    Public Sub ShowWizard(ByVal vaultidentifier As String, ByVal docid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                ShowAnyWizard(0, doc)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs the new-document wizard. Without shared Services, a temporary provider is built with
    ''' this object registered as the client app, and the registration is cleared once the wizard
    ''' returns.
    ''' </summary>
    Private Function ShowAnyWizard(ByVal hwnd As Long, ByVal doc As BCDocument) As Boolean
        Dim bresult As Boolean
        Try
            If Services Is Nothing Then
                Using svp As New BCServiceProvider(doc.Repository)
                    svp(GetType(Interop.AMEdmUI.IAMClientApp).GUID) = Me
                    Using ob As New BCObjectExtender(doc, svp, New WinWrapper(Process.GetCurrentProcess.MainWindowHandle))
                        ob.RunNewWizard()
                        svp(GetType(Interop.AMEdmUI.IAMClientApp).GUID) = Nothing
                        bresult = True
                    End Using
                End Using
            Else
                ' The shared Services belong to the host and stay undisposed.
                Using ob As New BCObjectExtender(doc, Services, New WinWrapper(Process.GetCurrentProcess.MainWindowHandle))
                    ob.RunNewWizard()
                    bresult = True
                End Using
            End If
        Catch ex As Exception
            'catch error -2147213281, any other error reaches the caller
            If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is System.Runtime.InteropServices.COMException AndAlso CType(ex.InnerException, System.Runtime.InteropServices.COMException).ErrorCode = -2147213281 Then
                bresult = True
            Else
                Throw
            End If
        End Try
        ShowAnyWizard = bresult
    End Function

    ''' <summary>
    ''' Returns the local path from PersistFile. A bSetLock of Nothing leaves the lock unchanged,
    ''' True sets a temporary lock and False clears it.
    ''' </summary>
    Public Function SynchronizeLocalWorkspace(ByVal vaultidentifier As String, ByVal docid As String, Optional ByVal bSetLock As Object = Nothing) As String
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                If doc IsNot Nothing Then
                    Return PersistFile(doc, bSetLock)
                Else
                    ' Boolean variant
                    Return ""
                End If
            End Using
        End Using
    End Function

    'This function should force a write of the properties from the file to the meridian database
    Public Sub SynchronizePropertiesFromFile(ByVal vaultidentifier As String, ByVal docid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using docui As New BCDocumentUI(doc)
                    'get the properties from the file
                    docui.ReadTitleBlockFields()
                End Using
            End Using
        End Using
    End Sub

    'This function should force a write of the properties from the meridian database to the file
    Public Sub SynchronizePropertiesToFile(ByVal vaultidentifier As String, ByVal docid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using docui As New BCDocumentUI(doc)
                    'update the file with the properties from the meridian database
                    docui.WriteTitleBlockFields(Client.TitleBlockUpdateFlags.All)
                End Using
            End Using
        End Using
    End Sub

    Public Sub UndoCheckoutDocument(ByVal vaultidentifier As String, ByVal docid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                RevokeWorkingCopy(0, doc)
            End Using
        End Using
    End Sub

    Private Sub RevokeWorkingCopy(ByVal hwnd As Long, ByVal doc As BCDocument)
        If doc.Repository.WorkIsolationMode Then
            'Restore data from working version (same effect as pressing undo in ui)
            ' removing failback: doc.Versionable.RestoreLatestVersion its works only once with second checkout original tag is overwritten 
            ' cause reference between workingcopy and its original (working.Original) was lost
            doc.Versionable.EndDraftVersion(0)
        Else
            doc.Workflow.Revoke()
        End If
    End Sub

    Public Sub UpdateDocument(ByVal vaultidentifier As String, ByVal docid As String, Optional ByVal sourcefilefullpath As String = "", Optional ByVal properties As Object = Nothing, Optional ByVal values As Object = Nothing)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                'Add new file if specified (Preserves additional versions)
                If sourcefilefullpath <> "" Then
                    ' A leading "%" selects a template of the document's type instead of a file,
                    ' so "%Title Sheet" loads the template "Title Sheet".
                    If sourcefilefullpath.StartsWith("%") Then
                        LoadFromTemplate(doc, sourcefilefullpath.Substring(1))
                    Else
                        LoadDocument(doc, sourcefilefullpath)
                    End If
                End If
                'Save properties (Tag, cardinality and some property types not checked)
                If properties IsNot Nothing Then
                    Dim bstrPropertyNames As Object = ConvertToStringArray(properties)
                    Dim bstrValues As Object = ConvertToVariantArray(values)
                    'now call SavePropertyValues
                    rd.Repository.SavePropertyValues(doc, bstrPropertyNames, bstrValues, PropertyDefFlags.pdfFinal)
                End If

            End Using
        End Using
    End Sub

    Private Sub LoadDocument(ByVal doc As BCDocument, ByVal file As String)
        Using dui As New BCDocumentUI(doc)
            dui.LoadFromFile(file)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the named template of the document's own type over the local file. It then persists
    ''' again with defStat set to the integer value of CacheSyncKind.cskMetabase, which PersistFile
    ''' matches against its status codes. The first PersistFile has to run first so that file holds
    ''' the path the template is written to.
    ''' </summary>
    Private Sub LoadFromTemplate(ByVal doc As BCDocument, ByVal templateName As String)
        'Save the current document before loading the template
        Dim file = PersistFile(doc)
        'Load the template content to the file
        Using dtn As BCDocumentType = doc.DocumentType
            Using dt As BCDocumentTemplate = dtn.DocumentTemplates(templateName)
                'LoadFromFile will complain file is write protected (its true, when it is under revision). Problem? Before ver 4 (?) we used SaveToFile here.
                Using dui As New BCDocumentTemplateUI(dt)
                    dui.SaveToFile(file)
                End Using
            End Using
        End Using
        'Load the new content to metabase and cache and remove current file
        file = PersistFile(doc, Nothing, CacheSyncKind.cskMetabase)
    End Sub

    ''' <summary>
    ''' Unlike AddHybridPart, the object from GetFSObject is not passed through ConvertToHybrid
    ''' first, so it must already be a hybrid main document.
    ''' </summary>
    Public Sub UpdateHybridPart(ByVal vaultidentifier As String, ByVal docid As String, ByVal hybridname As String, ByVal sourcefilefullpath As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCHybridMainDocument = rd.Repository.GetFSObject(docid)
                Using hpdoc As BCHybridPartDocument = doc.HybridParts(hybridname)
                    LoadDocument(hpdoc, sourcefilefullpath)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Walks path one backslash-separated segment at a time from the root. Each segment reuses a
    ''' child folder with that name or creates one, and the last folder is returned. The first
    ''' character is always dropped, so the path must start with "\": "\A\B" gives A then B, while
    ''' "A\B" gives only B. An empty path returns the root. Empty segments, as in "\A\\B", are
    ''' skipped.
    ''' </summary>
    Private Function CreatePath(ByVal dr As BCRepository, ByVal path As String) As BCFolder
        Dim fld As BCFolder = dr.Root
        Dim i As Integer
        ' The trailing separator makes the last segment end in "\", so the loop picks it up like
        ' the others.
        path = path & "\"
        path = Mid(path, 2)
        i = InStr(1, path, "\")
        Do While i <> 0
            Dim segment As String = Left(path, i - 1)
            Dim nfld As BCFolder
            If segment <> "" Then
                ' nfld is reset before each lookup so that a failed lookup cannot leave the
                ' previous segment's folder in it and skip creating the new one.
                nfld = Nothing
                ' Only the lookup's error is suppressed: a missing child leaves nfld as Nothing,
                ' which leads to the folder being created. Errors creating or naming it reach the caller.
                On Error Resume Next
                nfld = fld.Elements(FSObjectKind.fsoFolder)(segment)
                On Error GoTo 0
                If nfld Is Nothing Then
                    nfld = fld.NewFolder()
                    nfld.DisplayName = segment
                End If
                fld = nfld
            End If
            path = Mid(path, i + 1)
            i = InStr(1, path, "\")
        Loop

        Return fld
    End Function

    'Copy file to local workspace, this operation is not executed immediately, caller can call commit if this call was successful
    Private Function SynchronizeLocalWorkspace(ByVal dr As BCRepository, ByVal docid As String, Optional ByVal bSetLock As Object = Nothing) As String
        Using doc As BCDocument = dr.GetFSObject(docid)
            If doc IsNot Nothing Then
                Return PersistFile(doc, bSetLock)
            End If
        End Using
        'Boolean variant NULL
        Return ""
    End Function

    'This function copies a file to the local workspace and returns the path
    Private Function PersistFile(ByVal doc As BCDocument, Optional ByVal bSetLock As Object = Nothing, Optional ByVal defStat As Object = Nothing) As String
        ' Returns the local file path for the document. The status code comes from defStat when
        ' given, otherwise from the document UI, and it selects which location is returned. Any
        ' status other than 0 to 3 raises.
        Using dui As New BCDocumentUI(doc)
            dui.Options = StorageOptionFlags.sofRetainQuickLink
            Dim stat As Integer
            If defStat IsNot Nothing Then
                stat = CInt(defStat)
            Else
                stat = dui.Status
            End If
            ' Nothing leaves the lock as it is, True sets a temporary lock and False clears it.
            ' This happens before the location is resolved.
            If bSetLock IsNot Nothing Then
                If CBool(bSetLock) Then
                    dui.SetLock(LockKind.lkTemporary)
                Else
                    dui.SetLock(LockKind.lkNone)
                End If

            End If
            PersistFile = ""
            Select Case stat
                Case 2
                    'Generate draft-file path
                    Return dui.Location(CacheSyncKind.cskWorkingCopy)
                Case 3
                    'Return latest version of lib-file
                    Return dui.Location(CacheSyncKind.cskMetabase)
                Case 0, 1
                    'Generate draft-file path
                    Return dui.Location(CacheSyncKind.cskCached)
                Case Else
                    Err.Raise(-1, , "Local workspace status conflict")
            End Select
        End Using
    End Function

#Region "Conversions"

    ''' <summary>
    ''' Normalises script input. Nothing stays Nothing, a scalar becomes a one-element array, and an
    ''' array is copied element by element from index 0 to its upper bound. For example, "abc" gives
    ''' {"abc"}, and a three-element array gives a new three-element Object array.
    ''' </summary>
    Private Function ConvertToVariantArray(ByVal vinArray As Object) As Object()
        ConvertToVariantArray = Nothing
        If vinArray Is Nothing Then
            Exit Function
        End If
        If IsArray(vinArray) Then
            Dim varray(0 To UBound(vinArray)) As Object
            Dim i As Integer
            For i = 0 To UBound(vinArray)
                varray(i) = vinArray(i)
            Next
            Return varray
        Else
            Return {vinArray}
        End If
    End Function

    'Function returns string array from the VBS double array
    'Use just before each function call inside API
    Private Function ConvertToStringArray(ByVal vinArray As Object) As String()
        ConvertToStringArray = Nothing
        If vinArray Is Nothing Then
            Exit Function
        End If
        If IsArray(vinArray) Then
            Dim varray(0 To UBound(vinArray)) As String
            Dim i As Integer
            For i = 0 To UBound(vinArray)
                varray(i) = vinArray(i).ToString
            Next
            Return varray
        Else
            Return {CStr(vinArray)}
        End If
    End Function

#End Region

#Region "Query Functions"

    ''' <summary>
    ''' Replaces string criteria in place with OperatorKind values. Matching ignores case, so "le",
    ''' "LE" and "&lt;=" all give opLessEqual. Entries that are not strings, such as numbers, are
    ''' left as they are and converted later in AddPropertyFiltersToSQ.
    ''' </summary>
    Private Sub AllowFlexibleCriteria(ByRef vCriteria() As Object)
        If Not (vCriteria Is Nothing) Then
            Dim i As Integer
            For i = LBound(vCriteria) To UBound(vCriteria)
                If TypeOf vCriteria(i) Is String Then

                    'Flexible criteria names check
                    Select Case UCase(CStr(vCriteria(i)))
                        Case "1", "EQ", "E", "EQUAL", "EQUALS", "=", "OP_EQUALS"
                            vCriteria(i) = OperatorKind.opEquals
                        Case "2", "LESS", "L", "<", "OP_LESS"
                            vCriteria(i) = OperatorKind.opLess
                        Case "3", "MORE", "M", ">", "OP_MORE"
                            vCriteria(i) = OperatorKind.opMore
                        Case "4", "LESS EQUAL", "LE", "<=", "OP_LESS_EQUAL"
                            vCriteria(i) = OperatorKind.opLessEqual
                        Case "5", "MORE EQUAL", "ME", ">=", "OP_MORE_EQUAL"
                            vCriteria(i) = OperatorKind.opMoreEqual
                        Case "6", "NOT EQUAL", "NEQ", "NE", "<>", "OP_NOT_EQUAL"
                            vCriteria(i) = OperatorKind.opNotEqual
                        Case "7", "LIKE", "LI", "%", "OP_LIKE"
                            vCriteria(i) = OperatorKind.opLike
                        Case "8", "NOT LIKE", "NLI", "NL", "OP_NOT_LIKE"
                            vCriteria(i) = OperatorKind.opNotLike
                        Case "9", "EMPTY", "EM", "()", "OP_EMPTY"
                            vCriteria(i) = OperatorKind.opEmpty
                        Case "10", "NOT EMPTY", "NEM", "OP_NOT_EMPTY"
                            vCriteria(i) = OperatorKind.opNotEmpty
                        Case "11", "CONTAINS", "C", "*", "OP_CONTAINS", "IN"
                            vCriteria(i) = OperatorKind.opContains
                        Case "12", "NOT CONTAINS", "NC", "OP_NOT_CONTAINS", "NOT IN"
                            vCriteria(i) = OperatorKind.opNotContains
                        Case "13", "STARTWITH", "SW", "OP_STARTWITH"
                            vCriteria(i) = OperatorKind.opStartsWith
                        Case "14", "NOT STARTWITH", "NSW", "OP_NOT_STARTWITH"
                            vCriteria(i) = OperatorKind.opNotStartsWith
                        ' An unknown string raises and stops the whole query.
                        Case Else
                            Err.Raise(-1, , "Invalid criteria, use 1 to 14")
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column 0 of each row is taken as the ID. An empty collection gives Nothing, not an empty
    ''' array.
    ''' </summary>
    Private Function GetResultIDS(ByVal tv As BCCollectionBase) As String()
        Dim b As Array = tv.GetMultipleRowColumns(0, -1)
        If b.Length > 0 Then
            Dim i As Integer
            Dim names(UBound(b)) As String
            For i = 0 To UBound(b)
                names(i) = CStr(b(i)(0))
            Next
            GetResultIDS = names
        Else
            GetResultIDS = Nothing
        End If
    End Function

    'Add document type filters
    Private Sub AddDocumentTypesFiltersToSQ(ByVal dr As BCRepository, ByVal sq As BCSearchQuery, ByVal dtfilters As Object)
        ' Anything that is not an array, including Nothing, adds no type filter. Several names add
        ' several filters.
        If IsArray(dtfilters) Then
            Dim i As Integer
            For i = 0 To UBound(dtfilters)
                Dim dt As String = CStr(dtfilters(i))
                Dim dtt As BCDocumentType = dr.Environment.DocumentTypes(dt)
                sq.DocumentTypeFilters.Add(dtt)
            Next
        End If
    End Sub

    'Add Property filters
    Private Sub AddPropertyFilterSQ(ByVal dr As BCRepository, ByVal sq As BCSearchQuery, ByVal propertyName As String, ByVal oper As OperatorKind, ByVal value As Object)
        'For a new approach see: Add filter, then optionaly change the property:
        'BCRepository.NewSearchQuery.PropertyFilters.Add query, then properties of the filter can be changed, maybe additional properties are needed
        'New function: BCreateuery.DocumentTypeFilters.Add(document types), remove document type filter functions from other places
        'For detailed instructions see help
        Dim pspart As String
        Dim propertypart As String
        Dim propertyfilter As BCPropertyFilter = sq.NewPropertyFilter
        propertyfilter.Operator = oper
        propertyfilter.Value = value
        ' An empty name leaves the filter without a property.
        If propertyName <> "" Then
            'separate the propertyset and property name parts of the lastupdated property
            pspart = UCase(Left(propertyName, InStr(1, propertyName, ".") - 1))
            propertypart = Mid(propertyName, InStr(1, propertyName, ".") + 1)
            propertyfilter.Property = dr.Environment.PropertySets(pspart).PropertyDefs(propertypart)
        End If
    End Sub

    'Add Property filters
    Private Sub AddPropertyFiltersToSQ(ByVal dr As BCRepository, ByVal sq As BCSearchQuery, ByVal properties As String(), ByVal operators() As Object, ByVal values() As Object)
        'For a new approach see: Add filter, then optionaly change the property:
        'BCRepository.NewSearchQuery.PropertyFilters.Add query, then properties of the filter can be changed, maybe additional properties are needed
        'New function: BCreateuery.DocumentTypeFilters.Add(document types), remove document type filter functions from other places
        'For detailed instructions see help
        If Not (properties) Is Nothing Then
            Dim i As Integer
            ' operators and values are read with the same index, so they must be at least as long
            ' as properties. The callers check for equal upper bounds first.
            For i = 0 To UBound(properties)
                Dim oper As OperatorKind = CType(operators(i), OperatorKind)
                AddPropertyFilterSQ(dr, sq, properties(i), oper, values(i))
            Next
        End If
    End Sub

#End Region

    'Execute an EDM-UI command on a VBS file, like edit with or submit for approval. These commands do not display dialogs which you can cancel.
    'PARAMETERS:
    'vaultidentifier = vault 
    'docid = The document ID in BCM
    'cmdCode (Integer)
    'ItemCommand enumeration specifies the command to be executed on the file. See ItemCommand enumeration in help.
    '0 CMD_EDIT Launches the native editor. If the file is not in latest revision, it is opened in read-only mode.
    '1 CMD_EDITWITH Opens a dialog for selecting an application to open the file, unless the default application is specified in the document type. batch processing is not possible with the CMD_EDITWITH option.
    '2 CMD_OPEN Opens the file in read-only mode in the shell default viewer application.
    '100'CMD_NOTIFY Notifies selected changes and sends a message to the person(s) responsible.
    '101 CMD_DELETE Removes the latest revision of the file. If there is an alternate version of the file, it becomes the latest version. If no alternate version is present, this command deletes the item's entry in the database.
    '102 CMD_TAKE Checks out the file if it is available.
    '103 CMD_TAKE_FORCED Forces a check out of the file.
    '104 CMD_TAKE_AS_USER2 This command option has been discontinued. Checks out the file if it is available and assigns it to the local computer (Microsoft Windows account) instead of assigning it to the current user account.
    '105 CMD_DROP Revokes the checkout of the latest revision of the file. If a prior revision of the file exists, it becomes the latest revision. If there is no prior revision, this command deletes the file's entry in the database. If the report file is opened in editing mode in the server-based system, you must restore it to read-only mode ('1') to run the DROP command. In order to run the DROP command on a file that is opened for editing using a server-based login, you should restore the report file to read-only mode (1).
    '106'CMD_PUT Checks in and releases the file so that other users have access to it. Returns it to Alternate version or latest version, depending on the system property setting.
    '107 CMD_RELEASE Checks in and releases the file. Prepares it for submission by setting the workflow to RELEASED.
    '108 CMD_APPROVE Approves and finishes the file so that only administrators can change it. After the file has been approved, the system automatically increases the file revision number.
    '109 CMD_REJECT Sends the file back to be worked on, without approving it; it removes the gold icon next to the file. If the file is checked in or released, this command checks it out and sets the workflow to UNDER_REVISION. Otherwise, it lowers the revision number.
    '110 CMD_TAKE_AS_USER using BC login in registry
    '200'CMD_ADD_TO_FAVORITES Adds the object to Favorites. Not supported in the API.
    '201'CMD_DELETE_FROM_FAVORITES Removes the object from Favorites. Not supported in the API.
    '202 CMD_NEW_FOLDER Used to create a new folder if you are using the Windows platform of ACM.
    '203 CMD_NEW_DOCUMENT Used to create a new document if you are using the Windows platform of ACM.
    '204 CMD_COPY Copies the file to the Clipboard. Does not effect the file.
    '205 CMD_CUT Moves the file to the Clipboard. Should be followed by a paste command, otherwise the file is dereferenced. Does not effect the file.
    '206 CMD_PASTE Pastes a file from the Clipboard if you are using the Windows platform of ACM.
    '207 CMD_PASTE_LINK Does not perform any action. This command option has been discontinued.
    '208 CMD_EXPLORER_OPEN Opens a view window in my new Meridian if you are using the Windows platform of ACM.
    '209 CMD_IMPORT Imports a file if you are using the Windows platform of ACM.
    '300'CMD_PROPERTIES Opens the properties window. Not supported in the API.
    '301 CMD_NEW_VERSION Checks out the file and moves the latest revision to the alternate version. Leaves the file in PUBLIC state and does not change the revision.
    '302 CMD_NEW_REVISION Forces a new revision of the file. Copies the latest version to the alternate version. Changes the file to UNDER_REVISION and lowers the revision (that is, increases the revision number).
    '303 CMD_SUBMIT Sends the file for approval. Sets the status of the current document to RELEASED.
    '304 CMD_CHANGE_DOCUMENT Does not perform any action. In earlier versions of ACM, it opened a dialog for changing the type of the document.
    '305 CMD_CHANGE_SITE Not supported in the API. In the Client 1.0 and 1.2 and the thin client, it opens the change site dialog for changing the site group of a file.
    '306 CMD_STOP_PROCESSING Stops processing of the file.
    '400 CMD_ADD_PART Adds a part to the Document by File dialog. Adds new part to the document type.
    'If you have more commands to add and want them to show in the UI, call them from the context menu. When you call from the context menu you launch the same tasks that are called from the menu bar.
    Public Sub InvokeEDMUICommand(ByVal vaultidentifier As String, ByVal docid As String, cmdCode As Long)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using svp As New BCServiceProvider(rd.Repository)
                    Using smd As New Scripting.BCSMetadata(svp, doc)
                        Using eduip As New BCEdmItemsUI(doc, svp)
                            ' cmdCode is cast unchecked to ItemCommand and run with the process's
                            ' main window handle.
                            eduip.InvokeCommand(New WinWrapper(Process.GetCurrentProcess.MainWindowHandle), CType(cmdCode, ItemCommand))
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub
    'Call function handler in VBS file. In the VBS file, an attached file to the doc-object can have Propmaps. You can call a function defined in a Propmap (see "InvokeVBSFunction" in PropMap) without setting properties. Name of the function has to be equivalent with the name of the function in the VBS-file. Properties need to be stored as Tag values. If you have several functions in the file use If-Else, Select Case or n-mal IF Not for error-handling. Also you can add the propmap in a separate VBS-propmap.
    Public Function CallVBScript(ByVal vaultidentifier As String, ByVal docid As String, ByVal functionname As String, ByVal args As Object) As Object
        Dim rd As BCRepository = Nothing
        Using holder As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            rd = holder.Repository
            Dim fso As BCFSObject
            ' Only Nothing selects the root folder. An empty string is passed to GetFSObject like
            ' any other ID.
            If docid Is Nothing Then
                fso = rd.Root
            Else
                fso = rd.GetFSObject(docid)
            End If
            Using fso
                Using svp As New BCServiceProvider(rd)
                    Using smd As New Scripting.BCSMetadata(svp, fso)
                        CallVBScript = smd.EvaluateScriptExpression(functionname, args)
                    End Using
                End Using
            End Using
        End Using
    End Function

    ' id is the full path of the doc in the datastore or a folder id or nothing.
    ' The first function returns an array (vbs) with all the Property names which are listed in Property View (PropertyDefs).
    ' In case of document type id partial names are returned.
    ' If id is specified then parent folder type is used for folder else document type is used for queried document.
    Public Function GetAllPropertyNames(ByVal vaultidentifier As String, Optional ByVal id As String = Nothing) As Object
        ' Returns full property names as an Object array, in collection order. With no id, every
        ' document property in the environment is listed. A folder id lists the property sets of
        ' its folder type, or the common folder properties when it has no folder type, and a
        ' document id lists all property sets of its document type.
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)

            Dim oneObject As BCFSObject
            Dim PropertyDefsNames As List(Of String) = New List(Of String)

            PropertyDefsNames.Clear()

            If String.IsNullOrEmpty(id) Then
                'Return full names of properties without property set membership info. e.g. Statistics.Title
                'Currently dr.Environment.AllDocumentProperties returns full  (psname.propname) or partial (propname) names (?) depends good  on casing
                ' in future may be returns  only full names so specifying empty name will be smart
                With rd.Repository.Environment.AllDocumentProperties
                    For i As Integer = 0 To .Count - 1
                        PropertyDefsNames.Add(.Item(i).FullName)
                    Next
                End With

                ' Fix bug 5223. wrong sort result and wrong result in vbs. 
                ' vbs is ok with array, but not with an object, so lets prepare the list now.
                Dim allNames As Object() = New Object(PropertyDefsNames.Count - 1) {}

                For i As Integer = 0 To PropertyDefsNames.Count - 1
                    allNames(i) = PropertyDefsNames(i)
                Next i
                ' Exit Function still leaves through the Using block, so the holder is disposed.
                GetAllPropertyNames = allNames
                Exit Function

            Else
                oneObject = rd.Repository.GetFSObject(id)
            End If


            Using oneObject

                If TypeOf oneObject Is BCFolder Then

                    Dim ft As BCFolderType = CType(oneObject, BCFolder).FolderType
                    'Major problem, extra property list for folder type needs to be saved separately. Possible sollution ,12.09.2006
                    'we put commonpropset, current system property set and root folder props in folder type so folder infotab can load 
                    If ft Is Nothing Then
                        'Folder type does not have its own propertyset then return commomnproeprtyset.
                        Dim getOldcommonProp As Boolean = False
                        Dim commonFolderProperties As BCReadOnlyCollection(Of BCPropertyDef) = Nothing
                        ' Only an InvalidCastException triggers the fallback to the two named
                        ' property sets; any other exception reaches the caller.
                        Try
                            '7.10 full names
                            commonFolderProperties = rd.Repository.Environment.AllFolderProperties
                        Catch ex As InvalidCastException
                            'cast extended value also failed
                            getOldcommonProp = True
                        End Try
                        If getOldcommonProp Then
                            Dim pset = rd.Repository.Environment.PropertySets("CommonPropertySet")
                            For i As Integer = 0 To pset.PropertyDefs.Count - 1
                                PropertyDefsNames.Add(pset.PropertyDefs.Item(i).FullName)
                            Next
                            pset = rd.Repository.Environment.PropertySets("AMFSObjectPropertySet")
                            For i As Integer = 0 To pset.PropertyDefs.Count - 1
                                PropertyDefsNames.Add(pset.PropertyDefs.Item(i).FullName)
                            Next
                        Else
                            For i As Integer = 0 To commonFolderProperties.Count - 1
                                PropertyDefsNames.Add(commonFolderProperties.Item(i).FullName)
                            Next
                        End If
                    Else
                        With ft.PropertySets
                            ' GetOf the first propsets, currently there is only one 
                            For j As Integer = 0 To .Count - 1
                                Dim ps As BCPropertySet = .Item(j)
                                For i As Integer = 0 To ps.PropertyDefs.Count - 1
                                    PropertyDefsNames.Add(ps.PropertyDefs.Item(i).FullName)
                                Next
                            Next
                        End With
                    End If
                Else
                    'Document based on doc type
                    With CType(oneObject, BCDocument).DocumentType.AllPropertySets
                        For j As Integer = 0 To .Count - 1
                            Dim ps As BCPropertySet = .Item(j)
                            For i As Integer = 0 To ps.PropertyDefs.Count - 1
                                PropertyDefsNames.Add(ps.PropertyDefs.Item(i).FullName)
                            Next
                        Next
                    End With
                End If

                ' Fix bug 5223. wrong sort result and wrong result in vbs. 
                ' vbs is ok with array, but not with an object, so lets prepare the list now.
                Dim names As Object() = New Object(PropertyDefsNames.Count - 1) {}

                For i As Integer = 0 To PropertyDefsNames.Count - 1
                    names(i) = PropertyDefsNames(i)
                Next i
                GetAllPropertyNames = names

            End Using
        End Using

    End Function

    Public Function GetDocumentVersions(ByVal vaultidentifier As String, ByVal docid As String) As Object()
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)

            'Host call use this function first to identify current status of the requested version
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                ' The array is sized from VersionCount, so zero versions give an empty array.
                ' Elements are version IDs in index order from 0.
                Dim bstrVersions(doc.Versionable.VersionCount - 1) As Object
                For i As Integer = 0 To doc.Versionable.VersionCount - 1
                    bstrVersions(i) = doc.Versionable.Versions(i).Versionable.VersionID
                Next
                Return bstrVersions
            End Using

        End Using
    End Function

    Public Function GetDocumentVersionInformation(ByVal vaultidentifier As String, ByVal docid As String, ByVal verid As Object, ByVal properties As Object) As Object()
        ' Notes 20091201:
        ' In API Version 1.0.2 there already was a function GetDocumentVersionLocation, 
        ' but GetDocumentVersionInformation was mssing. 
        ' This Function returns an array 
        ' (2copied the content of the existing function "GetDocumentInformation, adjusted it 
        '  and added verid as param.)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using ver As BCDocument = doc.Versionable.Versions(verid)
                    If properties Is Nothing Then
                        Return {ver.ID, ver.DisplayName}
                    Else
                        Dim bstrProperty() As String = ConvertToStringArray(properties)
                        Dim bstrValue() As Object = rd.Repository.LoadPropertyValues(ver, bstrProperty, PropertyDefFlags.pdfFinal)
                        Return ConvertToVariantArray(bstrValue)
                    End If
                End Using
            End Using
        End Using
    End Function

    'verid is a version ID of a document. ID of a previous version of the requested version is returned.
    Public Function GetDocumentVersionLocation(ByVal vaultidentifier As String, ByVal docid As String, ByVal verid As Object, Optional ByVal relativepath As Boolean = False) As String
        ' Returns the path of the version selected by verid, absolute unless relativepath is set,
        ' with no separator inserted.
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using doc As BCDocument = rd.Repository.GetFSObject(docid)
                Using ver As BCDocument = doc.Versionable.Versions(verid)
                    If relativepath Then
                        Return ver.Path
                    Else
                        Return rd.Repository.Path(True) & ver.Path
                    End If
                End Using
            End Using
        End Using
    End Function

    'Removes all role assignments and optionaly sets the inherit from parent property of the specified folder
    'repository object is returned to caller to succesfully close repositry in caller, assignments members would
    'cause problems if closed with gc objects
    Private Sub HelperRemoveAssignedRoles(ByVal dr As BCRepository, ByVal folderid As String, ByVal newInheritFromParent As Boolean)
        Using fld As BCFolder = dr.GetFSObject(folderid)
            ' Inheritance stays off while the folder's own assignments are removed one at a time
            ' from index 0 until none remain. Only then is it set to newInheritFromParent.
            fld.Enclosure.InheritFromParent = False
            While fld.Enclosure.Assignments.Count > 0
                fld.Enclosure.Assignments.Remove(fld.Enclosure.Assignments(0).Name)
            End While
            fld.Enclosure.InheritFromParent = newInheritFromParent
        End Using
    End Sub

    Private Function GetUserRole(ByVal dr As BCRepository, ByVal Name As String) As BCUserRole
        Return dr.Environment.UserRoles(Name)
    End Function

    ''This function should assign the roles in roleNames to the users or groups in usersOrGroups
    Public Sub AssignRoles(ByVal vaultidentifier As String, ByVal folderid As String, Optional ByVal usersOrGroups As Object = Nothing, Optional ByVal roleNames As Object = Nothing)
        'If function is called with null params it resets the role assignments, with this behaviour empty launch param array must passed as {},  [] and null are not eqvivalent.


        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            ' If either list is Nothing, all assignments are removed, inheritance stays off and
            ' nothing is added.
            If usersOrGroups Is Nothing Or roleNames Is Nothing Then
                HelperRemoveAssignedRoles(rd.Repository, folderid, False)
                Exit Sub
            End If
            Using fld As BCFolder = rd.Repository.GetFSObject(folderid)
                'New in version 1.0.2
                fld.Enclosure.InheritFromParent = False
                'usersOrGroups can be an array or a single string. (Allows now multiple users or groups)
                For Each user As String In ConvertToStringArray(usersOrGroups)
                    'roleNames can be an array or a single string
                    For Each role As String In ConvertToStringArray(roleNames)
                        Dim ur As BCUserRole = GetUserRole(rd.Repository, role)
                        'Create the assignment and add it to the folders enclosure
                        Dim ass As BCUserRoleAssignment
                        ass = fld.Enclosure.NewAssignment(user, ur)
                        fld.Enclosure.Assignments.Add(ass)

                    Next
                Next
            End Using
        End Using
    End Sub

    Public Function GetVersion() As String
        'version checker script code sciprts/scripts/onclick_scripts/csts_new_BCM_Version.vbs should point to file in Vbsconnection intance directory 
        Return "1.0.0.9"
    End Function

    ''' <summary>
    ''' Returns an Array of Arrays(vBS:Array) of the current assigned role assignments to the specified folder.
    ''' bInherit indicates if the Roleassignments are inherited by its parent
    ''' 
    ''' The subarray consists of 2 entries, the user or group name and the rolename assigned:
    ''' call Con.GetRoleAssignments(vaultid, sFolderId, bInherit)
    ''' Debug bInherit
    ''' for each ass in Roleassignment 
    '''    Debug ass(0) & " - " & ass(1)
    ''' next
    ''' </summary>
    ''' <param name="vaultidentifier"></param>
    ''' <param name="folderid"></param>
    ''' <param name="inherited"></param>
    ''' <returns></returns>
    Public Function GetRoleAssignments(ByVal vaultidentifier As String, ByVal folderid As String, ByRef inherited As Boolean) As Object()
        'inherited = True returns an Array without assignments
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(folderid)
                ' inherited is set before the list is built. With no assignments an empty array is
                ' returned, and each entry is {assignment name, role display name}.
                inherited = fld.Enclosure.InheritFromParent
                Dim assignments = fld.Enclosure.Assignments
                Dim tmpArr(0 To assignments.Count - 1) As Object
                Dim index = 0
                For Each ass As BCUserRoleAssignment In assignments
                    tmpArr(index) = New Object() {ass.Name, ass.UserRole.DisplayName}
                    index = index + 1
                Next
                Return tmpArr

            End Using
        End Using
    End Function

    'This function deletes all Roleassignments and inherits Roles from previous folder
    Public Sub ResetRoleAssignments(ByVal vaultidentifier As String, ByVal folderid As String)
        Using rd As RepositoryHolder = GetRepositoryHolder(vaultidentifier)
            Using fld As BCFolder = rd.Repository.GetFSObject(folderid)
                ' Removes every assignment and then turns inheritance from the parent back on.
                HelperRemoveAssignedRoles(rd.Repository, folderid, True)
            End Using
        End Using
    End Sub

    'Below are the stubs for the functions that implement Interfaces from the EDMUI or the Import interfaces, 
    'most are not used by API clients except for Import Host and Argument
#Region "Stubs"
    ''' <summary>
    ''' The interface's File, TemplateID and Type are implemented by the private IAMImportHost2_
    ''' members below; these public members are not bound to it.
    ''' </summary>
    Public Property File As String
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property TemplateID As String
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public ReadOnly Property Type As Interop.AMEdmUI.AMIMPORT_TYPE
        Get
        End Get
    End Property

    Public ReadOnly Property Details As Interop.AMEdmUI.AMIMPORT_DETAILS Implements Interop.AMEdmUI.IAMImportHost2.Details
        Get
        End Get
    End Property

    Private Property IAMImportHost2_File As String Implements Interop.AMEdmUI.IAMImportHost2.File
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Private Property IAMImportHost2_TemplateID As String Implements Interop.AMEdmUI.IAMImportHost2.TemplateID
        Get
        End Get
        Set(value As String)
        End Set
    End Property

    Private ReadOnly Property IAMImportHost2_Type As Interop.AMEdmUI.AMIMPORT_TYPE Implements Interop.AMEdmUI.IAMImportHost2.Type
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads return Nothing for any name, and writes are discarded.
    ''' </summary>
    Public Property Argument(ByVal Name As String) As Object Implements Interop.AMEdmUI.IAMImportHost2.Argument
        Get
        End Get
        Set(value As Object)
        End Set
    End Property

    ''' <summary>
    ''' The IAMClientApp members from here on return fixed values and take no action.
    ''' </summary>
    Function CanExecuteCommand(ByVal CommandID As Object) As Boolean Implements Interop.AMEdmUI.IAMClientApp.CanExecuteCommand
        Return False
    End Function

    Public Property Confirmation(ByVal lConfID As Integer) As Boolean Implements Interop.AMEdmUI.IAMClientApp.Confirmation
        Get
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Function ExecuteCommand(ByVal CommandID As Object, ByVal varParam As Object) As Object Implements Interop.AMEdmUI.IAMClientApp.ExecuteCommand
        Return Nothing
    End Function

    Function GetClientID() As Integer Implements Interop.AMEdmUI.IAMClientApp.GetClientID
        Return 0
    End Function

    Function GetFeatures() As Integer Implements Interop.AMEdmUI.IAMClientApp.GetFeatures
        Return 65535
    End Function

    Function GetRestrictions(ByVal lFeature As Integer) As Integer Implements Interop.AMEdmUI.IAMClientApp.GetRestrictions
        Return 0
    End Function

    Function GetSelection(ByRef pvarSelection As Object) As Integer Implements Interop.AMEdmUI.IAMClientApp.GetSelection
        Return 0
    End Function

    Function HandleEvent(ByVal lEventID As Integer, ByVal varParam As Object) As Object Implements Interop.AMEdmUI.IAMClientApp.HandleEvent
        Return Nothing
    End Function

    Function ShowAssistant(ByVal lAssID As Integer) As Integer Implements Interop.AMEdmUI.IAMClientApp.ShowAssistant
        Return 0
    End Function

    Function ShowAssistantFile(ByVal bstrFileName As String) As Integer Implements Interop.AMEdmUI.IAMClientApp.ShowAssistantFile
        Return 0
    End Function

    Function ShowReferences(ByVal hParent As Integer, ByVal Document As Object) As Boolean Implements Interop.AMEdmUI.IAMClientApp.ShowReferences
        Return False
    End Function
#End Region

    'New in version 0.6.0.3
    'Creates a new sub folder with intermediate folders if not existing, folders have root folder type
    '2011-12-05, enabled script updates
    Public Function CreateNewDocumentLocal(ByVal folderPath As String, ByVal fileName As String, Optional ByVal docTypeName As String = "", Optional ByVal sourceFilePath As String = "", Optional ByVal properties As Object = Nothing, Optional ByVal values As Object = Nothing) As String
        ' Uses the shared Repository and Services as they are. There is no vault identifier, no
        ' holder and no commit, and no host objects are registered as in CreateNewDocument.
        Dim dr As BCRepository = Repository
        Using fld As BCFolder = CreatePath(dr, folderPath)
            'process import link and display
            'Handle status check in from edm-ui
            Using fui As New BCFolderUI(fld, Services)
                fui.SetOptions(ItemOptionFlags.OPTION_PERFORMCHECKIN)
                'pros 8448 This option is not supported by Extract in ver 3.6

                Using doc As BCDocument = fui.NewDocument(Nothing, fileName, docTypeName, "", sourceFilePath)
                    CreateNewDocumentLocal = doc.ID
                    ' 20091201: I propose to save the propertyvalues to the metabase after a new file has been imported. 
                    ' In the above code the new file is always imported "as 1st version" 
                    ' in AM Server. "As 1st version" means, that no additional versions, annotations etc 
                    ' will be deleted. The second version is imported as nth version, 
                    ' where n = number of versions imported up to now + 1.
                    ' Not sure if the userid of importing user will be saved in the metabase,
                    ' but all other properties which containg values must be saved in metabase. 
                    'update new document and folder properties
                    If properties IsNot Nothing Then
                        Dim bstrPropertyNames() As String = ConvertToStringArray(properties)
                        Dim bstrValues() As Object = ConvertToVariantArray(values)
                        'now call SavePropertyValues
                        dr.SavePropertyValues(doc, bstrPropertyNames, bstrValues)
                    End If

                End Using

            End Using
        End Using
    End Function

End Class
