' Decodes packed signature stroke data into a PNG image. The first four bytes give width and
' height as little-endian 16-bit values. After them come 3-byte point records, and a record whose
' third byte has a zero top nibble starts a new stroke. Strokes are drawn on a white bitmap with a
' gray baseline at three quarters of the height: 3-pixel black lines with round caps, and a small
' dot for a stroke of one point. Nothing input is replaced by a fixed header with no points, which
' gives a blank image with only the baseline.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Module modSignature
    Friend Function ConvertSignatureToImageBytes(abytData As Byte()) As Byte()
        Dim aptPoints As New List(Of List(Of Point))
        Dim aptCurrent As New List(Of Point)
        Dim szSigSize As Size

        If abytData Is Nothing Then
            abytData = {&HD0, &H1, &HC4, &H0}
        End If

        ' Low byte first: bytes 0 and 1 form the width, and bytes 2 and 3 form the height.
        szSigSize.Width = abytData(0) Or CInt(abytData(1)) << 8
        szSigSize.Height = abytData(2) Or CInt(abytData(3)) << 8

        ' Records are read every 3 bytes after the header; trailing bytes that don't form a whole
        ' record make abytData(X + 2) throw.
        For X As Integer = 4 To abytData.Length - 1 Step 3
            ' A zero top nibble closes the current stroke, if it has points, and starts a new one;
            ' a first record with a non-zero nibble simply extends the initially empty stroke.
            If (abytData(X + 2) And &HF0) = 0 Then
                If aptCurrent.Count > 0 Then
                    aptPoints.Add(aptCurrent)
                End If
                aptCurrent = New List(Of Point)
            End If
            ' Each coordinate has 10 bits: bytes 0x10, 0x05, 0x12 give x = 0x10 or (1 << 8) = 272
            ' and y = ((5 >> 2) and 0x3F) or (2 << 6) = 1 + 128 = 129, and the top nibble 0x10
            ' keeps the current stroke going.
            Dim ptCurPoint As New Point( _
                        x:=abytData(X) Or (CInt(abytData(X + 1) And &H3) << 8), _
                        y:=((abytData(X + 1) >> 2) And &H3F) Or (CInt(abytData(X + 2) And &HF) << 6))
            aptCurrent.Add(ptCurPoint)
        Next

        If aptCurrent.Count > 0 Then
            aptPoints.Add(aptCurrent)
        End If

        ' A zero width or height in the header makes the Bitmap constructor throw.
        Using bmpNew As New Bitmap(szSigSize.Width, szSigSize.Height, PixelFormat.Format24bppRgb)
            Using grfNew As Graphics = Graphics.FromImage(bmpNew)
                grfNew.CompositingQuality = CompositingQuality.HighQuality
                grfNew.CompositingMode = CompositingMode.SourceOver
                grfNew.InterpolationMode = InterpolationMode.HighQualityBicubic
                grfNew.SmoothingMode = SmoothingMode.HighQuality

                grfNew.Clear(Color.White)
                Using pen As New Pen(Color.FromArgb(&HFF808080))
                    ' The baseline sits at three quarters of the height, e.g. y = 150 for a height
                    ' of 200.
                    grfNew.DrawLine(pen, 0, CInt(bmpNew.Height / 4 * 3), bmpNew.Width, CInt(bmpNew.Height / 4 * 3))
                End Using
                Using brsBlack As New SolidBrush(Color.Black)
                    Using pen As New Pen(brsBlack, 3.0!)
                        pen.EndCap = LineCap.Round
                        pen.LineJoin = LineJoin.Round
                        pen.StartCap = LineCap.Round

                        For Each aptCurrent In aptPoints
                            ' DrawLines needs at least two points, so a single-point stroke is
                            ' drawn as a 3x3 filled circle centered on the point.
                            If aptCurrent.Count > 1 Then
                                grfNew.DrawLines(pen, aptCurrent.ToArray)
                            Else
                                grfNew.FillEllipse(brsBlack, aptCurrent(0).X - 1, aptCurrent(0).Y - 1, 3, 3)
                            End If
                        Next
                    End Using
                End Using
            End Using

            Using mstOut As New MemoryStream()
                ' The bitmap is returned as PNG-encoded bytes.
                bmpNew.Save(mstOut, ImageFormat.Png)

                Return mstOut.ToArray
            End Using
        End Using
    End Function
End Module
