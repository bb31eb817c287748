' Reads a rectangular cell range from an Excel workbook and turns it into SMath terms. excel_out
' first gets an Excel instance: the shared GlobalVariables.excelMain, a running Excel process, a
' new instance, or, if any of that fails, the workbook bound from its path. It then finds or opens
' the workbook, records it in GlobalVariables.wb_list and stores the instance back in excelMain
' for later calls. Next it picks the sheet by quoted name or 1-based index, turns every cell into
' a text token and parses the tokens into terms. A range of more than one cell ends with its
' dimensions and a Mat term, so the result becomes a matrix.
Imports SMath.Manager
Imports SMath.Math
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.IO
Imports SMath.Math.Numeric
Imports System.Globalization.CultureInfo



Partial Public Class ExcelFunctionPlugin
    Implements IPluginHandleEvaluation, IPluginLowLevelEvaluation


    ''' <summary>
    ''' Returns the terms of one value for a single cell, or all cell terms followed by the
    ''' dimensions and a Mat term for a larger range; it throws when the file or the sheet cannot be
    ''' found.
    ''' </summary>
    Private Function excel_out(ByVal connect As String, ByVal save As String, ByVal quit As String, ByVal fileName As String, ByVal sheetName As String, ByVal rangeOUT As String) As List(Of Term)

        Dim found As Boolean
        Dim xlApp As Application
        Dim xlWb As Workbook
        Dim fname As String
        Dim xlrange As Range
        Dim xlSh As Worksheet
        Dim col_count As Integer
        Dim row_count As Integer
        Dim counter As Integer


        ' Filled either with Excel's 1-based 2D array or, for a single cell, with the array sized
        ' by the ReDim below.
        Dim values(,) As Object
        Dim term As String
        Dim s() As String
        Dim i As Integer
        initEXCEL()

        xlApp = Nothing
        xlWb = Nothing
        ' Only the file name, not the full path, is compared with the names of open workbooks, so
        ' an open workbook with the same name from another folder counts as a match.
        fname = Path.GetFileName(fileName)

        Try

            If Not GlobalVariables.excelMain Is Nothing Then
                xlApp = GlobalVariables.excelMain
                found = False
                ' Reuses a workbook that is already open instead of opening the file a second
                ' time.
                For Each wb In xlApp.Workbooks
                    If wb.Name = fname Then
                        found = True
                        Exit For
                    End If
                Next

                If found = True Then
                    xlWb = xlApp.Workbooks.Item(fname)
                    If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- connected"

                Else
                    If Not File.Exists(fileName) Then Throw New Exception("File doesn't exist" & fileName)
                    xlWb = xlApp.Workbooks.Open(fileName, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                    If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- opened"
                End If


            ElseIf Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                ' Attaches to the running Excel instance through COM instead of starting a new
                ' one.
                xlApp = CType(GetObject(, "Excel.Application"), Application)
                found = False
                For Each wb In xlApp.Workbooks
                    If wb.Name = fname Then
                        found = True
                        Exit For
                    End If
                Next

                If found = True Then
                    xlWb = xlApp.Workbooks(fname)
                    If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- connected"

                Else
                    If Not File.Exists(fileName) Then Throw New Exception("File doesn't exist" & fileName)
                    xlWb = xlApp.Workbooks.Open(fileName, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                    If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- opened"
                End If

            Else
                If Not File.Exists(fileName) Then Throw New Exception("File doesn't exist" & fileName)
                ' No Excel process is running, so a new instance is started.
                xlApp = New ApplicationClass
                xlWb = xlApp.Workbooks.Open(fileName, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- opened"
            End If

        Catch ex As Exception
            ' Any failure above falls back to binding the file path as a COM moniker, which gives
            ' the workbook and, through Parent, its application.
            If File.Exists(fileName) Then
                xlWb = DirectCast(Marshal.BindToMoniker(fileName), Workbook)
                xlApp = xlWb.Parent
                If Not GlobalVariables.wb_list.Contains("*/\*" & xlWb.Name & "- ") Then GlobalVariables.wb_list = GlobalVariables.wb_list & "*/\*" & xlWb.Name & "- opened"
            Else
                Throw New Exception("File doesn't exist" & fileName)
            End If

        End Try

        ' Stored so that the next call reuses this instance through the first branch.
        GlobalVariables.excelMain = xlApp

        ' Any isVisible value other than "yes" or "no" leaves the application's visibility as it
        ' is, while the workbook's own window is always made visible.
        If GlobalVariables.isVisible = "yes" Then
            If GlobalVariables.excelMain.Visible = False Then GlobalVariables.excelMain.Visible = True
        ElseIf GlobalVariables.isVisible = "no" Then
            If GlobalVariables.excelMain.Visible = True Then GlobalVariables.excelMain.Visible = False
        End If
        xlApp.Windows.Item(xlWb.Name).Visible = True

        If xlWb Is Nothing Then Throw New Exception("File doesn't exist" & fileName)

        xlSh = Nothing
        '''''
        If sheetName.StartsWith("""") And sheetName.EndsWith("""") Then
            For Each sht In xlWb.Worksheets
                If sht.Name.Equals(sheetName.Replace("""", "")) Then
                    xlSh = sht
                    Exit For
                End If
            Next
        Else
            Dim m As Integer

            If Integer.TryParse(sheetName, m) And m > 0 And m <= xlWb.Worksheets.Count Then
                xlSh = xlWb.Worksheets(m)
            End If

        End If
        ' An unknown name or an out-of-range index leaves xlSh empty and raises this exception.
        If xlSh Is Nothing Then Throw New Exception("File doesn't exist" & fileName)
        xlrange = xlSh.Range(rangeOUT, Type.Missing)
        col_count = xlrange.Columns.Count
        row_count = xlrange.Rows.Count
        counter = col_count * row_count
        ' Upper bounds of row_count and col_count make index (1,1) exist for the single-cell case,
        ' because Range.Value returns a plain value for one cell and a 1-based 2D array otherwise.
        ReDim values(row_count, col_count)

        '''''

        If counter > 1 Then
            values = xlrange.Value(Type.Missing)
        Else
            values(1, 1) = xlrange.Value(Type.Missing)
        End If

        term = ""
        ReDim s(counter - 1)
        i = 0
        ' For a single cell the ReDim array has more slots than there are cells, so the i <
        ' counter guard stops after counter tokens; cells are taken row by row.
        For Each v In values
            If i < counter Then
                ' Column and row come from the running index: with col_count = 3 and i = 4, c = 4
                ' - 1*3 = 1 and r = 4 \ 3 = 1, so the cell read is values(2, 2).
                Dim c As Integer = i - Fix(i / col_count) * col_count
                Dim r As Integer = i \ col_count
                ' Empty cells become 0, and so does any value that VB compares as equal to
                ' Nothing, such as zero or an empty string.
                If values(r + 1, c + 1) = Nothing Then
                    s(i) = "0"
                ElseIf values(r + 1, c + 1).GetType() Is GetType(Integer) Then
                    If values(r + 1, c + 1) = -2146826288 Then                                    '"#NULL!" , [Display error code in A1 as #NULL!, value -2146826288]
                        s(i) = """#NULL!"""
                    ElseIf values(r + 1, c + 1) = -2146826246 Then                                    '"#N/A" , [Display error code in A1 as #N/A value -2146826246]
                        s(i) = """#N/A"""
                    ElseIf values(r + 1, c + 1) = -2146826281 Then                                    '"#DIV/0!" , [Display error code in A1 as #DIV/0! value -2146826281]
                        s(i) = """#DIV/0!"""
                    ElseIf values(r + 1, c + 1) = -2146826273 Then                                    '"#VALUE!" , [Display error code in A1 as #VALUE! value -2146826273]
                        s(i) = """#VALUE!"""
                    ElseIf values(r + 1, c + 1) = -2146826265 Then                                    '"#REF!" , [Display error code in A1 as #REF! value -2146826265]
                        s(i) = """#REF!"""
                    ElseIf values(r + 1, c + 1) = -2146826259 Then                                    '"#NAME?" , [Display error code in A1 as #NAME? value -2146826259]
                        s(i) = """#NAME?"""
                    ElseIf values(r + 1, c + 1) = -2146826252 Then                                    '"#NUM!" , [Display error code in A1 as #NUM! value -2146826252]
                        s(i) = """#NUM!"""
                    Else
                        s(i) = """" & values(r + 1, c + 1).ToString() & """" ' without changes because of error values
                    End If

                ElseIf IsNumeric(values(r + 1, c + 1).ToString()) Then
                    term = values(r + 1, c + 1).ToString()

                    ' Numbers keep their text, but scientific notation is rewritten as a power of
                    ' ten, for example "1.5E-05" becomes "1.5*10^-05".
                    term = term.Replace("E-", "*10^-")
                    term = term.Replace("E+", "*10^")
                    s(i) = term
                ElseIf values(r + 1, c + 1).ToString().Contains("*'") Then

                    ' InStr is 1-based, so subtracting 1 gives the length of the text before "*'";
                    ' for "2.5*'m" the prefix "2.5" is numeric, so the whole cell is kept unquoted
                    ' as an expression, with the same exponent rewrite.
                    If IsNumeric(values(r + 1, c + 1).ToString.Substring(0, InStr(values(r + 1, c + 1).ToString, "*'") - 1)) Then
                        term = values(r + 1, c + 1).ToString()
                        term = term.Replace("E-", "*10^-")
                        term = term.Replace("E+", "*10^")


                        s(i) = term
                    Else

                        term = values(r + 1, c + 1).ToString()
                        ' Straight double quotes inside text are replaced with ″ so they cannot
                        ' end the string literal around them, and empty text becomes 0.
                        term = term.Replace("""", "″")
                        If term = "" Then term = "0" Else term = """" & term & """"

                        s(i) = term

                    End If
                Else
                    term = values(r + 1, c + 1).ToString()
                    term = term.Replace("""", "″")
                    If term = "" Then term = "0" Else term = """" & term & """"

                    s(i) = term

                End If
                i += 1
            End If

        Next

        Dim f As New List(Of Term)
        For Each token As String In s
            ' Each token is converted from Excel's decimal separator and a comma argument
            ' separator to the current profile's symbols before it is parsed.
            token = token.CorrectExpressionString(CChar(GlobalVariables.excelMain.DecimalSeparator), GlobalProfile.DecimalSymbolStandard, ","c, GlobalProfile.ArgumentsSeparatorStandard)

            f.AddRange(token.ToTerms)

        Next

        ' i counts the processed cells, so only ranges of two or more cells are wrapped as a
        ' matrix; the Mat term takes the 2 + cells arguments before it, so a 2x3 range gives six
        ' element terms, then 2, 3 and a Mat term with 8 arguments.
        If i > 1 Then
            f.AddRange(row_count.ToString.ToTerms)
            f.AddRange(col_count.ToString.ToTerms)
            f.Add(New Term(Functions.Mat, TermType.Function, 2 + col_count * row_count))

        End If




        ' The workbook is saved only when save is "yes", and it is left open either way.
        If save = "yes" Then xlWb.Save()

        Return f


    End Function


End Class
