''' <summary>
''' Plays the host's part: adds a vault, registers the extension as the desktop client does, then
''' works on the vault as an outside script would.
''' </summary>
Module Program

    Sub Main()
        Dim repo As BCRepository
        ' The link is disposed when the Using block ends; only the repository it returned is used
        ' after that.
        Using link As New BCVaultLink With {.MachineName = "localhost", .DataStoreName = "Demo", .VaultName = "Plans"}
            repo = link.AddVault()
        End Using
        ' The set goes on both the document type and the environment, and its name plus the def's
        ' name give the property name "Custom.Title" used below.
        Dim custom As New BCPropertySet("Custom")
        custom.PropertyDefs.Add(New BCPropertyDef("Title"))
        Dim drawing As New BCDocumentType("Drawing")
        drawing.AllPropertySets.Add(custom)
        repo.Environment.PropertySets.Add(custom)
        repo.Environment.DocumentTypes.Add(drawing)

        Call New ICMeridianAPI.UIICMConnectionAPI().Register(repo.Environment)
        For Each extension In repo.Environment.ExtensionsOf(CType(3, ObjectKind))
            Console.WriteLine("Attached to object kind 3: " & extension.DisplayName)
        Next

        ' conn is an Object created from a COM ProgID, so each call below is bound late and
        ' checked only at run time.
        Dim conn = CreateObject("ICMeridianAPI.Connection")
        Dim vault = "\\localhost\Demo\Plans"
        Console.WriteLine("Folder: " & conn.CreateNewFolder(vault, "\Projects\Bridge"))
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "deck.txt")
        IO.File.WriteAllText(file, "Deck plan")
        Dim id = conn.CreateNewDocument(vault, "\Projects\Bridge", "deck.txt", "Drawing", file, "Custom.Title", "Bridge deck")
        Console.WriteLine("New document: " & id)
        Console.WriteLine("Location: " & conn.GetDocumentLocation(vault, id))
        Console.WriteLine("Title: " & conn.GetDocumentInformation(vault, id, "Custom.Title")(0))
    End Sub

End Module
