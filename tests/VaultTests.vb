''' <summary>
''' Tests vault-level calls on Connection. It checks that the vault name resolves from each address
''' form or from a set Repository, that a bad address and a missing one both raise errors, that the
''' API version string is exact, and that the UI extension registers in an environment.
''' </summary>
Public Class VaultTests

    <Fact>
    Public Sub GetVaultNameOpensTheVaultOfEachAddressForm()
        Dim store = NewVault().Name
        Dim named = NewVault("Vault")
        Dim conn As New Connection()
        ' A \\machine\store address and a bare store name resolve to the same vault.
        Assert.Equal(store, conn.GetVaultName("\\host\" & store))
        Assert.Equal(store, conn.GetVaultName(store))
        Assert.Equal("Vault", conn.GetVaultName(Address(named)))
        conn.Repository = named
        Assert.Equal("Vault", conn.GetVaultName())
    End Sub

    <Fact>
    Public Sub GetVaultNameRejectsABadAddressAndAMissingRepository()
        Dim conn As New Connection()
        Assert.Contains("use syntax", Assert.Throws(Of ApplicationException)(Function() conn.GetVaultName("\\hostonly")).Message)
        ' With no address and no Repository set, an ApplicationException is raised rather than a
        ' null reference error.
        Assert.Contains("repository is nothing", Assert.Throws(Of ApplicationException)(Function() conn.GetVaultName()).Message)
    End Sub

    <Fact>
    Public Sub GetVersionGivesTheApiVersion()
        Assert.Equal("1.0.0.9", New Connection().GetVersion())
    End Sub

    <Fact>
    Public Sub RegisteringTheExtensionAttachesItToKind3()
        Dim env = NewVault().Environment
        Call New UIICMConnectionAPI().Register(env)
        ' Registration must list the extension, by its display name, under the object kind cast
        ' from 3.
        Assert.Equal({"InnoCielo Connection API"}, env.ExtensionsOf(CType(3, ObjectKind)).Select(Function(e) e.DisplayName))
    End Sub

End Class
