' Supplies line helpers for comparisons: treating blank lines as ignorable, trimming trailing
' whitespace, and spotting user/time stamp lines.
Imports System.Text.RegularExpressions

Namespace Comparison

Public NotInheritable Class FhxComparisonNormalizer

    ''' <summary>
    ''' Matches optional leading whitespace, then user="…", whitespace and time= followed by digits,
    ''' ignoring case. Anything may follow the digits.
    ''' </summary>
    Private Shared ReadOnly _rxUserTime As New Regex("^\s*user=""[^""]*""\s+time=\d+.*$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Sub New()
    End Sub

    Public Shared Function ShouldIgnoreLine(ByVal line As String) As Boolean
        If String.IsNullOrWhiteSpace(line) Then Return True

        Return False
    End Function

    Public Shared Function NormalizeLine(ByVal line As String) As String
        If line Is Nothing Then Return String.Empty

        Return line.TrimEnd()
    End Function

    Public Shared Function IsUserTimeLine(ByVal line As String) As Boolean
        If String.IsNullOrWhiteSpace(line) Then Return False
        Return _rxUserTime.IsMatch(line)
    End Function

End Class

End Namespace
