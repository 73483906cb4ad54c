' Declares the button sets, icons and results a dialog can use; buttons and icons carry explicit
' numeric values, results do not.
Imports System.Windows
Imports Alverix.Studio.Services

Namespace Dialogs
Public Enum AlverixDialogButtons
    OK = 0
    OKCancel = 1
    YesNo = 2
    YesNoCancel = 3
End Enum
Public Enum AlverixDialogIcon
    None = 0
    Info = 1
    Warning = 2
    [Error] = 3
    Question = 4
    Danger = 5
End Enum
Public Enum AlverixDialogResult
    None
    OK
    Cancel
    Yes
    No
End Enum

End Namespace
