Imports System.Drawing.Imaging
Imports SMath.Math
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class ExcelFunctionPlugin
    Implements SMath.Manager.IPluginHandleEvaluation, SMath.Math.IPluginLowLevelEvaluation

#Region "noThreadImage"
    ''' <summary>
    ''' Attaches to or opens the workbook, copies rangeOUT as a bitmap, saves it as a PNG at pathOUT
    ''' and returns pathOUT wrapped in double quotes.
    ''' </summary>
    Private Function excel_img(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String, ByVal pathOUT As String) As String

        ' imageState is the object shared with the capture thread started below; after that thread
        ' ends, this method reads its Attempts, ImageCaptured and CapturedImage to decide whether
        ' to throw or write the PNG.
        Dim imageState As New ClipboardImageState(Nothing)
        initEXCEL()
        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Only the file name part is kept for matching open workbooks, so "folder\Book1.xlsx" is
        ' looked up as "Book1.xlsx".
        Dim wb_name As String = IO.Path.GetFileName(fileName)
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim sheetIndex As Integer
        Dim success As Boolean
        Dim thdget_img As Thread

        Try
            ' Attach order: the cached excelMain first, then a running Excel instance, then a new
            ' instance; any exception falls to the moniker bind in the Catch.
            If Not excelMain Is Nothing Then
                excelApp = excelMain
                Dim IsFound As Boolean = False
                ' wb_tmp is typed Object, so its Name is resolved late at run time.
                Dim wb_tmp As Object
                ' Workbooks are matched by file name only, so an open workbook with the same name
                ' from another folder is used instead of fileName.
                For Each wb_tmp In excelApp.Workbooks
                    ' The loop stops at the first workbook whose name matches. When none match,
                    ' IsFound stays False and the file is opened from disk.
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    ' Workbooks is indexed here by the name found above, not by a number.
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else
                    ' The file on disk is checked only when the book is not already open, so an
                    ' open book is used even if fileName is missing from disk.
                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else
                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If

                End If

            ElseIf (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                ' GetObject with only a class name attaches to an Excel instance that is already
                ' running instead of starting a new one.
                excelApp = GetObject(Class:="Excel.Application")
                Dim IsFound As Boolean = False
                Dim wb_tmp As Object
                For Each wb_tmp In excelApp.Workbooks
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else

                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else


                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If

                End If
            Else
                ' This branch runs only when no process named Excel is found, so the file must
                ' exist before a new instance is started.
                If Not (IO.File.Exists(fileName)) Then
                    Throw New Exception("File doesn't exist" + fileName)
                Else

                    ' An Excel instance started through automation is hidden by default. The
                    ' window and isVisible settings below decide what the user sees.
                    excelApp = New Microsoft.Office.Interop.Excel.Application
                    workBk = excelApp.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                    End If
                End If

            End If
        Catch ex As Exception
            ' The workbook is bound through its file moniker, and its Parent gives the Excel
            ' application that holds it.
            If Not (IO.File.Exists(fileName)) Then

                ' The moniker fallback also needs the file on disk, because the bind is made from
                ' the path.
                Throw New Exception("File doesn't exist" + fileName)
            Else


                workBk = Marshal.BindToMoniker(fileName)
                ' A workbook's Parent is its Application, so this recovers the Excel instance that
                ' holds the bound book.
                excelApp = workBk.Parent
                If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                    wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                End If
            End If
        End Try

        ' The instance is cached so later calls reuse it instead of looking again.
        excelMain = excelApp

        '============================================================EXCEL

        workBk.Activate()
        ' The window is looked up by the workbook name, and it is made visible whatever value
        ' isVisible has.
        excelApp.Windows(workBk.Name).Visible = True

        ' Only "yes" or "no" change visibility; any other value leaves it as it is.
        If isVisible = "yes" AndAlso Not excelMain.Visible Then
            ' The flag is written only when it differs from the current state, so Excel is not
            ' toggled without need.
            excelMain.Visible = True
        ElseIf isVisible = "no" AndAlso excelMain.Visible Then
            excelMain.Visible = False
        End If

        ' Alerts are off so Excel dialogs do not block the automation; they are turned back on
        ' before returning.
        excelApp.DisplayAlerts = False
        Try
        ' workBk is set on every path through the attach code above, so this branch throws only if
        ' one of those calls returned Nothing.
        If workBk Is Nothing Then
            Throw New Exception("File doesn't exist" + fileName)
        Else
            ' The reset makes sure a failed name or index lookup leaves workSheet as Nothing for
            ' the check below.
            workSheet = Nothing

            ' A quoted name selects the sheet whose name equals the text with every quote removed,
            ' case-sensitive. Otherwise a 1-based index from 1 to Worksheets.Count is used.
            If ((sheetName.StartsWith(Chr(34))) And (sheetName.EndsWith(Chr(34)))) Then
                ' Only the Worksheets collection is searched, so chart sheets cannot be chosen by
                ' name or by index.
                For Each sheetObj As Object In workBk.Worksheets
                    If sheetObj.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        workSheet = sheetObj
                        Exit For
                    End If
                Next
            ElseIf ((Int32.TryParse(sheetName, sheetIndex)) And (sheetIndex > 0) And (sheetIndex <= workBk.Worksheets.Count)) Then
                ' The And operators do not short-circuit, so Worksheets.Count is read even when
                ' parsing fails. A failed parse leaves sheetIndex at 0, which fails the range
                ' test. For example, "2" selects the second worksheet, while "0" or "abc" leaves
                ' workSheet as Nothing.
                workSheet = workBk.Worksheets.Item(sheetIndex)
            End If
            ' A missing sheet reports the same "File doesn't exist" message.
            If workSheet Is Nothing Then
                Throw New Exception("File doesn't exist" + fileName)
            Else

                Dim selectedRange As Microsoft.Office.Interop.Excel.Range = workSheet.Range(rangeOUT)
                ' The attempt counter and success flag are reset here because the copy loop below
                ' depends on both.
                imageState.Attempts = 0
                success = False

                workSheet.Activate()
                ' CopyPicture can throw while Excel is busy. Each failure adds one attempt, and
                ' reaching 100 failures throws.
                While Not success AndAlso imageState.Attempts <= 100
                    Try
                        ' The range is selected before CopyPicture on every attempt, so each retry
                        ' starts from the same selection.
                        workSheet.Range(rangeOUT).Select()
                        ' Screen appearance with bitmap format puts a bitmap on the clipboard for
                        ' the capture thread.
                        workSheet.Range(rangeOUT).CopyPicture(Appearance:=Microsoft.Office.Interop.Excel.XlPictureAppearance.xlScreen, Format:=Microsoft.Office.Interop.Excel.XlCopyPictureFormat.xlBitmap)
                        ' success is set only when CopyPicture returns without throwing, and this
                        ' ends the loop.
                        success = True
                    Catch ex As Exception
                        ' Each exception from Select or CopyPicture counts as one failed attempt.
                        ' The exception itself is discarded.
                        imageState.Attempts = imageState.Attempts + 1
                    End Try
                    ' This check runs after every pass, so the method throws right after the 100th
                    ' failure and never makes a 101st attempt.
                    If imageState.Attempts = 100 Then
                        Throw New ApplicationException("Unable to copy the selected range")
                    End If
                End While

                ' The state is cleared before the capture thread starts, so any image, count or
                ' flag read after Join comes only from that thread.
                imageState.CapturedImage = Nothing

                imageState.Attempts = 0
                imageState.ImageCaptured = False
                ' Clipboard access needs an STA thread, so the capture runs on its own STA thread.
                thdget_img = New Thread(AddressOf imageState.CaptureClipboardImage)
                thdget_img.SetApartmentState(ApartmentState.STA)
                ' Start returns immediately. The calling thread then waits in the loop below.
                thdget_img.Start()
                While Not imageState.ImageCaptured AndAlso imageState.Attempts <= 100
                    ' Join blocks until the capture thread has ended, and the loop condition is
                    ' then tested again with the values that thread left.
                    thdget_img.Join()
                End While
                ' Throws when the capture left Attempts at 100 or more.
                If imageState.Attempts >= 100 Then
                    ' This also happens after the copy succeeded, if the capture thread itself
                    ' counted 100 or more attempts.
                    Throw New ApplicationException("Unable to obtain the image")
                End If

                ' When ImageCaptured is False no file is written, but pathOUT is still returned
                ' below.
                If imageState.ImageCaptured Then
                    ' Create truncates an existing file, so no old bytes remain after the PNG.
                    Using strm As New System.IO.FileStream(pathOUT, System.IO.FileMode.Create)
                        ' The image is always encoded as PNG, whatever extension pathOUT has.
                        imageState.CapturedImage.Save(strm, ImageFormat.Png)
                    End Using
                End If

            End If

        End If
        Finally
        ' Alerts are restored even when an exception leaves the Try. excelApp is still set at this
        ' point because it is cleared only after the Finally.
        excelApp.DisplayAlerts = True
        End Try
        ' These resets run only after a normal exit. They drop the local COM references and clear
        ' the shared state object.
        thdget_img = Nothing
        imageState.CapturedImage = Nothing
        imageState.Attempts = 0
        success = False
        imageState.ImageCaptured = False
        excelApp = Nothing
        workBk = Nothing
        wb_name = Nothing
        workSheet = Nothing
        sheetIndex = 0
        ' The quotes make the worksheet receive the path as a string.
        Return String.Concat(Chr(34), pathOUT, Chr(34))
    End Function

#End Region

#Region "noThreadClipboard"
    ''' <summary>
    ''' Copies a range to the clipboard on an STA thread and returns the quoted Descriptor.
    ''' RenderOption carries both the mode and the font size.
    ''' </summary>
    Private Function excel_clipboard(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String, ByVal RenderOption As Integer) As String
        ' copyState carries the range address, the decoded mode and font size, and the sheet to
        ' the copy thread. Its Descriptor becomes this method's result.
        Dim copyState As New ClipboardCopyState(Nothing)
        copyState.RangeAddress = rangeOUT
        copyState.Mode = RenderOption
        ' 11 is the font size kept when RenderOption is a plain mode from 0 to 3.
        copyState.FontSize = 11
        ' RenderOption 0 to 3 keeps that mode with font 11. 12 gives mode 2 and font 12. 312 gives
        ' mode 3 and font 12. Exactly 303 matches neither branch and stays mode 303 with font 11.
        If ((copyState.Mode > 3) And (copyState.Mode < 303)) Then
            copyState.FontSize = copyState.Mode
            copyState.Mode = 2
        ElseIf (copyState.Mode > 303) Then
            copyState.FontSize = copyState.Mode - 300
            copyState.Mode = 3
        End If
        ' This is the result unless the copy thread sets another Descriptor.
        copyState.Descriptor = "clipboard_NONE"
        ' initEXCEL runs before excelMain is tested, so the attach sequence below sees whatever
        ' state it leaves.
        initEXCEL()

        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wb_name As String = IO.Path.GetFileName(fileName)
        Dim sheetIndex As Integer
        Dim excelCells As Microsoft.Office.Interop.Excel.Range
        Try
            ' The attach sequence is the same as in excel_img: cached instance, then a running
            ' Excel process, then a new instance, with a moniker bind in the Catch.
            If Not excelMain Is Nothing Then
                excelApp = excelMain
                Dim IsFound As Boolean = False
                Dim wb_tmp As Object
                For Each wb_tmp In excelApp.Workbooks
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else
                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else
                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If

                End If

            ElseIf (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                excelApp = GetObject(Class:="Excel.Application")
                Dim IsFound As Boolean = False
                Dim wb_tmp As Object
                For Each wb_tmp In excelApp.Workbooks
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else


                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else
                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If
                End If
            Else

                If Not (IO.File.Exists(fileName)) Then
                    Throw New Exception("File doesn't exist" + fileName)
                Else

                    excelApp = New Microsoft.Office.Interop.Excel.Application
                    workBk = excelApp.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                    End If
                End If


            End If
        Catch ex As Exception

            If Not (IO.File.Exists(fileName)) Then

                Throw New Exception("File doesn't exist" + fileName)
            Else


                workBk = Marshal.BindToMoniker(fileName)
                excelApp = workBk.Parent
                If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                    wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                End If
            End If

        End Try

        ' Caching the instance here means the next call takes the first branch and skips the
        ' process search.
        excelMain = excelApp

        '============================================================EXCEL

        workBk.Activate()
        ' The window is made visible before the copy, and isVisible then decides whether the
        ' application itself is shown.
        excelApp.Windows(workBk.Name).Visible = True

        If isVisible = "yes" AndAlso Not excelMain.Visible Then
            excelMain.Visible = True
        ElseIf isVisible = "no" AndAlso excelMain.Visible Then
            excelMain.Visible = False
        End If

        excelApp.DisplayAlerts = False
        Try
        If workBk Is Nothing Then
            Throw New Exception("File doesn't exist" + fileName)
        Else
            copyState.Sheet = Nothing

            ' Sheet lookup follows the same rules as excel_img, but the result goes into
            ' copyState.Sheet so it travels with the state object.
            If ((sheetName.StartsWith(Chr(34))) And (sheetName.EndsWith(Chr(34)))) Then
                For Each sheetObj As Object In workBk.Worksheets
                    If sheetObj.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        copyState.Sheet = sheetObj
                        Exit For
                    End If
                Next
            ElseIf ((Int32.TryParse(sheetName, sheetIndex)) And (sheetIndex > 0) And (sheetIndex <= workBk.Worksheets.Count)) Then
                copyState.Sheet = workBk.Worksheets.Item(sheetIndex)
            End If
            ' A sheet that is missing or out of range gives the same "File doesn't exist" error as
            ' a missing file.
            If copyState.Sheet Is Nothing Then
                Throw New Exception("File doesn't exist" + fileName)
            Else
                ' The Range is resolved on this thread, and the counts read from it are stored on
                ' copyState before the copy thread starts.
                excelCells = copyState.Sheet.Range(copyState.RangeAddress)
                copyState.Sheet.Activate()

                ' These are the range size in cells; "B2:D5" gives 3 columns and 4 rows.
                copyState.ColumnCount = excelCells.Columns.Count
                copyState.RowCount = excelCells.Rows.Count
                ' The offset, attempt count and copied flag are reset so that state left from an
                ' earlier call does not carry over.
                copyState.ColumnOffset = 0
                copyState.Attempts = 0
                copyState.Copied = False
                ' Clipboard work needs STA. Join blocks until the copy thread ends, with no
                ' timeout.
                Dim thdget_clp = New Thread(AddressOf copyState.CopyRangeAsPicture)
                thdget_clp.SetApartmentState(ApartmentState.STA)
                thdget_clp.Start()
                ' Because Join has no timeout, this call waits for as long as the copy thread
                ' runs.
                thdget_clp.Join()


                ' The counters are cleared only when the copy thread ends without an exception
                ' escaping to this point.
                copyState.ColumnOffset = 0
                copyState.ColumnCount = 0
                copyState.RowCount = 0
                copyState.Copied = False
                excelApp = Nothing
                excelCells = Nothing
                workBk = Nothing
                wb_name = Nothing
                copyState.Sheet = Nothing
                sheetIndex = 0
            End If
        End If
        Finally
        ' excelApp was cleared inside the Try, so alerts are restored through excelMain, which
        ' still holds the same instance from the assignment above.
        excelMain.DisplayAlerts = True
        End Try


        ' The Descriptor is wrapped in quotes, so the caller gets "clipboard_NONE" unless the copy
        ' thread set something else.
        Return String.Concat(Chr(34), copyState.Descriptor, Chr(34))
    End Function

#End Region

#Region "noThreadPNG"
    ''' <summary>
    ''' Renders a range to a PNG at pathOUT on an STA thread and returns pathOUT in quotes.
    ''' RenderOption carries both the mode and the font size, as in excel_clipboard.
    ''' </summary>
    Private Function excel_img_new(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String, ByVal pathOUT As String, ByVal RenderOption As Integer) As String
        ' exportState plays the same role as copyState in excel_clipboard, and it also carries the
        ' output path for the render thread.
        Dim exportState As New ExportState(Nothing)
        exportState.RangeAddress = rangeOUT
        exportState.OutputPath = pathOUT
        exportState.Mode = RenderOption
        ' When RenderOption is a plain mode from 0 to 3, the font size stays at 11.
        exportState.FontSize = 11
        ' RenderOption is decoded in the same way as in excel_clipboard. For example, 14 gives
        ' mode 2 with font 14, 310 gives mode 3 with font 10, and 303 is left unchanged.
        If ((exportState.Mode > 3) And (exportState.Mode < 303)) Then
            exportState.FontSize = exportState.Mode
            exportState.Mode = 2
        ElseIf (exportState.Mode > 303) Then
            exportState.FontSize = exportState.Mode - 300
            exportState.Mode = 3
        End If
        ' The attach sequence that follows matches excel_img and excel_clipboard, and wb_list is
        ' updated in the same way.
        initEXCEL()

        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim workBk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wb_name As String = IO.Path.GetFileName(fileName)
        Dim sheetIndex As Integer
        Dim excelCells As Microsoft.Office.Interop.Excel.Range
        Try
            If Not excelMain Is Nothing Then
                excelApp = excelMain
                Dim IsFound As Boolean = False
                Dim wb_tmp As Object
                For Each wb_tmp In excelApp.Workbooks
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else
                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else
                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If

                End If

            ElseIf (System.Diagnostics.Process.GetProcessesByName("Excel").GetLength(0) > 0) Then
                excelApp = GetObject(Class:="Excel.Application")
                Dim IsFound As Boolean = False
                Dim wb_tmp As Object
                For Each wb_tmp In excelApp.Workbooks
                    If wb_tmp.Name = wb_name Then
                        IsFound = True
                        Exit For
                    End If

                Next

                If IsFound Then
                    workBk = excelApp.Workbooks(wb_name)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- connected"
                    End If
                Else


                    If Not (IO.File.Exists(fileName)) Then
                        Throw New Exception("File doesn't exist" + fileName)
                    Else
                        workBk = excelApp.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                            wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                        End If
                    End If
                End If
            Else

                If Not (IO.File.Exists(fileName)) Then
                    Throw New Exception("File doesn't exist" + fileName)
                Else

                    excelApp = New Microsoft.Office.Interop.Excel.Application
                    workBk = excelApp.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                        wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                    End If
                End If


            End If
        Catch ex As Exception

            If Not (IO.File.Exists(fileName)) Then

                Throw New Exception("File doesn't exist" + fileName)
            Else


                workBk = Marshal.BindToMoniker(fileName)
                excelApp = workBk.Parent
                If Not wb_list.Contains("*/\*" + workBk.Name + "- ") Then
                    wb_list = wb_list + "*/\*" + workBk.Name + "- opened"
                End If
            End If

        End Try

        excelMain = excelApp

        '============================================================EXCEL

        workBk.Activate()
        ' Showing the workbook window before rendering matches the other range functions in this
        ' class.
        excelApp.Windows(workBk.Name).Visible = True

        If isVisible = "yes" AndAlso Not excelMain.Visible Then
            excelMain.Visible = True
        ElseIf isVisible = "no" AndAlso excelMain.Visible Then
            excelMain.Visible = False
        End If

        excelApp.DisplayAlerts = False
        Try
        If workBk Is Nothing Then
            Throw New Exception("File doesn't exist" + fileName)
        Else
            exportState.Sheet = Nothing

            If ((sheetName.StartsWith(Chr(34))) And (sheetName.EndsWith(Chr(34)))) Then
                For Each sheetObj As Object In workBk.Worksheets
                    If sheetObj.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                        exportState.Sheet = sheetObj
                        Exit For
                    End If
                Next
            ElseIf ((Int32.TryParse(sheetName, sheetIndex)) And (sheetIndex > 0) And (sheetIndex <= workBk.Worksheets.Count)) Then
                exportState.Sheet = workBk.Worksheets.Item(sheetIndex)
            End If
            If exportState.Sheet Is Nothing Then
                Throw New Exception("File doesn't exist" + fileName)
            Else
                ' The Range is taken from the stored address on the chosen sheet, and its column
                ' and row counts are then copied into exportState.
                excelCells = exportState.Sheet.Range(exportState.RangeAddress)
                exportState.Sheet.Activate()

                exportState.ColumnCount = excelCells.Columns.Count
                exportState.RowCount = excelCells.Rows.Count
                exportState.ColumnIndex = 0
                exportState.Attempts = 0
                exportState.Copied = False
                ' Done and Copied start as False, so their values after Join reflect only this
                ' render.
                exportState.Done = False
                ' An error on the render thread is thrown again here, so the caller gets it.
                Dim renderError As Exception = Nothing
                ' The lambda catches any exception from RenderRange so that it does not go
                ' unhandled on the worker thread, and it stores the exception in the captured
                ' renderError variable.
                Dim thdget_png = New Thread(Sub()
                                                Try
                                                    exportState.RenderRange()
                                                Catch ex As Exception
                                                    renderError = ex
                                                End Try
                                            End Sub)
                ' The render thread is set to STA before Start, because apartment state cannot be
                ' changed once the thread is running.
                thdget_png.SetApartmentState(ApartmentState.STA)
                thdget_png.Start()
                ' Join makes sure the render has finished and any renderError write is visible
                ' before the check below.
                thdget_png.Join()
                ' The stored exception is thrown on the calling thread, and the Finally then turns
                ' alerts back on.
                If renderError IsNot Nothing Then Throw renderError
            End If
        End If
        Finally
        ' excelApp is never cleared in this method, so it still refers to the instance here.
        excelApp.DisplayAlerts = True
        End Try

        ' pathOUT is returned in quotes once the render thread has ended without an error.
        Return String.Concat(Chr(34), pathOUT, Chr(34))
    End Function

#End Region
End Class
