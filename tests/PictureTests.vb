Imports System.Drawing
Imports System.IO
Imports Hjg.Pngcs
Imports Xunit

''' <summary>
''' Runs excel_EMF, excel_PNGv0, excel_PNGv2 and excel_PNG on one prepared sheet, and the PNG
''' metadata helpers on pictures the test writes itself.
''' </summary>
Public Class PictureTests
   Inherits WorkbookTest

   ''' <summary>
   ''' Column C is widened and row 3 made taller, so the label positions depend on each cell's own
   ''' size.
   ''' </summary>
   Private Sub MakeSheet()
      MakeBook("pic.xlsx", Sub(sheet)
                              sheet.Cell("B2").Value = 1
                              sheet.Column("C").Width = 20
                              sheet.Row(3).Height = 30
                           End Sub)
   End Sub

   <Fact>
   Public Sub ExcelEmf_CopiesTheRange_MissingSheetRestoresAlerts()
      MakeSheet()
      ' Option 0 returns only the header, with no sizes or labels.
      Assert.Equal("""clipboard_EMF|Option#0""", Evaluate("excel_EMF(""pic.xlsx"";1;""B2:D5"";0)"))
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_EMF(""pic.xlsx"";""Other"";""B2:D5"";0)")).Message)
      ' DisplayAlerts must be back on after the failed call.
      Assert.True(GlobalVariables.excelMain.DisplayAlerts)
   End Sub

   <Fact>
   Public Sub ExcelEmf_LabelsFollowColumnWidthsAndRowHeights()
      ' In the expected text, the columns sum to 204.75, shown as 205, and the rows sum to 75.
      ' Labels are offset by emfXY's 51 and 19, so C sits at 51 + 48 + 54.375 = 153.375, shown as
      ' 153. The row labels 26.5, 71.5 and 86.5 appear as 26, 72 and 86, with each half going to
      ' the even neighbour.
      MakeSheet()
      ' Columns of 48, 108.75 and 48 points; rows of 15, 30, 15 and 15.
      Assert.Equal("""clipboard_EMF|Option#2|FontSz#11|RangeXY#205#75|bgdXY#256#94|emfXY#51#19|R\C#25.5#9.5|- B -#75#9.5|- C -#153#9.5|- D -#232#9.5|- 2 -#25.5#26|- 3 -#25.5#49|- 4 -#25.5#72|- 5 -#25.5#86""",
                   Evaluate("excel_EMF(""pic.xlsx"";1;""B2:D5"";2)"))
      ' An option of 12 is reported as FontSz#12, where 2 gave FontSz#11, and the range size stays
      ' 205 by 75.
      Assert.StartsWith("""clipboard_EMF|Option#2|FontSz#12|RangeXY#205#75|", Evaluate("excel_EMF(""pic.xlsx"";1;""B2:D5"";12)"))
   End Sub

   <Theory>
   <InlineData("excel_PNGv0")>
   <InlineData("excel_PNGv2")>
   Public Sub ExcelPng_RelativePathNeedsASavedWorksheet_MissingWorkbookOrSheet(ByVal name As String)
      MakeSheet()
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate(name & "(""none.xlsx"";1;""A1:B3"";""out.png"")")).Message)
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate(name & "(""pic.xlsx"";""Other"";""A1:B3"";""out.png"")")).Message)
      Assert.True(GlobalVariables.excelMain.DisplayAlerts)
      Store.FileName = ""
      ' The test expects this message once Store.FileName is empty and the PNG path is relative.
      Assert.Equal("Specify the path to PNG - save SMath workbook? out.png", Assert.ThrowsAny(Of Exception)(Function() Evaluate(name & "(""pic.xlsx"";1;""A1:B3"";""out.png"")")).Message)
   End Sub

   <Fact>
   Public Sub ExcelPngRender_MissingWorkbookOrSheet_RenderFailure_BadOption()
      MakeSheet()
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_PNG(""none.xlsx"";1;""A1:C4"";""out.png"";2)")).Message)
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_PNG(""pic.xlsx"";""Other"";""A1:C4"";""out.png"";2)")).Message)
      Assert.True(GlobalVariables.excelMain.DisplayAlerts)
      ' Here the clipboard gives no metafile (no user32.dll): the render thread's error reaches
      ' the caller instead of ending the process.
      Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_PNG(""pic.xlsx"";1;""A1:C4"";""out.png"";2)"))
      ' With no Excel instance and an empty workbook list, an option of 1.5 must fail with
      ' FormatException and still leave excelMain Nothing.
      GlobalVariables.excelMain = Nothing
      GlobalVariables.wb_list = ""
      Assert.Throws(Of FormatException)(Function() Evaluate("excel_PNG(""pic.xlsx"";1;""A1:C4"";""out.png"";1.5)"))
      Assert.Null(GlobalVariables.excelMain)
   End Sub

   <Fact>
   Public Sub Metadata_RoundTripsOnRgbAndRefusesGrey()
      Environment.CurrentDirectory = Folder
      Dim rgb As String = Path.Combine(Folder, "rgb.png")
      Using picture As New Bitmap(3, 2)
         picture.SetPixel(1, 1, Color.Red)
         picture.Save(rgb)
      End Using
      ExcelFunctionPlugin.addMetadata(rgb, "range", "A1:B3")
      Assert.Equal("A1:B3", Handler.getMetadata(rgb, "range"))
      ' The picture is loaded from a copy of the bytes, so the Bitmap holds no lock on rgb.png;
      ' the red pixel shows that addMetadata left the image data as it was.
      Using picture As New Bitmap(New MemoryStream(File.ReadAllBytes(rgb)))
         Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(1, 1).ToArgb())
      End Using

      Dim grey As String = Path.Combine(Folder, "grey.png")
      ' The Pngcs ImageInfo arguments mean 2 by 2 pixels, 8 bits, no alpha, greyscale and not
      ' indexed; the rows are written blank.
      Dim info As New ImageInfo(2, 2, 8, False, True, False)
      Dim writer As PngWriter = FileHelper.CreatePngWriter(grey, info, True)
      For row As Integer = 0 To 1
         writer.WriteRow(New ImageLine(info), row)
      Next
      writer.End()
      Assert.Equal("This example works only with RGB/RGBA images", Assert.ThrowsAny(Of Exception)(Sub() ExcelFunctionPlugin.addMetadata(grey, "range", "A1")).Message)
   End Sub

End Class
