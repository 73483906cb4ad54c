' Represents a dependency entry made of a product, a version and a position, and tells bound views
' when the position changes. Only Order raises change events, and it also raises one for
' DisplayText because that text is built from Order; changes to Product or Version are not
' announced.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Shell
Friend NotInheritable Class LocalDependencyRow
    Implements INotifyPropertyChanged

    Private _order As Integer

    Public Property Order As Integer
        Get
            Return _order
        End Get

        Set
            ' Notification is skipped when the value is unchanged, so assigning the same order
            ' again raises nothing.
            If _order <> Value Then
                _order = Value
                OnPropertyChanged(NameOf(Order))
                OnPropertyChanged(NameOf(DisplayText))
            End If
        End Set

    End Property

    Public Property Product As String = String.Empty
    Public Property Version As String = String.Empty

    Public ReadOnly Property DisplayText As String
        Get
            ' Trim removes the trailing space when Version is empty, so order 2 with product
            ' "Runtime" gives "2. Runtime".
            Return $"{Order}. {Product} {Version}".Trim()
        End Get
    End Property

    ''' <summary>
    ''' Both fields are compared ordinally ignoring case, so "Foo"/"1.0" matches "FOO"/"1.0".
    ''' </summary>
    Public Function Matches(product As String, version As String) As Boolean
        Return String.Equals(product, Me.Product, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(version, Me.Version, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
End Namespace
