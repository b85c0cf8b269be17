''' <summary>
''' Compares the baseline and revised library exports, checking one status per object and that the
''' composite reported as CALC1 links objects whose own identifiers differ between the two files.
''' </summary>
Public Class FhxComparerTests

    <Fact>
    Public Sub Compare_ReportsEachStatusAndPairsRenamedCompositesThroughTheirFunctionBlock()
        Dim results = FhxComparer.Compare(TestData.Load("library.fhx"), TestData.Load("library_v2.fhx"))

        ' Ordinal sorting keeps the assertion independent of the order in which Compare returns
        ' its results.
        Dim statuses = results.Select(Function(r) $"{r.ObjectType} {r.Identifier} {r.Status}").OrderBy(Function(s) s, StringComparer.Ordinal)
        Assert.Equal({
            "FUNCTION_BLOCK_DEFINITION CALC1 Modified",
            "FUNCTION_BLOCK_DEFINITION MY_FB Unchanged",
            "FUNCTION_BLOCK_DEFINITION NEW_FB Added",
            "FUNCTION_BLOCK_DEFINITION OLD_FB Removed",
            "MODULE FIC-101 Unchanged",
            "MODULE_CLASS MY_MC Modified"
        }, statuses)

        Dim composite = results.Single(Function(r) r.Identifier = "CALC1")
        Assert.Equal(("__0A1B2C3D_4E5F6071__", "__11111111_22222222__"), (composite.BaselineObject.Identifier, composite.CurrentObject.Identifier))
    End Sub

End Class
