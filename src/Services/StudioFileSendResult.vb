' Carries the outcome of one file send: success flag and message, payload and transfer
' identifiers, and source name, destination path and overwrite choice.
Namespace Services
Public NotInheritable Class StudioFileSendResult
    Public Property Success As Boolean
    ''' <summary>
    ''' Text properties start as empty strings rather than Nothing.
    ''' </summary>
    Public Property Message As String = String.Empty

    Public Property PayloadId As Guid
    Public Property TransferId As Integer
    Public Property TransferGuid As Guid

    Public Property Target As String = String.Empty
    Public Property SourceFileName As String = String.Empty
    Public Property DestinationPath As String = String.Empty
    Public Property Overwrite As Boolean
End Class
End Namespace
