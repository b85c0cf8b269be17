Imports System

Namespace Model
''' <summary>
''' A node in the brace tree, with its 1-based start and end lines, a parent link and its children
''' in source order.
''' </summary>
Public Class FhxNode

    Public Property IsTopLevelObject As Boolean
    Public Property NodeType As String
    Public Property Identifier As String
    Public Property HeaderLine As String
    Public Property StartLine As Integer
    Public Property EndLine As Integer
    Public Property Children As New List(Of FhxNode)()
    Public Property Parent As FhxNode

    ''' <summary>
    ''' Key such as "MODULE:X"; a blank identifier yields just the type.
    ''' </summary>
    Public ReadOnly Property ComparisonIdentifier As String
        Get
            If Not String.IsNullOrWhiteSpace(Identifier) Then
                Return NodeType & ":" & Identifier
            End If

            Return NodeType
        End Get
    End Property

End Class
End Namespace
