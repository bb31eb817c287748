' Turns an Excel range into a PNG file. It copies the range as a picture, reads the enhanced
' metafile back through the user32 clipboard calls, and redraws it at three times its size.
' ExportState carries the sheet, range address, mode, output path and retry counters shared across
' passes of RenderRange, which repeats until Done is set or Attempts passes 100. Modes 2 and 3 add
' a header strip with column letters and row numbers. ClipboardPoller separately polls the Windows
' Forms clipboard until an image appears or its tick count runs out, and its constructor copies
' another poller's state.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports Microsoft.Office.Interop       'Needed for Excel

Partial Public Class ExcelFunctionPlugin

   Implements SMath.Manager.IPluginHandleEvaluation
   Implements SMath.Math.IPluginLowLevelEvaluation

   '==========================
   'State of a range export to a PNG file
   '==========================
   Partial Friend NotInheritable Class ExportState

      ' ------------------------------
      ' RenderRange: copy the range as a picture and save it as PNG
      ' Mode 0 = normal, 1 = high quality,
      ' 2 = normal with headers, 3 = high quality with headers
      '
      Friend Sub RenderRange()
         ' Only Select and CopyPicture errors are caught. A failed copy, or a clipboard with no
         ' metafile, starts the next pass; other errors from the rendering leave the method.
         Do While Not Done AndAlso Attempts <= 100
            ' Attempts is only raised here and never reset, so the 100-pass limit counts from
            ' whatever value it holds on entry; starting from 0, passes run with Attempts 1
            ' through 100.
            Attempts += 1
            Copied = False
            ' Both calls sit inside the Try, so a COM error only leaves Copied False for this pass
            ' instead of leaving the method.
            Try
               Sheet.Range(RangeAddress).Select()
               Sheet.Range(RangeAddress).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
               Copied = True
            Catch ex As Exception
            End Try
            ' Only the last allowed pass turns a failed copy into an exception; earlier failures
            ' just start another pass.
            If Not Copied AndAlso Attempts = 100 Then
               Throw New ApplicationException("Unable to copy the selected range")
            End If
            If Not Copied Then Continue Do

            'Read the enhanced metafile from the clipboard
            Dim clipboardImage As Metafile = Nothing
            ' If the clipboard cannot be opened, clipboardImage stays Nothing and the pass retries
            ' as if no metafile were present; CloseClipboard runs whenever the open succeeded,
            ' with or without an image.
            If ClipboardFunctions.OpenClipboard(IntPtr.Zero) Then
               If ClipboardFunctions.IsClipboardFormatAvailable(14) <> 0 Then
                  Dim clipboardHandle As IntPtr = ClipboardFunctions.GetClipboardData(14)
                  clipboardImage = New Metafile(clipboardHandle, True)
               End If
               ClipboardFunctions.CloseClipboard()
            End If
            If clipboardImage Is Nothing Then
               If Attempts = 100 Then Throw New ApplicationException("Unable to obtain the image")
               Continue Do
            End If

            ' Output is three times the metafile size, and modes 1 and 3 first draw at eight times
            ' and then shrink; a 200×100 metafile gives a 600×300 PNG, drawn through a 1600×800
            ' bitmap in high quality or a 600×300 one otherwise.
            Dim imageSize As Size = clipboardImage.Size
            Dim scale As Integer = 3
            Dim renderScale As Integer = scale
            If Mode = 1 Or Mode = 3 Then
               renderScale = 8
            End If
            Dim largeWidth As Integer = imageSize.Width * renderScale
            Dim largeHeight As Integer = imageSize.Height * renderScale
            Dim outWidth As Integer = imageSize.Width * scale
            Dim outHeight As Integer = imageSize.Height * scale

            ' Each Using disposes its metafile, bitmap or graphics at the end of the pass,
            ' including when the mode check below throws.
            Using emf As Metafile = clipboardImage
               Using outImage As Image = New Bitmap(outWidth, outHeight)
                  Using largeImage As Image = New Bitmap(largeWidth, largeHeight)
                     Using largeGraphics As Graphics = Graphics.FromImage(largeImage)
                        ' The white fill gives the PNG an opaque background under the metafile
                        ' drawing.
                        largeGraphics.Clear(Color.White)
                        largeGraphics.DrawImage(emf, 0, 0, largeWidth, largeHeight)
                     End Using
                     Using outGraphics As Graphics = Graphics.FromImage(outImage)
                        ' High quality shrinks the large bitmap with bicubic interpolation; in
                        ' modes 0 and 2 the large bitmap already has the output size.
                        If Mode = 1 Or Mode = 3 Then
                           outGraphics.SmoothingMode = SmoothingMode.HighQuality
                           outGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                           outGraphics.DrawImage(largeImage, 0, 0, outWidth, outHeight)
                        Else
                           outGraphics.DrawImageUnscaled(largeImage, 0, 0, outWidth, outHeight)
                        End If

                        ' A Mode outside 0–3 is rejected only here, after the clipboard read and
                        ' drawing, and the loop does not catch that exception.
                        If Mode = 0 Or Mode = 1 Then
                           outImage.Save(OutputPath, ImageFormat.Png)
                        ElseIf Mode = 2 Or Mode = 3 Then
                           'Frame the picture with row numbers and column letters
                           CapturedImage = outImage
                           ' The first cell's row and column seed the heading numbers; an address
                           ' without a colon yields the whole address as that cell.
                           Dim firstCell As String = Split(RangeAddress, ":")(0)
                           Dim firstRow As Integer = Sheet.Range(firstCell).Row
                           Dim firstColumn As Integer = Sheet.Range(firstCell).Column
                           ' The range's width and height in points, rounded, give the scale from
                           ' sheet units to image pixels for placing headings.
                           Dim rangeWidth As Integer = Convert.ToInt32(Sheet.Range(RangeAddress).Width)
                           Dim rangeHeight As Integer = Convert.ToInt32(Sheet.Range(RangeAddress).Height)
                           Dim imageWidth As Integer = CapturedImage.Width
                           Dim imageHeight As Integer = CapturedImage.Height
                           ' Convert.ToInt32 rounds halves to even. A 600 px image with
                           ' ColumnCount 100 gives 0.75 × 6 = 4.5, which becomes 4.
                           Dim headerWidth As Integer = Convert.ToInt32(0.75 * (imageWidth / ColumnCount))
                           ' A 300 px image with RowCount 10 gives a 30 px top strip.
                           Dim headerHeight As Integer = Convert.ToInt32(1 * (imageHeight / RowCount))
                           Dim sourceImage As Image = CapturedImage
                           Using framedImage As Image = New Bitmap(imageWidth + headerWidth, imageHeight + headerHeight), framedGraphics As Graphics = Graphics.FromImage(framedImage), headingFont As New Font("Times New Roman", FontSize * scale), centerFormat As New StringFormat()
                              framedGraphics.Clear(Color.White)
                              ' Offsetting the picture by the header sizes leaves a left strip for
                              ' row numbers and a top strip for column letters, with R\C centered
                              ' in the corner.
                              framedGraphics.DrawImage(sourceImage, New Point(headerWidth, headerHeight))
                              centerFormat.LineAlignment = StringAlignment.Center
                              centerFormat.Alignment = StringAlignment.Center
                              ' The em size is FontSize × 3 points.
                              framedGraphics.DrawString("R\C", headingFont, Brushes.Black, New PointF(CSng(headerWidth / 2), CSng(headerHeight / 2)), centerFormat)

                              'Column headers
                              Dim columnX As Double = headerWidth
                              ColumnIndex = 0
                              Dim columnWidth As Double = 0
                              Dim columnNumber As Integer = 0
                              For Each column As Object In Sheet.Range(RangeAddress).Columns
                                 columnWidth = CDbl(column.Width)
                                 ' Converts the column's width in points to pixels: a 75 pt column
                                 ' in a 300 pt range drawn 600 px wide spans 150 px, and its label
                                 ' is centered 75 px past columnX.
                                 columnWidth = columnWidth / rangeWidth * imageWidth
                                 columnNumber = ColumnIndex + firstColumn
                                 Dim columnName As String = String.Empty
                                 Dim remainder As Integer = 0
                                 ' Builds a base-26 letter name that has no zero digit. For 28,
                                 ' remainder 1 gives B and (28 − 1) \ 26 = 1; remainder 0 then
                                 ' gives A, producing AB. For 26 the result is Z alone.
                                 While columnNumber > 0
                                    remainder = (columnNumber - 1) Mod 26
                                    columnName = Chr(65 + remainder) & columnName
                                    columnNumber = (columnNumber - remainder) \ 26
                                 End While
                                 framedGraphics.DrawString("- " & columnName & " -", headingFont, Brushes.Black, New PointF(CSng(columnX + columnWidth / 2), CSng(headerHeight / 2)), centerFormat)
                                 columnX += columnWidth
                                 ColumnIndex += 1
                                 columnNumber = 0
                                 columnName = Nothing
                                 remainder = 0
                              Next

                              'Row headers
                              ColumnIndex = 0
                              Dim rowY As Double = headerHeight
                              Dim rowHeight As Double = 0
                              Dim rowNumber As Integer = firstRow
                              ' Row labels count up by one from the first row for each row of the
                              ' range, and their vertical positions scale the same way as the
                              ' columns.
                              For Each row As Object In Sheet.Range(RangeAddress).Rows
                                 rowHeight = CDbl(row.Height)
                                 rowHeight = rowHeight / rangeHeight * imageHeight
                                 framedGraphics.DrawString("- " & rowNumber.ToString() & " -", headingFont, Brushes.Black, New PointF(CSng(headerWidth / 2), CSng(rowY + rowHeight / 2)), centerFormat)
                                 rowY += rowHeight
                                 rowNumber += 1
                              Next

                              ' In header modes only the framed image is saved; the unframed
                              ' outImage is not written.
                              framedImage.Save(OutputPath, ImageFormat.Png)
                           End Using
                        Else
                           Throw New ApplicationException("Incorrect render option; set to 0 - 3")
                        End If
                     End Using
                  End Using
               End Using
            End Using
            ' This point is reached only after a PNG save, so the loop ends on the first pass that
            ' gets this far.
            Done = True
         Loop
      End Sub

   End Class

   '==========================
   'Wait for an image on the clipboard
   '==========================
   Friend NotInheritable Class ClipboardPoller

      ''' <summary>
      ''' Set only when a poll finds an image; otherwise it keeps the value copied or defaulted by
      ''' the constructor.
      ''' </summary>
      Public ClipboardImage As Image
      Public ImageFound As Boolean
      Public WaitTicks As Integer

      ''' <summary>
      ''' Copies all three fields from another poller; passing Nothing leaves the defaults Nothing,
      ''' False and 0.
      ''' </summary>
      Public Sub New(ByVal other As ClipboardPoller)
         If other IsNot Nothing Then
            ClipboardImage = other.ClipboardImage
            ImageFound = other.ImageFound
            WaitTicks = other.WaitTicks
         End If
      End Sub

      ''' <summary>
      ''' Windows Forms Clipboard calls need an STA thread. WaitTicks counts only polls that
      ''' found no image, and polling stops at an image or once WaitTicks passes 100.
      ''' ImageFound is never reset here.
      ''' </summary>
      Friend Sub PollClipboardImage()
         ' The body runs at least once, even if ImageFound is already True. Starting from
         ' WaitTicks 0 with no image, it makes 101 polls with no pause between them and exits when
         ' WaitTicks reaches 101.
         Do
         If Clipboard.ContainsImage() Then
            ClipboardImage = Clipboard.GetImage()
            ImageFound = True
         Else
            WaitTicks += 1
         End If
         Loop Until ImageFound OrElse WaitTicks > 100
      End Sub

   End Class

End Class
