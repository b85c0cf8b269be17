' Reads the source lines of FHX batch exports and turns them into one recipe analysis result.
' Recipe objects and phase class objects are picked from the resolved object set, and each
' object's text range is found by counting braces. That range is then scanned line by line with
' the shared compiled patterns to collect steps, recipe and step parameters, and phase parameters.
' Derived views are built from those lists in a fixed order: flows link each step parameter to
' what feeds it, and chains follow deferred flows down through nested recipes. The recipe tree
' links steps to called recipes, and phase usages and analysis rows walk that tree, so each stage
' depends on lists written by the stages before it.
Imports System.Text.RegularExpressions
Imports ObdaVel.DeltaV.Fhx.Model

''' <summary>
''' Holds no instance state. Analyze is the only public entry point, and every other member is a
''' shared helper that writes into the result object Analyze passes along.
''' </summary>
Public Class FhxRecipeAnalyzer
    ''' <summary>
    ''' Matches a STEP line. Group 1 is the step name and group 2 is the definition it calls; both
    ''' must be non-empty and free of quotes. For example, STEP NAME="P1:1" DEFINITION="PH_ADD"
    ''' gives P1:1 and PH_ADD.
    ''' </summary>
    Private Shared ReadOnly _rxStep As New Regex("^\s*STEP\s+NAME\s*=\s*""([^""]+)""\s+DEFINITION\s*=\s*""([^""]+)""",
                                             RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly _rxEquipmentUnitClass As New Regex(
        "^\s*EQUIPMENT_UNIT_CLASS\s*=\s*""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Group 1 is the quoted parameter name and group 2 is the unquoted TYPE token, which runs up
    ''' to the next whitespace.
    ''' </summary>
    Private Shared ReadOnly _rxFormulaParameter As New Regex(
        "^\s*FORMULA_PARAMETER\s+NAME\s*=\s*""([^""]+)""\s+TYPE\s*=\s*([^\s]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Only the name is captured here; ORIGIN, DEFERRED_TO and GROUP are read from the following
    ''' block by ParseStepParameterBlock.
    ''' </summary>
    Private Shared ReadOnly _rxStepParameter As New Regex(
        "^\s*STEP_PARAMETER\s+NAME\s*=\s*""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Captures the unquoted CONNECTION token, stored as the direction of a recipe formula
    ''' parameter.
    ''' </summary>
    Private Shared ReadOnly _rxConnection As New Regex(
        "^\s*CONNECTION\s*=\s*([^\s]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Captures the unquoted ORIGIN token, which BuildParameterFlows and BuildParameterChains
    ''' compare against DEFERRED, CONSTANT and OPERATOR.
    ''' </summary>
    Private Shared ReadOnly _rxOrigin As New Regex(
        "^\s*ORIGIN\s*=\s*([^\s]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Captures the quoted name of the superior recipe parameter a deferred step parameter takes
    ''' its value from.
    ''' </summary>
    Private Shared ReadOnly _rxDeferredTo As New Regex(
        "^\s*DEFERRED_TO\s*=\s*""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Allows empty quotes, so GROUP="" matches and overwrites an earlier group with an empty
    ''' string.
    ''' </summary>
    Private Shared ReadOnly _rxGroupAttribute As New Regex(
        "^\s*GROUP\s*=\s*""([^""]*)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly _rxDescriptionAttribute As New Regex(
        "^\s*DESCRIPTION\s*=\s*""([^""]*)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The quoted name is looked up against declared parameters; instances whose name matches no
    ''' declaration in the same object are ignored.
    ''' </summary>
    Private Shared ReadOnly _rxAttributeInstance As New Regex(
        "^\s*ATTRIBUTE_INSTANCE\s+NAME\s*=\s*""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Detects the line that opens a value block. The word boundary rejects longer words such as
    ''' VALUES or VALUE_X.
    ''' </summary>
    Private Shared ReadOnly _rxAttributeValue As New Regex(
        "^\s*VALUE\b",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' This and the following value patterns are not anchored to the line start, because they run
    ''' over the joined text of a whole value block; the first occurrence in that text wins.
    ''' </summary>
    Private Shared ReadOnly _rxStringValue As New Regex(
        "\bSTRING_VALUE\s*=\s*""([^""]*)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly _rxSet As New Regex(
        "\bSET\s*=\s*""([^""]*)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Group 1 holds a quoted value and group 2 a bare token ending at whitespace or a closing
    ''' brace, so CV=12.5} yields 12.5 in group 2 and CV="ON" yields ON in group 1. The leading word
    ''' boundary keeps longer names that merely end in CV from matching.
    ''' </summary>
    Private Shared ReadOnly _rxCurrentValue As New Regex(
        "\bCV\s*=\s*(?:""([^""]*)""|([^\s}]+))",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Same two-way capture as the CV pattern: quoted text in group 1, bare token in group 2.
    ''' </summary>
    Private Shared ReadOnly _rxLowLimit As New Regex(
        "\bLOW\s*=\s*(?:""([^""]*)""|([^\s}]+))",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly _rxHighLimit As New Regex(
        "\bHIGH\s*=\s*(?:""([^""]*)""|([^\s}]+))",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Quoted units, possibly empty; callers trim the captured text.
    ''' </summary>
    Private Shared ReadOnly _rxUnits As New Regex(
        "\bUNITS\s*=\s*""([^""]*)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Bare token ending at whitespace or a closing brace.
    ''' </summary>
    Private Shared ReadOnly _rxScalable As New Regex(
        "\bSCALABLE\s*=\s*([^\s}]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Needs NAME, TYPE and DIRECTION on one line in that order; group 3 becomes the phase
    ''' parameter direction used by flows.
    ''' </summary>
    Private Shared ReadOnly _rxBatchPhaseParameter As New Regex(
        "^\s*BATCH_PHASE_PARAMETER\s+NAME\s*=\s*""([^""]+)""\s+TYPE\s*=\s*([^\s]+)\s+DIRECTION\s*=\s*([^\s]+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Never returns Nothing: an empty analysis object comes back when there is nothing to analyse.
    ''' </summary>
    Public Shared Function Analyze(documents As IEnumerable(Of FhxDocument)) As FhxRecipeAnalysis ' Analyze the currently loaded FHX documents and return a recipe analysis result containing recipes, steps, parameters, phase parameters, parameter flows and parameter chains.
        Dim result As New FhxRecipeAnalysis

        If documents Is Nothing Then
            Return result
        End If

        ' Nothing entries are dropped here so every later lambda can read FilePath, Objects and
        ' SourceLines without its own null check.
        Dim documentList = documents _
                           .Where(Function(d) d IsNot Nothing) _
                           .ToList()

        If documentList.Count = 0 Then
            Return result
        End If

        ' ============================================================
        ' Resolve latest objects. A recipe name / phase name must resolve
        ' to the latest FHX object version.
        ' ============================================================
        Dim resolvedObjects = FhxObjectResolver.GetLatestObjects(documentList)

        ' Object types are compared without regard to case, so batch_recipe and BATCH_RECIPE are
        ' treated alike.
        Dim recipeObjects = resolvedObjects _
                            .Where(Function(o) _
                                      String.Equals(
                                          o.ObjectType,
                                          "BATCH_RECIPE",
                                          StringComparison.OrdinalIgnoreCase)) _
                            .ToList()

        Dim phaseObjects = resolvedObjects _
                           .Where(Function(o) _
                                     String.Equals(
                                         o.ObjectType,
                                         "BATCH_EQUIPMENT_PHASE_CLASS",
                                         StringComparison.OrdinalIgnoreCase)) _
                           .ToList()

        ' Grouping before ToDictionary avoids a duplicate-key exception: when two phase classes
        ' share a name ignoring case, the first one in resolver order is kept.
        Dim phaseObjectsByName = phaseObjects _
                                 .GroupBy(Function(o) o.Identifier, StringComparer.OrdinalIgnoreCase) _
                                 .ToDictionary(
                                     Function(g) g.Key,
                                     Function(g) g.First(),
                                     StringComparer.OrdinalIgnoreCase)

        ' Documents without a path are left out of this map; the parsing helpers still find them
        ' by scanning each document's Objects for the owning object.
        Dim documentByPath = documentList _
                            .Where(Function(d) Not String.IsNullOrWhiteSpace(d.FilePath)) _
                            .GroupBy(Function(d) d.FilePath, StringComparer.OrdinalIgnoreCase) _
                            .ToDictionary(
                                Function(g) g.Key,
                                Function(g) g.First(),
                                StringComparer.OrdinalIgnoreCase)

        ' ============================================================
        ' 1. Collect recipes
        ' ============================================================
        Dim recipeInfoByName As New Dictionary(Of String, FhxRecipeInfo)(StringComparer.OrdinalIgnoreCase)

        For Each recipeObject In recipeObjects
            Dim recipeType As String = Nothing

            ' TryGetValue leaves recipeType as Nothing when the header has no TYPE. The type
            ' switches later treat that as an empty string and take their default branch.
            recipeObject.HeaderAttributes.TryGetValue("TYPE", recipeType)

            ' SourceFile keeps only the file name, without the directory part of the path.
            Dim recipeInfo As New FhxRecipeInfo With {
                .FhxObject = recipeObject,
                .Name = recipeObject.Identifier,
                .RecipeType = recipeType,
                .SourceFile = System.IO.Path.GetFileName(recipeObject.SourceFilePath)
            }

            ' The indexer overwrites: a later recipe with the same name, ignoring case, replaces
            ' the earlier one in the map, but both stay in result.Recipes.
            recipeInfoByName(recipeInfo.Name) = recipeInfo
            result.Recipes.Add(recipeInfo)
        Next


        ' ============================================================
        ' 2. Parse recipe steps
        ' ============================================================
        For Each recipeInfo In result.Recipes
            ' Steps are parsed only after every recipe is in recipeInfoByName, so a step can
            ' resolve to a recipe defined later in the list or in another file.
            ParseRecipeSteps(
                recipeInfo,
                documentList,
                documentByPath,
                recipeInfoByName,
                phaseObjectsByName)
        Next


        ' ============================================================
        ' 3. Parse recipe parameters
        ' ============================================================
        For Each recipeInfo In result.Recipes
            ' Formula and step parameters are collected for each recipe into
            ' result.ParameterUsages, which BuildParameterFlows reads.
            ParseRecipeParameters(
                recipeInfo,
                documentList,
                documentByPath,
                result)
        Next


        ' ============================================================
        ' 4. Parse phase parameters
        ' ============================================================
        For Each phaseObject In phaseObjects
            ' Phase parameters are collected from every resolved phase class, whether or not any
            ' step uses it, so flows can look them up by phase name.
            ParsePhaseParameters(
                phaseObject,
                documentList,
                documentByPath,
                result)
        Next

        ' Flows need both ParameterUsages and PhaseParameters, and chains are built only from
        ' flows, so these two calls must stay in this order after parsing.
        BuildParameterFlows(result)
        BuildParameterChains(result)

        ' Sorts procedures first, then unit procedures, operations and all other types, with names
        ' ascending within each type. For example, OP_B, PROC_A and UP_C come out as PROC_A, UP_C,
        ' OP_B.
        result.Recipes = result.Recipes _
                         .OrderBy(Function(r) RecipeTypeSortOrder(r.RecipeType)) _
                         .ThenBy(Function(r) r.Name, StringComparer.OrdinalIgnoreCase) _
                         .ToList()

        ' The tree needs each step's ResolvedRecipe. Phase usages and analysis rows walk
        ' RecipeTreeRoots, and analysis rows also read ParameterChains, so these three calls must
        ' run last and in this order.
        BuildRecipeTree(result)
        BuildPhaseUsages(result)
        BuildParameterAnalysisRows(result)

        Return result
    End Function

    Private Shared Sub ParseRecipe(
        info As FhxRecipeInfo,
        documentList As List(Of FhxDocument),
        documentByPath As Dictionary(Of String, FhxDocument),
        recipeObjectsByName As Dictionary(Of String, FhxObject),
        phaseObjectsByName As Dictionary(Of String, FhxObject),
        recipeInfoByName As Dictionary(Of String, FhxRecipeInfo),
        result As FhxRecipeAnalysis)

        Dim recipeObject = info.FhxObject
        If recipeObject Is Nothing Then Exit Sub

        Dim document As FhxDocument = Nothing

        If Not String.IsNullOrWhiteSpace(recipeObject.SourceFilePath) Then
            documentByPath.TryGetValue(recipeObject.SourceFilePath, document)
        End If

        If document Is Nothing Then
            document = documentList.FirstOrDefault(Function(d) d.Objects.Contains(recipeObject))
        End If

        If document Is Nothing OrElse document.SourceLines Is Nothing Then Return

        Dim startIndex As Integer = Math.Max(0, recipeObject.StartLine - 1)
        Dim objectEndIndex As Integer = GetObjectEndIndex(document.SourceLines, startIndex)

        Dim stepSequence As Integer = 0

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim ecMatch = _rxEquipmentUnitClass.Match(line)
            If ecMatch.Success AndAlso String.IsNullOrWhiteSpace(info.EquipmentUnitClass) Then
                info.EquipmentUnitClass = ecMatch.Groups(1).Value
            End If

            Dim stepMatch = _rxStep.Match(line)
            If Not stepMatch.Success Then Continue For

            stepSequence += 1

            Dim stepName As String = stepMatch.Groups(1).Value
            Dim definition As String = stepMatch.Groups(2).Value

            Dim recipeStep As New FhxRecipeStep With {
                .StepName = stepName,
                .Definition = definition,
                .DefinitionType = "Unknown",
                .DefinitionLoaded = False,
                .Sequence = stepSequence
            }

            Dim resolvedRecipe As FhxRecipeInfo = Nothing

            If recipeInfoByName.TryGetValue(definition, resolvedRecipe) Then
                recipeStep.DefinitionType = GetRecipeDefinitionType(resolvedRecipe.RecipeType)
                recipeStep.DefinitionLoaded = True
                recipeStep.ResolvedRecipe = resolvedRecipe
                recipeStep.FhxObject = resolvedRecipe.FhxObject
            Else
                Dim resolvedPhase As FhxObject = Nothing

                If phaseObjectsByName.TryGetValue(definition, resolvedPhase) Then
                    recipeStep.DefinitionType = "Phase"
                    recipeStep.DefinitionLoaded = True
                    recipeStep.FhxObject = resolvedPhase
                Else
                    recipeStep.DefinitionType = InferMissingDefinitionType(info.RecipeType)
                End If
            End If

            info.Steps.Add(recipeStep)
        Next
    End Sub

    ''' <summary>
    ''' Nothing or any unrecognised type maps to Recipe. Case is ignored, so unit_procedure maps to
    ''' Unit Procedure.
    ''' </summary>
    Private Shared Function GetRecipeDefinitionType(recipeType As String) As String ' Convert an internal recipe TYPE value into a display-friendly definition type.
        Select Case (If(recipeType, "")).ToUpperInvariant()
            Case "PROCEDURE"
                Return "Procedure"
            Case "UNIT_PROCEDURE"
                Return "Unit Procedure"
            Case "OPERATION"
                Return "Operation"
            Case Else
                Return "Recipe"
        End Select
    End Function

    Private Shared Function InferMissingDefinitionType(parentRecipeType As String) As String
        Select Case (If(parentRecipeType, "")).ToUpperInvariant()
            Case "PROCEDURE"
                Return "Unit Procedure"
            Case "UNIT_PROCEDURE"
                Return "Operation"
            Case "OPERATION"
                Return "Phase"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Nothing and unrecognised types get 4, so they sort after every known type.
    ''' </summary>
    Private Shared Function RecipeTypeSortOrder(recipeType As String) As Integer ' Return a sort order for recipe types so that procedures, unit procedures and operations are displayed top-down in a logical order.
        Select Case (If(recipeType, "")).ToUpperInvariant()
            Case "PROCEDURE"
                Return 1
            Case "UNIT_PROCEDURE"
                Return 2
            Case "OPERATION"
                Return 3
            Case Else
                Return 4
        End Select
    End Function

    ''' <summary>
    ''' Roots are recipes that no resolved step calls. A recipe reached only through a cycle of
    ''' calls therefore gets no root of its own, and a recipe that calls itself is not a root
    ''' either.
    ''' </summary>
    Private Shared Sub BuildRecipeTree(result As FhxRecipeAnalysis) ' Build a display tree from recipes and their steps.
        ' The list is emptied first so the tree reflects only the current recipes.
        result.RecipeTreeRoots.Clear()

        Dim calledRecipeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each recipeInfo In result.Recipes
            For Each stepInfo In recipeInfo.Steps
                If stepInfo.ResolvedRecipe IsNot Nothing Then
                    calledRecipeNames.Add(stepInfo.ResolvedRecipe.Name)
                End If
            Next
        Next

        ' Roots use the same type-then-name order as result.Recipes.
        Dim roots = result.Recipes _
                    .Where(Function(r) Not calledRecipeNames.Contains(r.Name)) _
                    .OrderBy(Function(r) RecipeTypeSortOrder(r.RecipeType)) _
                    .ThenBy(Function(r) r.Name, StringComparer.OrdinalIgnoreCase) _
                    .ToList()

        For Each rootRecipe In roots
            ' Each root starts with an empty ancestor set, so cycle detection only looks at the
            ' branch under that root.
            Dim path As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            result.RecipeTreeRoots.Add(BuildRecipeRootNode(rootRecipe, path))
        Next
    End Sub

    Private Shared Function BuildRecipeRootNode(
        recipe As FhxRecipeInfo,
        path As HashSet(Of String)) As FhxRecipeTreeNode

        ' Root nodes carry Recipe, while step nodes carry RecipeStep; AddPhaseUsages and
        ' BuildParameterAnalysisRowsForRecipeNode branch on which of the two is set.
        Dim node As New FhxRecipeTreeNode With {
            .DisplayName = recipe.Name,
            .Definition = recipe.Name,
            .DefinitionType = GetRecipeDefinitionType(recipe.RecipeType),
            .Status = "Loaded",
            .SourceFile = recipe.SourceFile,
            .Recipe = recipe
        }

        If path.Contains(recipe.Name) Then
            node.Status = "Circular reference"
            Return node
        End If

        ' A copy of the ancestor set is made, so siblings never see each other's names and only
        ' true ancestors count. If A calls B from two steps, both steps expand B, because B is
        ' added only to the set passed to B's own descendants.
        Dim childPath As New HashSet(Of String)(path, StringComparer.OrdinalIgnoreCase)
        childPath.Add(recipe.Name)

        ' Children follow the order in which the STEP lines appear in the recipe text.
        For Each stepItem In recipe.Steps.OrderBy(Function(s) s.Sequence)
            node.Children.Add(BuildRecipeStepNode(stepItem, childPath))
        Next

        Return node
    End Function

    Private Shared Function BuildRecipeStepNode(
        stepItem As FhxRecipeStep,
        path As HashSet(Of String)) As FhxRecipeTreeNode

        ' Status starts from the step's own DefinitionStatus and is replaced only when a circular
        ' call is found below.
        Dim node As New FhxRecipeTreeNode With {
            .DisplayName = stepItem.StepName,
            .Definition = stepItem.Definition,
            .DefinitionType = stepItem.DefinitionType,
            .Status = stepItem.DefinitionStatus,
            .RecipeStep = stepItem
        }

        ' ParseRecipeSteps sets FhxObject to the recipe that contains the step, so this file name
        ' is that of the calling recipe, not of the called definition.
        If stepItem.FhxObject IsNot Nothing Then
            node.SourceFile = System.IO.Path.GetFileName(stepItem.FhxObject.SourceFilePath)
        End If

        ' Steps that do not resolve to a recipe, such as phases or unloaded definitions, become
        ' leaves.
        If stepItem.ResolvedRecipe Is Nothing Then
            Return node
        End If

        ' When the called recipe is already an ancestor, the node is marked and not expanded. For
        ' A → B → A, the set holds {A, B} when the step calling A is reached, so that step is
        ' marked Circular reference.
        If path.Contains(stepItem.ResolvedRecipe.Name) Then
            node.Status = "Circular reference"
            Return node
        End If

        Dim childPath As New HashSet(Of String)(path, StringComparer.OrdinalIgnoreCase)
        childPath.Add(stepItem.ResolvedRecipe.Name)

        ' The step node stands in for the called recipe: its children are that recipe's steps, and
        ' no separate recipe node is inserted.
        For Each childStep In stepItem.ResolvedRecipe.Steps.OrderBy(Function(s) s.Sequence)
            node.Children.Add(BuildRecipeStepNode(childStep, childPath))
        Next

        Return node
    End Function

    Private Shared Sub BuildPhaseUsages(result As FhxRecipeAnalysis) ' Build phase parameter usage rows from the recipe definition tree.
        result.PhaseUsages.Clear()

        For Each rootNode In result.RecipeTreeRoots
            AddPhaseUsages(
                rootNode,
                procedureName:=Nothing,
                unitProcedureName:=Nothing,
                operationName:=Nothing,
                pathParts:=New List(Of String),
                result:=result)
        Next
    End Sub

    ''' <summary>
    ''' Walks the tree depth first, carrying the nearest procedure, unit procedure and operation
    ''' names down. A usage row is recorded for each step that calls no recipe and sits below an
    ''' operation.
    ''' </summary>
    Private Shared Sub AddPhaseUsages(
        node As FhxRecipeTreeNode,
        procedureName As String,
        unitProcedureName As String,
        operationName As String,
        pathParts As List(Of String),
        result As FhxRecipeAnalysis)

        Dim currentProcedureName = procedureName
        Dim currentUnitProcedureName = unitProcedureName
        Dim currentOperationName = operationName

        ' Names come from the root's own recipe or from the recipe a step calls. Other types, and
        ' steps that resolve to nothing, keep the inherited names.
        If node.Recipe IsNot Nothing Then
            Select Case (If(node.Recipe.RecipeType, "")).ToUpperInvariant()
                Case "PROCEDURE"
                    currentProcedureName = node.Recipe.Name
                Case "UNIT_PROCEDURE"
                    currentUnitProcedureName = node.Recipe.Name
                Case "OPERATION"
                    currentOperationName = node.Recipe.Name
            End Select

        ElseIf node.RecipeStep IsNot Nothing AndAlso node.RecipeStep.ResolvedRecipe IsNot Nothing Then
            Select Case (If(node.RecipeStep.ResolvedRecipe.RecipeType, "")).ToUpperInvariant()
                Case "PROCEDURE"
                    currentProcedureName = node.RecipeStep.ResolvedRecipe.Name
                Case "UNIT_PROCEDURE"
                    currentUnitProcedureName = node.RecipeStep.ResolvedRecipe.Name
                Case "OPERATION"
                    currentOperationName = node.RecipeStep.ResolvedRecipe.Name
            End Select
        End If

        ' The path list is copied so that names added for one branch do not leak into its
        ' siblings.
        Dim currentPathParts As New List(Of String)(pathParts)

        If Not String.IsNullOrWhiteSpace(node.DisplayName) Then
            currentPathParts.Add(node.DisplayName)
        End If

        ' This matches leaf steps below a known operation, including steps whose phase class was
        ' not loaded; PhaseLoaded records which case applies.
        If node.RecipeStep IsNot Nothing AndAlso
       Not String.IsNullOrWhiteSpace(currentOperationName) AndAlso
       node.RecipeStep.ResolvedRecipe Is Nothing Then

            ' Recipe and RecipeType describe the enclosing operation, not the phase. RecipePath
            ' joins the root recipe name with the step names below it, for example PROC1 → UP1 →
            ' OP1 → PH1.
            result.PhaseUsages.Add(New FhxPhaseUsage With {
            .Phase = node.RecipeStep.Definition,
            .PhaseLoaded = node.RecipeStep.DefinitionLoaded,
            .ProcedureName = currentProcedureName,
            .UnitProcedureName = currentUnitProcedureName,
            .OperationName = currentOperationName,
            .Recipe = currentOperationName,
            .RecipeType = "OPERATION",
            .StepName = node.RecipeStep.StepName,
            .RecipePath = String.Join(" → ", currentPathParts),
            .SourceFile = node.SourceFile
        })
        End If

        For Each child In node.Children
            AddPhaseUsages(
                child,
                currentProcedureName,
                currentUnitProcedureName,
                currentOperationName,
                currentPathParts,
                result)
        Next
    End Sub

    Private Shared Sub ParseRecipeParameters( ' Parse formula parameters and step parameters from one recipe object.
    info As FhxRecipeInfo,
    documentList As List(Of FhxDocument),
    documentByPath As Dictionary(Of String, FhxDocument),
    result As FhxRecipeAnalysis)

        ' Works in three passes over the recipe's text: formula parameter declarations, then their
        ' attribute instances, then step parameters.
        Dim recipeObject = info.FhxObject

        If recipeObject Is Nothing Then Exit Sub

        Dim document As FhxDocument = Nothing

        ' The document is found by path first, then by scanning each document's Objects for this
        ' exact object. Without source lines, no parameters are added for this recipe.
        If Not String.IsNullOrWhiteSpace(recipeObject.SourceFilePath) Then
            documentByPath.TryGetValue(recipeObject.SourceFilePath, document)
        End If

        If document Is Nothing Then
            document = documentList.FirstOrDefault(Function(d) d.Objects.Contains(recipeObject))
        End If

        If document Is Nothing OrElse document.SourceLines Is Nothing Then Exit Sub

        ' StartLine is treated as one-based; Max turns a zero or negative value into the first
        ' line.
        Dim startIndex As Integer = Math.Max(0, recipeObject.StartLine - 1)
        Dim objectEndIndex As Integer = GetObjectEndIndex(document.SourceLines, startIndex)

        Dim parameterByName As New Dictionary(Of String, FhxRecipeParameterUsage)(StringComparer.OrdinalIgnoreCase) ' Formula parameter details may appear later as ATTRIBUTE_INSTANCE blocks.

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim formulaParameterMatch = _rxFormulaParameter.Match(line)

            If formulaParameterMatch.Success Then
                Dim parameterUsage As New FhxRecipeParameterUsage With {
                    .EntryType = "Recipe Parameter",
                    .Recipe = info.Name,
                    .RecipeType = info.RecipeType,
                    .Parameter = formulaParameterMatch.Groups(1).Value,
                    .ParameterType = formulaParameterMatch.Groups(2).Value,
                    .SourceFile = info.SourceFile,
                    .SourceLine = i + 1
                }

                ' The block is read from the line after the declaration up to the end of the
                ' object, so a '{' on the declaration line itself is not counted.
                ParseFormulaParameterBlock(document.SourceLines, i, objectEndIndex, parameterUsage)

                result.ParameterUsages.Add(parameterUsage)
                ' A later declaration with the same name, ignoring case, replaces the earlier one
                ' in this map, but both rows stay in ParameterUsages.
                parameterByName(parameterUsage.Parameter) = parameterUsage
            End If
        Next

        ' A separate pass means an ATTRIBUTE_INSTANCE is applied whether it appears before or
        ' after its declaration.
        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim attributeInstanceMatch = _rxAttributeInstance.Match(line)

            If attributeInstanceMatch.Success Then
                Dim parameterName As String = attributeInstanceMatch.Groups(1).Value
                Dim parameterUsage As FhxRecipeParameterUsage = Nothing

                If parameterByName.TryGetValue(parameterName, parameterUsage) Then
                    ParseAttributeInstanceBlock(document.SourceLines, i, objectEndIndex, parameterUsage)
                End If
            End If
        Next

        ' Step parameters belong to the most recent STEP line. Any that appear before the first
        ' step get empty step fields, and BuildParameterFlows skips those rows.
        Dim currentStepName As String = ""
        Dim currentStepDefinition As String = ""

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim currentStepMatch = _rxStep.Match(line)

            If currentStepMatch.Success Then
                currentStepName = currentStepMatch.Groups(1).Value
                currentStepDefinition = currentStepMatch.Groups(2).Value
                ' The STEP line itself is not also tested for STEP_PARAMETER.
                Continue For
            End If

            Dim stepParameterMatch = _rxStepParameter.Match(line)

            If stepParameterMatch.Success Then
                Dim parameterUsage As New FhxRecipeParameterUsage With {
                    .EntryType = "Step Parameter",
                    .Recipe = info.Name,
                    .RecipeType = info.RecipeType,
                    .StepName = currentStepName,
                    .StepDefinition = currentStepDefinition,
                    .Parameter = stepParameterMatch.Groups(1).Value,
                    .SourceFile = info.SourceFile,
                    .SourceLine = i + 1
                }

                ParseStepParameterBlock(document.SourceLines, i, objectEndIndex, parameterUsage)

                result.ParameterUsages.Add(parameterUsage)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads attributes up to the point where the braces opened in this block balance. Later
    ''' matches overwrite earlier ones, so the last CONNECTION, GROUP or DESCRIPTION in the block
    ''' wins, including those inside nested braces.
    ''' </summary>
    Private Shared Sub ParseFormulaParameterBlock(
        lines As IList(Of String),
        startIndex As Integer,
        endIndex As Integer,
        parameterUsage As FhxRecipeParameterUsage)

        Dim braceDepth As Integer = 0
        Dim insideBlock As Boolean = False

        For i = startIndex + 1 To endIndex
            Dim line As String = lines(i)

            If line.Contains("{") Then
                braceDepth += CountCharacter(line, "{"c)
                insideBlock = True
            End If

            Dim connectionMatch = _rxConnection.Match(line)

            If connectionMatch.Success Then
                parameterUsage.Connection = connectionMatch.Groups(1).Value
            End If

            Dim groupMatch = _rxGroupAttribute.Match(line)

            If groupMatch.Success Then
                parameterUsage.ParameterGroup = groupMatch.Groups(1).Value
            End If

            Dim descriptionMatch = _rxDescriptionAttribute.Match(line)

            If descriptionMatch.Success Then
                parameterUsage.Description = descriptionMatch.Groups(1).Value
            End If

            ' Closing braces are subtracted after the attribute tests, so an attribute on the same
            ' line as a '}' is still read.
            If line.Contains("}") Then
                braceDepth -= CountCharacter(line, "}"c)
            End If

            ' Stopping requires an opening brace first, so lines between the declaration and its
            ' '{' are still scanned. For '{', GROUP="A", '}' the depth goes 1, 1, 0, and the loop
            ' stops after GROUP is set.
            If insideBlock AndAlso braceDepth <= 0 Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each VALUE line inside the instance block is expanded to its full value block, which is
    ''' searched for the current value, limits, units and scaling flag. A value block that lacks a
    ''' field leaves that field unchanged.
    ''' </summary>
    Private Shared Sub ParseAttributeInstanceBlock(
        lines As IList(Of String),
        startIndex As Integer,
        endIndex As Integer,
        parameterUsage As FhxRecipeParameterUsage)

        Dim braceDepth As Integer = 0
        Dim insideBlock As Boolean = False

        For i = startIndex + 1 To endIndex
            Dim line As String = lines(i)

            If line.Contains("{") Then
                braceDepth += CountCharacter(line, "{"c)
                insideBlock = True
            End If

            If _rxAttributeValue.IsMatch(line) Then
                ' Joining starts at the VALUE line itself, so a one-line VALUE { CV=5 } is
                ' complete. The outer loop still walks those lines afterwards and counts their
                ' braces in its own depth.
                Dim valueBlockText = GetValueBlockText(lines, i, endIndex)

                Dim currentValueMatch = _rxCurrentValue.Match(valueBlockText)

                ' CV takes precedence; STRING_VALUE is used only when no CV is present.
                If currentValueMatch.Success Then
                    parameterUsage.CurrentValue = If(
                        currentValueMatch.Groups(1).Success,
                        currentValueMatch.Groups(1).Value,
                        currentValueMatch.Groups(2).Value)
                Else
                    Dim stringValueMatch = _rxStringValue.Match(valueBlockText)

                    If stringValueMatch.Success Then
                        Dim stringValue = stringValueMatch.Groups(1).Value
                        Dim setMatch = _rxSet.Match(valueBlockText)

                        ' A non-blank SET is put in front of the string value with a colon, so
                        ' SET="S1" with STRING_VALUE="ON" gives S1:ON; a blank or missing SET
                        ' gives just ON.
                        If setMatch.Success AndAlso Not String.IsNullOrWhiteSpace(setMatch.Groups(1).Value) Then
                            parameterUsage.CurrentValue = setMatch.Groups(1).Value & ":" & stringValue
                        Else
                            parameterUsage.CurrentValue = stringValue
                        End If
                    End If
                End If

                ' For VALUE { CV=5 LOW=0 HIGH=100 UNITS=" kg " } the fields become 5, 0, 100 and
                ' kg.
                Dim lowLimitMatch = _rxLowLimit.Match(valueBlockText)

                If lowLimitMatch.Success Then
                    parameterUsage.LowLimit = If(
                        lowLimitMatch.Groups(1).Success,
                        lowLimitMatch.Groups(1).Value,
                        lowLimitMatch.Groups(2).Value)
                End If

                Dim highLimitMatch = _rxHighLimit.Match(valueBlockText)

                If highLimitMatch.Success Then
                    parameterUsage.HighLimit = If(
                        highLimitMatch.Groups(1).Success,
                        highLimitMatch.Groups(1).Value,
                        highLimitMatch.Groups(2).Value)
                End If

                Dim unitsMatch = _rxUnits.Match(valueBlockText)

                If unitsMatch.Success Then
                    parameterUsage.Units = unitsMatch.Groups(1).Value.Trim()
                End If

                Dim scalableMatch = _rxScalable.Match(valueBlockText)

                If scalableMatch.Success Then
                    parameterUsage.Scalable = scalableMatch.Groups(1).Value
                End If
            End If

            If line.Contains("}") Then
                braceDepth -= CountCharacter(line, "}"c)
            End If

            If insideBlock AndAlso braceDepth <= 0 Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same brace rule as ParseFormulaParameterBlock, and the last ORIGIN, DEFERRED_TO or
    ''' GROUP in the block wins.
    ''' </summary>
    Private Shared Sub ParseStepParameterBlock( ' Enrich a step parameter (STEP_PARAMETER). 
        lines As IList(Of String),
        startIndex As Integer,
        endIndex As Integer,
        parameterUsage As FhxRecipeParameterUsage)

        Dim braceDepth As Integer = 0
        Dim insideBlock As Boolean = False

        For i = startIndex + 1 To endIndex
            Dim line As String = lines(i)

            If line.Contains("{") Then
                braceDepth += CountCharacter(line, "{"c)
                insideBlock = True
            End If

            Dim originMatch = _rxOrigin.Match(line)

            If originMatch.Success Then
                parameterUsage.Origin = originMatch.Groups(1).Value
            End If

            Dim deferredToMatch = _rxDeferredTo.Match(line)

            If deferredToMatch.Success Then
                parameterUsage.DeferredTo = deferredToMatch.Groups(1).Value
            End If

            Dim groupMatch = _rxGroupAttribute.Match(line)

            If groupMatch.Success Then
                parameterUsage.ParameterGroup = groupMatch.Groups(1).Value
            End If

            If line.Contains("}") Then
                braceDepth -= CountCharacter(line, "}"c)
            End If

            If insideBlock AndAlso braceDepth <= 0 Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' A Nothing or empty text counts as zero.
    ''' </summary>
    Private Shared Function CountCharacter(text As String, characterToCount As Char) As Integer ' Count how many times a character occurs in a text. Used for brace depth calculation in FHX blocks.
        If String.IsNullOrEmpty(text) Then Return 0

        Dim count As Integer = 0

        For Each c In text
            If c = characterToCount Then
                count += 1
            End If
        Next

        Return count
    End Function

    ''' <summary>
    ''' The start line is included, and lines are joined with spaces so tokens on neighbouring lines
    ''' stay apart. For example, VALUE, { CV=5 and LOW=0 } become VALUE { CV=5 LOW=0 }. If no brace
    ''' ever opens, every line up to endIndex is joined.
    ''' </summary>
    Private Shared Function GetValueBlockText(lines As IList(Of String), startIndex As Integer, endIndex As Integer) As String ' Return one joined text snippet for a VALUE block so CV/LOW/HIGH can be parsed reliably even when the block is generated on one or many lines.
        Dim valueLines As New List(Of String)()
        Dim braceDepth As Integer = 0
        Dim insideBlock As Boolean = False

        For i = startIndex To endIndex
            Dim line As String = lines(i)

            valueLines.Add(line)

            If line.Contains("{") Then
                braceDepth += CountCharacter(line, "{"c)
                insideBlock = True
            End If

            If line.Contains("}") Then
                braceDepth -= CountCharacter(line, "}"c)
            End If

            If insideBlock AndAlso braceDepth <= 0 Then
                Exit For
            End If
        Next

        Return String.Join(" ", valueLines)
    End Function

    Private Shared Sub ParsePhaseParameters( ' Parse phase parameters from one phase class object.
        phaseObject As FhxObject,
        documentList As List(Of FhxDocument),
        documentByPath As Dictionary(Of String, FhxDocument),
        result As FhxRecipeAnalysis)

        ' Follows the same document lookup and two-pass scheme as ParseRecipeParameters, but for
        ' BATCH_PHASE_PARAMETER declarations.
        If phaseObject Is Nothing Then Exit Sub

        Dim document As FhxDocument = Nothing

        If Not String.IsNullOrWhiteSpace(phaseObject.SourceFilePath) Then
            documentByPath.TryGetValue(phaseObject.SourceFilePath, document)
        End If

        If document Is Nothing Then
            document = documentList.FirstOrDefault(Function(d) d.Objects.Contains(phaseObject))
        End If

        If document Is Nothing OrElse document.SourceLines Is Nothing Then Exit Sub

        Dim startIndex As Integer = Math.Max(0, phaseObject.StartLine - 1)
        Dim objectEndIndex As Integer = GetObjectEndIndex(document.SourceLines, startIndex)

        Dim parameterByName As New Dictionary(Of String, FhxPhaseParameterInfo)(StringComparer.OrdinalIgnoreCase) ' Collect declarations first. ATTRIBUTE_INSTANCE blocks for the same parameter can occur later in the phase class object.

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim phaseParameterMatch = _rxBatchPhaseParameter.Match(line)

            If phaseParameterMatch.Success Then
                ' PhaseName is the phase class identifier, which BuildParameterFlows matches
                ' against a step's definition name.
                Dim parameterInfo As New FhxPhaseParameterInfo With {
                .PhaseName = phaseObject.Identifier,
                .ParameterName = phaseParameterMatch.Groups(1).Value,
                .ParameterType = phaseParameterMatch.Groups(2).Value,
                .Direction = phaseParameterMatch.Groups(3).Value,
                .SourceFile = System.IO.Path.GetFileName(phaseObject.SourceFilePath),
                .SourceLine = i + 1
            }

                result.PhaseParameters.Add(parameterInfo)
                ' A later declaration with the same name replaces the earlier one here, while both
                ' rows stay in PhaseParameters.
                parameterByName(parameterInfo.ParameterName) = parameterInfo
            End If
        Next

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)

            Dim attributeInstanceMatch = _rxAttributeInstance.Match(line)

            If attributeInstanceMatch.Success Then
                Dim parameterName As String = attributeInstanceMatch.Groups(1).Value
                Dim parameterInfo As FhxPhaseParameterInfo = Nothing

                If parameterByName.TryGetValue(parameterName, parameterInfo) Then
                    ParsePhaseAttributeInstanceBlock(document.SourceLines, i, objectEndIndex, parameterInfo)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Extracts the same value fields, with the same precedence rules, as
    ''' ParseAttributeInstanceBlock, but writes them to a phase parameter. A change to either
    ''' extraction must be mirrored in the other.
    ''' </summary>
    Private Shared Sub ParsePhaseAttributeInstanceBlock(
        lines As IList(Of String),
        startIndex As Integer,
        endIndex As Integer,
        parameterInfo As FhxPhaseParameterInfo)

        Dim braceDepth As Integer = 0

        Dim insideBlock As Boolean = False

        For i = startIndex + 1 To endIndex
            Dim line As String = lines(i)

            If line.Contains("{") Then
                braceDepth += CountCharacter(line, "{"c)
                insideBlock = True
            End If

            If _rxAttributeValue.IsMatch(line) Then
                Dim valueBlockText = GetValueBlockText(lines, i, endIndex)

                Dim currentValueMatch = _rxCurrentValue.Match(valueBlockText)

                If currentValueMatch.Success Then
                    parameterInfo.CurrentValue = If(
                    currentValueMatch.Groups(1).Success,
                    currentValueMatch.Groups(1).Value,
                    currentValueMatch.Groups(2).Value)
                Else
                    Dim stringValueMatch = _rxStringValue.Match(valueBlockText)

                    If stringValueMatch.Success Then
                        Dim stringValue = stringValueMatch.Groups(1).Value
                        Dim setMatch = _rxSet.Match(valueBlockText)

                        If setMatch.Success AndAlso Not String.IsNullOrWhiteSpace(setMatch.Groups(1).Value) Then
                            parameterInfo.CurrentValue = setMatch.Groups(1).Value & ":" & stringValue
                        Else
                            parameterInfo.CurrentValue = stringValue
                        End If
                    End If
                End If

                Dim lowLimitMatch = _rxLowLimit.Match(valueBlockText)

                If lowLimitMatch.Success Then
                    parameterInfo.LowLimit = If(
                    lowLimitMatch.Groups(1).Success,
                    lowLimitMatch.Groups(1).Value,
                    lowLimitMatch.Groups(2).Value)
                End If

                Dim highLimitMatch = _rxHighLimit.Match(valueBlockText)

                If highLimitMatch.Success Then
                    parameterInfo.HighLimit = If(
                    highLimitMatch.Groups(1).Success,
                    highLimitMatch.Groups(1).Value,
                    highLimitMatch.Groups(2).Value)
                End If

                Dim unitsMatch = _rxUnits.Match(valueBlockText)

                If unitsMatch.Success Then
                    parameterInfo.Units = unitsMatch.Groups(1).Value.Trim()
                End If

                Dim scalableMatch = _rxScalable.Match(valueBlockText)

                If scalableMatch.Success Then
                    parameterInfo.Scalable = scalableMatch.Groups(1).Value
                End If
            End If

            If line.Contains("}") Then
                braceDepth -= CountCharacter(line, "}"c)
            End If

            If insideBlock AndAlso braceDepth <= 0 Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates one flow for each step parameter that has a step definition. The flow records what
    ''' feeds the parameter (its origin and, for deferred ones, the parent recipe parameter) and the
    ''' details of the parameter it sets in the called recipe or phase.
    ''' </summary>
    Private Shared Sub BuildParameterFlows(result As FhxRecipeAnalysis) ' Build parameter flow rows between recipe parameters, step parameters and phase parameters.
        result.ParameterFlows.Clear()

        Dim recipeParameterUsages = result.ParameterUsages _
                                .Where(Function(parameterUsage) _
                                          String.Equals(
                                              parameterUsage.EntryType,
                                              "Recipe Parameter",
                                              StringComparison.OrdinalIgnoreCase)) _
                                .ToList()

        Dim stepParameterUsages = result.ParameterUsages _
                              .Where(Function(parameterUsage) _
                                        String.Equals(
                                            parameterUsage.EntryType,
                                            "Step Parameter",
                                            StringComparison.OrdinalIgnoreCase)) _
                              .ToList()

        ' Keys join the definition name and parameter name with a NUL separator. When names
        ' repeat, the first parameter read wins, because ContainsKey skips later ones.
        Dim recipeParameterByKey As New Dictionary(Of String, FhxRecipeParameterUsage)(StringComparer.OrdinalIgnoreCase)

        For Each recipeParameter In recipeParameterUsages
            Dim key = GetParameterKey(recipeParameter.Recipe, recipeParameter.Parameter)

            If Not recipeParameterByKey.ContainsKey(key) Then
                recipeParameterByKey.Add(key, recipeParameter)
            End If
        Next

        Dim recipeInfoByName As New Dictionary(Of String, FhxRecipeInfo)(StringComparer.OrdinalIgnoreCase)

        For Each recipeInfo In result.Recipes
            If Not recipeInfoByName.ContainsKey(recipeInfo.Name) Then
                recipeInfoByName.Add(recipeInfo.Name, recipeInfo)
            End If
        Next

        Dim phaseParameterByKey As New Dictionary(Of String, FhxPhaseParameterInfo)(StringComparer.OrdinalIgnoreCase)

        For Each phaseParameter In result.PhaseParameters
            Dim key = GetParameterKey(phaseParameter.PhaseName, phaseParameter.ParameterName)

            If Not phaseParameterByKey.ContainsKey(key) Then
                phaseParameterByKey.Add(key, phaseParameter)
            End If
        Next

        For Each stepParameter In stepParameterUsages
            If String.IsNullOrWhiteSpace(stepParameter.StepDefinition) Then Continue For

            Dim flow As New FhxParameterFlow With {
            .ParentRecipe = stepParameter.Recipe,
            .ParentRecipeType = stepParameter.RecipeType,
            .StepName = stepParameter.StepName,
            .StepDefinition = stepParameter.StepDefinition,
            .ChildParameter = stepParameter.Parameter,
            .Origin = stepParameter.Origin,
            .SourceFile = stepParameter.SourceFile
        }

            ' For a deferred parameter, the parent is the DEFERRED_TO name. It counts as loaded
            ' only when the same calling recipe declares a formula parameter of that name. For
            ' example, T deferred to PT in PROC is loaded when PROC declares PT.
            If String.Equals(stepParameter.Origin, "DEFERRED", StringComparison.OrdinalIgnoreCase) Then
                flow.ParentParameter = stepParameter.DeferredTo

                flow.ParentParameterLoaded =
                recipeParameterByKey.ContainsKey(
                    GetParameterKey(stepParameter.Recipe, stepParameter.DeferredTo))
            End If

            Dim childRecipeInfo As FhxRecipeInfo = Nothing

            ' When the definition names a loaded recipe, the child details come from that recipe's
            ' formula parameter with the same name, and ChildDefinitionType is the recipe's raw
            ' TYPE, such as UNIT_PROCEDURE.
            If recipeInfoByName.TryGetValue(stepParameter.StepDefinition, childRecipeInfo) Then
                flow.ChildDefinitionType = childRecipeInfo.RecipeType

                Dim childRecipeParameter As FhxRecipeParameterUsage = Nothing

                If recipeParameterByKey.TryGetValue(
                GetParameterKey(childRecipeInfo.Name, stepParameter.Parameter),
                childRecipeParameter) Then

                    flow.ChildParameterLoaded = True
                    flow.ChildParameterType = childRecipeParameter.ParameterType
                    ' Recipe parameters supply their CONNECTION as the direction, while phase
                    ' parameters below supply DIRECTION.
                    flow.ChildParameterDirection = childRecipeParameter.Connection
                    flow.CurrentValue = childRecipeParameter.CurrentValue
                    flow.LowLimit = childRecipeParameter.LowLimit
                    flow.HighLimit = childRecipeParameter.HighLimit
                    flow.Units = childRecipeParameter.Units
                End If

                result.ParameterFlows.Add(flow)
                Continue For
            End If

            Dim childPhaseParameter As FhxPhaseParameterInfo = Nothing

            ' Any definition that is not a loaded recipe is labelled PHASE, even when no phase
            ' class of that name was loaded; ChildParameterLoaded is then left unset.
            flow.ChildDefinitionType = "PHASE"

            If phaseParameterByKey.TryGetValue(
            GetParameterKey(stepParameter.StepDefinition, stepParameter.Parameter),
            childPhaseParameter) Then

                flow.ChildParameterLoaded = True
                flow.ChildParameterType = childPhaseParameter.ParameterType
                flow.ChildParameterDirection = childPhaseParameter.Direction
                flow.CurrentValue = childPhaseParameter.CurrentValue
                flow.LowLimit = childPhaseParameter.LowLimit
                flow.HighLimit = childPhaseParameter.HighLimit
                flow.Units = childPhaseParameter.Units
            End If

            result.ParameterFlows.Add(flow)
        Next
    End Sub

    ''' <summary>
    ''' Chains start at CONSTANT or OPERATOR flows, or at deferred flows whose parent recipe
    ''' parameter is not itself set by a step above. Each chain follows deferred flows down through
    ''' called recipes until it reaches a phase or a recipe with no further deferral.
    ''' </summary>
    Private Shared Sub BuildParameterChains(result As FhxRecipeAnalysis) ' Build parameter chains from recipe parameter flows.
        result.ParameterChains.Clear()

        Dim recipeParameterByKey As New Dictionary(Of String, FhxRecipeParameterUsage)(StringComparer.OrdinalIgnoreCase)

        For Each parameterUsage In result.ParameterUsages
            If Not String.Equals(
                parameterUsage.EntryType,
                "Recipe Parameter",
                StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim key = GetParameterKey(parameterUsage.Recipe, parameterUsage.Parameter)

            If Not recipeParameterByKey.ContainsKey(key) Then
                recipeParameterByKey.Add(key, parameterUsage)
            End If
        Next

        ' Flows with any other origin take part neither in starting nor in continuing a chain.
        Dim flows = result.ParameterFlows _
                .Where(Function(flow) _
                   String.Equals(flow.Origin, "DEFERRED", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(flow.Origin, "CONSTANT", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(flow.Origin, "OPERATOR", StringComparison.OrdinalIgnoreCase)) _
                .ToList()

        Dim recipeNames As HashSet(Of String) = New HashSet(Of String)(
        result.Recipes.Select(Function(recipeInfo) recipeInfo.Name),
        StringComparer.OrdinalIgnoreCase)

        ' Holds keys of recipe parameters that some step sets from above; chains are not started
        ' from these, because a longer chain already passes through them.
        Dim recipeParametersWithSteps As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim deferredFlowsByParentParameter As New Dictionary(Of String, List(Of FhxParameterFlow))(StringComparer.OrdinalIgnoreCase) ' Index deferred flows by the superior recipe parameter they continue from. This lets a child chain continue from a concrete step parameter instead of merely flattening the available parents.

        For Each flow In flows
            If recipeNames.Contains(flow.StepDefinition) Then ' A step is represented by a recipe/unit procedure/operation. Deferred step parameters are not chain-end parameters. The chain continues from the linked parent recipe parameter.
                recipeParametersWithSteps.Add(
                GetParameterKey(flow.StepDefinition, flow.ChildParameter))
            End If

            ' Deferred flows are indexed by the calling recipe and its parameter, which is exactly
            ' the key the called recipe's parameter has when FollowParameterChain looks for a
            ' continuation.
            If String.Equals(flow.Origin, "DEFERRED", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.IsNullOrWhiteSpace(flow.ParentParameter) Then

                Dim parentKey = GetParameterKey(flow.ParentRecipe, flow.ParentParameter)

                Dim childFlows As List(Of FhxParameterFlow) = Nothing

                If Not deferredFlowsByParentParameter.TryGetValue(parentKey, childFlows) Then
                    childFlows = New List(Of FhxParameterFlow)()
                    deferredFlowsByParentParameter.Add(parentKey, childFlows)
                End If

                childFlows.Add(flow)
            End If
        Next

        For Each flow In flows
            If String.Equals(flow.Origin, "CONSTANT", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(flow.Origin, "OPERATOR", StringComparison.OrdinalIgnoreCase) Then

                ' Chains starting at a fixed or operator-entered value have no root parameter, and
                ' their path starts with the calling recipe name alone.
                Dim visited = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                FollowParameterChain(
                    result:=result,
                    flow:=flow,
                    rootRecipe:=flow.ParentRecipe,
                    rootRecipeType:=flow.ParentRecipeType,
                    rootParameter:="",
                    currentPath:=flow.ParentRecipe,
                    visited:=visited,
                    recipeNames:=recipeNames,
                    deferredFlowsByParentParameter:=deferredFlowsByParentParameter,
                    nodes:=New List(Of FhxParameterChainNode)())

                Continue For
            End If

            If String.IsNullOrWhiteSpace(flow.ParentParameter) Then Continue For ' Only follow deferred flows that are based on a recipe parameter.

            ' Example: PROC step UP1 calls UP_A with T deferred to PT, and UP_A step OP1 calls
            ' OP_A with X deferred to T. The set holds UP_A+T, so the flow from UP_A.T is skipped
            ' here, and only the chain from PROC.PT is started; it reaches OP_A.X through the
            ' index.
            Dim parentKey = GetParameterKey(flow.ParentRecipe, flow.ParentParameter)

            If recipeParametersWithSteps.Contains(parentKey) Then ' The superior recipe parameter is already fully shown with steps. Do not create a partial parent chain to it.
                Continue For
            End If

            ' The path begins with the root parameter, for example PROC.PT.
            Dim startPath = flow.ParentRecipe & "." & flow.ParentParameter

            Dim visitedBeforeReturn = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Dim nodes = New List(Of FhxParameterChainNode)()

            Dim parentRecipeParameter As FhxRecipeParameterUsage = Nothing

            If recipeParameterByKey.TryGetValue(parentKey, parentRecipeParameter) Then ' If the superior recipe parameter is not present as an FHX object, there is no available chain input from the other side.
                ' The first node describes the root recipe parameter, with the values read from
                ' its attribute instance.
                nodes.Add(New FhxParameterChainNode With {
                    .Definition = flow.ParentRecipe,
                    .DefinitionType = flow.ParentRecipeType,
                    .StepName = "",
                    .Parameter = flow.ParentParameter,
                    .ParameterType = parentRecipeParameter.ParameterType,
                    .ParameterDirection = parentRecipeParameter.Connection,
                    .Origin = "DEFERRED",
                    .CurrentValue = parentRecipeParameter.CurrentValue,
                    .LowLimit = parentRecipeParameter.LowLimit,
                    .HighLimit = parentRecipeParameter.HighLimit,
                    .Units = parentRecipeParameter.Units,
                    .Status = "Loaded"
                })
            Else
                nodes.Add(New FhxParameterChainNode With {
                    .Definition = flow.ParentRecipe,
                    .DefinitionType = flow.ParentRecipeType,
                    .StepName = "",
                    .Parameter = flow.ParentParameter,
                    .Origin = "DEFERRED",
                    .Status = "Not loaded"
                })
            End If

            FollowParameterChain(
                result:=result,
                flow:=flow,
                rootRecipe:=flow.ParentRecipe,
                rootRecipeType:=flow.ParentRecipeType,
                rootParameter:=flow.ParentParameter,
                currentPath:=startPath,
                visited:=visitedBeforeReturn,
                recipeNames:=recipeNames,
                deferredFlowsByParentParameter:=deferredFlowsByParentParameter,
                nodes:=nodes)
        Next
    End Sub

    ''' <summary>
    ''' Appends one node for this flow and then either records a finished chain or recurses once per
    ''' continuing deferred flow, so a parameter feeding two steps produces two chains.
    ''' </summary>
    Private Shared Sub FollowParameterChain(
        result As FhxRecipeAnalysis,
        flow As FhxParameterFlow,
        rootRecipe As String,
        rootRecipeType As String,
        rootParameter As String,
        currentPath As String,
        visited As HashSet(Of String),
        recipeNames As HashSet(Of String),
        deferredFlowsByParentParameter As Dictionary(Of String, List(Of FhxParameterFlow)),
        nodes As List(Of FhxParameterChainNode))

        ' NUL separators keep the parts of the flow identity from running together.
        Dim flowKey = flow.ParentRecipe & Chr(0) & flow.ParentParameter & Chr(0) & flow.StepName & Chr(0) &
                  flow.StepDefinition & Chr(0) & flow.ChildParameter

        ' A flow already on this path ends the branch without adding a chain, which stops cycles.
        If visited.Contains(flowKey) Then Exit Sub

        ' The visited set and node list are copied per call, so sibling branches share only the
        ' prefix they have in common.
        Dim currentVisited = New HashSet(Of String)(visited, StringComparer.OrdinalIgnoreCase)
        currentVisited.Add(flowKey)

        Dim currentNodes = New List(Of FhxParameterChainNode)(nodes)

        currentNodes.Add(New FhxParameterChainNode With {
        .Definition = flow.StepDefinition,
        .DefinitionType = flow.ChildDefinitionType,
        .StepName = flow.StepName,
        .Parameter = flow.ChildParameter,
        .ParameterType = flow.ChildParameterType,
        .ParameterDirection = flow.ChildParameterDirection,
        .Origin = flow.Origin,
        .DeferredTo = flow.ParentParameter,
        .CurrentValue = flow.CurrentValue,
        .LowLimit = flow.LowLimit,
        .HighLimit = flow.HighLimit,
        .Units = flow.Units,
        .Status = flow.ChildStatus
    })

        Dim newPath As String

        ' CONSTANT and OPERATOR steps are tagged in the path, for example PROC → UP_A.T
        ' [CONSTANT].
        If String.Equals(flow.Origin, "CONSTANT", StringComparison.OrdinalIgnoreCase) Then
            newPath = currentPath & " → " & flow.StepDefinition & "." & flow.ChildParameter & " [CONSTANT]"
        ElseIf String.Equals(flow.Origin, "OPERATOR", StringComparison.OrdinalIgnoreCase) Then
            newPath = currentPath & " → " & flow.StepDefinition & "." & flow.ChildParameter & " [OPERATOR]"
        Else
            newPath = currentPath & " → " & flow.StepDefinition & "." & flow.ChildParameter
        End If

        ' A definition that is not a loaded recipe, such as a phase, ends the chain at this flow.
        If Not recipeNames.Contains(flow.StepDefinition) Then
            AddParameterChain(
                          result:=result,
                          rootRecipe:=rootRecipe,
                          rootRecipeType:=rootRecipeType,
                          rootParameter:=rootParameter,
                          path:=newPath,
                          terminalFlow:=flow,
                          nodes:=currentNodes)
            Exit Sub
        End If

        Dim childFlows As List(Of FhxParameterFlow) = Nothing

        Dim childParameterKey = GetParameterKey(flow.StepDefinition, flow.ChildParameter)

        ' The next flows are those deferred to this child parameter within the called recipe.
        If Not deferredFlowsByParentParameter.TryGetValue(childParameterKey, childFlows) OrElse
           childFlows.Count = 0 Then

            ' The chain stops here: this recipe/procedure/operation has no
            ' deferred flows continuing from one of its parameters.
            AddParameterChain(
                          result:=result,
                          rootRecipe:=rootRecipe,
                          rootRecipeType:=rootRecipeType,
                          rootParameter:=rootParameter,
                          path:=newPath,
                          terminalFlow:=flow,
                          nodes:=currentNodes)
            Exit Sub
        End If

        For Each childFlow In childFlows
            FollowParameterChain(
                          result:=result,
                          flow:=childFlow,
                          rootRecipe:=rootRecipe,
                          rootRecipeType:=rootRecipeType,
                          rootParameter:=rootParameter,
                          currentPath:=newPath,
                          visited:=currentVisited,
                          recipeNames:=recipeNames,
                          deferredFlowsByParentParameter:=deferredFlowsByParentParameter,
                          nodes:=currentNodes)
        Next
    End Sub

    Private Shared Sub AddParameterChain(
    result As FhxRecipeAnalysis,
    rootRecipe As String,
    rootRecipeType As String,
    rootParameter As String,
    path As String,
    terminalFlow As FhxParameterFlow,
    nodes As List(Of FhxParameterChainNode))

        ' Chains with a root parameter always count as deferred at the root.
        Dim rootOrigin As String = "DEFERRED"

        If String.IsNullOrWhiteSpace(rootParameter) Then ' Chains starting directly from CONSTANT/OPERATOR flows have no root recipe parameter. The root origin comes from the chain's first node.
            If nodes.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(nodes(0).Origin) Then
                rootOrigin = nodes(0).Origin
            Else
                rootOrigin = terminalFlow.Origin
            End If
        End If

        ' The end fields describe the last flow's child parameter, and the node list is copied so
        ' later branches cannot change it.
        Dim chain As New FhxParameterChain With {
        .RootRecipe = rootRecipe,
        .RootRecipeType = rootRecipeType,
        .RootParameter = rootParameter,
        .RootOrigin = rootOrigin,
        .Path = path,
        .EndDefinition = terminalFlow.StepDefinition,
        .EndParameter = terminalFlow.ChildParameter,
        .EndOrigin = terminalFlow.Origin,
        .EndDefinitionType = terminalFlow.ChildDefinitionType,
        .EndParameterType = terminalFlow.ChildParameterType,
        .EndParameterDirection = terminalFlow.ChildParameterDirection,
        .EndCurrentValue = terminalFlow.CurrentValue,
        .EndLowLimit = terminalFlow.LowLimit,
        .EndHighLimit = terminalFlow.HighLimit,
        .EndUnits = terminalFlow.Units,
        .EndStatus = terminalFlow.ChildStatus,
        .Nodes = New List(Of FhxParameterChainNode)(nodes)
    }

        result.ParameterChains.Add(chain)
    End Sub

    ''' <summary>
    ''' Returns the first line on which braces opened from startIndex balance again. For example,
    ''' 'RECIPE {', 'STEP {', '}', '}' give depths 1, 2, 1, 0, so the result is startIndex + 3.
    ''' Closing braces before the first opening one are ignored, braces inside quoted text are
    ''' counted too, and an unbalanced object runs to the last line.
    ''' </summary>
    Private Shared Function GetObjectEndIndex(lines As IList(Of String), startIndex As Integer) As Integer ' Return the last line index belonging to an FHX object, based on the object braces.
        Dim braceDepth As Integer = 0
        Dim insideObject As Boolean = False

        For i = startIndex To lines.Count - 1
            Dim line As String = lines(i)

            For Each c As Char In line
                If c = "{"c Then
                    braceDepth += 1
                    insideObject = True
                ElseIf c = "}"c Then
                    If insideObject Then
                        braceDepth -= 1
                    End If
                End If
            Next

            If insideObject AndAlso braceDepth = 0 Then
                Return i
            End If
        Next

        Return lines.Count - 1
    End Function


    ''' <summary>
    ''' Rebuilds the recipe's step list from its STEP lines, numbered from 1 in text order. Each
    ''' step's expected type comes from the parent recipe's TYPE, not from the called object.
    ''' </summary>
    Private Shared Sub ParseRecipeSteps(
        info As FhxRecipeInfo,
        documentList As List(Of FhxDocument),
        documentByPath As Dictionary(Of String, FhxDocument),
        recipeInfoByName As Dictionary(Of String, FhxRecipeInfo),
        phaseObjectsByName As Dictionary(Of String, FhxObject))

        ' Clearing makes repeated calls replace the steps instead of appending to them.
        info.Steps.Clear()

        Dim recipeObject = info.FhxObject
        If recipeObject Is Nothing Then Exit Sub

        Dim document As FhxDocument = Nothing

        If Not String.IsNullOrWhiteSpace(recipeObject.SourceFilePath) Then
            documentByPath.TryGetValue(recipeObject.SourceFilePath, document)
        End If

        If document Is Nothing Then
            document = documentList.FirstOrDefault(Function(d) d.Objects.Contains(recipeObject))
        End If

        If document Is Nothing OrElse document.SourceLines Is Nothing Then Exit Sub

        Dim startIndex As Integer = Math.Max(0, recipeObject.StartLine - 1)
        Dim objectEndIndex As Integer = GetObjectEndIndex(document.SourceLines, startIndex)

        Dim stepSequence = 0

        For i = startIndex To objectEndIndex
            Dim line As String = document.SourceLines(i)
            Dim match = _rxStep.Match(line)
            If Not match.Success Then Continue For

            stepSequence += 1

            Dim stepName As String = match.Groups(1).Value
            Dim definition As String = match.Groups(2).Value

            Dim definitionType = ""
            Dim definitionLoaded = False
            Dim resolvedRecipe As FhxRecipeInfo = Nothing

            ' A procedure's steps are taken as unit procedures and a unit procedure's steps as
            ' operations; either is loaded when any recipe of that name exists. An operation's
            ' steps are phases, checked against phase class names only, and other or missing types
            ' leave an empty type and no resolution.
            Select Case (If(info.RecipeType, "")).ToUpperInvariant()
                Case "PROCEDURE"
                    definitionType = "Unit Procedure"
                    If recipeInfoByName.TryGetValue(definition, resolvedRecipe) Then
                        definitionLoaded = True
                    End If

                Case "UNIT_PROCEDURE"
                    definitionType = "Operation"
                    If recipeInfoByName.TryGetValue(definition, resolvedRecipe) Then
                        definitionLoaded = True
                    End If

                Case "OPERATION"
                    definitionType = "Phase"
                    definitionLoaded = phaseObjectsByName.ContainsKey(definition)

            End Select

            ' FhxObject is the containing recipe, not the called definition; ResolvedRecipe alone
            ' points at the callee.
            Dim recipeStep = New FhxRecipeStep With {
            .StepName = stepName,
            .Definition = definition,
            .DefinitionType = definitionType,
            .DefinitionLoaded = definitionLoaded,
            .ResolvedRecipe = resolvedRecipe,
            .FhxObject = recipeObject,
            .Sequence = stepSequence
            }

            info.Steps.Add(recipeStep)
        Next

    End Sub

    ''' <summary>
    ''' In VB, joining Nothing with &amp; acts like an empty string, so Nothing and "" give the same
    ''' key. UP_A with T gives UP_A, NUL, T.
    ''' </summary>
    Private Shared Function GetParameterKey(definitionName As String, parameterName As String) As String
        Return definitionName & Chr(0) & parameterName
    End Function

    ''' <summary>
    ''' Groups chains by root recipe name, then walks each tree root, putting the root's own name in
    ''' the column for its type.
    ''' </summary>
    Private Shared Sub BuildParameterAnalysisRows(result As FhxRecipeAnalysis) ' Build parameter analysis rows for reporting/export.
        result.ParameterAnalysisRows.Clear()

        Dim chainsByRootRecipe As New Dictionary(Of String, List(Of FhxParameterChain))(StringComparer.OrdinalIgnoreCase)

        For Each chain In result.ParameterChains
            Dim chainList As List(Of FhxParameterChain) = Nothing

            If Not chainsByRootRecipe.TryGetValue(chain.RootRecipe, chainList) Then
                chainList = New List(Of FhxParameterChain)()
                chainsByRootRecipe.Add(chain.RootRecipe, chainList)
            End If

            chainList.Add(chain)
        Next

        For Each rootNode In result.RecipeTreeRoots
            Dim procedureStep As String = ""
            Dim unitProcedureStep As String = ""
            Dim operationStep As String = ""

            ' The ?. operator gives Nothing for a node without a recipe, which leaves all three
            ' level names empty.
            Select Case (If(rootNode.Recipe?.RecipeType, "")).ToUpperInvariant()
                Case "PROCEDURE"
                    procedureStep = rootNode.Recipe.Name
                Case "UNIT_PROCEDURE"
                    unitProcedureStep = rootNode.Recipe.Name
                Case "OPERATION"
                    operationStep = rootNode.Recipe.Name
            End Select

            BuildParameterAnalysisRowsForRecipeNode(
            result,
            rootNode,
            chainsByRootRecipe,
            procedureStep,
            unitProcedureStep,
            operationStep)
        Next
    End Sub

    ''' <summary>
    ''' Adds one row per chain rooted at this recipe, then visits its steps. Phase steps get a
    ''' placeholder row unless one already exists, and recipe-calling steps recurse with the callee
    ''' as the node's recipe.
    ''' </summary>
    Private Shared Sub BuildParameterAnalysisRowsForRecipeNode( ' Add parameter analysis rows for a recipe node.
        result As FhxRecipeAnalysis,
        recipeNode As FhxRecipeTreeNode,
        chainsByRootRecipe As Dictionary(Of String, List(Of FhxParameterChain)),
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String)

        If recipeNode.Recipe IsNot Nothing Then
            Dim chainsForRecipe As List(Of FhxParameterChain) = Nothing

            ' Chains are added before the child loop, so the duplicate check below sees their
            ' rows.
            If chainsByRootRecipe.TryGetValue(recipeNode.Recipe.Name, chainsForRecipe) Then
                For Each chain In chainsForRecipe
                    AddParameterAnalysisRow(
                    result,
                    chain,
                    procedureName,
                    unitProcedureStep,
                    operationStep)
                Next
            End If

            For Each childNode In recipeNode.Children
                If childNode.RecipeStep Is Nothing Then Continue For ' A recipe child node comes from a step whose definition resolves to another recipe.

                If String.Equals(
                childNode.DefinitionType,
                "PHASE",
                StringComparison.OrdinalIgnoreCase) Then ' Direct phase use has already been added through the deferred parameter chain.
                    ' The match is on the full level context plus the step name; a chain row from
                    ' AddParameterAnalysisRow stores the phase step name in PhaseStep, so a phase
                    ' already covered by a chain gets no extra empty row.
                    If result.ParameterAnalysisRows.Any(
                    Function(parameterRow) _
                       String.Equals(parameterRow.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(parameterRow.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(parameterRow.OperationStep, operationStep, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(parameterRow.PhaseStep, childNode.DisplayName, StringComparison.OrdinalIgnoreCase)) Then
                        Continue For
                    End If

                    result.ParameterAnalysisRows.Add(New FhxParameterAnalysisRow With {
                    .ProcedureName = procedureName,
                    .UnitProcedureStep = unitProcedureStep,
                    .OperationStep = operationStep,
                    .PhaseStep = childNode.DisplayName
                })

                    Continue For
                End If

                ' Steps that resolve to nothing and are not phases produce no row.
                If childNode.RecipeStep.ResolvedRecipe Is Nothing Then Continue For

                Dim currentProcedureName = procedureName
                Dim currentUnitProcedureStep = unitProcedureStep
                Dim currentOperationStep = operationStep

                ' The level columns take the step name here, not the called recipe name, and a
                ' called PROCEDURE changes no column.
                Select Case (If(childNode.RecipeStep.ResolvedRecipe.RecipeType, "")).ToUpperInvariant()
                    Case "UNIT_PROCEDURE"
                        currentUnitProcedureStep = childNode.DisplayName
                    Case "OPERATION"
                        currentOperationStep = childNode.DisplayName
                End Select

                ' Tree step nodes have no Recipe, so this copy supplies the called recipe to make
                ' the recursive call take the recipe branch and look up chains under the callee's
                ' name. Children are shared, not copied.
                Dim resolvedChildNode As New FhxRecipeTreeNode With {
                .DisplayName = childNode.DisplayName,
                .Definition = childNode.Definition,
                .DefinitionType = childNode.DefinitionType,
                .Status = childNode.Status,
                .SourceFile = childNode.SourceFile,
                .Recipe = childNode.RecipeStep.ResolvedRecipe,
                .RecipeStep = childNode.RecipeStep,
                .Children = childNode.Children
            }

                BuildParameterAnalysisRowsForRecipeNode(
                result,
                resolvedChildNode,
                chainsByRootRecipe,
                currentProcedureName,
                currentUnitProcedureStep,
                currentOperationStep)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Starts from the tree context and fills each level's columns from the chain node of that
    ''' type. A level name is taken from a node only when the context left it blank, and a later
    ''' node of the same type overwrites an earlier one.
    ''' </summary>
    Private Shared Sub AddParameterAnalysisRow(
        result As FhxRecipeAnalysis,
        chain As FhxParameterChain,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String)

        Dim analysisRow As New FhxParameterAnalysisRow With {
        .ProcedureName = procedureName,
        .UnitProcedureStep = unitProcedureStep,
        .OperationStep = operationStep
    }

        ' For the PROC.PT → UP_A.T → OP_A.X → PHASE_X.SP chain, the nodes have types PROCEDURE,
        ' UNIT_PROCEDURE, OPERATION and PHASE. The row gets PT, T and X as the level parameters,
        ' PH1 as PhaseStep, SP as PhaseParameter and DEFERRED as PhaseOrigin.
        For Each node In chain.Nodes
            Select Case (If(node.DefinitionType, "")).ToUpperInvariant()
                ' The root node's type is the parent recipe's raw TYPE, so a procedure root lands
                ' here, and its Definition is the recipe name.
                Case "PROCEDURE"
                    If String.IsNullOrWhiteSpace(analysisRow.ProcedureName) Then
                        analysisRow.ProcedureName = node.Definition
                    End If

                    analysisRow.ProcedureParameter = node.Parameter
                    analysisRow.ProcedureParameterType = node.ParameterType
                    analysisRow.ProcedureLowLimit = node.LowLimit
                    analysisRow.ProcedureHighLimit = node.HighLimit
                    analysisRow.ProcedureUnits = node.Units
                    analysisRow.ProcedureCurrentValue = node.CurrentValue

                Case "UNIT_PROCEDURE"
                    If String.IsNullOrWhiteSpace(analysisRow.UnitProcedureStep) Then
                        analysisRow.UnitProcedureStep = node.StepName
                    End If

                    analysisRow.UnitProcedureParameter = node.Parameter
                    analysisRow.UnitProcedureParameterType = node.ParameterType
                    analysisRow.UnitProcedureLowLimit = node.LowLimit
                    analysisRow.UnitProcedureHighLimit = node.HighLimit
                    analysisRow.UnitProcedureUnits = node.Units
                    analysisRow.UnitProcedureCurrentValue = node.CurrentValue

                Case "OPERATION"
                    If String.IsNullOrWhiteSpace(analysisRow.OperationStep) Then
                        analysisRow.OperationStep = node.StepName
                    End If

                    analysisRow.OperationParameter = node.Parameter
                    analysisRow.OperationParameterType = node.ParameterType
                    analysisRow.OperationLowLimit = node.LowLimit
                    analysisRow.OperationHighLimit = node.HighLimit
                    analysisRow.OperationUnits = node.Units
                    analysisRow.OperationCurrentValue = node.CurrentValue

                ' Only the phase level records its origin; the origins of the other levels are not
                ' written to the row.
                Case "PHASE"
                    analysisRow.PhaseStep = node.StepName
                    analysisRow.PhaseParameter = node.Parameter
                    analysisRow.PhaseParameterType = node.ParameterType
                    analysisRow.PhaseLowLimit = node.LowLimit
                    analysisRow.PhaseHighLimit = node.HighLimit
                    analysisRow.PhaseUnits = node.Units
                    analysisRow.PhaseCurrentValue = node.CurrentValue
                    analysisRow.PhaseOrigin = node.Origin
            End Select
        Next

        result.ParameterAnalysisRows.Add(analysisRow)
    End Sub
End Class
