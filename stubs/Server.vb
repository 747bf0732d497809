' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: script objects, vault scripts and the licence
' server, which refuses every claim.
Namespace BlueCieloECM.InnoCielo.Meridian.Server

    ''' <summary>
    ''' The host sets Repository and Services when a vault script creates the object.
    ''' </summary>
    Public Class BCScriptCallableObject
        Public Property Repository As BCRepository
        Public Property Services As BCServiceProvider
    End Class

    Public Class BCServer
        Implements IDisposable

        Public Sub New(ByVal address As String)
            Me.Address = address
        End Sub

        Public ReadOnly Property Address As String
        Public ReadOnly Property LicenseServer As New BCLicenseServer()

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BCLicenseServer
        Public Function ClaimLicense(ByVal product As String, ByVal options As String, ByVal user As String) As BCLicense
            Throw New UnauthorizedAccessException("The licence server refuses every claim.")
        End Function
    End Class

    Public Class BCLicense
    End Class

End Namespace

Namespace BlueCieloECM.InnoCielo.Meridian.Scripting

    Public Class BCSMetadata
        Inherits DisposableObject
        Private ReadOnly _target As BCFSObject

        Public Sub New(ByVal services As BCServiceProvider, ByVal obj As BCFSObject)
            _target = obj
        End Sub

        ''' <summary>
        ''' Calls the public function of that name on the vault's script object with (obj, args).
        ''' </summary>
        Public Function EvaluateScriptExpression(ByVal name As String, ByVal args As Object) As Object
            Return CallByName(_target.Data.Vault.Script, name, CallType.Method, _target, args)
        End Function
    End Class

End Namespace
