' Wraps a BCRepository so that its lifetime can be ended with a Using block. On disposal the
' repository is either committed and then disposed, or only disposed, depending on the flag given
' to the constructor. When CheckSerialization is called, it claims a client license for the
' repository's user from the license server of the repository's AM server, and keeps that license
' until disposal.
Imports BlueCieloECM.InnoCielo.Meridian
Imports BlueCieloECM.InnoCielo.Meridian.Server
Imports System.Windows.Forms

Class RepositoryHolder
    Implements IDisposable
    Private _repository As BCRepository
    ''' <summary>
    ''' When True, Dispose commits the repository before disposing it, unless the repository has
    ''' been revoked.
    ''' </summary>
    Private _commitAndDispose As Boolean
    Private disposed As Boolean = False
    Private _license As BCLicense

    Public Sub New(repository As BCRepository, commitAndDispose As Boolean)
        _repository = repository
        _commitAndDispose = commitAndDispose
    End Sub

    Public ReadOnly Property Repository() As BCRepository
        Get
            Return _repository
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the claim succeeds; on any failure it shows an error box and throws
    ''' an ApplicationException that wraps the cause, so it never returns False.
    ''' </summary>
    Public Function CheckSerialization() As Boolean

        Dim c(8) As Char
        c(0) = "M"c
        c(1) = "-"c
        c(2) = c(1)
        c(3) = "D"c
        c(4) = "N"c
        c(5) = "A"c
        c(6) = "X"c
        c(7) = c(6)
        Dim sProductCode As String = ""
        ' Concatenates the characters into the product code that is passed to ClaimLicense.
        For Each s In c
            sProductCode = sProductCode & s
        Next
        ' The server connection is disposed once the claim succeeds or fails, but a claimed
        ' license stays referenced in _license.
        Using oServer As New BCServer(_repository.AMServer.Address)

            Try
                _license = oServer.LicenseServer.ClaimLicense(sProductCode, "", _repository.User)
            Catch ex As Exception

                ' License server is down
                MessageBox.Show("No client license available.", "Bluecielo [M] ConnectionAPI", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Throw New ApplicationException("Bluecielo [M] ConnectionAPI: no client license available.", ex)
            End Try
        End Using


        Return True

    End Function


    ' Protected implementation of Dispose pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Makes repeated Dispose calls do nothing after the first.
        If disposed Then
            Return
        End If

        If _license IsNot Nothing Then
            _license = Nothing
        End If

        If _commitAndDispose Then
            ' A revoked repository is not committed, but it is still disposed below, as it is
            ' when Commit throws.
            Try
                If Not _repository.IsRevoked Then
                    Me._repository.Commit()
                End If
            Finally
                DirectCast(Me._repository, DisposableObject).Dispose()
            End Try
        Else
            DirectCast(Me._repository, DisposableObject).Dispose()
        End If

        ' Note disposing has been done.
        disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
