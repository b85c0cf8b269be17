Imports System

Namespace Model
''' <summary>
''' Data holder for one reference: its type, name and target.
''' </summary>
Public Class FhxReference

    Public Property ReferenceType As FhxReferenceType
    Public Property ReferenceName As String
    Public Property Target As String

End Class
End Namespace
