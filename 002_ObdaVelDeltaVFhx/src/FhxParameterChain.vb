''' <summary>
''' One seq=1 (deferred) link in the chain, plus the resolved seq=2 source info.
''' </summary>
Public Class FhxParameterChainNode

    ' Step 1 (deferred line)
    Public Property Definition As String
    Public Property DefinitionType As String
    Public Property StepName As String
    Public Property Parameter As String
    Public Property ParameterType As String
    Public Property ParameterDirection As String
    Public Property Origin As String
    Public Property DeferredTo As String

    ' Step 2 (resolved line)
    Public Property CurrentValue As String
    ''' <summary>
    ''' The limits stay as text, so no low-below-high ordering is enforced here.
    ''' </summary>
    Public Property LowLimit As String
    Public Property HighLimit As String
    Public Property Units As String

    ' Load status
    Public Property Status As String

End Class


''' <summary>
''' A complete seq=1 deferred parameter chain with its resolved source information.
''' </summary>
Public Class FhxParameterChain
    Public Property RootRecipe As String
    Public Property RootRecipeType As String

    Public Property RootParameter As String
    Public Property RootOrigin As String

    ' "Recipe → UnitProcedure → Operation"
    Public Property Path As String

    ' Convenience properties from the last node
    Public Property EndDefinition As String
    ''' <summary>
    ''' These End values are plain settable properties. Nothing here keeps them in step with the
    ''' last entry of Nodes.
    ''' </summary>
    Public Property EndParameter As String
    Public Property EndOrigin As String
    Public Property EndDefinitionType As String
    Public Property EndParameterType As String
    Public Property EndParameterDirection As String
    Public Property EndCurrentValue As String
    Public Property EndLowLimit As String
    Public Property EndHighLimit As String
    Public Property EndUnits As String
    Public Property EndStatus As String

    ''' <summary>
    ''' Initialised on construction, so a new chain has an empty list rather than Nothing.
    ''' </summary>
    Public Property Nodes As New List(Of FhxParameterChainNode)()

End Class
