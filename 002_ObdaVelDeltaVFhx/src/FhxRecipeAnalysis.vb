' Plain data classes hold the results of analysing recipes from FHX files, with no parsing or
' analysis logic of their own. FhxRecipeAnalysis is the top-level result and groups the recipes,
' recipe tree roots, phase usages and parameter records into separate lists. A recipe keeps its
' steps in order, and a step can point back to another FhxRecipeInfo, so a recipe hierarchy can be
' walked and mirrored in FhxRecipeTreeNode children. The only computed members are read-only
' properties that turn stored values into display text.
Imports ObdaVel.DeltaV.Fhx.Model

''' <summary>
''' Each list starts empty, so code filling it can call Add at once; any setter can still swap in
''' another list or Nothing.
''' </summary>
Public Class FhxRecipeAnalysis

    Public Property Recipes As New List(Of FhxRecipeInfo)
    Public Property RecipeTreeRoots As New List(Of FhxRecipeTreeNode)
    Public Property PhaseUsages As New List(Of FhxPhaseUsage)
    Public Property PhaseParameters As New List(Of FhxPhaseParameterInfo)
    Public Property ParameterUsages As New List(Of FhxRecipeParameterUsage)
    Public Property ParameterFlows As New List(Of FhxParameterFlow)
    Public Property ParameterChains As New List(Of FhxParameterChain)
    Public Property ParameterAnalysisRows As New List(Of FhxParameterAnalysisRow)
End Class

Public Class FhxRecipeInfo
    Public Property FhxObject As FhxObject
    Public Property Name As String
    Public Property RecipeType As String
    Public Property EquipmentUnitClass As String
    Public Property SourceFile As String
    ''' <summary>
    ''' Steps starts as an empty list, and a recipe with no steps keeps that empty list.
    ''' </summary>
    Public Property Steps As New List(Of FhxRecipeStep)

    Public ReadOnly Property DisplayType As String
        Get
            ' A null or whitespace RecipeType gives "BATCH_RECIPE"; "UNIT" gives "BATCH_RECIPE
            ' (UNIT)".
            Return If(String.IsNullOrWhiteSpace(RecipeType), "BATCH_RECIPE", $"BATCH_RECIPE ({RecipeType})")
        End Get
    End Property
End Class

Public Class FhxRecipeStep
    Public Property StepName As String
    Public Property Definition As String
    Public Property DefinitionType As String
    Public Property DefinitionLoaded As Boolean
    ''' <summary>
    ''' When set, this links the step to the recipe its definition names, which is what lets nested
    ''' recipes be followed downward.
    ''' </summary>
    Public Property ResolvedRecipe As FhxRecipeInfo
    Public Property FhxObject As FhxObject
    Public Property Sequence As Integer

    Public ReadOnly Property DefinitionStatus As String
        Get
            Return If(DefinitionLoaded, "Loaded", "Not loaded")
        End Get
    End Property
End Class

Public Class FhxPhaseUsage
    Public Property Phase As String
    Public Property PhaseLoaded As Boolean
    Public Property ProcedureName As String
    Public Property UnitProcedureName As String
    Public Property OperationName As String
    Public Property Recipe As String
    Public Property RecipeType As String
    Public Property StepName As String
    Public Property RecipePath As String
    Public Property SourceFile As String

    Public ReadOnly Property PhaseStatus As String
        Get
            Return If(PhaseLoaded, "Loaded", "Not loaded")
        End Get
    End Property
End Class

Public Class FhxRecipeParameterUsage
    Public Property EntryType As String
    Public Property Recipe As String
    Public Property RecipeType As String
    Public Property StepName As String
    Public Property StepDefinition As String
    Public Property Parameter As String
    Public Property ParameterType As String
    Public Property Connection As String
    Public Property Origin As String
    Public Property DeferredTo As String
    Public Property ParameterGroup As String
    Public Property Description As String
    Public Property CurrentValue As String
    Public Property LowLimit As String
    Public Property HighLimit As String
    Public Property Units As String
    Public Property Scalable As String
    Public Property SourceFile As String
    Public Property SourceLine As Integer

    Public ReadOnly Property Mapping As String
        Get
            ' DeferredTo is shown only for deferred entries: Origin "deferred" with DeferredTo "X"
            ' gives "X", while Origin "DEFERRED" with a blank DeferredTo, or any other Origin,
            ' gives "".
            Return If(String.Equals(Origin, "DEFERRED", StringComparison.OrdinalIgnoreCase) AndAlso
                      Not String.IsNullOrWhiteSpace(DeferredTo), DeferredTo, "")
        End Get
    End Property
End Class

''' <summary>
''' Nodes form a tree through Children, which starts empty, so a leaf is a node whose list was never
''' filled.
''' </summary>
Public Class FhxRecipeTreeNode
    Public Property DisplayName As String
    Public Property Definition As String
    Public Property DefinitionType As String
    Public Property Status As String
    Public Property SourceFile As String
    Public Property Recipe As FhxRecipeInfo
    Public Property RecipeStep As FhxRecipeStep
    Public Property Children As New List(Of FhxRecipeTreeNode)
End Class

Public Class FhxPhaseParameterInfo
    Public Property PhaseName As String
    Public Property ParameterName As String
    Public Property ParameterType As String
    Public Property Direction As String
    Public Property CurrentValue As String
    Public Property LowLimit As String
    Public Property HighLimit As String
    Public Property Units As String
    Public Property Scalable As String
    Public Property SourceFile As String
    Public Property SourceLine As Integer
End Class
