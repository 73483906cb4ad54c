' Carries the outcome of one admin connection attempt: connection and sign-in flags, the signed-in
' identity with its roles and permissions, server status, a failure kind, and two-factor challenge
' and trusted-device data. Strings start empty and lists start as new instances, so an unset
' result reads as "nothing" rather than null. Two derived properties turn the free-text AuthState
' into the checks callers branch on.
Imports Alverix.Protocol.Admin

Namespace Services
Public Class AdminConnectionResult

    Public Property IsConnected As Boolean
    Public Property IsAuthenticated As Boolean
    Public Property Message As String = String.Empty
    Public Property UserId As Guid
    Public Property Username As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property Roles As New List(Of String)
    Public Property EffectivePermissions As New List(Of String)
    Public Property IsProtected As Boolean
    Public Property IsFullAdmin As Boolean
    Public Property Status As ServerStatusResponseDto = Nothing
    Public Property FailureKind As AdminConnectionFailureKind = AdminConnectionFailureKind.None
    ''' <summary>
    ''' Compared case-insensitively by the two derived properties below; any value they do not name,
    ''' including empty, makes both of them false.
    ''' </summary>
    Public Property AuthState As String = String.Empty
    Public Property ChallengeId As Guid?
    Public Property ChallengeExpiresUtc As DateTimeOffset?
    Public Property RecoveryCodeAllowed As Boolean
    Public Property TrustedDevicesAllowed As Boolean
    Public Property TrustedDeviceDays As Integer
    ''' <summary>
    ''' Starts as the text "None" rather than empty, unlike the other string properties.
    ''' </summary>
    Public Property TwoFactorMethod As String = "None"
    Public Property RecoveryCodes As New List(Of String)
    Public Property TrustedDeviceId As String = String.Empty
    Public Property TrustedDeviceToken As String = String.Empty
    Public Property TrustedDeviceExpiresUtc As DateTimeOffset?
    Public Property ServerIdentityThumbprint As String = String.Empty

    ''' <summary>
    ''' True for both the "enter a code" state and the "set up two-factor first" state, so callers
    ''' can treat them as one pending step.
    ''' </summary>
    Public ReadOnly Property IsTwoFactorPending As Boolean
        Get
            Return String.Equals(AuthState, "TwoFactorRequired", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(AuthState, "TwoFactorSetupRequired", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' True when the challenge can no longer be answered (expired, exhausted, not found or
    ''' invalid), which differs from a pending challenge.
    ''' </summary>
    Public ReadOnly Property IsTwoFactorChallengeInvalidated As Boolean
        Get
            Return String.Equals(AuthState, "ChallengeExpired", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(AuthState, "ChallengeExhausted", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(AuthState, "ChallengeNotFound", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(AuthState, "ChallengeInvalid", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

End Class
End Namespace
