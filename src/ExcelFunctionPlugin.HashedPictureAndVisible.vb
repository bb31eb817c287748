' Renders a worksheet range as a PNG with row and column headings and saves a hash of the range's
' contents beside it, so later calls with unchanged contents skip the rendering. A second function
' records a yes/no visibility preference and applies it to Excel. Both call initEXCEL first and
' share excelMain, wb_list and isVisible. excel_img_hash reuses excelMain when it is set, stores
' the application it connects to back into excelMain, and applies whatever preference
' excel_VISIBLE last recorded.
Imports SMath.Manager
Imports SMath.Math
Imports System.Data.OleDb
Imports SMath.Math.Numeric
Imports System.IO
Imports System.IO.Path
Imports System.Threading
Imports System.Runtime.InteropServices
Imports XLSXupdate.GlobalVariables
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Drawing

Partial Public Class ExcelFunctionPlugin
    Implements IPluginHandleEvaluation, IPluginLowLevelEvaluation

    ''' <summary>
    ''' Finds an Excel instance in this order: the stored excelMain, then a running Excel process,
    ''' then a new application; any failure falls back to binding to the file by moniker. It always
    ''' returns pathOUT wrapped in double quotes, whether the image was redrawn or left as it was.
    ''' </summary>
    Private Function excel_img_hash(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String, ByVal pathOUT As String) As String

        initEXCEL()

        Dim ExcelObj As Excel.Application = Nothing
        Dim xlBook As Excel.Workbook = Nothing
        Dim justFileName As String = Path.GetFileName(fileName)
        Dim newhash As String = Nothing
        Dim oldhash As String = Nothing

        ' The previous hash sits in pathOUT with ".txt" appended; without that file oldhash stays
        ' Nothing, the comparison below fails and the image is rendered.
        If File.Exists(pathOUT & ".txt") Then
            oldhash = File.ReadAllText(pathOUT & ".txt")
        End If

        Try
            If excelMain IsNot Nothing Then
                ExcelObj = excelMain
                Dim bookexist As Boolean
                ' Workbooks are matched by file name only, so an open book with the same name from
                ' another folder is reused.
                For Each book As Object In ExcelObj.Workbooks
                    If book.Name = justFileName Then
                        bookexist = True
                        Exit For
                    End If
                Next
                If bookexist Then
                    xlBook = ExcelObj.Workbooks(justFileName)
                    ' wb_list is one delimited string; the check ignores the "connected"/"opened"
                    ' suffix, so each book name is logged once.
                    If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                        wb_list &= "*/\*" & xlBook.Name & "- connected"
                    End If
                Else
                    If Not File.Exists(fileName) Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    xlBook = ExcelObj.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                        wb_list &= "*/\*" & xlBook.Name & "- opened"
                    End If
                End If
            Else
                ' GetObject is only tried when an Excel process exists, so a lookup is not
                ' attempted when nothing is running.
                If Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                    ExcelObj = DirectCast(GetObject(, "Excel.Application"), Excel.Application)

                    Dim bookexist As Boolean
                    For Each book As Object In ExcelObj.Workbooks
                        If book.Name = justFileName Then
                            bookexist = True
                            Exit For
                        End If
                    Next
                    If bookexist Then
                        xlBook = ExcelObj.Workbooks(justFileName)
                        If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                            wb_list &= "*/\*" & xlBook.Name & "- connected"
                        End If
                    Else
                        If Not File.Exists(fileName) Then
                            Throw New Exception("File doesn't exist" & fileName)
                        End If
                        xlBook = ExcelObj.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                            wb_list &= "*/\*" & xlBook.Name & "- opened"
                        End If
                    End If
                Else
                    If Not File.Exists(fileName) Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    ExcelObj = New Excel.Application
                    xlBook = ExcelObj.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                        wb_list &= "*/\*" & xlBook.Name & "- opened"
                    End If
                End If
            End If
        Catch ex As Exception
            ' The "File doesn't exist" exceptions thrown inside the Try also land here, so the
            ' existence check runs again and rethrows outside the Try. BindToMoniker opens the
            ' file through COM, and its Parent supplies the application.
            If Not File.Exists(fileName) Then
                Throw New Exception("File doesn't exist" & fileName)
            End If
            xlBook = DirectCast(Marshal.BindToMoniker(fileName), Excel.Workbook)
            ExcelObj = CType(xlBook.Parent, Excel.Application)
            If Not wb_list.Contains("*/\*" & xlBook.Name & "- ") Then
                wb_list &= "*/\*" & xlBook.Name & "- opened"
            End If
        End Try

        ' From here on excelMain and ExcelObj are the same object, so the Finally can restore
        ' alerts through excelMain.
        excelMain = ExcelObj
        xlBook.Activate()
        ExcelObj.Windows(xlBook.Name).Visible = True
        ' Any isVisible value other than "yes" or "no" leaves Excel's visibility unchanged.
        If isVisible = "yes" Then
            If excelMain.Visible = False Then
                excelMain.Visible = True
            End If
        ElseIf isVisible = "no" Then
            If excelMain.Visible = True Then
                excelMain.Visible = False
            End If
        End If

        ' Alerts are turned back on when the function ends, by either return or an error.
        ExcelObj.DisplayAlerts = False
        Try

        If xlBook Is Nothing Then
            Throw New Exception("File doesn't exist" & fileName)
        End If

        Dim xlSheet As Excel.Worksheet = Nothing
        Dim sheetIndex As Integer
        ' A quoted sheetName selects a sheet by name, otherwise it is a 1-based index; for example
        ' "2" picks the second worksheet. An unparsable or out-of-range value leaves xlSheet
        ' Nothing and raises the error below.
        If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
            For Each sheet As Object In xlBook.Worksheets
                If sheet.Name.Equals(sheetName.Replace("""", "")) Then
                    xlSheet = sheet
                    Exit For
                End If
            Next
        Else
            If Integer.TryParse(sheetName, sheetIndex) And sheetIndex > 0 And sheetIndex <= xlBook.Worksheets.Count Then
                xlSheet = xlBook.Worksheets(sheetIndex)
            End If
        End If

        If xlSheet Is Nothing Then
            Throw New Exception("File doesn't exist" & fileName)
        End If
        xlSheet.Activate()

        Dim totImageRange As Excel.Range
        totImageRange = xlSheet.Range(rangeOUT)

        Dim columns_count As Integer = totImageRange.Columns.Count
        Dim rows_count As Integer = totImageRange.Rows.Count
        Dim imgRangeProduct As Integer = totImageRange.Columns.Count * totImageRange.Rows.Count
        ' For a multi-cell range, Value returns a 1-based 2D array that replaces this one. A
        ' single cell gives a scalar, so it goes into (1,1), and the other empty slots are skipped
        ' when hashing.
        Dim range_array(rows_count, columns_count) As Object
        If imgRangeProduct > 1 Then
            range_array = totImageRange.Value
        Else
            range_array(1, 1) = totImageRange.Value
        End If

        Dim counter_for_len As Integer = 0
        Dim strb As New StringBuilder
        ' The hash key joins the function name, file, sheet, range, dimensions and cell contents,
        ' so a change in any of them forces a redraw.
        strb.Append("*/\*")
        strb.Append("excel_img_hash")
        strb.Append("*/\*")
        strb.Append(fileName)
        strb.Append("*/\*")
        strb.Append(sheetName)
        strb.Append("*/\*")
        strb.Append(rangeOUT)
        strb.Append("*/\*")
        strb.Append("*/\*")
        strb.Append(columns_count.ToString())
        strb.Append("*/\*")
        strb.Append(rows_count.ToString())
        strb.Append("*/\*")

        For Each cellContent As Object In range_array
            If cellContent IsNot Nothing Then
                ' Rounding means 1.23456 and 1.234561 both contribute "1.2346", so tiny numeric
                ' changes do not trigger a new image.
                If IsNumeric(cellContent.ToString) Then
                    ' Round number to four decimal places
                    strb.Append(Math.Round(Convert.ToDouble(cellContent.ToString), 4).ToString())
                Else
                    strb.Append(cellContent.ToString())
                End If
            End If
        Next

        newhash = strb.ToString().GetHashCode.ToString

        ' The top-left cell of the range gives the starting row number and column index used for
        ' the heading labels.
        Dim FirstAddress = Split(rangeOUT, ":")(0)
        Dim rowStartImage = xlSheet.Range(FirstAddress).Row
        Dim ColStartImage = xlSheet.Range(FirstAddress).Column

        ' When the contents match, the existing image is kept and Excel is not asked to copy
        ' anything.
        If newhash = oldhash Then
            Return """" & pathOUT & """"
        Else

            Dim poller As New ClipboardPoller(Nothing)
            poller.WaitTicks = 0
            Dim successCopy As Boolean = False
            xlSheet.Activate()

            ' CopyPicture can fail while Excel is busy, so it is retried, with WaitTicks counting
            ' attempts; the hundredth failure throws.
            Do While (Not successCopy AndAlso poller.WaitTicks <= 100)
                Try
                    ' Selects the range that goes into the image.
                    xlSheet.Range(rangeOUT).Select()
                    ' Copies the selected range as a picture.
                    xlSheet.Range(rangeOUT).CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlBitmap)
                    successCopy = True
                Catch ex As Exception
                    poller.WaitTicks += 1
                End Try
                If (poller.WaitTicks = 100) Then
                    Throw New ApplicationException("Unable to copy the selected range")
                End If
            Loop

            poller.ClipboardImage = Nothing
            poller.WaitTicks = 0
            poller.ImageFound = False

            ' The clipboard is read on a separate single-threaded-apartment thread, as clipboard
            ' access requires.
            Dim newThreadImg As New Thread(AddressOf poller.PollClipboardImage)
            newThreadImg.SetApartmentState(ApartmentState.STA)
            newThreadImg.Start()

            'wait until thread finished with a loop
            Do While (Not poller.ImageFound AndAlso poller.WaitTicks <= 100)
                newThreadImg.Join()
            Loop

            If poller.WaitTicks >= 100 Then
                Throw New ApplicationException("Unable to obtain the image")
            End If

            ' These sizes are in points, while the clipboard image is in pixels. The ratio
            ' converts each column width and row height to pixels below.
            Dim width = Convert.ToInt32(xlSheet.Range(rangeOUT).Width)
            Dim height = Convert.ToInt32(xlSheet.Range(rangeOUT).Height)

            Dim imwidth = poller.ClipboardImage.Width
            Dim imheight = poller.ClipboardImage.Height

            ' The heading margins are 0.75 of the average column width on the left and one average
            ' row height on top. For example, a 400×100 px image of 4 columns and 5 rows gets
            ' widthToAdd 75 and heightToAdd 20, giving a 475×120 canvas.
            Dim widthToAdd As Integer = Convert.ToInt32(0.75 * (imwidth / columns_count))
            Dim heightToAdd As Integer = Convert.ToInt32(1 * (imheight / rows_count))
            Dim newImage As Image = New Bitmap(imwidth + widthToAdd, imheight + heightToAdd)
            Dim im As Image = poller.ClipboardImage
            Using g As Graphics = Graphics.FromImage(newImage), headingFont As New Font("Times New Roman", 11, FontStyle.Bold), sf As New StringFormat
                g.Clear(Color.White)
                ' The range picture is drawn offset by the margins, leaving the top band and left
                ' band white for the labels.
                g.DrawImage(im, New Point(widthToAdd, heightToAdd))
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Center
                g.DrawString("R\C", headingFont, Brushes.Black, New PointF(CSng(widthToAdd / 2), CSng(heightToAdd / 2)), sf)
                Dim iter As Double = widthToAdd
                counter_for_len = 0
                Dim width_individual As Double = 0
                Dim repeated_result As Integer = 0
                ' Each label is centered over its column, whose pixel width is its point width
                ' divided by the range width, times the image width. iter then advances to the
                ' next column's left edge.
                For Each col As Object In xlSheet.Range(rangeOUT).Columns
                    width_individual = col.Width
                    width_individual = (width_individual / width) * imwidth
                    repeated_result = counter_for_len + ColStartImage
                    Dim repeated_result_string As String = String.Empty
                    Dim remainder_result As Integer = 0
                    ' Converts the column number to letters in bijective base 26. For example, 28
                    ' gives remainder 1 → "B", then (28-1)\26 = 1 gives remainder 0 → "A", so the
                    ' result is "AB".
                    While (repeated_result > 0)
                        remainder_result = (repeated_result - 1) Mod 26
                        repeated_result_string = Chr(65 + remainder_result) & repeated_result_string
                        repeated_result = ((repeated_result - remainder_result) \ 26)
                    End While
                    g.DrawString("- " & repeated_result_string & " -", headingFont, Brushes.Black, New PointF(CSng(iter + width_individual / 2), CSng(heightToAdd / 2)), sf)
                    iter += width_individual
                    counter_for_len = counter_for_len + 1
                    repeated_result = 0
                    repeated_result_string = Nothing
                    remainder_result = 0
                Next
                counter_for_len = 0

                Dim itter As Double = heightToAdd
                Dim height_individual As Double = 0
                Dim rows_index As Integer = rowStartImage
                ' Rows are labeled with their actual sheet row numbers, starting at the range's
                ' first row, and are spaced by their scaled heights.
                For Each row As Object In xlSheet.Range(rangeOUT).Rows
                    height_individual = row.Height
                    height_individual = (height_individual / height) * imheight
                    g.DrawString("- " & rows_index.ToString() & " -", headingFont, Brushes.Black, New PointF(CSng(widthToAdd / 2), CSng(itter + height_individual / 2)), sf)
                    itter += height_individual
                    rows_index += 1
                Next
            End Using
            im.Dispose()
            Dim rowHeights(rows_count - 1) As Double
            Dim index As Integer = 0
            For Each row As Object In xlSheet.Range(rangeOUT).Rows
                rowHeights(index) = row.RowHeight
                index += 1
            Next

            poller.ClipboardImage = newImage

            ' The finished canvas is written as PNG over any existing file at pathOUT.
            If poller.ImageFound Then
                Using fs As New FileStream(pathOUT, FileMode.Create)
                    poller.ClipboardImage.Save(fs, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End If

            newThreadImg = Nothing
            newImage.Dispose()
            poller.ClipboardImage = Nothing
            poller.WaitTicks = 0
            successCopy = Nothing
            poller.ImageFound = False
            ' The hash is saved only after rendering, so the next call with the same contents
            ' returns early.
            File.WriteAllText(pathOUT & ".txt", newhash)
            newhash = Nothing
            ExcelObj = Nothing
            totImageRange = Nothing
            xlBook = Nothing
            justFileName = Nothing
            xlSheet = Nothing
            sheetIndex = Nothing
            columns_count = Nothing
            rows_count = Nothing
            range_array = Nothing
            counter_for_len = Nothing
            strb = Nothing
            FirstAddress = Nothing
            rowStartImage = Nothing
            ColStartImage = Nothing
            Return """" & pathOUT & """"
        End If
        Finally
        ' Runs on both return and error, so a failure does not leave Excel's alerts suppressed.
        excelMain.DisplayAlerts = True
        End Try
    End Function

    ''' <summary>
    ''' Accepts only "yes" or "no" and returns a quoted message for anything else. The preference is
    ''' stored globally before excelMain is checked. If Excel is not connected yet, the message is
    ''' returned, but the stored value is still applied by the next excel_img_hash call. It returns
    ''' "1" when the preference was applied to excelMain.
    ''' </summary>
    Private Function excel_VISIBLE(ByVal isVisible As String) As String

        initEXCEL()

        If isVisible = "yes" Or isVisible = "no" Then
        Else
            Return """use yes/no as an input"""
        End If
        GlobalVariables.isVisible = isVisible

        If excelMain IsNot Nothing Then
            If GlobalVariables.isVisible = "yes" Then
                If excelMain.Visible = False Then
                    excelMain.Visible = True
                End If
            ElseIf GlobalVariables.isVisible = "no" Then
                If excelMain.Visible = True Then
                    excelMain.Visible = False
                End If
            End If
        Else
            Return """EXCEL process was not started or connected to yet"""
        End If
        Return "1"

    End Function

End Class
