' Cuts a tall bitmap into horizontal strips no taller than a bounded height and records each
' strip's top row in the source, so results from each strip can be mapped back to source
' coordinates. ImageSection holds one strip and disposes its bitmap. Split returns a single full
' clone for short images. Otherwise it walks down the image, and consecutive strips share
' overlapping rows.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Services
    ''' <summary>
    ''' Owns its bitmap, so disposing a section releases that bitmap and clears the reference.
    ''' </summary>
    Public Class ImageSection
        Implements IDisposable
        Public Property Image As Bitmap
        Public Property OffsetY As Integer

        Public Sub Dispose() Implements IDisposable.Dispose
            If Image IsNot Nothing Then
                Image.Dispose()
                Image = Nothing
            End If
        End Sub
    End Class

    Public Class LongImageSectioner
        Public Function Split(source As Bitmap, maxSectionHeight As Integer, overlap As Integer) As List(Of ImageSection)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            ' Heights under 800 are raised to 800, and overlap is clamped to between 0 and a third
            ' of the height, so each step covers at least two thirds of a strip.
            maxSectionHeight = Math.Max(800, maxSectionHeight)
            overlap = Math.Max(0, Math.Min(maxSectionHeight \ 3, overlap))

            Dim result As New List(Of ImageSection)()
            If source.Height <= maxSectionHeight Then
                ' A copy is returned even here, so callers can dispose every section without
                ' touching the source.
                result.Add(New ImageSection() With {.Image = CType(source.Clone(), Bitmap), .OffsetY = 0})
                Return result
            End If

            Dim y = 0
            While y < source.Height
                Dim h = Math.Min(maxSectionHeight, source.Height - y)
                Dim section = New Bitmap(source.Width, h, PixelFormat.Format32bppArgb)
                Using g = Graphics.FromImage(section)
                    g.DrawImage(source, New Rectangle(0, 0, section.Width, section.Height), New Rectangle(0, y, section.Width, section.Height), GraphicsUnit.Pixel)
                End Using
                result.Add(New ImageSection() With {.Image = section, .OffsetY = y})
                ' The final strip is the only one that can be shorter than the maximum, and it
                ' ends the loop. Example: height 2000, max 800, overlap 100 gives strips at 0, 700
                ' and 1400, and the last is 600 rows tall.
                If y + h >= source.Height Then Exit While
                ' The step is never below one row, so the loop always advances.
                y += Math.Max(1, h - overlap)
            End While

            Return result
        End Function
    End Class
End Namespace
