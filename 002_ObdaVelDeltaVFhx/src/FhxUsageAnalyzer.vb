' Works out, for each latest object across the documents, which other objects reference it, and
' flags the object types to report on. Analyze first collapses revisions through
' FhxObjectResolver. It then maps each function block definition to the object that embeds it, so
' embedded blocks can be shown by an owner path. Finally it walks every reference and attaches an
' FhxUsageReference to the matching target's FhxUsageResult. All lookups use a
' type-plus-identifier key compared without case.
Imports System.IO
Imports ObdaVel.DeltaV.Fhx.Model

Public NotInheritable Class FhxUsageAnalyzer
    ''' <summary>
    ''' Object types whose results IsUsageCandidate marks as candidates. A BATCH_RECIPE must also
    ''' have a TYPE other than PROCEDURE.
    ''' </summary>
    Private Shared ReadOnly _candidateObjectTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "FUNCTION_BLOCK_DEFINITION",
        "MODULE_CLASS",
        "BATCH_EQUIPMENT_UNIT_MODULE_CLASS",
        "ENUMERATION_SET",
        "ALARM_ANNUNCIATION",
        "USER_ALARM",
        "USER_ALARM_INDEXED",
        "BATCH_EQUIPMENT_PHASE_CLASS",
        "BATCH_RECIPE"
    }

    Private Sub New()
    End Sub

    Public Shared Function Analyze(documents As IEnumerable(Of FhxDocument)) As List(Of FhxUsageResult)
        If documents Is Nothing Then
            Throw New ArgumentNullException(NameOf(documents))
        End If

        Dim latestObjects = FhxObjectResolver.GetLatestObjects(documents)
        ' Indexes the resolved objects by key for the display-name resolution below. The resolver
        ' already yields one object per key, so the ContainsKey check only guards against repeats.
        Dim objectsByKey As New Dictionary(Of String, FhxObject)(StringComparer.OrdinalIgnoreCase)

        For Each obj In latestObjects
            Dim key = MakeObjectKey(obj.ObjectType, obj.Identifier)
            If Not objectsByKey.ContainsKey(key) Then
                objectsByKey.Add(key, obj)
            End If
        Next

        ' Maps a function block definition key to its embedding owner's key and the name the owner
        ' gives the block. When several owners embed the same definition, only the first one seen
        ' is kept.
        Dim embeddedFunctionBlockOwners As New Dictionary(Of String, Tuple(Of String, String))(StringComparer.OrdinalIgnoreCase)

        For Each obj In latestObjects
            If obj.References Is Nothing OrElse String.IsNullOrWhiteSpace(obj.Identifier) Then
                Continue For
            End If

            Dim ownerObjectKey = MakeObjectKey(obj.ObjectType, obj.Identifier)

            For Each ref In obj.References
                If ref.ReferenceType <> FhxReferenceType.FunctionBlockDefinition Then
                    Continue For
                End If

                If String.IsNullOrWhiteSpace(ref.Target) OrElse String.IsNullOrWhiteSpace(ref.ReferenceName) Then
                    Continue For
                End If

                ' A FunctionBlockDefinition reference target is looked up as a FUNCTION_BLOCK_DEFINITION.
                Dim functionBlockObjectKey = MakeObjectKey("FUNCTION_BLOCK_DEFINITION", ref.Target)
                If Not embeddedFunctionBlockOwners.ContainsKey(functionBlockObjectKey) Then
                    embeddedFunctionBlockOwners.Add(functionBlockObjectKey, Tuple.Create(ownerObjectKey, ref.ReferenceName))
                End If
            Next
        Next

        Dim embeddedFunctionBlockDisplayNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Each embedded block gets its full owner chain as its display name. For example, if
        ' module class MC1 embeds FB_A as PID1 and FB_A embeds FB_B as CALC, then FB_A becomes
        ' "MC1 / PID1" and FB_B becomes "MC1 / PID1 / CALC".
        For Each functionBlockObjectKey In embeddedFunctionBlockOwners.Keys
            Dim displayName = ResolveEmbeddedDisplayName(
                functionBlockObjectKey,
                embeddedFunctionBlockOwners,
                objectsByKey,
                New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))

            ' An empty name means the block's own definition is not among the resolved objects. No
            ' entry is stored, so references from it later show its plain identifier.
            If Not String.IsNullOrWhiteSpace(displayName) Then
                embeddedFunctionBlockDisplayNames(functionBlockObjectKey) = displayName
            End If
        Next

        Dim resultsByKey As New Dictionary(Of String, FhxUsageResult)(StringComparer.OrdinalIgnoreCase)

        ' Every resolved object with an identifier gets a result, candidate or not. IsCandidate is
        ' only a flag and does not filter the list.
        For Each obj In latestObjects
            If String.IsNullOrWhiteSpace(obj.Identifier) Then
                Continue For
            End If

            Dim key = MakeObjectKey(obj.ObjectType, obj.Identifier)
            If Not resultsByKey.ContainsKey(key) Then
                resultsByKey.Add(key, New FhxUsageResult() With {
                    .FhxObject = obj,
                    .IsCandidate = IsUsageCandidate(obj)
                })
            End If
        Next

        For Each obj In latestObjects
            If obj.References Is Nothing Then
                Continue For
            End If

            For Each ref In obj.References
                If String.IsNullOrWhiteSpace(ref.Target) Then
                    Continue For
                End If

                ' Tries each object type the reference kind can point at and stops at the first
                ' that exists. A reference is therefore recorded against at most one target, and
                ' the order of the returned types decides which wins when identifiers clash.
                For Each targetObjectType In FhxReferenceResolver.GetTargetObjectTypes(ref.ReferenceType)
                    Dim usageResult As FhxUsageResult = Nothing
                    Dim resultKey = MakeObjectKey(targetObjectType, ref.Target)

                    If resultsByKey.TryGetValue(resultKey, usageResult) Then
                        Dim ownerObjectKey = MakeObjectKey(obj.ObjectType, obj.Identifier)
                        Dim ownerDisplayName = obj.Identifier
                        Dim embeddedDisplayName As String = Nothing

                        ' When the referencing object is itself an embedded function block, its
                        ' owner chain replaces its bare identifier.
                        If embeddedFunctionBlockDisplayNames.TryGetValue(ownerObjectKey, embeddedDisplayName) Then
                            ownerDisplayName = embeddedDisplayName
                        End If

                        Dim referenceDisplayName = ownerDisplayName
                        ' Function block references also carry the instance name, giving text such
                        ' as "MC1 / PID1" for owner MC1 using a block named PID1.
                        If ref.ReferenceType = FhxReferenceType.FunctionBlockDefinition AndAlso Not String.IsNullOrWhiteSpace(ref.ReferenceName) Then
                            referenceDisplayName = $"{ownerDisplayName} / {ref.ReferenceName}"
                        End If

                        ' The same owner reaching the same target under the same display name is
                        ' listed once. Distinct instance names each get their own entry.
                        Dim duplicate = usageResult.ReferencedBy.Any(Function(item) item.FhxObject Is obj AndAlso String.Equals(item.DisplayName, referenceDisplayName, StringComparison.OrdinalIgnoreCase))
                        If Not duplicate Then
                            usageResult.ReferencedBy.Add(New FhxUsageReference() With {
                                .FhxObject = obj,
                                .DisplayName = referenceDisplayName
                            })
                        End If

                        Exit For
                    End If
                Next
            Next
        Next

        Return resultsByKey.Values.ToList()
    End Function

    ''' <summary>
    ''' Builds an embedded block's name recursively from its owner's name plus the owner's instance
    ''' name. The resolving set holds the keys on the current chain. Re-entering a key returns its
    ''' plain identifier, which stops a cycle, and each key is removed once its own recursion
    ''' returns. A key with no resolved object returns empty, so a block whose owner is missing
    ''' falls back to its own identifier.
    ''' </summary>
    Private Shared Function ResolveEmbeddedDisplayName(
            objectKey As String,
            embeddedOwners As Dictionary(Of String, Tuple(Of String, String)),
            objectsByKey As Dictionary(Of String, FhxObject),
            resolving As HashSet(Of String)) As String

        Dim obj As FhxObject = Nothing
        If Not objectsByKey.TryGetValue(objectKey, obj) Then
            Return String.Empty
        End If

        If Not resolving.Add(objectKey) Then
            Return obj.Identifier
        End If

        Dim owner As Tuple(Of String, String) = Nothing
        If embeddedOwners.TryGetValue(objectKey, owner) Then
            Dim ownerDisplayName = ResolveEmbeddedDisplayName(owner.Item1, embeddedOwners, objectsByKey, resolving)
            resolving.Remove(objectKey)
            If Not String.IsNullOrWhiteSpace(ownerDisplayName) Then
                Return String.Format("{0} / {1}", ownerDisplayName, owner.Item2)
            End If
        Else
            resolving.Remove(objectKey)
        End If

        Return obj.Identifier
    End Function

    Private Shared Function MakeObjectKey(objectType As String, identifier As String) As String
        Return objectType & Chr(0) & identifier
    End Function

    Public Shared Function IsUsageCandidate(obj As FhxObject) As Boolean
        If obj Is Nothing OrElse String.IsNullOrWhiteSpace(obj.ObjectType) Then
            Return False
        End If

        ' A BATCH_RECIPE whose TYPE header is PROCEDURE, compared without case, is never a
        ' candidate. Other recipe types, and recipes without a TYPE, fall through to the type-set
        ' check.
        If String.Equals(obj.ObjectType, "BATCH_RECIPE", StringComparison.OrdinalIgnoreCase) Then
            Dim recipeType As String = Nothing
            If obj.HeaderAttributes.TryGetValue("TYPE", recipeType) AndAlso
               String.Equals(recipeType, "PROCEDURE", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If

        Return _candidateObjectTypes.Contains(obj.ObjectType)
    End Function

    Private Shared Function IsGeneratedFunctionBlockDefinition(obj As FhxObject) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        If Not String.Equals(obj.ObjectType, "FUNCTION_BLOCK_DEFINITION", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return String.IsNullOrWhiteSpace(obj.Category) AndAlso
               obj.Identifier.StartsWith("__", StringComparison.Ordinal) AndAlso
               obj.Identifier.EndsWith("__", StringComparison.Ordinal)
    End Function

    Private Shared Function GetEmbeddedFunctionBlockDisplayName(owner As FhxObject, functionBlockName As String) As String
        Dim ownerTypeName As String

        Select Case owner.ObjectType
            Case "BATCH_EQUIPMENT_PHASE_CLASS"
                ownerTypeName = "Phase Class"
            Case "MODULE_CLASS"
                ownerTypeName = "Module Class"
            Case "BATCH_EQUIPMENT_UNIT_MODULE_CLASS"
                ownerTypeName = "Unit Module Class"
            Case Else
                ownerTypeName = owner.ObjectType
        End Select

        Return String.Format("{0}/{1}", ownerTypeName, functionBlockName)
    End Function

End Class
