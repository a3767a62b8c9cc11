Public Class WorkstationRegistrationService
    Private ReadOnly _repo As WorkstationRepository

    Public Sub New(provider As IDbProvider)
        _repo = New WorkstationRepository(provider)
    End Sub

    ' Returns Registered=True on success; on failure Registered=False with
    ' a machine ErrorCode and a human Message.
    Public Structure RegisterResult
        Public Registered As Boolean
        Public ErrorCode As String
        Public Message As String
    End Structure

    ''' <summary>Register (or re-activate) this machine, honouring the
    ''' max-workstations cap. An already-known, active fingerprint is a
    ''' successful no-op activation — it never consumes a new seat.</summary>
    Public Function Register(fingerprintHash As String, workstationName As String,
                             maxWorkstations As Integer) As RegisterResult
        If String.IsNullOrWhiteSpace(fingerprintHash) Then
            Throw New ArgumentException("A machine fingerprint is required.")
        End If

        Dim existing As RegisteredWorkstation = _repo.GetByFingerprint(fingerprintHash)

        ' A machine already known to be active does not count against the
        ' cap — it keeps its existing seat.
        If existing IsNot Nothing AndAlso existing.IsActive Then
            ' Only last-seen is updated and the cap is not consulted, so an active machine keeps
            ' working even when the active count is at or above the cap.
            _repo.TouchLastSeen(fingerprintHash)
            Return New RegisterResult With {.Registered = True, .Message = "Already registered (last-seen updated)."}
        End If

        ' A new machine (or an inactive one coming back) consumes a seat —
        ' enforce the cap.
        Dim active As Integer = _repo.CountActive()
        ' A cap of zero or less means unlimited. With a cap of 3 and 3 active, a new machine is
        ' refused, and so is a released one coming back.
        If maxWorkstations > 0 AndAlso active >= maxWorkstations Then
            Return New RegisterResult With {.Registered = False, .ErrorCode = "WORKSTATION_LIMIT_REACHED",
                .Message = "The maximum number of workstations for this licence has been reached."}
        End If

        If existing IsNot Nothing Then
            ' Re-activation reuses the existing row instead of inserting a second one for the same
            ' fingerprint, and the stored name is left unchanged.
            _repo.SetActive(fingerprintHash, True)   ' re-activate a prior seat
        Else
            _repo.Insert(workstationName, fingerprintHash)
        End If
        Return New RegisterResult With {.Registered = True, .Message = "Registered."}
    End Function

    Public Sub Release(fingerprintHash As String)
        ' Only the active flag is cleared. The row stays, so a later Register re-activates it,
        ' subject to the cap.
        _repo.SetActive(fingerprintHash, False)
    End Sub

    ''' <summary>Is this machine a known, *active* registered workstation?</summary>
    Public Function Verify(fingerprintHash As String) As Boolean
        Dim ws As RegisteredWorkstation = _repo.GetByFingerprint(fingerprintHash)
        ' An unknown fingerprint and an inactive one both give False.
        Return ws IsNot Nothing AndAlso ws.IsActive
    End Function

    Public Function ActiveCount() As Integer
        Return _repo.CountActive()
    End Function
End Class
