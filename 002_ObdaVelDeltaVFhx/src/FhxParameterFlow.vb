''' <summary>
''' Holds one parent-to-child parameter link through a step, with the child's value, limits and
''' units, and turns the two load flags into display text.
''' </summary>
Public Class FhxParameterFlow
    Public Property ParentRecipe As String
    Public Property ParentRecipeType As String
    Public Property ParentParameter As String
    Public Property ParentParameterLoaded As Boolean
    Public Property StepName As String
    Public Property StepDefinition As String
    Public Property ChildDefinitionType As String

    Public Property ChildParameter As String
    Public Property ChildParameterLoaded As Boolean
    Public Property ChildParameterType As String
    Public Property ChildParameterDirection As String
    Public Property Origin As String
    Public Property CurrentValue As String
    Public Property LowLimit As String
    Public Property HighLimit As String
    Public Property Units As String
    Public Property SourceFile As String
    Public ReadOnly Property ParentStatus As String
        Get
            ' A blank or whitespace parent parameter gives an empty status, so rows without a
            ' parent show nothing instead of "Not loaded".
            If String.IsNullOrWhiteSpace(ParentParameter) Then Return ""
            Return If(ParentParameterLoaded, "Loaded", "Not loaded")
        End Get
    End Property
    Public ReadOnly Property ChildStatus As String
        Get
            ' Unlike ParentStatus, there is no blank case here, so every row shows "Loaded" or
            ' "Not loaded".
            Return If(ChildParameterLoaded, "Loaded", "Not loaded")
        End Get
    End Property

End Class
