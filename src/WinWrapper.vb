' Adapts a raw window handle to IWin32Window so that it can act as the owner window in Windows
' Forms calls.
Imports System.Runtime.Interopservices
Imports System.Windows.forms
<ComVisible(False)> _
Public Class WinWrapper
    Implements IWin32Window

    Private _oHwnd As IntPtr

    Public Sub New(ByVal oHandle As IntPtr)
        _oHwnd = oHandle
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return _oHwnd
        End Get
    End Property
End Class
