' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: the desktop client's document and folder UI.
Namespace BlueCieloECM.InnoCielo.Meridian.Client

    Public Class BCFolderUI
        Inherits DisposableObject
        Private ReadOnly _folder As BCFolder
        Private _options As ItemOptionFlags

        Public Sub New(ByVal folder As BCFolder, ByVal services As BCServiceProvider)
            If services IsNot Nothing AndAlso services.Disposed Then Throw New ObjectDisposedException("BCServiceProvider")
            _folder = folder
        End Sub

        Public Sub SetOptions(ByVal options As ItemOptionFlags)
            _options = options
        End Sub

        ''' <summary>
        ''' A new document of that type (none for ""), with the source file's content, else the
        ''' named template's, else none; released with OPTION_PERFORMCHECKIN, else under revision.
        ''' </summary>
        Public Function NewDocument(ByVal owner As IWin32Window, ByVal name As String, ByVal typeName As String, ByVal templateName As String, ByVal sourceFile As String) As BCDocument
            Dim vault = _folder.Data.Vault
            Dim type = If(String.IsNullOrEmpty(typeName), Nothing, vault.Environment.DocumentTypes(typeName))
            Dim d = vault.Add(_folder.Data, False, name)
            d.DocType = type
            If Not String.IsNullOrEmpty(sourceFile) Then
                d.Content = IO.File.ReadAllBytes(sourceFile)
            ElseIf Not String.IsNullOrEmpty(templateName) Then
                d.Content = type.DocumentTemplates(templateName).Content
            End If
            d.SyncLatest()
            If (_options And ItemOptionFlags.OPTION_PERFORMCHECKIN) = 0 Then d.Flag = 16
            Return d.View()
        End Function
    End Class

    Public Class BCDocumentUI
        Inherits DisposableObject
        Private ReadOnly _doc As BCDocument

        Public Sub New(ByVal doc As BCDocument)
            _doc = doc
        End Sub

        Public Property Options As StorageOptionFlags

        ''' <summary>
        ''' 2 while the document is under revision, else 0.
        ''' </summary>
        Public ReadOnly Property Status As Integer
            Get
                Return If(_doc.Data.UnderRevision, 2, 0)
            End Get
        End Property

        Public Sub LoadFromFile(ByVal path As String)
            _doc.Data.Content = IO.File.ReadAllBytes(path)
        End Sub

        Public Sub SetLock(ByVal kind As LockKind)
            _doc.Data.Lock = kind
        End Sub

        ''' <summary>
        ''' The lock last set.
        ''' </summary>
        Public ReadOnly Property Lock As LockKind
            Get
                Return _doc.Data.Lock
            End Get
        End Property

        ''' <summary>
        ''' The document's file in a local workspace under the temp folder: cskCached writes the
        ''' stored content there, cskWorkingCopy only when the file is missing, and cskMetabase
        ''' stores the file's content into the vault.
        ''' </summary>
        Public Function Location(ByVal kind As CacheSyncKind) As String
            Dim d = _doc.Data
            Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "LocalWorkspace", d.Vault.DataStoreName, d.Vault.VaultName, d.ID)
            IO.Directory.CreateDirectory(folder)
            Dim file = IO.Path.Combine(folder, d.Name)
            If kind = CacheSyncKind.cskCached OrElse (kind = CacheSyncKind.cskWorkingCopy AndAlso Not IO.File.Exists(file)) Then
                IO.File.WriteAllBytes(file, d.Content)
            ElseIf kind = CacheSyncKind.cskMetabase AndAlso IO.File.Exists(file) Then
                d.Content = IO.File.ReadAllBytes(file)
            End If
            Return file
        End Function

        ''' <summary>
        ''' Each line "Set.Name=Value" of the content sets that property.
        ''' </summary>
        Public Sub ReadTitleBlockFields()
            For Each line In Lines()
                Dim i = line.IndexOf("="c)
                If i > 0 AndAlso line.Substring(0, i).Contains(".") Then _doc.Data.Props(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            Next
        End Sub

        ''' <summary>
        ''' Writes the property values into the content as "Set.Name=Value" lines, replacing the old ones.
        ''' </summary>
        Public Sub WriteTitleBlockFields(ByVal flags As TitleBlockUpdateFlags)
            Dim d = _doc.Data
            Dim kept = Lines().Where(Function(l) l.IndexOf("="c) <= 0 OrElse Not d.Props.ContainsKey(l.Substring(0, l.IndexOf("="c)).Trim()))
            Dim fields = d.Props.Select(Function(p) p.Key & "=" & CStr(p.Value))
            d.Content = Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, kept.Concat(fields)) & vbCrLf)
        End Sub

        Private Function Lines() As String()
            Return Text.Encoding.UTF8.GetString(_doc.Data.Content).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Function
    End Class

    Public Class BCDocumentTemplateUI
        Inherits DisposableObject
        Private ReadOnly _template As BCDocumentTemplate

        Public Sub New(ByVal template As BCDocumentTemplate)
            _template = template
        End Sub

        Public Sub SaveToFile(ByVal path As String)
            IO.File.WriteAllBytes(path, _template.Content)
        End Sub
    End Class

    ''' <summary>
    ''' The new-document wizard: a modal dialog titled with the document's name, with OK and Cancel.
    ''' </summary>
    Public Class BCObjectExtender
        Inherits DisposableObject
        Private ReadOnly _doc As BCDocument
        Private ReadOnly _owner As IWin32Window

        Public Sub New(ByVal doc As BCDocument, ByVal services As BCServiceProvider, ByVal owner As IWin32Window)
            _doc = doc
            _owner = owner
        End Sub

        ''' <summary>
        ''' Cancel throws an exception whose InnerException is a COMException with ErrorCode -2147213281.
        ''' </summary>
        Public Sub RunNewWizard()
            Using wizard As New Form With {.Text = _doc.DisplayName}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = ok.Right + 8}
                wizard.Controls.AddRange({ok, cancel})
                wizard.AcceptButton = ok
                wizard.CancelButton = cancel
                If wizard.ShowDialog(_owner) <> DialogResult.OK Then
                    Throw New ApplicationException("The wizard was cancelled.", New Runtime.InteropServices.COMException("Cancelled", -2147213281))
                End If
            End Using
        End Sub
    End Class

    Public Class BCEdmItemsUI
        Inherits DisposableObject
        Private ReadOnly _doc As BCDocument

        Public Sub New(ByVal doc As BCDocument, ByVal services As BCServiceProvider)
            _doc = doc
        End Sub

        ''' <summary>
        ''' 101 deletes the document, 102 and 103 begin its revision, 105 revokes it, 106 and 107 end it.
        ''' </summary>
        Public Sub InvokeCommand(ByVal owner As IWin32Window, ByVal command As ItemCommand)
            Dim d = _doc.Data
            Select Case command
                Case ItemCommand.CMD_DELETE : d.Vault.Remove(d)
                Case ItemCommand.CMD_TAKE, ItemCommand.CMD_TAKE_FORCED : d.Move(Sub() d.Flag = 16)
                Case ItemCommand.CMD_DROP : d.Revoke()
                Case ItemCommand.CMD_PUT, ItemCommand.CMD_RELEASE : d.Move(Sub() d.Flag = 1)
                Case Else : Throw New NotSupportedException("Command " & CInt(command) & " is not supported")
            End Select
        End Sub
    End Class

    Public Enum ItemOptionFlags
        OPTION_PERFORMCHECKIN = 1
    End Enum

    Public Enum ItemCommand
        CMD_DELETE = 101
        CMD_TAKE = 102
        CMD_TAKE_FORCED = 103
        CMD_DROP = 105
        CMD_PUT = 106
        CMD_RELEASE = 107
    End Enum

    Public Enum TitleBlockUpdateFlags
        All = -1
    End Enum

    Public Enum CacheSyncKind
        cskCached = 1
        cskWorkingCopy = 2
        cskMetabase = 3
    End Enum

    Public Enum StorageOptionFlags
        sofRetainQuickLink = 1
    End Enum

    Public Enum LockKind
        lkNone = 0
        lkTemporary = 1
    End Enum

End Namespace
