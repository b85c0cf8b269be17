' Difference kinds for a compared item, with Changed where the status enum has Modified.
Namespace Comparison

    Public Enum FhxDifferenceType
        Unchanged
        Added
        Removed
        Changed
    End Enum

End Namespace
