' Pairs one object's baseline and current versions with its type, identifier and comparison
' status.
Imports ObdaVel.DeltaV.Fhx.Model

Namespace Comparison

Public Class FhxComparisonResult

    Public Property ObjectType As String
    Public Property Identifier As String
    Public Property Status As FhxComparisonStatus
    Public Property BaselineObject As FhxObject
    Public Property CurrentObject As FhxObject

End Class

End Namespace
