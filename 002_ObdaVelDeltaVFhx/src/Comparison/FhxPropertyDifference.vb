' Records one property difference between baseline and current values, with display forms that
' tell a missing value apart from a blank one.
Namespace Comparison
	Public Class FhxPropertyDifference
		Public Property DifferenceType As FhxPropertyDifferenceType
		Public Property PropertyName As String
		Public Property BaselineValue As String
		Public Property CurrentValue As String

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

		Private Shared Function FormatDisplayValue(value As String) As String
			' This check must stay first, because IsNullOrWhiteSpace is also true for Nothing:
			' Nothing shows "N/A", while "" or "  " shows "<blank>".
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
