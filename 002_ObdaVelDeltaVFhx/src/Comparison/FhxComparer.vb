' Compares two parsed FHX documents and reports each object as Unchanged, Modified, Removed or
' Added, pairing objects by a case-insensitive "type|identifier" key and judging equality on
' normalized source lines. Function block definitions whose names look generated are kept out of
' the key pass and paired instead through the embedded FUNCTION_BLOCK lines of already matched
' parents, then by key for any left over. Compare runs these passes in a fixed order, and four
' hash sets carry state between them: later passes read what earlier ones recorded to decide what
' still counts as removed or added.
Imports ObdaVel.DeltaV.Fhx.Model
Imports System.Text.RegularExpressions

Namespace Comparison
''' <summary>
''' Static comparison engine for FHX object trees.
''' </summary>
Public NotInheritable Class FhxComparer
    ''' <summary>
    ''' A private constructor blocks instantiation, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Captures the quoted NAME value and then the DEFINITION value, with NAME required earlier on
    ''' the line; for FUNCTION_BLOCK NAME="PID1" DEFINITION="__0A1B2C3D_4E5F6A7B__" group 1 is PID1
    ''' and group 2 is the definition name.
    ''' </summary>
    Private Shared ReadOnly _rxFunctionBlock As New Regex("^\s*FUNCTION_BLOCK\b.*\bNAME=""([^""]+)"".*\bDEFINITION=""([^""]+)""", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches the whole identifier: two underscores, eight hex digits, an underscore, eight hex
    ''' digits and two underscores, with hex letters in any case.
    ''' </summary>
    Private Shared ReadOnly _rxGeneratedCompositeName As New Regex("^__[0-9A-F]{8}_[0-9A-F]{8}__$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Compares baseline and current FHX documents.
    ''' </summary>
    Public Shared Function Compare(baseline As FhxDocument, current As FhxDocument) As List(Of FhxComparisonResult)
        ' Null documents throw; an empty document simply makes every object of the other one
        ' Removed or Added.
        If baseline Is Nothing Then Throw New ArgumentNullException(NameOf(baseline))
        If current Is Nothing Then Throw New ArgumentNullException(NameOf(current))

        Dim results As New List(Of FhxComparisonResult)()
        Dim baselineIndex As Dictionary(Of String, FhxObject) = BuildIndex(baseline)
        Dim currentIndex As Dictionary(Of String, FhxObject) = BuildIndex(current)
        Dim matchedBaselineObjects As New HashSet(Of FhxObject)()
        Dim matchedCurrentObjects As New HashSet(Of FhxObject)()
        Dim matchedBaselineGeneratedDefinitions As New HashSet(Of FhxObject)()
        Dim matchedCurrentGeneratedDefinitions As New HashSet(Of FhxObject)()

        For Each pair As KeyValuePair(Of String, FhxObject) In baselineIndex
            Dim baselineObject As FhxObject = pair.Value
            Dim currentObject As FhxObject = Nothing

            ' Generated definitions are skipped here because their names may differ between
            ' documents; the embedded and fallback passes below pair them.
            If String.Equals(baselineObject.ObjectType, "FUNCTION_BLOCK_DEFINITION", StringComparison.OrdinalIgnoreCase) AndAlso
               IsGeneratedCompositeIdentifier(baselineObject.Identifier) Then
                Continue For
            End If

            If currentIndex.TryGetValue(pair.Key, currentObject) Then
                results.Add(CreateMatchedResult(baseline, baselineObject, current, currentObject))
                matchedBaselineObjects.Add(baselineObject)
                matchedCurrentObjects.Add(currentObject)
            End If
        Next

        ' Walks only parents matched in the first pass, looking each one up again by key to find
        ' its current counterpart.
        For Each baselineObject As FhxObject In baseline.Objects
            If Not matchedBaselineObjects.Contains(baselineObject) Then
                Continue For
            End If

            Dim currentObject As FhxObject = Nothing
            Dim key As String = MakeKey(baselineObject.ObjectType, baselineObject.Identifier)
            If currentIndex.TryGetValue(key, currentObject) Then
                MatchEmbeddedComposites(baseline, baselineObject, current, currentObject, results, matchedBaselineGeneratedDefinitions, matchedCurrentGeneratedDefinitions)
            End If
        Next

        ' Fallback for generated definitions no parent claimed: pairs them by exact key, unless
        ' the current object was already taken by the embedded pass.
        For Each baselineObject As FhxObject In baseline.Objects
            If String.Equals(baselineObject.ObjectType, "FUNCTION_BLOCK_DEFINITION", StringComparison.OrdinalIgnoreCase) AndAlso
               IsGeneratedCompositeIdentifier(baselineObject.Identifier) AndAlso
               Not matchedBaselineGeneratedDefinitions.Contains(baselineObject) Then

                Dim currentObject As FhxObject = Nothing
                Dim key As String = MakeKey(baselineObject.ObjectType, baselineObject.Identifier)
                If currentIndex.TryGetValue(key, currentObject) AndAlso
                   Not matchedCurrentGeneratedDefinitions.Contains(currentObject) Then
                    results.Add(CreateMatchedResult(baseline, baselineObject, current, currentObject))
                    matchedBaselineGeneratedDefinitions.Add(baselineObject)
                    matchedCurrentGeneratedDefinitions.Add(currentObject)
                End If
            End If
        Next

        ' Anything in neither baseline set is Removed, including objects with blank identifiers,
        ' which BuildIndex never indexes, and earlier duplicates that lost their index slot.
        For Each baselineObject As FhxObject In baseline.Objects
            If Not matchedBaselineObjects.Contains(baselineObject) AndAlso Not matchedBaselineGeneratedDefinitions.Contains(baselineObject) Then
                results.Add(New FhxComparisonResult() With {
                    .ObjectType = baselineObject.ObjectType,
                    .Identifier = baselineObject.Identifier,
                    .Status = FhxComparisonStatus.Removed,
                    .BaselineObject = baselineObject,
                    .CurrentObject = Nothing
                })
            End If
        Next

        For Each currentObject As FhxObject In current.Objects
            If Not matchedCurrentObjects.Contains(currentObject) AndAlso Not matchedCurrentGeneratedDefinitions.Contains(currentObject) Then
                results.Add(New FhxComparisonResult() With {
                    .ObjectType = currentObject.ObjectType,
                    .Identifier = currentObject.Identifier,
                    .Status = FhxComparisonStatus.Added,
                    .BaselineObject = Nothing,
                    .CurrentObject = currentObject
                })
            End If
        Next

        ' Results come in pass order: key matches, embedded composite changes, fallback matches,
        ' Removed in baseline order, then Added in current order.
        Return results
    End Function

    Private Shared Function CreateMatchedResult(baselineDocument As FhxDocument, baselineObject As FhxObject, currentDocument As FhxDocument, currentObject As FhxObject) As FhxComparisonResult
        Dim status As FhxComparisonStatus = If(ObjectsEqual(baselineDocument, baselineObject, currentDocument, currentObject),
                                               FhxComparisonStatus.Unchanged,
                                               FhxComparisonStatus.Modified)

        Return New FhxComparisonResult() With {
            .ObjectType = baselineObject.ObjectType,
            .Identifier = baselineObject.Identifier,
            .Status = status,
            .BaselineObject = baselineObject,
            .CurrentObject = currentObject
        }
    End Function

    ''' <summary>
    ''' Keys compare case-insensitively; with duplicate keys the last object in document order wins
    ''' the slot.
    ''' </summary>
    Private Shared Function BuildIndex(document As FhxDocument) As Dictionary(Of String, FhxObject)
        Dim lookup As New Dictionary(Of String, FhxObject)(StringComparer.OrdinalIgnoreCase)

        For Each obj As FhxObject In document.Objects
            If String.IsNullOrWhiteSpace(obj.Identifier) Then
                Continue For
            End If

            Dim key As String = MakeKey(obj.ObjectType, obj.Identifier)
            lookup(key) = obj
        Next

        Return lookup
    End Function

    Private Shared Function MakeKey(objectType As String, identifier As String) As String
        Return objectType & "|" & identifier
    End Function

    Private Shared Function ObjectsEqual(baselineDocument As FhxDocument, baselineObject As FhxObject, currentDocument As FhxDocument, currentObject As FhxObject) As Boolean
        Dim baselineText As String = GetNormalizedObjectText(baselineDocument, baselineObject)
        Dim currentText As String = GetNormalizedObjectText(currentDocument, currentObject)
        Return String.Equals(baselineText, currentText, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Reads the object's source lines from StartLine through EndLine inclusive, drops lines the
    ''' normalizer marks as ignored or as user-time lines, and normalizes the rest, so those lines
    ''' never cause a Modified status.
    ''' </summary>
    Private Shared Function GetNormalizedObjectText(document As FhxDocument, obj As FhxObject) As String
        Dim lines As New List(Of String)()

        For lineIndex As Integer = obj.StartLine To obj.EndLine
            Dim line As String = document.SourceLines(lineIndex)

            If FhxComparisonNormalizer.ShouldIgnoreLine(line) Then
                Continue For
            End If

            If FhxComparisonNormalizer.IsUserTimeLine(line) Then
                Continue For
            End If

            lines.Add(FhxComparisonNormalizer.NormalizeLine(line))
        Next

        ' Joining with a fixed separator makes the ordinal comparison sensitive to line order and
        ' content, not to the original line endings.
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>
    ''' Scans each line of the parent's range and keeps only FUNCTION_BLOCK lines whose DEFINITION
    ''' name matches the generated pattern; other definitions are left to the key pass.
    ''' </summary>
    Private Shared Function FindEmbeddedCompositeReferences(document As FhxDocument, parentObject As FhxObject) As List(Of FhxEmbeddedCompositeReference)
        Dim refs As New List(Of FhxEmbeddedCompositeReference)()

        For lineIndex As Integer = parentObject.StartLine To parentObject.EndLine
            Dim match As Match = _rxFunctionBlock.Match(document.SourceLines(lineIndex))
            If Not match.Success Then
                Continue For
            End If

            Dim fbName As String = match.Groups(1).Value
            Dim definitionName As String = match.Groups(2).Value
            If IsGeneratedCompositeIdentifier(definitionName) Then
                refs.Add(New FhxEmbeddedCompositeReference() With {
                    .ParentObject = parentObject,
                    .FunctionBlockName = fbName,
                    .DefinitionName = definitionName
                })
            End If
        Next

        Return refs
    End Function

    ''' <summary>
    ''' Pairs embedded composites by function block name, not by definition name. A pair found in
    ''' both documents is marked matched even when unchanged, so it is never reported as Removed or
    ''' Added; only a changed pair adds a result.
    ''' </summary>
    Private Shared Sub MatchEmbeddedComposites(baselineDocument As FhxDocument, baselineParent As FhxObject, currentDocument As FhxDocument, currentParent As FhxObject, results As List(Of FhxComparisonResult), matchedBaselineDefinitions As HashSet(Of FhxObject), matchedCurrentDefinitions As HashSet(Of FhxObject))
        Dim baselineRefs As List(Of FhxEmbeddedCompositeReference) = FindEmbeddedCompositeReferences(baselineDocument, baselineParent)
        Dim currentRefs As List(Of FhxEmbeddedCompositeReference) = FindEmbeddedCompositeReferences(currentDocument, currentParent)
        ' With duplicate function block names in the current parent, the last reference wins.
        Dim currentByFunctionBlockName As New Dictionary(Of String, FhxEmbeddedCompositeReference)(StringComparer.OrdinalIgnoreCase)

        For Each currentRef As FhxEmbeddedCompositeReference In currentRefs
            currentByFunctionBlockName(currentRef.FunctionBlockName) = currentRef
        Next

        For Each baselineRef As FhxEmbeddedCompositeReference In baselineRefs
            Dim currentRef As FhxEmbeddedCompositeReference = Nothing
            If Not currentByFunctionBlockName.TryGetValue(baselineRef.FunctionBlockName, currentRef) Then
                Continue For
            End If

            ' Each definition must exist in its own document; if either lookup fails the pair is
            ' skipped and left to the fallback or Removed/Added passes.
            Dim baselineDefinition As FhxObject = FindObject(baselineDocument, "FUNCTION_BLOCK_DEFINITION", baselineRef.DefinitionName)
            Dim currentDefinition As FhxObject = FindObject(currentDocument, "FUNCTION_BLOCK_DEFINITION", currentRef.DefinitionName)
            If baselineDefinition Is Nothing OrElse currentDefinition Is Nothing Then
                Continue For
            End If

            matchedBaselineDefinitions.Add(baselineDefinition)
            matchedCurrentDefinitions.Add(currentDefinition)

            ' A renamed definition alone counts as a change: if PID1 points to one generated name
            ' in the baseline and a different one in the current document, the result is Modified
            ' even when both bodies normalize to the same text.
            Dim definitionChanged As Boolean = Not String.Equals(baselineRef.DefinitionName, currentRef.DefinitionName, StringComparison.OrdinalIgnoreCase)
            Dim bodyChanged As Boolean = Not ObjectsEqual(baselineDocument, baselineDefinition, currentDocument, currentDefinition)

            If definitionChanged OrElse bodyChanged Then
                ' The identifier is the function block name rather than the generated definition
                ' name, which gives the result a name that is stable across both documents.
                results.Add(New FhxComparisonResult() With {
                    .ObjectType = "FUNCTION_BLOCK_DEFINITION",
                    .Identifier = baselineRef.FunctionBlockName,
                    .Status = FhxComparisonStatus.Modified,
                    .BaselineObject = baselineDefinition,
                    .CurrentObject = currentDefinition
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first case-insensitive match on type and identifier, or
    ''' Nothing; BuildIndex instead keeps the last of any duplicates.
    ''' </summary>
    Private Shared Function FindObject(document As FhxDocument, objectType As String, identifier As String) As FhxObject
        For Each obj As FhxObject In document.Objects
            If String.Equals(obj.ObjectType, objectType, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(obj.Identifier, identifier, StringComparison.OrdinalIgnoreCase) Then
                Return obj
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function IsGeneratedCompositeIdentifier(identifier As String) As Boolean
        ' Blank identifiers are never treated as generated, so unnamed objects are handled by the
        ' ordinary passes.
        If String.IsNullOrWhiteSpace(identifier) Then
            Return False
        End If

        Return _rxGeneratedCompositeName.IsMatch(identifier)
    End Function
End Class
End Namespace
