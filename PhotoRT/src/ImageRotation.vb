Imports System.Globalization
Imports MyFITS

Namespace PhotoRT
''' <summary>Turns an image to the sky orientation of a reference, from their WCS (CD matrix) keys.</summary>
Public Class ImageRotation
    ''' <summary>The CD matrix {CD1_1, CD1_2, CD2_1, CD2_2}, Nothing when a key is missing.</summary>
    Private Shared Function CDMatrix(image As FITSImage) As Double()
        Dim cd(3) As Double
        Dim keys As String() = {"CD1_1", "CD1_2", "CD2_1", "CD2_2"}
        For i As Integer = 0 To 3
            If Not Double.TryParse(image.Header.GetKeyValue(keys(i)), NumberStyles.Float, CultureInfo.InvariantCulture, cd(i)) Then Return Nothing
        Next
        Return cd
    End Function

    ''' <summary>
    ''' The pixels of image turned about its centre (bilinear, 0 outside) so that each shows the sky
    ''' the reference shows there: the source offset is CD(image)^-1 * CD(reference) times the
    ''' offset from the centre. Nothing when either lacks a CD matrix or the sizes differ.
    ''' </summary>
    Public Shared Function RotateFitsImage(reference As FITSImage, image As FITSImage) As Double(,)
        Dim r As Double() = CDMatrix(reference), m As Double() = CDMatrix(image)
        Dim source As Double(,) = image.Image
        Dim width As Integer = source.GetLength(0), height As Integer = source.GetLength(1)
        If r Is Nothing OrElse m Is Nothing OrElse reference.Image.GetLength(0) <> width OrElse reference.Image.GetLength(1) <> height Then Return Nothing
        Dim det As Double = m(0) * m(3) - m(1) * m(2)
        If det = 0 Then Return Nothing
        ' CD(image)^-1 * CD(reference)
        Dim a As Double = (m(3) * r(0) - m(1) * r(2)) / det, b As Double = (m(3) * r(1) - m(1) * r(3)) / det
        Dim c As Double = (m(0) * r(2) - m(2) * r(0)) / det, d As Double = (m(0) * r(3) - m(2) * r(1)) / det
        Dim cx As Double = (width - 1) / 2, cy As Double = (height - 1) / 2
        Dim result(width - 1, height - 1) As Double
        Parallel.For(0, width, Sub(x)
                                   For y As Integer = 0 To height - 1
                                       Dim sx As Double = cx + a * (x - cx) + b * (y - cy)
                                       Dim sy As Double = cy + c * (x - cx) + d * (y - cy)
                                       Dim x0 As Integer = CInt(Math.Floor(sx)), y0 As Integer = CInt(Math.Floor(sy))
                                       If x0 < 0 OrElse y0 < 0 OrElse x0 >= width OrElse y0 >= height Then Continue For
                                       Dim fx As Double = sx - x0, fy As Double = sy - y0
                                       Dim x1 As Integer = Math.Min(x0 + 1, width - 1), y1 As Integer = Math.Min(y0 + 1, height - 1)
                                       result(x, y) = (source(x0, y0) * (1 - fx) + source(x1, y0) * fx) * (1 - fy) + (source(x0, y1) * (1 - fx) + source(x1, y1) * fx) * fy
                                   Next
                               End Sub)
        Return result
    End Function
End Class
End Namespace
