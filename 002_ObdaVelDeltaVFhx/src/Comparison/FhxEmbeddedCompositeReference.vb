' Plain data holder pairing a parent FhxObject with a function block name and a definition name.
Imports ObdaVel.DeltaV.Fhx.Model

Namespace Comparison
	Public Class FhxEmbeddedCompositeReference
		Public Property ParentObject As FhxObject
		Public Property FunctionBlockName As String
		Public Property DefinitionName As String
	End Class
End Namespace
