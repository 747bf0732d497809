' Exposes a Meridian extension to COM: the COM-visible sink class hands a new composer to its
' BCExtensionSink base. The composer sets the display name and supplies no property or wizard
' pages. When the ExtensionRegister event fires, it attaches the extension to object kind 3 in the
' registering environment.
Imports System.Runtime.Interopservices

Imports BlueCieloECM.InnoCielo.Meridian
Imports BlueCieloECM.InnoCielo.Meridian.Design
Imports BlueCieloECM.InnoCielo.Meridian.Extensions

Imports System.Windows.Forms


<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<Guid("528ea886-6549-478d-8a89-ed8fec8af482")> _
Public Class UIICMConnectionAPI
    Inherits BCExtensionSink
    Public Sub New()
        MyBase.New(New UIExtension1Composer())

    End Sub
End Class


<ComVisible(False)>
Public Class UIExtension1Composer
    Inherits BCExtension

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Chains to the parameterless constructor so that InitializeComponent runs before the
        ' instance is added to the container.
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components is disposed only on an explicit Dispose, not during finalization; the
            ' base Dispose runs either way, even if this throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DisplayName = "InnoCielo Connection API"
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property Pages() As List(Of BCExtensionPageControl)
        Get
            ' A new empty list is returned on each read, so the extension adds no pages.
            Return New List(Of BCExtensionPageControl)()
        End Get
    End Property

    Public Overrides ReadOnly Property WizardPages() As List(Of BCExtensionPageControl)
        Get
            Return New List(Of BCExtensionPageControl)()
        End Get
    End Property

    Private Sub UIExtension1Composer_ExtensionRegister(ByVal sender As Object, ByVal e As ExtensionRegisterEventArgs) Handles Me.ExtensionRegister
        BCExtension.AddExtensionToClass(e.Environment, e.ExtensionRef, CType(3, ObjectKind))
    End Sub

End Class
