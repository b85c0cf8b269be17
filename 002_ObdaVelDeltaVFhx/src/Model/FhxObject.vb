' Data holder for one object's header values, position and references. HeaderAttributes compares
' keys case-insensitively. ModifiedDate and RevisionTime are nullable, so a missing value stays
' Nothing instead of a default, and both collections start empty.
Imports System

Namespace Model
Public Class FhxObject

    Public Property ObjectType As String
    Public Property Identifier As String
    Public Property Name As String
    Public Property Tag As String
    Public Property DbId As String
    Public Property Category As String
    Public Property PlantArea As String
    Public Property HeaderAttributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property UserId As String
    Public Property ModifiedDate As Date?
    Public Property HeaderLine As String
    Public Property StartLine As Integer
    Public Property EndLine As Integer
    Public Property References As New List(Of FhxReference)()
    Public Property RevisionTime As Long?
    Public Property SourceFilePath As String

End Class
End Namespace
