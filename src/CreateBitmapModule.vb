' Turns grids of numbers into WPF bitmaps for display. The Decimal overload paints a signed field:
' white near zero, red for positive values and blue for negative ones, with opacity growing with
' magnitude. The Integer overload treats each cell as an index into a shared red-white-blue colour
' ramp. Both build a flat byte list, four bytes per pixel and row by row, and hand it to
' BitmapSource.Create.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.IO
Module CreateBitmapModule
    ''' <summary>
    ''' Built once, when the module is first used; it holds 250 colours, red fading toward white in
    ''' the first 125 and white to blue in the last 125.
    ''' </summary>
    Private SmoothColorList As List(Of Color) = New SmoothColorGenerator().ColorList
    ''' <summary>
    ''' Overwritten with MaxAmplitude on each call of the Decimal overload, so it keeps the
    ''' amplitude of the latest bitmap.
    ''' </summary>
    Public sinamplitude As Decimal = 0.5D
    Function CreateBitmap(ValueArray(,) As Decimal, MaxAmplitude As Decimal, Optional DistinctColorSettings As Boolean = False) As BitmapSource
        Dim Colors As New List(Of Byte)

        sinamplitude = MaxAmplitude

        Dim bitmap As BitmapSource
        ' Rows follow the first index and columns the second, as the canvas clicks map them.
        Dim ImageWidth As Integer = ValueArray.GetLength(1)
        Dim ImageHeight As Integer = ValueArray.GetLength(0)

        Dim ColorRd As List(Of Color)
        If (DistinctColorSettings = True) Then
            ColorRd = SmoothColorList
        Else
            ColorRd = SmoothColorList
        End If
        Dim Bcomponent As Integer = 255
        Dim Gcomponent As Integer = &HFF00
        Dim Rcomponent As Integer = &HFF0000
        For y As Integer = 0 To ImageHeight - 1 Step 1
            For x As Integer = 0 To ImageWidth - 1 Step 1
                Dim ValueElem As Double = Convert.ToDouble(ValueArray(y, x))
                Dim AlphaComponent As Integer = 255
                Bcomponent = Brushes.White.Color.B
                Gcomponent = Brushes.White.Color.G
                Rcomponent = Brushes.White.Color.R
                ' Values smaller in size than a ten-thousandth of the amplitude count as zero and
                ' stay opaque white; with amplitude 2, anything between -0.0002 and 0.0002 is
                ' white.
                If (Convert.ToDouble(sinamplitude) * 0.0001 > Math.Abs(ValueElem)) Then
                    Bcomponent = Brushes.White.Color.B
                    Gcomponent = Brushes.White.Color.G
                    Rcomponent = Brushes.White.Color.R
                ElseIf (ValueElem > 0) Then
                    If (Convert.ToDouble(sinamplitude) * 0.95 < ValueElem) Then
                        Bcomponent = Brushes.Red.Color.B
                        Gcomponent = Brushes.Red.Color.G
                        Rcomponent = Brushes.Red.Color.R
                    Else
                        Bcomponent = Brushes.Red.Color.B
                        Gcomponent = Brushes.Red.Color.G
                        Rcomponent = Brushes.Red.Color.R
                        ' Opacity rises ten times faster than the value's share of the amplitude:
                        ' with amplitude 1, a value of 0.05 gives 255 × 0.05 × 10 = 127.5, rounded
                        ' to 128, and values from 0.1 upward reach 255 after the clamp.
                        AlphaComponent = CInt(Math.Abs(255 * ValueElem / Convert.ToDouble(sinamplitude)) * 10)
                    End If
                Else
                    If (Convert.ToDouble(sinamplitude) * 0.95 < Math.Abs(ValueElem)) Then
                        Bcomponent = Brushes.Blue.Color.B
                        Gcomponent = Brushes.Blue.Color.G
                        Rcomponent = Brushes.Blue.Color.R
                    Else
                        Bcomponent = Brushes.Blue.Color.B
                        Gcomponent = Brushes.Blue.Color.G
                        Rcomponent = Brushes.Blue.Color.R
                        AlphaComponent = CInt(Math.Abs(255 * ValueElem / Convert.ToDouble(sinamplitude)) * 10)
                    End If
                End If
                ' The scaled alpha can far exceed 255, and without this clamp CByte would
                ' overflow.
                If AlphaComponent > 255 Then AlphaComponent = 255
                ' Bgra32 lays bytes out blue, green, red, alpha.
                Colors.Add(CByte(Bcomponent))
                Colors.Add(CByte(Gcomponent))
                Colors.Add(CByte(Rcomponent))
                Colors.Add(CByte(AlphaComponent))
            Next
        Next

        Dim horizontalResolution As Double = 96
        Dim verticalResolution As Double = 96
        Dim pixelFormat As PixelFormat = PixelFormats.Bgra32
        ' 32 bits per pixel gives (32 + 7) / 8, truncated to 4 bytes, so a 100-pixel-wide image
        ' has a 400-byte stride with no row padding.
        Dim bytesPerPixel As Double = Math.Truncate((pixelFormat.BitsPerPixel + 7) / 8)
        Dim stride As Double = bytesPerPixel * ImageWidth
        bitmap = BitmapSource.Create(ImageWidth, ImageHeight, horizontalResolution, verticalResolution, pixelFormat, Nothing,
                                      Colors.ToArray, CInt(stride))
        Return bitmap
    End Function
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
                ' Here the first index is the column and the second the row, the reverse of the
                ' Decimal overload; Width and Height must fit the array's bounds, and each value
                ' must lie from 0 to 249 or the list lookup throws.
                Dim ColorIndex As Integer = IntegerArray(x, y)
                Colors.Add(ColorRd(ColorIndex).B)
                Colors.Add(ColorRd(ColorIndex).G)
                Colors.Add(ColorRd(ColorIndex).R)
                ' Alpha is 255 here, so the premultiplied Pbgra32 format needs no scaling of the
                ' colour bytes.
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
