' Handles SMath function calls by exact name and argument count: excel_IN, excel_OUT, excel_IO,
' excel_PNG, excel_EMF, excel_PNGv0, excel_PNGv2, excel_VISIBLE and excel_QUIT. Each branch
' evaluates its arguments against the store, strips quotes, and decodes and resolves paths. It
' then passes fixed or user-given connect/save/quit flags, all plain "yes"/"no" text, to a
' matching helper method and wraps that method's return in the result. After any call that reaches
' the name checks, the shared Excel instance in GlobalVariables.excelMain, if one exists, gets
' DisplayAlerts set back to True. The nested state classes support copying a worksheet range as a
' picture through the clipboard. ClipboardCopyState does the copy and builds a text descriptor of
' margins and row/column labels, ClipboardImageState polls for the resulting image, and
' ExportState carries export fields, each class with a copy constructor.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Hjg.Pngcs
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

Partial Public Class ExcelFunctionPlugin
    Implements IPluginHandleEvaluation, IPluginLowLevelEvaluation

    ''' <summary>
    ''' Add excel_IN excel_OUT excel_IO excel_PNG excel_EMF excel_PNGv0 excel_PNGv2 excel_VISIBLE excel_QUIT functions
    ''' </summary>
    Public Function ExpressionEvaluation(ByVal root As Term, ByVal args As Term()(), ByRef store As Store, ByRef result As Term()) As Boolean Implements IPluginHandleEvaluation.ExpressionEvaluation
        ' A term that is not a function is declined with False before any Excel work, so the
        ' engine can look elsewhere. The branches below also match the argument count, so excel_IN
        ' called with 4 arguments falls through to the final Else and is declined as well.
        If Not root.Type.Equals(TermType.Function) Then
            Return False

            'Excel_IN
        ElseIf root.Type = TermType.Function And root.Text = "excel_IN" And root.ArgsCount = 5 Then


            ' For excel_IN the flags are connect "no" and quit "yes". The save flag is the user's
            ' first argument, unlike the other branches, where save is fixed to "no".
            Dim connect = "no"
            ' Each argument is evaluated against the store and written back into args before it is
            ' turned into text, so variables hold their values rather than their names.
            args(0) = Decision.Preprocessing(args(0), store)
            Dim save = TermsConverter.ToString(args(0))
            ' The save flag only loses its quotes. It is neither decoded nor resolved against
            ' the worksheet, unlike the workbook path below.
            save = save.Replace("""", "")

            Dim quit = "yes"
            args(1) = Decision.Preprocessing(args(1), store)
            Dim excelFile = TermsConverter.ToString(args(1))
            ' The workbook path loses its quotes, is decoded from SMath text, and has every "/"
            ' turned into "\", so "C:/data/a.xlsx" becomes "C:\data\a.xlsx".
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")

            Dim smath_file = store.FileName

            ' A path containing ":\" is kept as absolute. Otherwise, if the worksheet has been
            ' saved to disk, the path is joined to its folder, so worksheet "D:\calc\w.sm" with
            ' "book.xlsx" gives "D:\calc\book.xlsx". For an unsaved worksheet the path stays
            ' relative.
            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(2) = Decision.Preprocessing(args(2), store)
            ' The sheet name is only decoded from SMath text, so names with non-ASCII characters
            ' reach Excel as typed.
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(2)))

            args(3) = Decision.Preprocessing(args(3), store)
            Dim range = TermsConverter.ToString(args(3))
            ' The range address is used as plain text after quote removal, for example "A1:C3".
            range = range.Replace("""", "")

            Dim dataIN As TNumber
            Try
                ' If the input value does not evaluate to a number, the function is reported as
                ' not handled instead of raising an error.
                dataIN = Decision.NumericCalculation(Entry.Create(args(4)), store)
            Catch ex As Exception
                Return False
            End Try

            ' The reply is a single string term holding whatever excel_in returns.
            result = New Term() {New Term(excel_in(connect, save, quit, excelFile, shName, range, dataIN), TermType.String, 0)}
            ' Alerts are turned back on only when a shared Excel instance exists, so no instance
            ' is created here.
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'Excel_OUT
        ElseIf root.Text = "excel_OUT" And root.ArgsCount = 3 Then
            ' excel_OUT uses fixed flags: no connect, no save, quit afterwards.
            Dim connect = "no"
            Dim save = "no"
            Dim quit = "yes"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim range = TermsConverter.ToString(args(2))
            range = range.Replace("""", "")

            Dim result1 As New List(Of Term)
            ' The empty list made above is replaced by the list excel_out returns.
            result1 = excel_out(connect, save, quit, excelFile, shName, range)
            ' The returned terms are evaluated once more against the store, so SMath receives
            ' evaluated values rather than raw terms.
            result = Decision.Preprocessing(result1.ToArray(), store)
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'Excel_IO
        ElseIf root.Text = "excel_IO" And root.ArgsCount = 5 Then
            ' excel_IO differs from excel_IN and excel_OUT by connecting and by neither saving nor
            ' quitting.
            Dim connect = "yes"
            Dim save = "no"
            Dim quit = "no"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim range = TermsConverter.ToString(args(2))
            range = range.Replace("""", "")

            Dim dataIN As TNumber
            Try
                ' As in excel_IN, an input that does not evaluate to a number makes the call count
                ' as not handled.
                dataIN = Decision.NumericCalculation(Entry.Create(args(3)), store)
            Catch ex As Exception
                Return False
            End Try

            args(4) = Decision.Preprocessing(args(4), store)
            ' The second range names where excel_IO reads its output. It is quote-stripped like
            ' the input range.
            Dim rangeOUT = TermsConverter.ToString(args(4))
            rangeOUT = rangeOUT.Replace("""", "")

            Dim result1 As New List(Of Term)
            result1 = excel_IO(connect, save, quit, excelFile, shName, range, dataIN, rangeOUT)
            result = Decision.Preprocessing(result1.ToArray(), store)
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_PNG
        ElseIf root.Text = "excel_PNG" And root.ArgsCount = 5 Then

            ' excel_PNG uses the same flags as excel_OUT: no connect, no save, quit.
            Dim connect = "no"
            Dim save = "no"
            Dim quit = "yes"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim range = TermsConverter.ToString(args(2))
            range = range.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            Dim path1 = TermsConverter.ToString(args(3))
            path1 = TermsConverter.DecodeText(path1.Replace("""", "")).Replace("/", "\")
            ' The image path is resolved like the workbook path, with one difference. When the
            ' path is relative and the worksheet is unsaved, an exception asks the user to save
            ' the worksheet or give a full path.
            If path1.Contains(":\") Then
                path1 = path1
            ElseIf path1.Contains(":/") Then
                path1 = path1
            ElseIf File.Exists(store.FileName) = True Then
                path1 = Path.GetDirectoryName(smath_file) & "\" & path1
            Else
                Throw New Exception("Specify the path to PNG - save SMath workbook? " & path1)
            End If


            args(4) = Decision.Preprocessing(args(4), store)
            Dim image_quality_text = TermsConverter.ToString(args(4))
            image_quality_text = image_quality_text.Replace("""", "")
            ' Convert.ToInt32 turns "90" into 90. Non-numeric text such as "high" throws a
            ' FormatException, which is not caught here.
            Dim image_quality = System.Convert.ToInt32(image_quality_text)

            ' The resolved image path and the integer quality both go to excel_img_new.
            result = New Term() {New Term(excel_img_new(connect, save, quit, excelFile, shName, range, path1, image_quality), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_EMF
        ElseIf root.Text = "excel_EMF" And root.ArgsCount = 4 Then
            ' excel_EMF takes four arguments and uses the same fixed flags as excel_PNG.
            Dim connect = "no"
            Dim save = "no"
            Dim quit = "yes"

            args(0) = Decision.Preprocessing(args(0), store)
            Dim smath_file = store.FileName
            ' In excel_EMF there is no image path argument. A relative workbook path with an
            ' unsaved worksheet stays relative, as in the other functions.
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            ' smath_shname and smath_range play the same roles as shName and range in the other
            ' branches.
            Dim smath_shname = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim smath_range = TermsConverter.ToString(args(2))
            smath_range = smath_range.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            Dim image_quality_text = TermsConverter.ToString(args(3))
            image_quality_text = image_quality_text.Replace("""", "")
            ' The quality text is converted with the same Convert.ToInt32 rule as in excel_PNG.
            Dim image_quality = System.Convert.ToInt32(image_quality_text)

            ' excel_clipboard receives no output path, only the workbook, sheet, range and
            ' quality.
            result = New Term() {New Term(excel_clipboard(connect, save, quit, excelFile, smath_shname, smath_range, image_quality), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_PNGv0
        ElseIf root.Text = "excel_PNGv0" And root.ArgsCount = 4 Then

            ' excel_PNGv0 matches excel_PNG without the quality argument and passes its values to
            ' excel_img.
            Dim connect = "no"
            Dim save = "no"
            Dim quit = "yes"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim range = TermsConverter.ToString(args(2))
            range = range.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            Dim path1 = TermsConverter.ToString(args(3))
            path1 = TermsConverter.DecodeText(path1.Replace("""", "")).Replace("/", "\")
            ' An unsaved worksheet with a relative image path throws, as in excel_PNG.
            If path1.Contains(":\") Then
                path1 = path1
            ElseIf path1.Contains(":/") Then
                path1 = path1
            ElseIf File.Exists(store.FileName) = True Then
                path1 = Path.GetDirectoryName(smath_file) & "\" & path1
            Else
                Throw New Exception("Specify the path to PNG - save SMath workbook? " & path1)
            End If

            result = New Term() {New Term(excel_img(connect, save, quit, excelFile, shName, range, path1), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_PNGv2
        ElseIf root.Text = "excel_PNGv2" And root.ArgsCount = 4 Then

            ' excel_PNGv2 takes the same four arguments as excel_PNGv0 but calls excel_img_hash.
            Dim connect = "no"
            Dim save = "no"
            Dim quit = "yes"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim excelFile = TermsConverter.ToString(args(0))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            args(1) = Decision.Preprocessing(args(1), store)
            Dim shName = TermsConverter.DecodeText(TermsConverter.ToString(args(1)))

            args(2) = Decision.Preprocessing(args(2), store)
            Dim range = TermsConverter.ToString(args(2))
            range = range.Replace("""", "")

            args(3) = Decision.Preprocessing(args(3), store)
            Dim path1 = TermsConverter.ToString(args(3))
            path1 = TermsConverter.DecodeText(path1.Replace("""", "")).Replace("/", "\")
            If path1.Contains(":\") Then
                path1 = path1
            ElseIf path1.Contains(":/") Then
                path1 = path1
            ElseIf File.Exists(store.FileName) = True Then
                path1 = Path.GetDirectoryName(smath_file) & "\" & path1
            Else
                Throw New Exception("Specify the path to PNG - save SMath workbook? " & path1)
            End If

            ' The reply is a single string term holding whatever excel_img_hash returns.
            result = New Term() {New Term(excel_img_hash(connect, save, quit, excelFile, shName, range, path1), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_VISIBLE
        ElseIf root.Type = TermType.Function And root.Text = "excel_VISIBLE" And root.ArgsCount = 1 Then
            ' excel_VISIBLE takes only the quote-stripped flag text, with no workbook path.
            args(0) = Decision.Preprocessing(args(0), store)
            Dim pVisible = TermsConverter.ToString(args(0))
            pVisible = pVisible.Replace("""", "")
            result = New Term() {New Term(excel_VISIBLE(pVisible), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

            'excel_QUIT
        ElseIf root.Type = TermType.Function And root.Text = "excel_QUIT" And root.ArgsCount = 3 Then
            ' excel_QUIT connects and does not save. Its close and quit flags come from the first
            ' two arguments as quote-stripped text.
            Dim connect = "yes"
            Dim save = "no"
            args(0) = Decision.Preprocessing(args(0), store)
            Dim close = TermsConverter.ToString(args(0))
            close = close.Replace("""", "")

            args(1) = Decision.Preprocessing(args(1), store)
            Dim quit = TermsConverter.ToString(args(1))
            quit = quit.Replace("""", "")

            args(2) = Decision.Preprocessing(args(2), store)
            Dim excelFile = TermsConverter.ToString(args(2))
            excelFile = TermsConverter.DecodeText(excelFile.Replace("""", "")).Replace("/", "\")
            Dim smath_file = store.FileName

            If excelFile.Contains(":\") Then
                excelFile = excelFile
            ElseIf excelFile.Contains(":/") Then
                excelFile = excelFile
            ElseIf File.Exists(store.FileName) = True Then
                excelFile = Path.GetDirectoryName(smath_file) & "\" & excelFile
            End If

            ' Argument order to excel_QUIT is connect, save, close, quit, then the resolved
            ' workbook path.
            result = New Term() {New Term(excel_QUIT(connect, save, close, quit, excelFile), TermType.String, 0)}
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return True

        Else
            ' A function whose name or argument count matches no branch still turns alerts back
            ' on, then is declined.
            If GlobalVariables.excelMain IsNot Nothing Then GlobalVariables.excelMain.DisplayAlerts = True
            Return False

        End If

    End Function


#Region "Classes for copy a dynamic viewport"

    ''' <summary>
    ''' Holds the result of polling the clipboard for an image. CapturedImage is set only when an
    ''' image is found, and ImageCaptured tells whether that happened.
    ''' </summary>
    Friend NotInheritable Class ClipboardImageState
        Public CapturedImage As System.Drawing.Image
        Public ImageCaptured As Boolean
        Public Attempts As Integer

        ''' <summary>
        ''' The copy constructor copies each field. The new state shares the same Image object, and
        ''' a Nothing argument leaves the defaults Nothing, False and 0.
        ''' </summary>
        Public Sub New(ByVal other As ClipboardImageState)
            If other IsNot Nothing Then
                CapturedImage = other.CapturedImage
                ImageCaptured = other.ImageCaptured
                Attempts = other.Attempts
            End If
        End Sub

        ''' <summary>
        ''' Windows Forms clipboard access requires an STA thread. Each poll that finds no image
        ''' increments Attempts, and polling stops at an image or once Attempts passes 100.
        ''' </summary>
        Friend Sub CaptureClipboardImage()
            ' Polling has no delay between tries. From Attempts 0 with no image on the clipboard,
            ' the loop ends at Attempts 101, with ImageCaptured False and CapturedImage unchanged.
            ' A state copied with a higher Attempts gets fewer tries.
            Do
            If Clipboard.ContainsImage() Then
                CapturedImage = Clipboard.GetImage()
                ImageCaptured = True
            Else
                Attempts += 1
            End If
            Loop Until ImageCaptured OrElse Attempts > 100
        End Sub
    End Class

    ''' <summary>
    ''' Sheet, RangeAddress, Mode, FontSize, ColumnCount and RowCount are inputs to
    ''' CopyRangeAsPicture. Copied, Attempts and Descriptor are its results, and ColumnOffset serves
    ''' as its column counter.
    ''' </summary>
    Friend NotInheritable Class ClipboardCopyState
        Public Attempts As Integer
        Public Sheet As Excel.Worksheet
        Public RangeAddress As String
        Public Mode As Integer
        Public Copied As Boolean
        Public Descriptor As String
        Public FontSize As Integer
        Public ColumnCount As Integer
        Public RowCount As Integer
        Public ColumnOffset As Integer

        ''' <summary>
        ''' Copies every field, sharing the same Worksheet reference, so a state can be rebuilt
        ''' before the copy runs.
        ''' </summary>
        Public Sub New(ByVal other As ClipboardCopyState)
            If other IsNot Nothing Then
                Attempts = other.Attempts
                Sheet = other.Sheet
                RangeAddress = other.RangeAddress
                Mode = other.Mode
                Copied = other.Copied
                Descriptor = other.Descriptor
                FontSize = other.FontSize
                ColumnCount = other.ColumnCount
                RowCount = other.RowCount
                ColumnOffset = other.ColumnOffset
            End If
        End Sub

        ''' <summary>
        ''' Places a picture of the range on the clipboard, then writes Descriptor. For modes 2 and
        ''' 3 it also computes label positions for column letters and row numbers around the
        ''' picture.
        ''' </summary>
        Friend Sub CopyRangeAsPicture()
            ' Exceptions from Select or CopyPicture are swallowed and the copy is tried again.
            ' Attempts counts every try, and the method throws once 100 tries have failed.
            While Not Copied AndAlso Attempts <= 100
                Attempts += 1
                Try
                    Sheet.Range(RangeAddress).Select()
                    ' Modes 1 and 3 copy with printer appearance, and every other mode with screen
                    ' appearance. Modes 2 and 3 also get the label entries below.
                    If Mode = 1 Or Mode = 3 Then
                        Sheet.Range(RangeAddress).CopyPicture(XlPictureAppearance.xlPrinter, XlCopyPictureFormat.xlPicture)
                    Else
                        Sheet.Range(RangeAddress).CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
                    End If
                    Copied = True
                Catch ex As Exception
                End Try
                If Not Copied AndAlso Attempts = 100 Then
                    Throw New ApplicationException("Unable to copy the selected range")
                End If
            End While

            ' Descriptor is a "|"-separated list of "name#value#value" entries. For modes other
            ' than 2 and 3 it is only "clipboard_EMF|Option#" followed by the mode, for example
            ' "clipboard_EMF|Option#1".
            Descriptor = "clipboard_EMF|Option#" & Mode.ToString()
            If Mode = 2 Or Mode = 3 Then
                Descriptor = Descriptor & "|FontSz#" & FontSize.ToString()
                ' The first cell is the text before ":", so "B2:D5" gives "B2", and a single-cell
                ' address such as "B2" is used whole.
                Dim firstCell As String = Split(RangeAddress, ":")(0)
                Dim firstRow As Integer = Sheet.Range(firstCell).Row
                Dim firstColumn As Integer = Sheet.Range(firstCell).Column
                ' Range width and height in points are rounded by Convert.ToInt32, which rounds
                ' halves to even, so 100.5 gives 100.
                Dim rangeWidth As Integer = Convert.ToInt32(Sheet.Range(RangeAddress).Width)
                Dim rangeHeight As Integer = Convert.ToInt32(Sheet.Range(RangeAddress).Height)
                Descriptor = Descriptor & "|RangeXY#" & rangeWidth.ToString() & "#" & rangeHeight.ToString()
                Dim imageWidth As Integer = rangeWidth
                Dim imageHeight As Integer = rangeHeight
                ' The margins come from the average cell size. For example, width 400
                ' with ColumnCount 10 gives emfX = round(0.75 * 40) = 30, and height 200 with
                ' RowCount 20 gives emfY = 10, so bgdXY is "430#210". A ColumnCount or
                ' RowCount of zero gives an infinite quotient, and Convert.ToInt32 throws
                ' an OverflowException.
                Dim emfX As Integer = Convert.ToInt32(0.75 * (imageWidth / ColumnCount))
                Dim emfY As Integer = Convert.ToInt32(1.0 * (imageHeight / RowCount))
                ' bgdXY is the picture size plus one margin each way, and emfXY records the
                ' margins themselves.
                Descriptor = Descriptor & "|bgdXY#" & (imageWidth + emfX).ToString() & "#" & (imageHeight + emfY).ToString()
                Descriptor = Descriptor & "|emfXY#" & emfX.ToString() & "#" & emfY.ToString()
                ' R\C uses half of each margin as Double division, so emfX 31 writes "15.5". The
                ' decimal separator follows the current culture.
                Descriptor = Descriptor & "|R\C#" & (emfX / 2).ToString() & "#" & (emfY / 2).ToString()

                ' Column labels start after the left margin. Each column's width is scaled by
                ' imageWidth/rangeWidth, which is 1 here, and the label's x is the column's
                ' centre, rounded.
                Dim x As Double = emfX
                ColumnOffset = 0
                Dim columnWidth As Double = 0
                Dim columnNumber As Integer = 0
                For Each column As Object In Sheet.Range(RangeAddress).Columns
                    columnWidth = CDbl(column.Width)
                    columnWidth = columnWidth / rangeWidth * imageWidth
                    columnNumber = ColumnOffset + firstColumn
                    Dim columnName As String = String.Empty
                    Dim remainder As Integer = 0
                    ' Turns a 1-based column number into letters. For 28, remainder 1 gives "B"
                    ' and the number becomes 1, then remainder 0 gives "A", which makes "AB".
                    While columnNumber > 0
                        remainder = (columnNumber - 1) Mod 26
                        columnName = Chr(65 + remainder) & columnName
                        columnNumber = (columnNumber - remainder) \ 26
                    End While
                    ' Each column label entry has the form "|- AB -#x#y", with y set to half the
                    ' top margin so the label sits above the picture.
                    Descriptor = Descriptor & "|- " & columnName & " -#" & Convert.ToInt32(x + columnWidth / 2).ToString() & "#" & (emfY / 2).ToString()
                    x += columnWidth
                    ColumnOffset += 1
                Next

                ' Row labels count up from the first row's number and sit at half the left margin.
                ' ColumnOffset is reset, though the row loop does not use it.
                ColumnOffset = 0
                Dim y As Double = emfY
                Dim rowHeight As Double = 0
                Dim rowNumber As Integer = firstRow
                For Each row As Object In Sheet.Range(RangeAddress).Rows
                    rowHeight = CDbl(row.Height)
                    rowHeight = rowHeight / rangeHeight * imageHeight
                    ' For example, first row 3, height 15 and emfY 10 give y = 10 + 7.5 = 17.5,
                    ' which rounds to even as 18. The entry is "|- 3 -#" followed by emfX/2 and
                    ' "#18".
                    Descriptor = Descriptor & "|- " & rowNumber.ToString() & " -#" & (emfX / 2).ToString() & "#" & Convert.ToInt32(y + rowHeight / 2).ToString()
                    y += rowHeight
                    rowNumber += 1
                Next
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class ExportState
        ''' <summary>
        ''' ExportState is a state class made only of fields. It covers the worksheet, range, mode,
        ''' output path, captured image, sizes, font size and column index, with Copied and Done as
        ''' result flags.
        ''' </summary>
        Public Attempts As Integer
        Public Sheet As Excel.Worksheet
        Public RangeAddress As String
        Public Copied As Boolean
        Public Mode As Integer
        Public OutputPath As String
        Public CapturedImage As System.Drawing.Image
        Public ColumnCount As Integer
        Public RowCount As Integer
        Public FontSize As Integer
        Public ColumnIndex As Integer
        Public Done As Boolean

        ''' <summary>
        ''' Copies each field from another state, sharing the same Worksheet and Image objects. A
        ''' Nothing argument leaves all defaults.
        ''' </summary>
        Public Sub New(ByVal other As ExportState)
            If other IsNot Nothing Then
                Attempts = other.Attempts
                Sheet = other.Sheet
                RangeAddress = other.RangeAddress
                Copied = other.Copied
                Mode = other.Mode
                OutputPath = other.OutputPath
                CapturedImage = other.CapturedImage
                ColumnCount = other.ColumnCount
                RowCount = other.RowCount
                FontSize = other.FontSize
                ColumnIndex = other.ColumnIndex
                Done = other.Done
            End If
        End Sub
    End Class

#End Region

End Class
