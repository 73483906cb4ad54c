' Holds one dependency entry for an editor list, built from a JSON element and shown through
' DisplayText. FromJson reads order, product and version with fallbacks. The Order setter is the
' only member that raises PropertyChanged, and it announces both Order and DisplayText so a bound
' list refreshes its label.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json

Namespace Shell
Friend NotInheritable Class DependencyEditorRow
    Implements INotifyPropertyChanged

    Private _order As Integer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Order As Integer
        Get
            Return _order
        End Get
        Set(value As Integer)
            ' Assigning the same value raises nothing, so re-setting an unchanged order causes no
            ' refresh.
            If _order <> value Then
                _order = value
                OnPropertyChanged()
                ' DisplayText is computed from Order and has no setter, so its notification must
                ' be raised here by hand.
                OnPropertyChanged(NameOf(DisplayText))
            End If
        End Set
    End Property

    Public Property Product As String = String.Empty
    Public Property Version As String = String.Empty

    Public ReadOnly Property DisplayText As String
        Get
            ' Trim drops the trailing space when Version is empty: order 2, product "App" and
            ' version "" give "2. App".
            Return $"{Order}. {Product} {Version}".Trim()
        End Get
    End Property

    Public Function Matches(product As String, version As String) As Boolean
        ' Both parts compare ordinally and ignore case, so "App" 1.0 matches "app" 1.0.
        Return String.Equals(Me.Product, product, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(Me.Version, version, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' dependencyElement must be a JSON object, since TryGetProperty throws on other kinds. A
    ''' missing or blank "product" falls back to "packageId".
    ''' </summary>
    Public Shared Function FromJson(fallbackOrder As Integer, dependencyElement As JsonElement) As DependencyEditorRow
        Return New DependencyEditorRow With {
            .Order = ReadInteger(dependencyElement, "order", fallbackOrder),
            .Product = FirstNonEmpty(ReadString(dependencyElement, "product"), ReadString(dependencyElement, "packageId")),
            .Version = ReadString(dependencyElement, "version")
        }
    End Function

    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Only a JSON number that fits Int32 is used; 3.5, the string "3" or a missing key all return
    ''' fallback.
    ''' </summary>
    Private Shared Function ReadInteger(root As JsonElement, propertyName As String, fallback As Integer) As Integer
        Dim value As JsonElement
        Dim result As Integer
        If root.TryGetProperty(propertyName, value) AndAlso
           value.ValueKind = JsonValueKind.Number AndAlso
           value.TryGetInt32(result) Then
            Return result
        End If

        Return fallback
    End Function

    Private Shared Function ReadString(root As JsonElement, propertyName As String) As String
        Dim value As JsonElement
        If root.TryGetProperty(propertyName, value) AndAlso
           value.ValueKind = JsonValueKind.String Then
            ' Non-string kinds such as numbers or JSON null yield an empty string, so callers
            ' never receive Nothing.
            Return If(value.GetString(), String.Empty)
        End If

        Return String.Empty
    End Function

    Private Shared Function FirstNonEmpty(primary As String, fallback As String) As String
        ' Whitespace-only primary counts as missing, but fallback is returned as it stands.
        Return If(Not String.IsNullOrWhiteSpace(primary), primary, If(fallback, String.Empty))
    End Function
End Class
End Namespace
