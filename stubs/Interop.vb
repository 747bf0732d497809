' Stand-in for the host's API (the vault server and desktop client that load this add-in), written
' from this project's calls, not from the host's code: the client's interop interfaces, with the
' members that Connection implements.
Namespace BlueCieloECM.InnoCielo.Interop.AMEdmUI

    Public Class AMIMPORT_TYPE
    End Class

    Public Class AMIMPORT_DETAILS
    End Class

    Public Interface IAMImportHost
    End Interface

    Public Interface IAMImportHost2
        ReadOnly Property Details As AMIMPORT_DETAILS
        Property File As String
        Property TemplateID As String
        ReadOnly Property Type As AMIMPORT_TYPE
        Property Argument(ByVal Name As String) As Object
    End Interface

    Public Interface IAMClientApp
        Function CanExecuteCommand(ByVal CommandID As Object) As Boolean
        Property Confirmation(ByVal lConfID As Integer) As Boolean
        Function ExecuteCommand(ByVal CommandID As Object, ByVal varParam As Object) As Object
        Function GetClientID() As Integer
        Function GetFeatures() As Integer
        Function GetRestrictions(ByVal lFeature As Integer) As Integer
        Function GetSelection(ByRef pvarSelection As Object) As Integer
        Function HandleEvent(ByVal lEventID As Integer, ByVal varParam As Object) As Object
        Function ShowAssistant(ByVal lAssID As Integer) As Integer
        Function ShowAssistantFile(ByVal bstrFileName As String) As Integer
        Function ShowReferences(ByVal hParent As Integer, ByVal Document As Object) As Boolean
    End Interface

End Namespace
