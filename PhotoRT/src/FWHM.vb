' Estimates a star's full width at half maximum at a pixel position: it copies a 21 by 21 box
' around it, finds a background level by iteratively clipping the brightest values, and subtracts
' it. Widths along each axis come from a Gaussian sigma taken as a second moment through the peak
' and are averaged; if that gives an invalid value, 1 or less, or throws, a fallback measures the
' span of pixels at or above half the peak. Positions too near the edge and other failures return
' -1. SubImage is shared by every call on an instance, so calls must not overlap.
Namespace PhotoRT
Public Class FWHM
    Private ParentFitsFile As FitsFile
    Private OptimalBoxSize As Integer

    ''' <summary>
    ''' A box size of 20 gives 21 samples per side, because CreateSubImage includes both ends from
    ''' position - 10 to position + 10.
    ''' </summary>
    Public Sub New(mParentFitsFile As FitsFile)
        ParentFitsFile = mParentFitsFile
        OptimalBoxSize = 20
        Dim s As Integer = OptimalBoxSize + 1
        ReDim SubImage(s - 1, s - 1)
    End Sub

    Dim SubImage(,) As Integer

    ''' <summary>
    ''' x and y must lie at least 20 pixels from the low edges, and x + 20 and y + 20 must not pass
    ''' the far edges; with width 1000, x = 980 passes and x = 981 returns -1.
    ''' </summary>
    Public Function CalculateFWHM(ByVal x As Double, ByVal y As Double) As Double

        Try
            If x < OptimalBoxSize Or y < OptimalBoxSize Then
                Return -1
            End If

            If x + OptimalBoxSize > ParentFitsFile.HeaderWidth() Then
                Return -1
            End If
            If y + OptimalBoxSize > ParentFitsFile.HeaderHeight() Then
                Return -1
            End If
            Dim maxX As Integer, maxY As Integer

            ' The first index is the offset along x and the second along y. For example, x = 100
            ' and y = 200 read x from 90 to 110 and y from 190 to 210.
            CreateSubImage(x, y)
            ' maxX is the first box index of the brightest pixel and maxY the second.
            SubImageMaxPix(maxX, maxY)

            ' All 441 box values, sorted ascending so the largest can be popped from the end.
            Dim vlist As New List(Of Integer)
            For rows = 0 To SubImage.GetLength(0) - 1
                For cols = 0 To SubImage.GetLength(1) - 1
                    vlist.Add(SubImage(cols, rows))
                Next
            Next

            vlist.Sort(Function(xx As Integer, yy As Integer) xx.CompareTo(yy))
            Dim avgold As Double = 0, avgnew As Double

            Try
                ' Each pass drops from the top of the list, at most 100 at a time, the values not
                ' below median + 3 sigma, and stops once the mean moves by less than 0.2%. The
                ' first test divides by avgold = 0, giving Infinity or NaN, so at least two passes
                ' run; emptying the list makes Last or Average throw, and the Catch returns -1.
                While (True)
                    avgnew = vlist.Average()
                    Dim median As Double = CalculateMedian(vlist)
                    Dim sigma As Double = CalculateStandardDeviation(vlist)
                    Dim clipLevel As Double = median + (3.0 * sigma)
                    ' Example: a mean of 100.0 followed by 100.15 gives 0.0015, ending the loop
                    ' with 100.15 as the background.
                    If Math.Abs((avgnew - avgold) / avgold) < 0.002 Then
                        Exit While
                    End If
                    avgold = avgnew
                    For i = 0 To 99
                        Dim lastValue As Integer = vlist.Last()
                        vlist.RemoveAt(vlist.Count - 1)
                        If lastValue < clipLevel Then
                            vlist.Add(lastValue)
                            Exit For
                        End If
                    Next
                End While
            Catch ex As Exception
                Return -1
            End Try

            Dim r As Integer = SubImage.GetLength(0)
            Dim c As Integer = SubImage.GetLength(1)

            ' SubImage holds integers, so each background-subtracted value is rounded back to an
            ' integer before negatives are clamped to 0.
            For i = 0 To r - 1
                For j = 0 To c - 1
                    SubImage(j, i) -= avgnew
                    If SubImage(j, i) < 0 Then SubImage(j, i) = 0
                Next
            Next

            Dim avgpix As Double
            Dim srow As Integer = maxY
            Dim scol As Integer = maxX
            avgpix = 0
            Dim cnt As Integer = 0
            Dim DN As New List(Of Double)
            Dim Dnsum As Double = 0

            Dim widthX As Double

            ' Walks the first index from 0 to 19 along the peak's row and keeps pixels still above
            ' avgnew; the first kept pixel sets scol to maxX minus its index, and each kept value
            ' is weighted by (scol - cnt)^2. Example: 10, 20, 10 at indices 9 to 11 with maxX 10
            ' give scol 1, 20 / 40, sigma 0.707 and width about 1.67.
            Try
                For i = 0 To OptimalBoxSize - 1
                    If SubImage(i, srow) > avgnew * 1 Then
                        If cnt = 0 Then
                            scol -= i
                        End If
                        DN.Add(SubImage(i, srow))
                        avgpix += (DN(cnt) * (scol - cnt) * (scol - cnt))
                        Dnsum = Dnsum + DN(cnt)
                        cnt = cnt + 1
                    End If
                Next

                avgpix = Math.Sqrt(avgpix / Dnsum)
                ' 2 * sqrt(2 ln 2), about 2.3548, turns a Gaussian sigma into its full width at
                ' half maximum.
                widthX = 2 * Math.Sqrt((2 * Math.Log(2))) * avgpix
                If InvalidDouble(widthX) Then GoTo HalfMaximumWidth
            Catch ex As Exception
                GoTo HalfMaximumWidth
            End Try

            ' Same measure along the second index through the peak's column, with srow shifted as
            ' scol was.
            Dim widthY As Double
            Try
                srow = maxY
                scol = maxX
                avgpix = 0
                cnt = 0
                DN = New List(Of Double)
                Dnsum = 0
                For i = 0 To OptimalBoxSize - 1
                    If SubImage(scol, i) > avgnew * 1 Then
                        If cnt = 0 Then
                            srow -= i
                        End If
                        DN.Add(SubImage(scol, i))
                        avgpix += (DN(cnt) * (srow - cnt) * (srow - cnt))
                        Dnsum = Dnsum + DN(cnt)
                        cnt = cnt + 1
                    End If
                Next
                avgpix = Math.Sqrt(avgpix / Dnsum)

                widthY = 2 * Math.Sqrt((2 * Math.Log(2))) * avgpix
                If InvalidDouble(widthY) Then GoTo HalfMaximumWidth
            Catch ex As Exception
                GoTo HalfMaximumWidth
            End Try
            ' A mean of 1 pixel or less is treated as a failed fit and sent to the fallback.
            Dim averageWidth As Double = (widthX + widthY) / 2
            If InvalidDouble(averageWidth) OrElse averageWidth <= 1 Then GoTo HalfMaximumWidth
            If averageWidth = 0 Then averageWidth = -1
            Return averageWidth
' Flattens the background-subtracted box with the first index running fastest, then finds the
' first and last entries at or above half the peak; their distance, as a share of the 440 gaps
' times 20, is the width. Example: 200 and 240 give 40 / 440 * 20, about 1.82; a single such entry
' gives 0, returned as -1.
HalfMaximumWidth:
            vlist = New List(Of Integer)
            For rows = 0 To SubImage.GetLength(0) - 1
                For cols = 0 To SubImage.GetLength(1) - 1
                    vlist.Add(SubImage(cols, rows))
                Next
            Next
            Dim maxv As Integer = vlist.Max()
            Dim h As Double = maxv / 2

            Dim x1 As Integer = vlist.FindIndex(Function(value) value >= h)
            Dim x2 As Integer = vlist.FindLastIndex(Function(value) value >= h)
            Dim w As Double = (x2 - x1) / (vlist.Count - 1) * OptimalBoxSize
            If w = 0 Then w = -1
            Return w

        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Sorts a copy, so the caller's order does not matter; an even count averages the two middle
    ''' values, so 1, 2, 3, 4 gives 2.5, and an empty list throws on index -1.
    ''' </summary>
    Private Function CalculateMedian(ByVal values As List(Of Integer)) As Double
        Dim orderedValues = values.OrderBy(Function(x) x).ToList()

        Dim middleIndex = orderedValues.Count \ 2

        If orderedValues.Count Mod 2 = 0 Then
            Return (orderedValues(middleIndex - 1) + orderedValues(middleIndex)) / 2
        Else
            Return orderedValues(middleIndex)
        End If
    End Function

    ''' <summary>
    ''' Sample deviation over count - 1: 2, 4, 6 have mean 4, squared differences summing to 8,
    ''' variance 4 and result 2.
    ''' </summary>
    Private Function CalculateStandardDeviation(ByVal values As List(Of Integer)) As Double
        Dim average = values.Average()

        Dim sumOfSquaredDifferences = values.Sum(Function(x) (x - average) ^ 2)

        Dim variance = sumOfSquaredDifferences / (values.Count - 1)

        Return Math.Sqrt(variance)
    End Function

    ''' <summary>
    ''' The first box index comes from x and is passed first to GetImageValueInt. CType rounds
    ''' halves to even, so x = 100.5 gives 90 to 110, still 21 samples; each parallel iteration
    ''' writes only its own first index.
    ''' </summary>
    Private Sub CreateSubImage(ByVal x As Double, ByVal y As Double)
        Dim rows As Integer = ParentFitsFile.HeaderHeight()
        Dim cols As Integer = ParentFitsFile.HeaderWidth()
        Dim startrow As Integer = CType(x - (OptimalBoxSize / 2), Integer)
        Dim startcol As Integer = CType(y - (OptimalBoxSize / 2), Integer)
        Dim endrow As Integer = CType(x + (OptimalBoxSize / 2), Integer)
        Dim endcol As Integer = CType(y + (OptimalBoxSize / 2), Integer)

        Parallel.For(startrow, endrow + 1, Sub(row)
                                           For col = startcol To endcol
                                               SubImage(row - startrow, col - startcol) = ParentFitsFile.GetImageValueInt(row, col)
                                           Next
                                       End Sub)
    End Sub

    ''' <summary>
    ''' in the sub image, find the coordinates of the px with the maximum value
    ''' </summary>
    ''' <param name="maxX"></param>
    ''' <param name="maxY"></param>
    Private Sub SubImageMaxPix(ByRef maxX As Integer, ByRef maxY As Integer)
        ' The strict comparison keeps the first maximum met, scanning the first index fastest,
        ' when values tie.
        Dim rows As Integer = SubImage.GetLength(0)
        Dim cols As Integer = SubImage.GetLength(1)

        Dim maxValue As Integer = Integer.MinValue

        For row = 0 To rows - 1
            For col = 0 To cols - 1
                If SubImage(col, row) > maxValue Then
                    maxValue = SubImage(col, row)
                    maxX = col
                    maxY = row
                End If
            Next
        Next

    End Sub

#Region "Experimental code"

    ''' <summary>
    ''' Writes the box as a text table: a header of first-index labels, a dashed rule, then one line
    ''' per second index, each column padded to its widest number; xoffset 100 labels the columns 90
    ''' to 110.
    ''' </summary>
    Private Sub PrettyPrintSubImage(ByVal FilePath As String, ByVal xoffset As Integer, ByVal yoffset As Integer)
        Dim rows As Integer = SubImage.GetLength(0)
        Dim cols As Integer = SubImage.GetLength(1)

        Dim maxLengths(cols - 1) As Integer

        For col = 0 To cols - 1
            Dim maxLength As Integer = col.ToString().Length
            For row = 0 To rows - 1
                Dim numStr As String = SubImage(row, col).ToString()
                If numStr.Length > maxLength Then
                    maxLength = numStr.Length
                End If
            Next
            maxLengths(col) = maxLength
        Next

        Using writer As New System.IO.StreamWriter(FilePath)
            writer.Write("   ")
            For col = 0 To cols - 1
                Dim paddedNumStr As String = (col + xoffset - OptimalBoxSize / 2).ToString().PadLeft(maxLengths(col))
                writer.Write(paddedNumStr)
                If col < cols - 1 Then
                    writer.Write(" ")
                End If
            Next
            writer.WriteLine()

            ' With 21 columns of width 3 the rule is (21 + 1) * (3 + 1) = 88 dashes.
            writer.WriteLine(New String("-"c, (cols + 1) * (maxLengths.Max() + 1)))

            For row = 0 To rows - 1
                Dim paddedRowStr As String = (row + yoffset - OptimalBoxSize / 2).ToString().PadLeft(3)
                writer.Write(paddedRowStr & "|")
                For col = 0 To cols - 1
                    Dim paddedNumStr As String = SubImage(col, row).ToString().PadLeft(maxLengths(col))
                    writer.Write(paddedNumStr)
                    If col < cols - 1 Then
                        writer.Write(" ")
                    End If
                Next
                writer.WriteLine()
            Next
        End Using
    End Sub


#End Region


End Class
End Namespace
