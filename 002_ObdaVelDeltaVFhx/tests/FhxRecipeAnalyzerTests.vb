''' <summary>
''' Analyzes the recipe export and checks the procedure tree, where the phase is used, and how a
''' procedure parameter is passed through unit procedure and operation down to a phase parameter.
''' </summary>
Public Class FhxRecipeAnalyzerTests

    <Fact>
    Public Sub Analyze_FollowsTheProcedureParameterDownToThePhase()
        Dim analysis = FhxRecipeAnalyzer.Analyze({TestData.Load("recipes.fhx")})

        Assert.Equal({"PROC_MAKE"}, analysis.RecipeTreeRoots.Select(Function(n) n.DisplayName))

        Dim usage = analysis.PhaseUsages.Single()
        ' Each step below the procedure root carries a :1 suffix in the path.
        Assert.Equal(("PH_HEAT", True, "PROC_MAKE → UP_HEAT:1 → OP_HEAT:1 → PH_HEAT:1"), (usage.Phase, usage.PhaseLoaded, usage.RecipePath))

        Dim chain = analysis.ParameterChains.Single()
        Assert.Equal("PROC_MAKE.TEMP_SP → UP_HEAT.UP_TEMP → OP_HEAT.OP_TEMP → PH_HEAT.TEMP", chain.Path)
        Assert.Equal(("TEMP", "50", "degC", "Loaded"), (chain.EndParameter, chain.EndCurrentValue, chain.EndUnits, chain.EndStatus))

        Dim row = analysis.ParameterAnalysisRows.Single()
        Assert.Equal(("PROC_MAKE", "TEMP_SP", "75", "20", "90"), (row.ProcedureName, row.ProcedureParameter, row.ProcedureCurrentValue, row.ProcedureLowLimit, row.ProcedureHighLimit))
        Assert.Equal(("UP_HEAT:1", "UP_TEMP", "OP_HEAT:1", "OP_TEMP"), (row.UnitProcedureStep, row.UnitProcedureParameter, row.OperationStep, row.OperationParameter))
        ' The row ends at the phase's value of 50 rather than the procedure's 75, with origin
        ' DEFERRED.
        Assert.Equal(("PH_HEAT:1", "TEMP", "50", "DEFERRED"), (row.PhaseStep, row.PhaseParameter, row.PhaseCurrentValue, row.PhaseOrigin))
    End Sub

End Class
