Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' A square two-dimensional acoustic transmission line matrix (TLM) mesh. Each node (X, Y) has
''' four branches, to the neighbours at X-1, Y+1, X+1 and Y-1 (indices 0 to 3), and one open stub.
''' </summary>
Public Class TLMGrid
    ' The medium: speed of sound in m/s and node spacing in m.
    Private Const SpeedOfSound As Double = 343
    Private Const NodeSpacing As Double = 4
    ' Stub admittance of the slower half: speed factor Sqrt(4 / (4 + 12)) = 0.5.
    Private Const SlowAdmittance As Double = 12
    Private Shared ReadOnly TimeStep As Double = NodeSpacing / (SpeedOfSound * Math.Sqrt(2))

    Private pDimensions As Integer
    Private pSourceFrequency As Decimal = 5
    Private pAmplitude As Decimal = 1
    Private pCurrentTimeStep As Integer = 0
    Private pNoSpecialScattering As Boolean = True
    Private pGaussianFilter As Boolean = False
    Private pPoints As Point3DCollection
    Private pTriangleIndices As Int32Collection

    ' Pulses by (X, Y, branch), stub pulses and pressures by (X, Y).
    Private pIncident(,,) As Double
    Private pScattered(,,) As Double
    Private pStub(,) As Double
    Private pPressure(,) As Double
    Private pAdmittance(,) As Double
    Private pIsWall(,) As Boolean
    Private pReflectionFactor(,) As Double
    Private pSources As New List(Of Point)
    Private pGaussianSources As New List(Of GaussianSource)
    Private pAttenuationCoefficient As Double = 0
    Private pTransmission As Boolean = False

    ' A Gaussian pulse: its node, the step it was set at and its half period w in steps.
    Private Class GaussianSource
        Public Node As Point
        Public SetAtStep As Integer
        Public Width As Double
    End Class

    Sub New(ByVal Dimensions As Integer)
        pDimensions = Dimensions
        ReDim pIncident(Dimensions - 1, Dimensions - 1, 3)
        ReDim pScattered(Dimensions - 1, Dimensions - 1, 3)
        ReDim pStub(Dimensions - 1, Dimensions - 1)
        ReDim pPressure(Dimensions - 1, Dimensions - 1)
        ReDim pAdmittance(Dimensions - 1, Dimensions - 1)
        ReDim pIsWall(Dimensions - 1, Dimensions - 1)
        ReDim pReflectionFactor(Dimensions - 1, Dimensions - 1)

        ' The flat mesh: point X * Dimensions + Y for node (X, Y), two triangles a square.
        pPoints = New Point3DCollection(Dimensions * Dimensions)
        pTriangleIndices = New Int32Collection()
        For X As Integer = 0 To Dimensions - 1
            For Y As Integer = 0 To Dimensions - 1
                pPoints.Add(New Point3D(X, Y, 0))
                If X < Dimensions - 1 AndAlso Y < Dimensions - 1 Then
                    Dim Corner As Integer = X * Dimensions + Y
                    pTriangleIndices.Add(Corner)
                    pTriangleIndices.Add(Corner + Dimensions)
                    pTriangleIndices.Add(Corner + Dimensions + 1)
                    pTriangleIndices.Add(Corner)
                    pTriangleIndices.Add(Corner + Dimensions + 1)
                    pTriangleIndices.Add(Corner + 1)
                End If
            Next
        Next
    End Sub

    ReadOnly Property Dimensions As Integer
        Get
            Return pDimensions
        End Get
    End Property

    ReadOnly Property RealLength As Double
        Get
            Return pDimensions * NodeSpacing
        End Get
    End Property

    ReadOnly Property CutOffFrequency As Double
        Get
            Return SpeedOfSound / (2 * Math.Sqrt(2) * NodeSpacing)
        End Get
    End Property

    ' Ten nodes a wavelength.
    ReadOnly Property RecomendedMAximumFrequency As Double
        Get
            Return SpeedOfSound / (10 * NodeSpacing)
        End Get
    End Property

    Property SourceFrequency As Decimal
        Get
            Return pSourceFrequency
        End Get
        Set(ByVal value As Decimal)
            pSourceFrequency = value
        End Set
    End Property

    Property Amplitude As Decimal
        Get
            Return pAmplitude
        End Get
        Set(ByVal value As Decimal)
            pAmplitude = value
        End Set
    End Property

    ReadOnly Property CurrentTimeStep As Integer
        Get
            Return pCurrentTimeStep
        End Get
    End Property

    ' False switches on attenuation and the walls' transmission.
    Property NoSpecialScattering As Boolean
        Get
            Return pNoSpecialScattering
        End Get
        Set(ByVal value As Boolean)
            pNoSpecialScattering = value
        End Set
    End Property

    Property GaussianFilter As Boolean
        Get
            Return pGaussianFilter
        End Get
        Set(ByVal value As Boolean)
            pGaussianFilter = value
        End Set
    End Property

    ReadOnly Property Points As Point3DCollection
        Get
            Return pPoints
        End Get
    End Property

    ReadOnly Property TriangleIndices As Int32Collection
        Get
            Return pTriangleIndices
        End Get
    End Property

    ' Continuous sine sources.
    Sub SetSources(ByVal Source As Point)
        pSources.Add(Source)
    End Sub

    Sub SetSources(ByVal Sources As List(Of Point))
        pSources.AddRange(Sources)
    End Sub

    ' One impulse of Amplitude, at once.
    Sub SetDeltaSources(ByVal Drop As Point)
        AddSourceValue(Drop, CDbl(pAmplitude))
    End Sub

    Sub SetGaussianSources(ByVal Drop As Point)
        Dim Source As New GaussianSource
        Source.Node = Drop
        Source.SetAtStep = pCurrentTimeStep
        Source.Width = 1 / (2 * CDbl(pSourceFrequency) * TimeStep)
        pGaussianSources.Add(Source)
    End Sub

    ' A later wall on the same node replaces its factor.
    Sub SetWalls(ByVal Walls As List(Of Point), ByVal ReflectionFactor As Decimal)
        For Each Wall As Point In Walls
            pIsWall(CInt(Wall.X), CInt(Wall.Y)) = True
            pReflectionFactor(CInt(Wall.X), CInt(Wall.Y)) = CDbl(ReflectionFactor)
        Next
    End Sub

    Sub SetAttenuationCoefficient(ByVal Coefficient As Decimal)
        pAttenuationCoefficient = CDbl(Coefficient)
    End Sub

    Sub SetReflectionaAndTrasmissionCoefficients(ByVal Enabled As Boolean)
        pTransmission = Enabled
    End Sub

    ' The right half of the 2D view (Y >= Dimensions \ 2) runs at half speed.
    Sub SetDifferentSpeed(ByVal Enabled As Boolean)
        For X As Integer = 0 To pDimensions - 1
            For Y As Integer = 0 To pDimensions - 1
                If Enabled AndAlso Y >= pDimensions \ 2 Then
                    pAdmittance(X, Y) = SlowAdmittance
                Else
                    pAdmittance(X, Y) = 0
                End If
            Next
        Next
    End Sub

    Sub CalculateNextTimeStep()
        Dim LastNode As Integer = pDimensions - 1
        Dim SourceAmplitude As Double = CDbl(pAmplitude)
        Dim AngularFrequency As Double = 2 * Math.PI * CDbl(pSourceFrequency)

        ' 1. Sources.
        For Each Source As Point In pSources
            AddSourceValue(Source, SourceAmplitude * Math.Sin(AngularFrequency * pCurrentTimeStep * TimeStep))
        Next
        pGaussianSources.RemoveAll(Function(Source) pCurrentTimeStep - Source.SetAtStep > 6 * Source.Width)
        For Each Source As GaussianSource In pGaussianSources
            Dim Shift As Double = pCurrentTimeStep - Source.SetAtStep - 3 * Source.Width
            AddSourceValue(Source.Node, SourceAmplitude * Math.Exp(-Shift ^ 2 / (2 * Source.Width ^ 2)) *
                           Math.Sin(AngularFrequency * Shift * TimeStep))
        Next

        ' 2. Scatter.
        Dim Kept As Double = 1
        If Not pNoSpecialScattering Then Kept = 1 - pAttenuationCoefficient
        For X As Integer = 0 To LastNode
            For Y As Integer = 0 To LastNode
                If pIsWall(X, Y) Then
                    Dim Reflection As Double = pReflectionFactor(X, Y)
                    For Branch As Integer = 0 To 3
                        Dim Pulse As Double = Reflection * pIncident(X, Y, Branch)
                        If Not pNoSpecialScattering AndAlso pTransmission Then
                            Pulse += (1 - Reflection) * pIncident(X, Y, (Branch + 2) Mod 4)
                        End If
                        pScattered(X, Y, Branch) = Kept * Pulse
                    Next
                Else
                    Dim Pressure As Double = NodePressure(X, Y)
                    For Branch As Integer = 0 To 3
                        pScattered(X, Y, Branch) = Kept * (Pressure - pIncident(X, Y, Branch))
                    Next
                    ' An open stub: its scattered pulse comes straight back.
                    pStub(X, Y) = Kept * (Pressure - pStub(X, Y))
                End If
            Next
        Next

        ' 3. Connect, with nothing coming in from beyond the edges; 4. pressures.
        For X As Integer = 0 To LastNode
            For Y As Integer = 0 To LastNode
                pIncident(X, Y, 0) = If(X > 0, pScattered(X - 1, Y, 2), 0)
                pIncident(X, Y, 1) = If(Y < LastNode, pScattered(X, Y + 1, 3), 0)
                pIncident(X, Y, 2) = If(X < LastNode, pScattered(X + 1, Y, 0), 0)
                pIncident(X, Y, 3) = If(Y > 0, pScattered(X, Y - 1, 1), 0)
                pPressure(X, Y) = NodePressure(X, Y)
            Next
        Next
        If pGaussianFilter Then SmoothPressure()

        pCurrentTimeStep += 1
    End Sub

    ' A copy of the pressure, indexed (X, Y).
    Function GetCurrentPressure() As Decimal(,)
        Dim Pressure(pDimensions - 1, pDimensions - 1) As Decimal
        For X As Integer = 0 To pDimensions - 1
            For Y As Integer = 0 To pDimensions - 1
                Pressure(X, Y) = CDec(pPressure(X, Y))
            Next
        Next
        Return Pressure
    End Function

    ' A new collection each time, so the mesh is handed new points instead of changing shown ones.
    Sub UpdateValues()
        Dim HeightScale As Double = 20 / CDbl(pAmplitude)
        Dim NewPoints As New Point3DCollection(pDimensions * pDimensions)
        For X As Integer = 0 To pDimensions - 1
            For Y As Integer = 0 To pDimensions - 1
                NewPoints.Add(New Point3D(X, Y, HeightScale * pPressure(X, Y)))
            Next
        Next
        pPoints = NewPoints
    End Sub

    ' Sine sources, walls and the physics switches stay.
    Sub Restart()
        Array.Clear(pIncident, 0, pIncident.Length)
        Array.Clear(pScattered, 0, pScattered.Length)
        Array.Clear(pStub, 0, pStub.Length)
        Array.Clear(pPressure, 0, pPressure.Length)
        pGaussianSources.Clear()
        pCurrentTimeStep = 0
    End Sub

    Sub ClearAll()
        Restart()
        pSources.Clear()
        Array.Clear(pIsWall, 0, pIsWall.Length)
        Array.Clear(pReflectionFactor, 0, pReflectionFactor.Length)
    End Sub

    ' A soft source: Value / 2 on each of the node's four incident pulses.
    Private Sub AddSourceValue(ByVal Node As Point, ByVal Value As Double)
        For Branch As Integer = 0 To 3
            pIncident(CInt(Node.X), CInt(Node.Y), Branch) += Value / 2
        Next
    End Sub

    ' p = 2 * (I1 + I2 + I3 + I4 + y * Istub) / (4 + y), with y = 0 on walls.
    Private Function NodePressure(ByVal X As Integer, ByVal Y As Integer) As Double
        Dim Admittance As Double = If(pIsWall(X, Y), 0, pAdmittance(X, Y))
        Return 2 * (pIncident(X, Y, 0) + pIncident(X, Y, 1) + pIncident(X, Y, 2) + pIncident(X, Y, 3) +
                    Admittance * pStub(X, Y)) / (4 + Admittance)
    End Function

    ' The 3x3 kernel 1 2 1 / 2 4 2 / 1 2 1 over the weights that lie inside the grid.
    Private Sub SmoothPressure()
        Dim Smoothed(pDimensions - 1, pDimensions - 1) As Double
        For X As Integer = 0 To pDimensions - 1
            For Y As Integer = 0 To pDimensions - 1
                Dim Sum As Double = 0
                Dim WeightSum As Double = 0
                For NeighbourX As Integer = Math.Max(X - 1, 0) To Math.Min(X + 1, pDimensions - 1)
                    For NeighbourY As Integer = Math.Max(Y - 1, 0) To Math.Min(Y + 1, pDimensions - 1)
                        Dim Weight As Double = (2 - Math.Abs(NeighbourX - X)) * (2 - Math.Abs(NeighbourY - Y))
                        Sum += Weight * pPressure(NeighbourX, NeighbourY)
                        WeightSum += Weight
                    Next
                Next
                Smoothed(X, Y) = Sum / WeightSum
            Next
        Next
        pPressure = Smoothed
    End Sub

End Class
