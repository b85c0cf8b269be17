Imports ObdaVel.DeltaV.Fhx.Model
Imports System.ComponentModel
''' <summary>
''' Holds one item's data. Only Name, HeaderLine and IsChecked notify listeners, and only when the
''' stored value actually changes.
''' </summary>
Public Class ItemInstance
    Implements INotifyPropertyChanged

    Private _name As String
    Private _headerLine As String
    ''' <summary>
    ''' Items start unchecked until IsChecked is set to True.
    ''' </summary>
    Private _isChecked As Boolean = False

    ''' <summary>
    ''' Each raise passes the changed property's name, taken from NameOf, so renaming a property
    ''' keeps the argument in step.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' StartIndex, DbId and FhxObject raise no change notification, so set them before binding.
    ''' </summary>
    Public Property StartIndex As Integer
    Public Property DbId As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' VB string "<>" treats Nothing and "" as equal, so switching between them raises no
            ' event.
            If _name <> value Then
                _name = value
                ' The event is raised after the field is updated, so a handler that reads Name
                ' sees the new value.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End If
        End Set
    End Property

    Public Property HeaderLine As String
        Get
            Return _headerLine
        End Get
        Set(value As String)
            If _headerLine <> value Then
                _headerLine = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HeaderLine)))
            End If
        End Set
    End Property

    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            ' Setting the same Boolean again raises nothing, so writing back an unchanged value
            ' does not trigger handlers again.
            If _isChecked <> value Then
                _isChecked = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsChecked)))
            End If
        End Set
    End Property

    Public Property FhxObject As FhxObject
End Class
