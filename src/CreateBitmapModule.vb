Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.IO
Module CreateBitmapModule
    Private SmoothColorList As List(Of Color) = New SmoothColorGenerator().ColorList
    ''' <summary>
    ''' Every call of the Decimal CreateBitmap overwrites this before the pixel loop reads it.
    ''' </summary>
    Public sinamplitude As Decimal = 0.5D
    ''' <summary>
    ''' Maps each signed value to a colour and an alpha. MaxAmplitude must not be zero: a zero cell
    ''' would then divide 0 by 0, and CInt of NaN throws.
    ''' </summary>
    Function CreateBitmap(IntegerArray(,) As Decimal, MaxAmplitude As Decimal, Optional DistinctColorSettings As Boolean = False) As BitmapSource
        Dim Colors As New List(Of Byte)

        sinamplitude = MaxAmplitude

        Dim bitmap As BitmapSource
        ' Rows follow the first index and columns the second, as the canvas clicks map them.
        Dim ImageWidth As Integer = IntegerArray.GetLength(1)
        Dim ImageHeight As Integer = IntegerArray.GetLength(0)

        Dim ColorRd As List(Of Color)
        If (DistinctColorSettings = True) Then
            ColorRd = SmoothColorList
        Else
            ColorRd = SmoothColorList
        End If
        Dim Rcomponent As Integer = 255
        Dim Gcomponent As Integer = &HFF00
        Dim Bcomponent As Integer = &HFF0000
        Dim IntegerMax As Double = Double.MinValue
        Dim IntegerMin As Double = Double.MaxValue
        For y As Integer = 0 To ImageHeight - 1 Step 1
            For x As Integer = 0 To ImageWidth - 1 Step 1
                Dim IntegerElem As Double = Convert.ToDouble(IntegerArray(y, x))
                Dim coneffect As Integer = 255
                Rcomponent = Brushes.White.Color.B
                Gcomponent = Brushes.White.Color.G
                Bcomponent = Brushes.White.Color.R
                ' Values under a ten-thousandth of the amplitude count as zero and are drawn
                ' opaque white.
                If (Convert.ToDouble(sinamplitude) * 0.0001 > Math.Abs(IntegerElem)) Then
                    Rcomponent = Brushes.White.Color.B
                    Gcomponent = Brushes.White.Color.G
                    Bcomponent = Brushes.White.Color.R
                ElseIf (IntegerElem > 0) Then
                    If (Convert.ToDouble(sinamplitude) * 0.95 < IntegerElem) Then
                        Rcomponent = Brushes.Red.Color.B
                        Gcomponent = Brushes.Red.Color.G
                        Bcomponent = Brushes.Red.Color.R
                    Else
                        Rcomponent = Brushes.Red.Color.B
                        Gcomponent = Brushes.Red.Color.G
                        Bcomponent = Brushes.Red.Color.R
                        ' Alpha grows ten times faster than the value: with amplitude 1, a value
                        ' of 0.05 gives 128, and anything from 0.1 up is clamped to 255 below.
                        coneffect = CInt(Math.Abs(255 * IntegerElem / Convert.ToDouble(sinamplitude)) * 10)
                    End If
                Else
                    If (Convert.ToDouble(sinamplitude) * 0.95 < Math.Abs(IntegerElem)) Then
                        Rcomponent = Brushes.Blue.Color.B
                        Gcomponent = Brushes.Blue.Color.G
                        Bcomponent = Brushes.Blue.Color.R
                    Else
                        Rcomponent = Brushes.Blue.Color.B
                        Gcomponent = Brushes.Blue.Color.G
                        Bcomponent = Brushes.Blue.Color.R
                        coneffect = CInt(Math.Abs(255 * IntegerElem / Convert.ToDouble(sinamplitude)) * 10)
                    End If
                End If
                If coneffect > 255 Then coneffect = 255
                ' Bgra32 lays bytes out blue, green, red, alpha, which is why Rcomponent holds
                ' the colour's B and Bcomponent its R.
                Colors.Add(CByte(Rcomponent))
                Colors.Add(CByte(Gcomponent))
                Colors.Add(CByte(Bcomponent))
                Colors.Add(CByte(coneffect))
            Next
        Next

        Dim horizontalResolution As Double = 96
        Dim verticalResolution As Double = 96
        Dim pixelFormat As PixelFormat = PixelFormats.Bgra32
        ' (32 + 7) / 8 truncates to 4 bytes per pixel, so a grid 100 cells wide gives a stride of
        ' 400.
        Dim bytesPerPixel As Double = Math.Truncate((pixelFormat.BitsPerPixel + 7) / 8)
        Dim stride As Double = bytesPerPixel * ImageWidth
        bitmap = BitmapSource.Create(ImageWidth, ImageHeight, horizontalResolution, verticalResolution, pixelFormat, Nothing,
                                      Colors.ToArray, CInt(stride))
        Return bitmap
    End Function
    ''' <summary>
    ''' Each cell is an index into the smooth colour list and must lie within it; every pixel is
    ''' opaque.
    ''' </summary>
    Function CreateBitmap(IntegerArray(,) As Integer, Width As Integer, Height As Integer, Optional DistinctColorSettings As Boolean = False) As BitmapSource
        Dim Colors As New List(Of Byte)

        Dim ColorRd As List(Of Color)
        If (DistinctColorSettings = True) Then
            ColorRd = SmoothColorList
        Else
            ColorRd = SmoothColorList
        End If

        For y As Integer = 0 To Height - 1 Step 1
            For x As Integer = 0 To Width - 1 Step 1
                Dim rnd As Integer = IntegerArray(x, y)
                Colors.Add(ColorRd(rnd).B)
                Colors.Add(ColorRd(rnd).G)
                Colors.Add(ColorRd(rnd).R)
                Colors.Add(255)
            Next
        Next

        Dim horizontalResolution As Double = 96
        Dim verticalResolution As Double = 96
        Dim pixelFormat As PixelFormat = PixelFormats.Pbgra32
        Dim bytesPerPixel As Double = Math.Truncate((pixelFormat.BitsPerPixel + 7) / 8)
        Dim stride As Double = bytesPerPixel * Width

        Return BitmapSource.Create(Width, Height, horizontalResolution, verticalResolution, pixelFormat, Nothing,
                                      Colors.ToArray, CInt(stride))

    End Function


End Module
