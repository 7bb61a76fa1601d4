''' <summary>
''' Plain data holders for the graph: a named node with a position, and an edge between two node
''' names carrying a numeric weight.
''' </summary>
Public Class GraphNode
    Public Property Name As String
    Public Property Position As PointF
    Public Sub New(n As String, p As PointF)
        Name = n
        Position = p
    End Sub
End Class

Public Class GraphEdge
    Public Property A As String
    Public Property B As String
    Public Property Weight As Double
    Public Sub New(fromName As String, toName As String, w As Double)
        A = fromName
        B = toName
        Weight = w
    End Sub
End Class
