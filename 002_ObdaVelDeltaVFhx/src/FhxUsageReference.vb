' Records one object that references an analysed object, with the text to show for that reference.
' Its type label adds a recipe's TYPE header, as in "BATCH_RECIPE (PROCEDURE)", and otherwise is
' the raw object type.
Imports ObdaVel.DeltaV.Fhx.Model

Public Class FhxUsageReference

    Public Property FhxObject As FhxObject
    Public Property DisplayName As String

    Public ReadOnly Property DisplayType As String
        Get
            If FhxObject Is Nothing Then
                Return ""
            End If

            If String.Equals(FhxObject.ObjectType, "BATCH_RECIPE", StringComparison.OrdinalIgnoreCase) Then
                Dim recipeType As String = Nothing
                If FhxObject.HeaderAttributes.TryGetValue("TYPE", recipeType) AndAlso Not String.IsNullOrWhiteSpace(recipeType) Then
                    Return $"BATCH_RECIPE ({recipeType})"
                End If
            End If

            Return FhxObject.ObjectType
        End Get
    End Property

End Class
