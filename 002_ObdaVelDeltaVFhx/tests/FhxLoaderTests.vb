''' <summary>
''' Loads sample exports and checks what the loader records for each object: type, identifier,
''' category or area, user, time, source path, line span and references. The second test parses
''' lines in memory to find a named set inside a quoted expression.
''' </summary>
Public Class FhxLoaderTests

    <Fact>
    Public Sub Load_ReadsObjectsWithTheirHeadersAndReferences()
        Dim library = TestData.Load("library.fhx")

        Assert.Equal({"MY_MC", "MY_FB", "__0A1B2C3D_4E5F6071__", "OLD_FB", "FIC-101"}, library.Objects.Select(Function(o) o.Identifier))

        Dim moduleClass = TestData.Find(library, "MY_MC")
        Assert.Equal("MODULE_CLASS", moduleClass.ObjectType)
        Assert.Equal("Library/Module Classes", moduleClass.Category)
        Assert.Equal((0, 10), (moduleClass.StartLine, moduleClass.EndLine))
        Dim functionBlock = moduleClass.References.First()
        Assert.Equal((FhxReferenceType.FunctionBlockDefinition, "MY_FB", "FB1"), (functionBlock.ReferenceType, functionBlock.Target, functionBlock.ReferenceName))

        Dim tagged = TestData.Find(library, "FIC-101")
        Assert.Equal(("MODULE", "AREA_A", "BOB"), (tagged.ObjectType, tagged.PlantArea, tagged.UserId))
        Assert.Equal((30, 36), (tagged.StartLine, tagged.EndLine))
        Assert.Equal(New Date(2025, 12, 16, 10, 0, 0), tagged.ModifiedDate.Value)
        Assert.Equal(TestData.PathOf("library.fhx"), tagged.SourceFilePath)
        Assert.Equal((FhxReferenceType.ModuleClass, "MY_MC"), (tagged.References.Single().ReferenceType, tagged.References.Single().Target))

        Dim operation = TestData.Find(TestData.Load("recipes.fhx"), "OP_HEAT")
        ' For this recipe object the TYPE header attribute reads OPERATION, and its single
        ' reference points at a step definition.
        Assert.Equal("OPERATION", operation.HeaderAttributes("TYPE"))
        Assert.Equal((FhxReferenceType.RecipeStepDefinition, "PH_HEAT"), (operation.References.Single().ReferenceType, operation.References.Single().Target))
    End Sub

    <Fact>
    Public Sub Parse_TakesTheNamedSetAssignedToAQuotedParameterInAnExpression()
        Dim document = New FhxParser().Parse("inline.fhx", {
            "MODULE_CLASS NAME=""MY_MC""",
            " user=""ALICE"" time=1/* ""16-Dec-2025 10:00:00"" */",
            "{",
            "  EXPRESSION=""'^/MODE.TARGET' := 'MODE_SET:AUTO';""",
            "}"
        })

        Dim namedSet = document.Objects.Single().References.Single()
        ' The target is the part before the colon in 'MODE_SET:AUTO', the value assigned to the
        ' quoted parameter path.
        Assert.Equal((FhxReferenceType.NamedSet, "MODE_SET"), (namedSet.ReferenceType, namedSet.Target))
    End Sub

End Class
