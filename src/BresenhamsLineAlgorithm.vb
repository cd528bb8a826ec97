Imports System.Windows

Module BresenhamsLineAlgorithm

    '           Bresenham's Line Algorithm
    Function GetBresenhamLine(ByVal P1 As Point, ByVal P2 As Point) As List(Of Point)

        Dim dx As Integer = Math.Abs(CInt(P1.X) - CInt(P2.X))
        Dim dy As Integer = Math.Abs(CInt(P1.Y) - CInt(P2.Y))

        'Pixel Target
        Dim sx As Double
        Dim sy As Double

        'Direction X
        If (P1.X > P2.X) Then
            sx = -1
        Else
            sx = 1
        End If
        'Direction Y
        If (P1.Y > P2.Y) Then
            sy = -1
        Else
            sy = 1
        End If

        'Pixel Count
        Dim DotArea As Integer

        'Morphing: Point -> List(Of Point)
        Dim BresnhamList As New List(Of Point)
        Dim px As Integer
        Dim py As Integer
        ' Steps one pixel along the longer axis and rounds the other coordinate, giving max(dx,
        ' dy) + 1 points with both ends included.
        If (dx > dy) Then
            For DotArea = 0 To dx
                px = CInt(P1.X + (sx * DotArea))
                ' dx > dy here, so dx is at least 1. From (0,0) to (4,2), y runs 0, 0, 1, 2, 2
                ' because CInt rounds halves to even.
                py = CInt(P1.Y + (dy / dx) * sy * DotArea)
                BresnhamList.Add(New Point(px, py))
            Next
        Else
            For DotArea = 0 To dy
                ' dy is 0 only when both ends are the same pixel, which gives that one point.
                px = CInt(P1.X + If(dy = 0, 0, dx / dy) * sx * DotArea)
                py = CInt(P1.Y + sy * DotArea)
                BresnhamList.Add(New Point(px, py))
            Next
        End If
        Return BresnhamList
    End Function

End Module
