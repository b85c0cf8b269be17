' A bindable group of ItemInstance entries with a display name, a hidden-by-default flag and a
' nullable check state. Each of those three setters raises PropertyChanged only when the stored
' value actually differs, and Type notifies nothing.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Public Class ItemGroup
    Implements INotifyPropertyChanged

    Private _displayName As String
    Private _isHiddenByDefault As Boolean
    Private _checkState As Boolean?
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property Type As String
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no event.
            If _displayName <> value Then
                _displayName = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DisplayName)))
            End If
        End Set
    End Property

    Public Property IsHiddenByDefault As Boolean
        Get
            Return _isHiddenByDefault
        End Get
        Set(value As Boolean)
            If _isHiddenByDefault <> value Then
                _isHiddenByDefault = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsHiddenByDefault)))
            End If
        End Set
    End Property

    Public Property CheckState As Boolean?
        Get
            Return _checkState
        End Get
        Set(value As Boolean?)
            ' Nullable.Equals treats two Nothing values as equal but Nothing and False as
            ' different, so only a real change among True, False and Nothing notifies.
            If Not Nullable.Equals(_checkState, value) Then
                _checkState = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CheckState)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The collection is created once and cannot be replaced, so bindings keep the same instance
    ''' and see additions and removals through its own change events.
    ''' </summary>
    Public ReadOnly Property Items As New ObservableCollection(Of ItemInstance)
End Class
