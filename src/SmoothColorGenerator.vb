Imports System.Windows
Imports System.Windows.Media
Public Class SmoothColorGenerator
    Private pGradientStop As New List(Of SolidColorBrush)
    Private pColorlist As New List(Of Color)

    Sub New()
        GradientStop.Add(Brushes.Red)
        GradientStop.Add(Brushes.White)
        GradientStop.Add(Brushes.Blue)
        ' Each neighbouring pair of stops adds 125 colours, so Red, White, Blue yields 250
        ' entries.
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

        ' Each per-channel step is truncated toward zero, so a gradient can stop short of ends:
        ' Red to White over 125 steps moves green by 2, ending at 248. steps must be at least 2.
        Dim Acomp As Integer = CInt(Math.Truncate(CDbl(CInt(ends.A) - CInt(starts.A)) / CDbl((steps - 1))))
        Dim Bcomp As Integer = CInt(Math.Truncate(CDbl(CInt(ends.R) - CInt(starts.R)) / CDbl((steps - 1))))
        Dim Ccomp As Integer = CInt(Math.Truncate(CDbl(CInt(ends.G) - CInt(starts.G)) / CDbl((steps - 1))))
        Dim Dcomp As Integer = CInt(Math.Truncate(CDbl(CInt(ends.B) - CInt(starts.B)) / CDbl((steps - 1))))

        ' Appends to ColorList, so colours from earlier calls are kept.
        For i As Integer = 0 To steps - 1
            ColorList.Add(Color.FromArgb(CByte(starts.A + (Acomp * i)),
                CByte(starts.R + (Bcomp * i)),
                CByte(starts.G + (Ccomp * i)),
                CByte(starts.B + (Dcomp * i))))
        Next
    End Sub

End Class
