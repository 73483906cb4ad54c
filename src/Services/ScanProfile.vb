' Scan profiles; Fast is the default value as the first member.
Namespace Services
Public Enum ScanProfile
    Fast
    Balanced
    Reliable
    Custom
End Enum
End Namespace
