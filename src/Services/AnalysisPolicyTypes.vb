' Policy actions with explicit values 0 to 2; Allow is the default.
Namespace Services
Public Enum TaskProcessKillPolicyAction
    Allow = 0
    Warn = 1
    Block = 2
End Enum
End Namespace
