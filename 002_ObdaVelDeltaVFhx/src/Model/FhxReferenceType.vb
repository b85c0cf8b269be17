' Kinds of cross-object reference that FhxParser records and FhxReferenceResolver maps to target
' object types.
Namespace Model

    Public Enum FhxReferenceType
        FunctionBlockDefinition
        ModuleClass
        UnitModuleClass
        RecipeStepDefinition
        PhaseClass
        Recipe
        AlarmPriority
        AlarmType
        NamedSet
    End Enum

End Namespace
