' Runs a grid simulation in a window. It shows the grid both as a 3D mesh and as a bitmap painted
' on a canvas. A TLMGrid field holds the grid state that every handler shares. Start hooks
' RunSimulation to CompositionTarget.Rendering, and each hook-up advances the grid by one step, at
' most one step per time gap. Clicks on the canvas become grid nodes and go to the grid as point
' sources, line sources or walls; lines are traced with Bresenham's algorithm. Arrow keys, the
' mouse wheel and dragging move the camera.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Class MainWindow

    ''' <summary>
    ''' Handlers read this field each time they use it, because btnCreateNewRectangle_Click can swap
    ''' in a new grid at any moment. The starting grid has 100 nodes per side.
    ''' </summary>
    Dim TLM As New TLMGrid(100)
    Dim RunTimeInMS As Double = 10         '** CONTROLS HOW MANY MILISECONDS EXCACTLY BETWEEN RENDERING 
    ''' <summary>
    ''' Rendering time in milliseconds of the last step taken. It only changes when a step actually
    ''' runs.
    ''' </summary>
    Dim LastTimeRendered As Double = 0
    Dim IsSimulationRunning As Boolean = False
    ''' <summary>
    ''' The same delegate instance is both added and removed in btnStart_Click and
    ''' btnClearCanvas_Click.
    ''' </summary>
    Dim RunSimulationEvent As EventHandler = AddressOf RunSimulation
    Dim rand As New Random
    ''' <summary>
    ''' BoatX starts at 0, so the first boat drop wraps to the far edge.
    ''' </summary>
    Dim BoatX As Integer = 0
    Dim BoatY As Integer = 50
    Dim rendering As Boolean = False
    ''' <summary>
    ''' Raster points are pixel positions on cnvTLM, and canvas points are grid node indices. A
    ''' start point equal to Nothing, the default point at 0,0, means no first click is pending.
    ''' </summary>
    Dim RasterStartPoint, RasterEndPoint, CanvasStartPoint, CanvasEndPoint As New Point
    ''' <summary>
    ''' Preview line drawn while a second click is awaited. It must be among cnvTLM's children to be
    ''' visible.
    ''' </summary>
    Dim TempLine As New Line

    ''' <summary>
    ''' Set once at load to 2% of the look direction, so later turns of the camera do not change the
    ''' zoom vector.
    ''' </summary>
    Dim zoomDelta As Vector3D
    Dim StartPos As New Point
    Dim EndPos As New Point
    Dim OriginalLookdirection As New Vector3D
    Dim look As Boolean = False


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' The mesh is bound to the grid's own collections, which RunSimulation refreshes later.
        meshMain.Positions = TLM.Points
        meshMain.TriangleIndices = TLM.TriangleIndices

        zoomDelta = 0.02 * camMain.LookDirection

        txtCutOffFrequency.Text = Math.Round(TLM.CutOffFrequency, 1) & " Hz"
        txtRecomendedMAxFrequency.Text = Math.Round(TLM.RecomendedMAximumFrequency, 1) & " Hz"
        txtDimensionsOfRectangle.Text = TLM.RealLength
        txtCurrentFrequency.Text = TLM.SourceFrequency
        txtSineAmplitude.Text = TLM.Amplitude
        ' The preview line is added here so that cnvTLM_MouseMove has a visible line to update.
        cnvTLM.Children.Add(TempLine)
    End Sub

    Private Sub btnCreateNewRectangle_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A size that is not a whole number is ignored. RunSimulation reads the TLM field each
        ' frame and picks up the new grid.
        Dim NewDimensions As Integer
        If Not Integer.TryParse(txtNewRectangleDimensions.Text, NewDimensions) Then Return
        TLM = New TLMGrid(NewDimensions)

        ' Rebinding is needed; otherwise the mesh keeps showing the points of the replaced grid.
        meshMain.Positions = TLM.Points
        meshMain.TriangleIndices = TLM.TriangleIndices
    End Sub
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStart.Click


        ' One button toggles between running and paused by adding or removing the rendering hook.
        If IsSimulationRunning = True Then

            RemoveHandler CompositionTarget.Rendering, RunSimulationEvent
            btnStart.Content = "Resume"
            IsSimulationRunning = False

        Else

            AddHandler CompositionTarget.Rendering, RunSimulationEvent
            btnStart.Content = "Pause"
            IsSimulationRunning = True

        End If


    End Sub
    Private Sub btnClearCanvas_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearCanvas.Click

        If (IsSimulationRunning = True) Then
            RemoveHandler CompositionTarget.Rendering, RunSimulationEvent
            IsSimulationRunning = False
        End If
        txtNumberOfSimulatedPoints.Text = "0"
        ' Clearing the children also removes TempLine, so a new one is created and added right
        ' after.
        cnvTLM.Children.Clear()
        cnvTLM.Background = Brushes.White
        TempLine = New Line
        cnvTLM.Children.Add(TempLine)
        TLM.ClearAll()
        btnStart.Content = "Start"
    End Sub
    Private Sub btnReStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReStart.Click

        ' Only the grid is reset here; canvas drawings and the running state stay as they are.
        TLM.Restart()


    End Sub
    Private Function GenerateRandomDropPoint() As Point
        ' Random.Next excludes its upper bound. With 100 nodes, drops land on 0 to 99.
        Dim x As Integer = rand.Next(0, TLM.Dimensions)
        Dim y As Integer = rand.Next(0, TLM.Dimensions)
        Dim RandomPoint As Point = New Point(x, y)
        Return RandomPoint
    End Function
    Private Function GenerateRandomBoatPoint() As Point

        ' The boat moves 2 nodes per drop towards x=0. Below 2, or past the edge of a smaller
        ' new grid, it wraps to the far edge. Y stays at BoatY, or the last row if that is less.
        If BoatX >= 2 AndAlso BoatX - 2 < TLM.Dimensions Then
            BoatX = BoatX - 2
        Else
            ' From the starting BoatX of 0 on a 100-node grid, drops land at 99, 97, and so on
            ' down to 3 and 1, then at 99 again.
            BoatX = TLM.Dimensions - 1
        End If
        Dim BoatPoint As New Point(BoatX, Math.Min(BoatY, TLM.Dimensions - 1))

        Return BoatPoint


    End Function
    Sub RunSimulation(ByVal sender As Object, ByVal e As RenderingEventArgs)

        With e


            ' Throttle: for example, with the last step at 100 ms, a callback at 108 ms is
            ' skipped, while one at 112 ms steps and stores 112.
            If .RenderingTime.TotalMilliseconds - LastTimeRendered > RunTimeInMS Then

                ' Checking either box turns special scattering on. Unchecked or indeterminate
                ' boxes count as off.
                If chkReflectionAndTransmission.IsChecked Or chkSoundAnnutiation.IsChecked Then
                    TLM.NoSpecialScattering = False
                Else
                    TLM.NoSpecialScattering = True
                End If
                If chkGaussianFilter.IsChecked = True Then
                    TLM.GaussianFilter = True
                Else
                    TLM.GaussianFilter = False
                End If
                ' The options are tested in order rain, Gaussian rain, then boat, so only the
                ' first checked one places sources. Rain uses delta sources and the other two use
                ' Gaussian sources.
                If chkRealWorldExamples.IsChecked = True Then
                    ' A drop fires on every step when the interval is 0, otherwise only on multiples
                    ' of it. With 50 that is steps 0, 50, 100 and so on. No drop fires while the box
                    ' holds no whole number.
                    Dim DropInterval As Integer
                    Dim IsDropStep As Boolean = Integer.TryParse(TxtRandomDropTimeSteps.Text, DropInterval) AndAlso
                        (DropInterval = 0 OrElse TLM.CurrentTimeStep Mod DropInterval = 0)
                    If chkRainDrops.IsChecked = True Then
                        If IsDropStep Then
                            TLM.SetDeltaSources(GenerateRandomDropPoint())
                        End If
                    ElseIf chkGaussianRainDrops.IsChecked = True Then
                        If IsDropStep Then
                            TLM.SetGaussianSources(GenerateRandomDropPoint())
                        End If
                    ElseIf chkBoatWake.IsChecked = True Then
                        If IsDropStep Then
                            TLM.SetGaussianSources(GenerateRandomBoatPoint())
                        End If
                    End If

                End If

                ' The step runs before drawing, so both views show the new state.
                TLM.CalculateNextTimeStep() 'Calculate the next timestamp
                If rbtnBoth.IsChecked = True Or rbtnOnly3D.IsChecked = True Then
                    ' UpdateValues must run before Points is reassigned; otherwise the mesh gets
                    ' stale heights.
                    TLM.UpdateValues() 'This loads the values from the matrix into a mesh
                    meshMain.Positions = TLM.Points 'This updates the mesh that make up the manifold
                End If

                If rbtnOnly2D.IsChecked = True Or rbtnBoth.IsChecked = True Then
                    Dim DrawBrush As New ImageBrush
                    ' A new bitmap brush is built from the current pressure each step, with the
                    ' amplitude passed to CreateBitmap alongside it.
                    DrawBrush.ImageSource = CreateBitmapModule.CreateBitmap(TLM.GetCurrentPressure, TLM.Amplitude, False)
                    cnvTLM.Background = DrawBrush
                End If
                txtNumberOfSimulatedPoints.Text = TLM.CurrentTimeStep
                LastTimeRendered = .RenderingTime.TotalMilliseconds
            End If

        End With

    End Sub

    Private Sub cnvTLM_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim RasterPoint As New Point
        RasterPoint = e.GetPosition(cnvTLM)
        Dim CanvasPoint As New Point
        ' Pixels are scaled to nodes and truncated, with axes swapped: Y comes from the horizontal
        ' position and X from the vertical one. For example, on a 500-pixel-wide canvas with 100
        ' nodes, a click at x=250 gives Y=50, and x=4.9 gives 0.
        CanvasPoint.Y = CInt(Math.Truncate((RasterPoint.X * TLM.Dimensions) / (cnvTLM.Width)))
        CanvasPoint.X = CInt(Math.Truncate((RasterPoint.Y * TLM.Dimensions) / (cnvTLM.Height)))
        If rbtnLineSource.IsChecked = True Then
            'Get the first point
            If CanvasStartPoint = Nothing Then
                CanvasStartPoint = CanvasPoint
                RasterStartPoint = RasterPoint
                DrawPoint(RasterStartPoint)
            Else
                CanvasEndPoint = CanvasPoint
                RasterEndPoint = RasterPoint
                DrawLineSource(RasterStartPoint, RasterEndPoint)
                TLM.SetSources(BresenhamsLineAlgorithm.GetBresenhamLine(CanvasStartPoint, CanvasEndPoint))
                CanvasStartPoint = Nothing
                RasterStartPoint = Nothing
                ' A fresh TempLine is added, so the old preview remains on the canvas under the
                ' drawn line.
                TempLine = New Line
                cnvTLM.Children.Add(TempLine)
            End If
        ElseIf rbtnSource.IsChecked = True Then
            ' A single click places one source and draws its dot at the pixel position.
            DrawPoint(RasterPoint)
            TLM.SetSources(CanvasPoint)
        ElseIf rbtnWall.IsChecked = True Then
            ' For walls, the first click only stores the start and draws no dot.
            If CanvasStartPoint = Nothing Then
                CanvasStartPoint = CanvasPoint
                RasterStartPoint = RasterPoint
            Else
                ' While the reflection factor is not a number, the click is ignored and the start
                ' point stays held.
                Dim ReflectionFactor As Decimal
                If Not Decimal.TryParse(txtReflectionFactor.Text, ReflectionFactor) Then Return
                CanvasEndPoint = CanvasPoint
                RasterEndPoint = RasterPoint
                DrawWall(RasterStartPoint, RasterEndPoint)
                TLM.SetWalls(BresenhamsLineAlgorithm.GetBresenhamLine(CanvasStartPoint, CanvasEndPoint), ReflectionFactor)
                ' TempLine is not replaced here, so the preview keeps its last position until the
                ' next drag.
                CanvasStartPoint = Nothing
                RasterStartPoint = Nothing
            End If
        End If

    End Sub
    Private Sub cnvTLM_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' The preview follows the pointer only while a first click is pending.
        If RasterStartPoint <> Nothing Then 'Check that the person is actually drawing
            TempLine.Stroke = Brushes.Black
            TempLine.StrokeThickness = 1
            TempLine.X1 = RasterStartPoint.X
            TempLine.Y1 = RasterStartPoint.Y
            Dim CurrentRasterPoint As New Point
            CurrentRasterPoint = e.GetPosition(cnvTLM)
            TempLine.X2 = CurrentRasterPoint.X
            TempLine.Y2 = CurrentRasterPoint.Y
        End If
    End Sub
    Private Sub DrawPoint(ByVal P As Point)

        Dim MyEllipse As New Ellipse
        MyEllipse.Width = 10
        MyEllipse.Height = 10
        MyEllipse.Fill = Brushes.SaddleBrown
        ' Offsetting by half the 10-pixel size centres the dot on the click.
        Canvas.SetTop(MyEllipse, P.Y - 5)
        Canvas.SetLeft(MyEllipse, P.X - 5)
        cnvTLM.Children.Add(MyEllipse)
    End Sub
    Private Sub DrawLineSource(ByVal p1 As Point, ByVal p2 As Point)
        Dim WholeLine As New Line
        WholeLine.Fill = Brushes.SaddleBrown
        ' Line sources are drawn brown and walls black, both 10 pixels thick.
        WholeLine.StrokeThickness = 10
        WholeLine.Stroke = Brushes.SaddleBrown
        WholeLine.X1 = p1.X
        WholeLine.Y1 = p1.Y
        WholeLine.X2 = p2.X
        WholeLine.Y2 = p2.Y
        cnvTLM.Children.Add(WholeLine)
    End Sub
    Private Sub DrawWall(ByVal p1 As Point, ByVal p2 As Point)
        Dim WholeLine As New Line
        WholeLine.Fill = Brushes.Black
        WholeLine.Stroke = Brushes.Black
        WholeLine.StrokeThickness = 10
        WholeLine.X1 = p1.X
        WholeLine.Y1 = p1.Y
        WholeLine.X2 = p2.X
        WholeLine.Y2 = p2.Y
        cnvTLM.Children.Add(WholeLine)
    End Sub


    Private Sub txtCurrentFrequency_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim NewFrequency As Decimal
        ' This runs on every text change. Text that is not a number, or that equals zero, leaves
        ' the grid's frequency as it was.
        If (Decimal.TryParse(txtCurrentFrequency.Text, NewFrequency)) Then

            If NewFrequency = 0 Then
                Return
            Else
                TLM.SourceFrequency = NewFrequency
            End If
        End If
    End Sub
    Private Sub txtSineAmplitude_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)

        Dim NewAmplitude As Decimal
        ' Amplitude follows the same rule: non-numbers and zero are ignored.
        If (Decimal.TryParse(txtSineAmplitude.Text, NewAmplitude)) Then

            If NewAmplitude = 0 Then
                Return
            Else
                TLM.Amplitude = NewAmplitude
            End If
        End If
    End Sub
    Private Sub chkRainDrops_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Presets for rain: a drop every 50 steps at frequency 5. Both integers are converted to
        ' text.
        TxtRandomDropTimeSteps.Text = 50
        txtCurrentFrequency.Text = 5
    End Sub
    Private Sub chkGaussianRainDrops_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        TxtRandomDropTimeSteps.Text = 50
        txtCurrentFrequency.Text = 5
    End Sub
    Private Sub chkBoatWake_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Presets for the boat: a source every 2 steps at frequency 8.
        TxtRandomDropTimeSteps.Text = 2
        txtCurrentFrequency.Text = 8
    End Sub
    Private Sub CheckBox_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The three source options are enabled or disabled together, following the clicked box.
        If CType(sender, CheckBox).IsChecked = True Then
            chkBoatWake.IsEnabled = True
            chkGaussianRainDrops.IsEnabled = True
            chkRainDrops.IsEnabled = True

        Else
            chkBoatWake.IsEnabled = False
            chkGaussianRainDrops.IsEnabled = False
            chkRainDrops.IsEnabled = False
        End If
    End Sub
    Private Sub chkReflectionAndTransmission_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If CType(sender, CheckBox).IsChecked = True Then
            ' The checkbox state is passed straight to the grid.
            TLM.SetReflectionaAndTrasmissionCoefficients(True)
        Else
            TLM.SetReflectionaAndTrasmissionCoefficients(False)
        End If
    End Sub

    Private Sub chkSoundAnnutiation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Attinuation As Decimal
        ' If the attenuation text is not a number, the click changes nothing and the grid keeps
        ' its coefficient. Unchecking sets the coefficient to 0.
        If Decimal.TryParse(txtAttinuation.Text, Attinuation) = False Then

        Else
            If CType(sender, CheckBox).IsChecked = True Then
                TLM.SetAttenuationCoefficient(Attinuation)
            Else
                TLM.SetAttenuationCoefficient(0)
            End If
        End If
    End Sub
    Private Sub chkSetDifferentSpeed_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If CType(sender, CheckBox).IsChecked = True Then
            TLM.SetDifferentSpeed(True)
        Else
            TLM.SetDifferentSpeed(False)
        End If
    End Sub

    Private Sub txtAttinuation_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Dim Attinuation As Decimal
        If Decimal.TryParse(txtAttinuation.Text, Attinuation) = False Then
            'Do nothing it fails so often that not worth the messages
        Else
            ' Edits reach the grid only while attenuation is checked.
            If chkSoundAnnutiation.IsChecked = True Then
                TLM.SetAttenuationCoefficient(Attinuation)
            End If
        End If
    End Sub

    Private Sub Window_MouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        ' A positive wheel delta moves the camera forward along the look direction. Zero or
        ' negative deltas move it back.
        If e.Delta > 0 Then
            camMain.Position += zoomDelta
        Else
            camMain.Position -= zoomDelta
        End If
    End Sub


    Private Sub mainViewport_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.PreviewKeyDown

        ' Up and Down move by 1% of the look direction, which is not normalized, so the step
        ' scales with its length. Marking the key handled in the preview stage keeps focused
        ' controls, text boxes included, from receiving these arrows.
        If e.Key = Key.Up Then
            Dim cameraPanning As New Vector3D
            cameraPanning = camMain.LookDirection
            cameraPanning = cameraPanning * 0.01
            camMain.Position += cameraPanning
            e.Handled = True
        End If
        If e.Key = Key.Down Then
            Dim cameraPanning As New Vector3D
            cameraPanning = camMain.LookDirection
            cameraPanning = cameraPanning * 0.01
            camMain.Position -= cameraPanning
            e.Handled = True
        End If
        If e.Key = Key.Left Then
            Dim cameraPanning As New Vector3D
            ' Left and Right move along the cross product of the unit look direction and the up
            ' direction. With a unit up vector perpendicular to the view, that is one unit
            ' sideways.
            cameraPanning = Vector3D.CrossProduct(Normalize(camMain.LookDirection), camMain.UpDirection)
            camMain.Position -= cameraPanning
            e.Handled = True
        End If
        If e.Key = Key.Right Then
            Dim cameraPanning As New Vector3D
            cameraPanning = Vector3D.CrossProduct(Normalize(camMain.LookDirection), camMain.UpDirection)
            camMain.Position += cameraPanning
            e.Handled = True
        End If
    End Sub

    Private Function Normalize(ByVal v As Vector3D) As Vector3D
        Dim length As Double
        Dim normalizedVector As New Vector3D
        ' A zero vector gives a length of 0, and the division then yields NaN components.
        length = Math.Sqrt((v.X ^ 2) + (v.Y ^ 2) + (v.Z ^ 2))
        normalizedVector = v
        normalizedVector /= length
        Return normalizedVector
    End Function
    Private Sub mainViewport_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseDown
        ' This handles presses on the whole window, so clicks on cnvTLM also start a look-drag.
        StartPos = e.GetPosition(viewport3D1)
        OriginalLookdirection = camMain.LookDirection
        look = True
    End Sub
    Private Sub mainViewport_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseUp

        look = False
    End Sub
    Private Sub mainViewport_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseMove
        If look Then
            EndPos = e.GetPosition(viewport3D1)
            Dim panningLookDirection As New Vector3D
            panningLookDirection = OriginalLookdirection
            ' Offsets are measured from the direction at press time, not summed per move. For
            ' example, dragging 50 pixels right adds 5 to X, and dragging 20 pixels up adds 2 to
            ' Y.
            panningLookDirection.X -= (StartPos.X - EndPos.X) * 0.1

            panningLookDirection.Y += (StartPos.Y - EndPos.Y) * 0.1

            camMain.LookDirection = panningLookDirection
        End If
    End Sub
End Class
