' Difference kinds for a single property; unlike the other two enums it has no Unchanged value.
Namespace Comparison

    Public Enum FhxPropertyDifferenceType
        Added
        Removed
        Changed
    End Enum

End Namespace
