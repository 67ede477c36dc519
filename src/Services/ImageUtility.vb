' Loads images from disk into independent 32-bit bitmaps with EXIF orientation applied, and writes
' bitmaps out as PNG files or as JPEG files or byte arrays. Loading copies the decoded image onto
' a fresh bitmap so the result no longer needs the file stream, then rotates or flips that copy.
' Every JPEG path first flattens onto an opaque white 24-bit canvas, then encodes through a
' SaveJpeg overload that clamps quality the same way.
Imports System.Drawing.Imaging
Imports System.IO

Namespace Services
    Public NotInheritable Class ImageUtility
        Private Const ExifOrientationId As Integer = &H112

        Private Sub New()
        End Sub

        Public Shared Function LoadBitmapUnlocked(filePath As String) As Bitmap
            ' FileShare.ReadWrite allows opening a file another process is writing; the stream can
            ' close on return because the pixels are already copied into output.
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using source As Image = Image.FromStream(stream, True, True)
                    Dim output As New Bitmap(source.Width, source.Height, PixelFormat.Format32bppArgb)
                    ' A source reporting zero or negative DPI falls back to 96, the same rule
                    ' FlattenForJpeg uses.
                    output.SetResolution(If(source.HorizontalResolution > 0, source.HorizontalResolution, 96), If(source.VerticalResolution > 0, source.VerticalResolution, 96))
                    Using canvas As Graphics = Graphics.FromImage(output)
                        canvas.DrawImageUnscaled(source, 0, 0)
                    End Using

                    ' Orientation is read from source, still open here, and applied to the copy;
                    ' tag value 6, for example, turns a 4000x3000 copy into 3000x4000.
                    ApplyExifOrientation(source, output)
                    Return output
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Values 2 to 8 map to the matching RotateFlip on target; value 1, other values, a missing
        ''' tag or a value under two bytes leave target as is, and any exception is swallowed, so
        ''' orientation is best-effort.
        ''' </summary>
        Friend Shared Sub ApplyExifOrientation(source As Image, target As Image)
            Try
                If Not source.PropertyIdList.Contains(ExifOrientationId) Then
                    Return
                End If

                Dim item As PropertyItem = source.GetPropertyItem(ExifOrientationId)
                If item.Value Is Nothing OrElse item.Value.Length < 2 Then
                    Return
                End If

                Select Case BitConverter.ToUInt16(item.Value, 0)
                    Case 2
                        target.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    Case 3
                        target.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 4
                        target.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Case 5
                        target.RotateFlip(RotateFlipType.Rotate90FlipX)
                    Case 6
                        target.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case 7
                        target.RotateFlip(RotateFlipType.Rotate270FlipX)
                    Case 8
                        target.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End Select
            Catch
            End Try
        End Sub

        Public Shared Sub SaveBitmap(bitmap As Bitmap, outputPath As String, outputFormat As String, jpegQuality As Long)
            If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))

            ' The output folder is created first so Save does not fail on a missing directory.
            Directory.CreateDirectory(Path.GetDirectoryName(outputPath))
            ' Any format other than PNG after trimming and ignoring case falls through to JPEG, so
            ' " png " saves PNG and "bmp" saves JPEG.
            Select Case outputFormat.Trim().ToUpperInvariant()
                Case "PNG"
                    bitmap.Save(outputPath, ImageFormat.Png)
                    Return
            End Select

            Using jpegBitmap As Bitmap = FlattenForJpeg(bitmap)
                SaveJpeg(jpegBitmap, outputPath, jpegQuality)
            End Using
        End Sub

        Public Shared Function ToJpegBytes(bitmap As Bitmap, quality As Long) As Byte()
            If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))

            Using jpegBitmap As Bitmap = FlattenForJpeg(bitmap)
                Using output As New MemoryStream()
                    SaveJpeg(jpegBitmap, output, quality)
                    Return output.ToArray()
                End Using
            End Using
        End Function

        Private Shared Function FlattenForJpeg(source As Bitmap) As Bitmap
            ' Clearing to white before drawing composites transparent pixels against white, since
            ' the 24-bit target has no alpha channel to keep them.
            Dim output As New Bitmap(source.Width, source.Height, PixelFormat.Format24bppRgb)
            output.SetResolution(If(source.HorizontalResolution > 0, source.HorizontalResolution, 96), If(source.VerticalResolution > 0, source.VerticalResolution, 96))
            Using canvas As Graphics = Graphics.FromImage(output)
                canvas.Clear(Color.White)
                canvas.DrawImageUnscaled(source, 0, 0)
            End Using
            Return output
        End Function

        Private Shared Sub SaveJpeg(bitmap As Bitmap, outputPath As String, quality As Long)
            ' First throws if no installed encoder reports the JPEG format ID.
            Dim JpegCodec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(codec As ImageCodecInfo) codec.FormatID = ImageFormat.Jpeg.Guid)
            Using JpegParameters As New EncoderParameters(1)
                ' Quality is clamped to 1 through 100, so 0 becomes 1 and 150 becomes 100.
                JpegParameters.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, Math.Max(1L, Math.Min(100L, quality)))
                bitmap.Save(outputPath, JpegCodec, JpegParameters)
            End Using
        End Sub

        Private Shared Sub SaveJpeg(bitmap As Bitmap, output As Stream, quality As Long)
            Dim JpegCodec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(codec As ImageCodecInfo) codec.FormatID = ImageFormat.Jpeg.Guid)
            Using JpegParameters As New EncoderParameters(1)
                JpegParameters.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, Math.Max(1L, Math.Min(100L, quality)))
                bitmap.Save(output, JpegCodec, JpegParameters)
            End Using
        End Sub
    End Class
End Namespace
