' Describes one entry of a line comparison. Nullable line numbers let either side carry no line.
Namespace Comparison

Public Class FhxLineDifference

    Public Property DifferenceType As FhxDifferenceType

    Public Property BaselineLine As String
    Public Property CurrentLine As String

    Public Property BaselineLineNumber As Integer?
    Public Property CurrentLineNumber As Integer?

    Public Property BaselineComparisonKey As String
    Public Property CurrentComparisonKey As String

    ''' <summary>
    ''' Supplies the Status column text. Unchanged or any other type yields an empty string, which
    ''' the HTML exporter never displays because it skips Unchanged rows.
    ''' </summary>
    Public ReadOnly Property DifferenceText As String
        Get
            Select Case DifferenceType
                Case FhxDifferenceType.Added
                    Return "Added"
                Case FhxDifferenceType.Removed
                    Return "Removed"
                Case FhxDifferenceType.Changed
                    Return "Changed"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

End Class

End Namespace
