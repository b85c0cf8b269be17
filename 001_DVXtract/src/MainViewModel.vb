' Holds the state a bound view reads through INotifyPropertyChanged: item groups, header and
' selection counts, status and file text, and lookup tables. Only ShowHiddenGroups raises
' PropertyChanged from its own setter. Every other setter just stores its value, so code that
' changes one must call Notify with the affected names before a bound view refreshes. Summary and
' SelectionSummary are rebuilt from the counts on each read, so they need their own Notify after
' those counts change.
Imports System.ComponentModel

Public Class MainViewModel
    Implements INotifyPropertyChanged

    Private _Groups As System.Collections.ObjectModel.ObservableCollection(Of ItemGroup)

    Public Sub New()
        ' Groups starts as an empty collection rather than Nothing; replacing it later through the
        ' setter raises no event.
        Groups = New System.Collections.ObjectModel.ObservableCollection(Of ItemGroup)()
    End Sub

    Public Property Groups As System.Collections.ObjectModel.ObservableCollection(Of ItemGroup)
        Get
            Return _Groups
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of ItemGroup))
            _Groups = value
        End Set
    End Property

    Private _showHiddenGroups As Boolean
    Public Property ShowHiddenGroups As Boolean
        Get
            Return _showHiddenGroups
        End Get
        Set(value As Boolean)
            ' Returning early on an equal value means PropertyChanged fires only on an actual
            ' change.
            If _showHiddenGroups = value Then Exit Property
            _showHiddenGroups = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(ShowHiddenGroups)))
        End Set
    End Property

    Private _SelectedPath As String
    Public Property SelectedPath As String
        Get
            Return _SelectedPath
        End Get
        Set(value As String)
            _SelectedPath = value
        End Set
    End Property

    Private _TotalHeaders As Integer
    Public Property TotalHeaders As Integer
        Get
            Return _TotalHeaders
        End Get
        Set(value As Integer)
            _TotalHeaders = value
        End Set
    End Property

    Public ReadOnly Property Summary As String
        Get
            ' For example, TotalHeaders 0 reads "No headers detected yet." and 7 reads "Headers
            ' found: 7"; setting TotalHeaders does not notify for Summary.
            Return If(TotalHeaders = 0, "No headers detected yet.", $"Headers found: {TotalHeaders}")
        End Get
    End Property

    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    Private _AppVersion As String
    Public Property AppVersion As String
        Get
            Return _AppVersion
        End Get
        Set(value As String)
            _AppVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Two-level lookup from an outer string key to an inner dictionary of string keys and
    ''' ItemInstance values; it stays Nothing until assigned.
    ''' </summary>
    Private _IndexByTypeName As Dictionary(Of String, Dictionary(Of String, ItemInstance))
    Public Property IndexByTypeName As Dictionary(Of String, Dictionary(Of String, ItemInstance))
        Get
            Return _IndexByTypeName
        End Get
        Set(value As Dictionary(Of String, Dictionary(Of String, ItemInstance)))
            _IndexByTypeName = value
        End Set
    End Property

    Private _SelectedCount As Integer
    Public Property SelectedCount As Integer
        Get
            Return _SelectedCount
        End Get
        Set(value As Integer)
            _SelectedCount = value
        End Set
    End Property

    Private _TotalCount As Integer
    Public Property TotalCount As Integer
        Get
            Return _TotalCount
        End Get
        Set(value As Integer)
            _TotalCount = value
        End Set
    End Property

    Public ReadOnly Property SelectionSummary As String
        Get
            ' For example, SelectedCount 3 and TotalCount 10 read "3 / 10 selected".
            Return $"{SelectedCount} / {TotalCount} selected"
        End Get
    End Property

    Private _FileName As String
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Friend FriendlyNameMap As Dictionary(Of String, String)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises one PropertyChanged per name, in the order given; calling with no names raises
    ''' nothing.
    ''' </summary>
    Public Sub Notify(ParamArray props() As String)
        For Each p In props
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(p))
        Next
    End Sub
End Class
