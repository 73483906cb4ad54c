' Declares a two-level risk grade, console dock states and the row kinds of a groups pane.
Namespace Services
Public Enum BroadActionRiskLevel
    Standard
    High
End Enum
End Namespace

Namespace Models

Public Enum ConsoleDockState
    DockedBottom
    Floating
    Collapsed
End Enum
Public Enum GroupsPaneItemKind
    SectionHeader
    SystemView
    Group
End Enum


End Namespace
