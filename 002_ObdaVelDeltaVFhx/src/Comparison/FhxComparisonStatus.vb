' Status values for a compared item: unchanged, added, removed or modified.
Namespace Comparison

    Public Enum FhxComparisonStatus
        Unchanged
        Added
        Removed
        Modified
    End Enum

End Namespace
