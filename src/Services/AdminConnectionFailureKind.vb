' Names the ways a connection can fail, with None as the default value.
Namespace Services
Public Enum AdminConnectionFailureKind
    None
    ServerUnavailable
    LocalRuntimeDependencyFailure
    ConnectionFailed
End Enum
End Namespace
