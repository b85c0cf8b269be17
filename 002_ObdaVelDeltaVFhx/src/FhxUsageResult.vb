' Collects the usage outcome for one resolved object. Analyze fills ReferencedBy, and the
' read-only properties derive the used status, reference count, source file name and type label
' from it.
Imports System.IO
Imports ObdaVel.DeltaV.Fhx.Model

Public Class FhxUsageResult

    Public Property FhxObject As FhxObject
    Public Property IsCandidate As Boolean
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so IsUsed and ReferenceCount work for objects
    ''' that nothing references.
    ''' </summary>
    Public Property ReferencedBy As New List(Of FhxUsageReference)()

    Public ReadOnly Property IsUsed As Boolean
        Get
            Return ReferencedBy.Count > 0
        End Get
    End Property

    Public ReadOnly Property ReferenceCount As Integer
        Get
            Return ReferencedBy.Count
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            If IsUsed Then
                Return "Used"
            End If

            Return "Unused"
        End Get
    End Property

    Public ReadOnly Property SourceFile As String
        Get
            If FhxObject Is Nothing OrElse String.IsNullOrWhiteSpace(FhxObject.SourceFilePath) Then
                Return String.Empty
            End If

            ' Only the file name is shown, so a path ending in \exports\area1.fhx gives
            ' "area1.fhx".
            Return Path.GetFileName(FhxObject.SourceFilePath)
        End Get
    End Property

    Public ReadOnly Property DisplayType As String
        Get
            If FhxObject Is Nothing Then
                Return ""
            End If

            ' Uses the same labelling as FhxUsageReference.DisplayType: a recipe with a non-blank
            ' TYPE shows it in brackets.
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
