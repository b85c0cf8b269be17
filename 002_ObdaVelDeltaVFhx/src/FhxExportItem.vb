Imports ObdaVel.DeltaV.Fhx.Model

''' <summary>
''' Pairs one FHX object with the document that holds it, plus an integer order.
''' </summary>
Public Class FhxExportItem

    Public Property Document As FhxDocument
    Public Property FhxObject As FhxObject
    Public Property DocumentOrder As Integer

End Class
