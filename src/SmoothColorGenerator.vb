' Builds a fixed colour ramp by interpolating between consecutive gradient stops. The constructor
' sets red, white and blue as stops and appends 125 colours per adjacent pair to ColorList, 250 in
' all.
Imports System.Windows
Imports System.Windows.Media
Public Class SmoothColorGenerator
    Private pGradientStop As New List(Of SolidColorBrush)
    Private pColorlist As New List(Of Color)

    Sub New()
        GradientStop.Add(Brushes.Red)
        GradientStop.Add(Brushes.White)
        GradientStop.Add(Brushes.Blue)
        ' GetGradients appends rather than replaces, so the white-to-blue segment starts at index
        ' 125.
        For BrushIndex As Integer = 0 To GradientStop.Count - 2 Step 1
            GetGradients(GradientStop(BrushIndex).Color, GradientStop(BrushIndex + 1).Color, 125)
        Next
    End Sub

    Property GradientStop As List(Of SolidColorBrush)
        Get
            Return pGradientStop
        End Get
        Set(ByVal value As List(Of SolidColorBrush))
            pGradientStop = value
        End Set
    End Property

    Property ColorList As List(Of Color)
        Get
            Return pColorlist
        End Get
        Set(ByVal value As List(Of Color))
            pColorlist = value
        End Set
    End Property


    Sub GetGradients(ByVal starts As Color, ByVal ends As Color, ByVal steps As Integer)

        ' Steps are whole numbers truncated toward zero, so a segment can stop short of its end
        ' colour: red to white uses a green and blue step of 255 / 124, truncated to 2, and ends
        ' at 248. Steps must be at least 2 to avoid dividing by zero.
        Dim AlphaStep As Integer = CInt(Math.Truncate((CInt(ends.A) - CInt(starts.A)) / (steps - 1)))
        Dim RedStep As Integer = CInt(Math.Truncate((CInt(ends.R) - CInt(starts.R)) / (steps - 1)))
        Dim GreenStep As Integer = CInt(Math.Truncate((CInt(ends.G) - CInt(starts.G)) / (steps - 1)))
        Dim BlueStep As Integer = CInt(Math.Truncate((CInt(ends.B) - CInt(starts.B)) / (steps - 1)))

        For i As Integer = 0 To steps - 1
            ColorList.Add(Color.FromArgb(CByte(starts.A + (AlphaStep * i)),
                CByte(starts.R + (RedStep * i)),
                CByte(starts.G + (GreenStep * i)),
                CByte(starts.B + (BlueStep * i))))
        Next
    End Sub

End Class
