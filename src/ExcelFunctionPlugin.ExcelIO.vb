' Writes an SMath scalar or matrix into an Excel worksheet as formulas, then reads back a chosen
' range and returns it as SMath terms. excel_IO first turns each input element into formula text.
' It then finds or opens the workbook through the Excel application stored in
' GlobalVariables.excelMain, or a running or new Excel instance, and selects the sheet. After
' writing the cells it reads the output range and turns each cell back into SMath expression text.
' Each workbook it touches is logged once in the GlobalVariables.wb_list string, tagged
' "connected" or "opened".
Imports SMath.Math.Numeric
Imports SMath.Manager
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports Hjg.Pngcs

Partial Public Class ExcelFunctionPlugin
    Implements IPluginHandleEvaluation
    Implements SMath.Math.IPluginLowLevelEvaluation

    ''' <summary>
    ''' Returns the output cells in row-major order. For more than one cell, the list also ends with
    ''' the row count, the column count and a Mat function term, so the terms evaluate to a matrix.
    ''' The workbook is saved only when save is "yes", and only after the read.
    ''' </summary>
    Private Function excel_IO(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal cellIN As String, ByVal dataIN As TNumber, ByVal rangeOUT As String) As List(Of Term)
        initEXCEL()
        Dim finalArray(,) As Object
        If TypeOf dataIN.obj Is TMatrix Then

            Dim TM As TMatrix = dataIN
            Dim ColumnCount As Integer = TM.unit.GetLength(1)
            Dim RowCount As Integer = TM.unit.GetLength(0)
            ' The write buffer mirrors the input matrix, so its shape sets the size of the block
            ' written to the sheet.
            ReDim finalArray(RowCount - 1, ColumnCount - 1)

            For i As Integer = 0 To RowCount - 1
                For j As Integer = 0 To ColumnCount - 1
                    Dim cellDATA As String = TM.unit(i, j).obj.ToString
                    Dim val As Double
                    ' Numbers become "=" formulas with SMath's decimal symbol swapped for Excel's.
                    ' For example, "2.5" becomes "=2,5" when Excel uses a comma.
                    If Double.TryParse(cellDATA, val) Then
                        finalArray(i, j) = "=" & cellDATA.Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    ElseIf cellDATA.StartsWith("""") Then
                        finalArray(i, j) = cellDATA.Replace("""", "")
                    ElseIf cellDATA.Contains("*'") Then
                        finalArray(i, j) = cellDATA.Replace("""", "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    Else
                        ' Any other value is sent as a formula, with the same quote, brace and
                        ' decimal substitutions as above.
                        finalArray(i, j) = "=" & cellDATA.Replace("""", "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    End If

                Next
            Next
        Else
            ' A scalar follows the same mapping into a 1x1 buffer, but the numeric test here uses
            ' Decimal.TryParse.
            Dim cellDATA As String = dataIN.obj.ToString

            ReDim finalArray(0, 0)
            Dim val As Decimal
            If Decimal.TryParse(cellDATA, val) Then

                finalArray(0, 0) = "=" & cellDATA.Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
            ElseIf cellDATA.StartsWith("""") Then
                finalArray(0, 0) = cellDATA.Replace("""", "")

            ElseIf cellDATA.Contains("*'") Then
                finalArray(0, 0) = cellDATA.Replace("""", "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)

            Else
                finalArray(0, 0) = "=" & cellDATA.Replace("""", "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
            End If

        End If


        Dim appExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim EX_WB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim check As Boolean
        ' Open workbooks are matched by file name alone, not by full path.
        Dim b_name As String = Path.GetFileName(fileName)

        Dim obj As Object

        ' Excel is obtained from the stored application, from a running Excel process, or from a
        ' new instance. If any of these throws, the Catch block binds to the file instead.
        Try
            If GlobalVariables.excelMain IsNot Nothing Then
                appExcel = GlobalVariables.excelMain
                ' When a workbook with the same name is already open, it is reused and tagged
                ' "connected". Otherwise it is opened from disk and tagged "opened".
                For Each obj In appExcel.Workbooks
                    If obj.Name = b_name Then
                        check = True
                        Exit For
                    End If
                Next

                If check = True Then
                    EX_WB = appExcel.Workbooks(b_name)
                    If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                        GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- connected"
                    End If
                Else
                    If File.Exists(fileName) = False Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    EX_WB = appExcel.Workbooks.Open(fileName)
                    If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                        GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- opened"
                    End If
                End If

            Else
                If Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                    ' GetObject with a class name and no path attaches to the Excel instance that
                    ' is already running.
                    appExcel = GetObject(Nothing, "Excel.Application")

                    For Each obj In appExcel.Workbooks
                        If obj.Name = b_name Then
                            check = True
                            Exit For
                        End If
                    Next

                    If check = True Then
                        EX_WB = appExcel.Workbooks(b_name)
                        If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                            GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- connected"
                        End If
                    Else
                        If File.Exists(fileName) = False Then
                            Throw New Exception("File doesn't exist" & fileName)
                        End If
                        EX_WB = appExcel.Workbooks.Open(fileName)
                        If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                            GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- opened"
                        End If
                    End If
                Else
                    If File.Exists(fileName) = False Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    appExcel = New Microsoft.Office.Interop.Excel.Application
                    EX_WB = appExcel.Workbooks.Open(fileName)
                    If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                        GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- opened"
                    End If
                End If
            End If

        Catch ex As Exception
            If File.Exists(fileName) = False Then
                Throw New Exception("File doesn't exist" & fileName)
            End If
            ' Binding a moniker to the file path returns its workbook, and the workbook's Parent
            ' supplies the application.
            EX_WB = Marshal.BindToMoniker(fileName)
            appExcel = EX_WB.Parent
            If GlobalVariables.wb_list.Contains("*/\*" & EX_WB.Name & "- ") = False Then
                GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & EX_WB.Name & "- opened"
            End If
        End Try

        ' Storing the application lets later calls reuse it through the first branch.
        GlobalVariables.excelMain = appExcel

        ' Only "yes" and "no" change the application's visibility. Any other value leaves it as it
        ' is.
        If GlobalVariables.isVisible = "yes" Then
            If GlobalVariables.excelMain.Visible = False Then
                GlobalVariables.excelMain.Visible = True
            End If
        ElseIf GlobalVariables.isVisible = "no" Then
            If GlobalVariables.excelMain.Visible = True Then
                GlobalVariables.excelMain.Visible = False
            End If
        End If

        ' The workbook's own window is made visible even when the application is hidden.
        appExcel.Windows(EX_WB.Name).Visible = True
        If EX_WB Is Nothing Then
            Throw New Exception("File doesn't exist" & fileName)
        End If
        Dim EX_WS As Worksheet = Nothing
        Dim sheetIndex As Integer

        ' A quoted name is matched exactly once the quotes are stripped. Otherwise the text must
        ' be a 1-based index within Worksheets.Count. For example, "2" picks the second sheet.
        If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
            For Each EX_WS_temp In EX_WB.Worksheets
                If EX_WS_temp.Name.Equals(sheetName.Replace("""", "")) Then
                    EX_WS = EX_WS_temp
                    Exit For
                End If

            Next
        ElseIf Integer.TryParse(sheetName, sheetIndex) And sheetIndex > 0 And sheetIndex <= EX_WB.Worksheets.Count Then
            EX_WS = EX_WB.Worksheets.Item(sheetIndex)
        End If

        ' An unmatched name or an out-of-range index stops the call here.
        If EX_WS Is Nothing Then
            Throw New Exception("File doesn't exist" & fileName)
        End If

        ' cellIN is the top-left corner of the write. For example, a 2x3 matrix written at "B2"
        ' fills B2:D3 in one assignment.
        EX_WS.Range(cellIN).Resize(finalArray.GetLength(0), finalArray.GetLength(1)).Formula = finalArray

        Dim rgOUT As Microsoft.Office.Interop.Excel.Range = EX_WS.Range(rangeOUT)

        Dim rgout_columns_count As Integer = rgOUT.Columns.Count
        Dim rgout_rows_count As Integer = rgOUT.Rows.Count
        Dim terms_Counter As Integer = rgout_columns_count * rgout_rows_count
        ' Value on a multi-cell range returns a 1-based 2D array that replaces this one. A single
        ' cell returns a scalar, which is placed at (1,1) so the same indexing works.
        Dim read_data(rgout_rows_count, rgout_columns_count) As Object
        If terms_Counter > 1 Then
            read_data = rgOUT.Value
        Else
            read_data(1, 1) = rgOUT.Value
        End If
        Dim term_obj As String = ""
        Dim d_out() As String = New String(terms_Counter - 1) {}
        Dim counter_out As Integer = 0
        ' The loop only drives the count; the cell is located from counter_out. The guard matters
        ' for the single-cell case, where the preallocated array holds four elements but only one
        ' cell is read.
        For Each result As Object In read_data
            If counter_out < terms_Counter Then
                ' These are the row-major column k and row i. For example, with 3 columns, counter
                ' 4 gives i=1 and k=1, which is cell (2,2).
                Dim k As Integer = CInt(counter_out - Fix(counter_out / rgout_columns_count) * rgout_columns_count)
                Dim i As Integer = counter_out \ rgout_columns_count
                ' An empty cell is returned as 0.
                If read_data(i + 1, k + 1) = Nothing Then
                    d_out(counter_out) = "0"
                ElseIf read_data(i + 1, k + 1).GetType Is GetType(Int32) Then
                    ' These Int32 codes are turned into quoted Excel error texts. Any other Int32
                    ' value is returned as a quoted string.
                    If read_data(i + 1, k + 1) = -2146826288 Then
                        d_out(counter_out) = """#NULL!"""
                    ElseIf read_data(i + 1, k + 1) = -2146826246 Then
                        d_out(counter_out) = """#N/A"""
                    ElseIf read_data(i + 1, k + 1) = -2146826281 Then
                        d_out(counter_out) = """#DIV/0!"""
                    ElseIf read_data(i + 1, k + 1) = -2146826273 Then
                        d_out(counter_out) = """#VALUE!"""
                    ElseIf read_data(i + 1, k + 1) = -2146826265 Then
                        d_out(counter_out) = """#REF!"""
                    ElseIf read_data(i + 1, k + 1) = -2146826259 Then
                        d_out(counter_out) = """#NAME?"""
                    ElseIf read_data(i + 1, k + 1) = -2146826252 Then
                        d_out(counter_out) = """#NUM!"""
                    Else
                        d_out(counter_out) = """"c & read_data(i + 1, k + 1).ToString() & """"c
                    End If
                ElseIf IsNumeric(read_data(i + 1, k + 1).ToString) Then

                    term_obj = read_data(i + 1, k + 1).ToString


                    ' Exponent notation is rewritten in SMath form, so "1.5E-05" becomes
                    ' "1.5*10^-05".
                    term_obj = term_obj.Replace("E-", "*10^-")
                    term_obj = term_obj.Replace("E+", "*10^")

                    d_out(counter_out) = term_obj
                ElseIf read_data(i + 1, k + 1).ToString.Contains("*'") Then
                    ' InStr is 1-based, so the Substring takes the text before the first "*'". If
                    ' that prefix is numeric, the value is kept as an expression.
                    If IsNumeric(read_data(i + 1, k + 1).ToString.Substring(0, InStr(read_data(i + 1, k + 1).ToString, "*'") - 1)) Then
                        term_obj = read_data(i + 1, k + 1).ToString

                        term_obj = term_obj.Replace("E-", "*10^-")
                        term_obj = term_obj.Replace("E+", "*10^")

                        d_out(counter_out) = term_obj
                    Else
                        term_obj = read_data(i + 1, k + 1).ToString
                        ' Embedded double quotes become ″ so they cannot end the surrounding SMath
                        ' string. Empty text becomes 0.
                        term_obj = term_obj.Replace("""", "″")
                        If term_obj = "" Then
                            term_obj = "0"
                        Else
                            term_obj = """" & term_obj & """"
                        End If

                        d_out(counter_out) = term_obj
                    End If

                Else
                    term_obj = read_data(i + 1, k + 1).ToString
                    ' Every other value becomes a quoted SMath string, following the same quote
                    ' and empty-text rules.
                    term_obj = term_obj.Replace("""", "″")
                    If term_obj = "" Then
                        term_obj = "0"
                    Else
                        term_obj = """" & term_obj & """"
                    End If

                    d_out(counter_out) = term_obj
                End If
                counter_out += 1
            End If

        Next

        Dim listRetT As New List(Of Term)

        For Each str As String In d_out
            ' Excel's decimal separator and the comma argument separator are converted to SMath's
            ' standard symbols before parsing into terms.
            str = Converter.CorrectExpressionString(str, CChar(GlobalVariables.excelMain.DecimalSeparator), GlobalProfile.DecimalSymbolStandard, ","c, GlobalProfile.ArgumentsSeparatorStandard)
            listRetT.AddRange(TermsConverter.ToTerms(str))

        Next

        ' The Mat term takes the elements plus the two counts as arguments. For a 2x2 range that
        ' is 2 + 4 = 6 arguments.
        If counter_out > 1 Then
            listRetT.AddRange(TermsConverter.ToTerms(rgout_rows_count.ToString))
            listRetT.AddRange(TermsConverter.ToTerms(rgout_columns_count.ToString))
            listRetT.Add(New Term(SMath.Manager.Functions.Mat, TermType.Function, 2 + (rgout_columns_count * rgout_rows_count)))

        End If

        ' Saving happens after the read, so the saved file includes the values just written.
        If save = "yes" Then
            EX_WB.Save()
        End If

        Return listRetT

    End Function

End Class
