' Groups a file path, its source lines and a list of objects.
Imports System

Namespace Model
Public Class FhxDocument

    Public Property FilePath As String
    Public Property Objects As New List(Of FhxObject)()
    Public Property SourceLines As String()

End Class
End Namespace
