' Holds one property-level difference between a baseline and a current body. It splits the dotted
' PropertyPath into the owning object path and the property name, and turns raw values into
' display text.
Namespace Comparison

Public Class FhxBodyPropertyDifference

    Public Property DifferenceType As FhxPropertyDifferenceType
    Public Property PropertyPath As String
    Public Property BaselineValue As String
    Public Property CurrentValue As String
    Public ReadOnly Property ObjectPath As String
        Get
            If String.IsNullOrWhiteSpace(PropertyPath) Then
                Return String.Empty
            End If

            ' The path is split at the last dot, so "A.B.Value" gives ObjectPath "A.B". A path
            ' with no dot has no object part and yields an empty string.
            Dim dotIndex = PropertyPath.LastIndexOf("."c)
            If dotIndex < 0 Then
                Return String.Empty
            End If

            Return PropertyPath.Substring(0, dotIndex)
        End Get
    End Property

    Public ReadOnly Property PropertyName As String
        Get
            If String.IsNullOrWhiteSpace(PropertyPath) Then
                Return String.Empty
            End If

            Dim dotIndex = PropertyPath.LastIndexOf("."c)
            If dotIndex < 0 Then
                ' With no dot the whole path is the property name, matching ObjectPath's empty
                ' result in that case.
                Return PropertyPath
            End If

            Return PropertyPath.Substring(dotIndex + 1)
        End Get
    End Property

    Public ReadOnly Property BaselineDisplayValue As String
        Get
            Return FormatDisplayValue(BaselineValue)
        End Get
    End Property

    Public ReadOnly Property CurrentDisplayValue As String
        Get
            Return FormatDisplayValue(CurrentValue)
        End Get
    End Property

    ''' <summary>
    ''' A missing value (Nothing, shown as "N/A") is kept apart from one that is present but empty
    ''' or whitespace (shown as "&lt;blank&gt;"). Any other value is returned unchanged.
    ''' </summary>
    Private Shared Function FormatDisplayValue(value As String) As String
        If value Is Nothing Then
            Return "N/A"
        End If

        If String.IsNullOrWhiteSpace(value) Then
            Return "<blank>"
        End If

        Return value
    End Function

End Class

End Namespace
