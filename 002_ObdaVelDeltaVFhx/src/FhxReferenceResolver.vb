' Maps each reference kind to the FHX object types its Target may name, so references can be
' matched to parsed objects by type. A recipe step definition may point to a phase class or a
' recipe, and an alarm type to either user alarm type. Unmapped kinds get an empty list. The
' private constructor leaves the shared function as the only entry point.
Imports ObdaVel.DeltaV.Fhx.Model

Public NotInheritable Class FhxReferenceResolver
    Private Sub New()
    End Sub

    Public Shared Function GetTargetObjectTypes(referenceType As FhxReferenceType) As IReadOnlyList(Of String)
        Select Case referenceType
            Case FhxReferenceType.FunctionBlockDefinition
                Return {"FUNCTION_BLOCK_DEFINITION"}

            Case FhxReferenceType.ModuleClass
                Return {"MODULE_CLASS"}

            Case FhxReferenceType.RecipeStepDefinition
                Return {"BATCH_EQUIPMENT_PHASE_CLASS", "BATCH_RECIPE"}

            Case FhxReferenceType.PhaseClass
                Return {"BATCH_EQUIPMENT_PHASE_CLASS"}

            Case FhxReferenceType.Recipe
                Return {"BATCH_RECIPE"}

            Case FhxReferenceType.AlarmPriority
                Return {"ALARM_ANNUNCIATION"}

            Case FhxReferenceType.AlarmType
                Return {"USER_ALARM_INDEXED", "USER_ALARM"}

            Case FhxReferenceType.NamedSet
                Return {"ENUMERATION_SET"}

            Case FhxReferenceType.UnitModuleClass
                Return {"BATCH_EQUIPMENT_UNIT_MODULE_CLASS"}

            Case Else
                Return Array.Empty(Of String)()
        End Select
    End Function

End Class
