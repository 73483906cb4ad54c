Imports System.Text.Json

Namespace Protocol

    ''' <summary>
    ''' The one JSON setting both ends of the admin protocol share: property names match without
    ''' regard to case.
    ''' </summary>
    Public NotInheritable Class JsonProtocolSerializer

        Private Shared ReadOnly Options As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        Private Sub New()
        End Sub

        Public Shared Function SerializeObject(Of T)(value As T) As String
            Return JsonSerializer.Serialize(value, Options)
        End Function

        ''' <summary>
        ''' A blank document reads as Nothing, so an empty payload is not an error.
        ''' </summary>
        Public Shared Function DeserializeObject(Of T)(json As String) As T
            If String.IsNullOrWhiteSpace(json) Then Return Nothing
            Return JsonSerializer.Deserialize(Of T)(json, Options)
        End Function

    End Class

End Namespace
