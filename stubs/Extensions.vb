' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: client extensions.
Namespace BlueCieloECM.InnoCielo.Meridian.Extensions

    Public Class BCExtension
        Inherits System.ComponentModel.Component

        Public Property DisplayName As String

        Public Overridable ReadOnly Property Pages As List(Of Design.BCExtensionPageControl)
            Get
                Return New List(Of Design.BCExtensionPageControl)()
            End Get
        End Property

        Public Overridable ReadOnly Property WizardPages As List(Of Design.BCExtensionPageControl)
            Get
                Return New List(Of Design.BCExtensionPageControl)()
            End Get
        End Property

        Public Event ExtensionRegister(ByVal sender As Object, ByVal e As ExtensionRegisterEventArgs)

        Friend Sub Register(ByVal environment As BCEnvironment)
            RaiseEvent ExtensionRegister(Me, New ExtensionRegisterEventArgs(environment, Me))
        End Sub

        ''' <summary>
        ''' Records the extension for that kind in the environment.
        ''' </summary>
        Public Shared Sub AddExtensionToClass(ByVal environment As BCEnvironment, ByVal extensionRef As BCExtension, ByVal kind As ObjectKind)
            environment.Attach(kind, extensionRef)
        End Sub
    End Class

    Public Class BCExtensionSink
        Private ReadOnly _extension As BCExtension

        Public Sub New(ByVal extension As BCExtension)
            _extension = extension
        End Sub

        ''' <summary>
        ''' The client's registration on a vault's environment: raises the extension's ExtensionRegister.
        ''' </summary>
        Public Sub Register(ByVal environment As BCEnvironment)
            _extension.Register(environment)
        End Sub
    End Class

    Public Class ExtensionRegisterEventArgs
        Inherits EventArgs

        Public Sub New(ByVal environment As BCEnvironment, ByVal extensionRef As BCExtension)
            Me.Environment = environment
            Me.ExtensionRef = extensionRef
        End Sub

        Public ReadOnly Property Environment As BCEnvironment
        Public ReadOnly Property ExtensionRef As BCExtension
    End Class

    Public Enum ObjectKind
        okNone = 0
    End Enum

End Namespace

Namespace BlueCieloECM.InnoCielo.Meridian.Design

    Public Class BCExtensionPageControl
        Inherits UserControl
    End Class

End Namespace
