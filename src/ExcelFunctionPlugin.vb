Imports Microsoft.Office
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports SMath.Math
Imports Hjg.Pngcs
Imports Hjg.Pngcs.Chunks
Imports Hjg.Pngcs.zlib

Partial Public Class ExcelFunctionPlugin : Implements IPluginHandleEvaluation, IPluginLowLevelEvaluation

    ''' <summary>
    ''' Nothing is prepared here because the Excel application is obtained lazily by initEXCEL on
    ''' the first call that needs it.
    ''' </summary>
    Public Sub Initialize() Implements IPluginHandleEvaluation.Initialize

    End Sub

    ''' <summary>
    ''' Returns the names and help strings SMath shows for each function; only excel_IO also
    ''' declares its argument kinds, with the fourth argument declared as a Matrix.
    ''' </summary>
    Function GetTermsHandled(ByVal sessionProfile As SessionProfile) As TermInfo() Implements IPluginHandleEvaluation.GetTermsHandled
        Return New TermInfo() { _
            New TermInfo("excel_IN", TermType.Function, "excel_IN(save? (yes/no) as string, filename, sheetname, Starting Input Cell e.i. A1, Input Value or Matrix)"), _
            New TermInfo("excel_OUT", TermType.Function, "excel_OUT(filename, sheetname, Output Range e.i. A1:A1)"), _
            New TermInfo("excel_IO", TermType.Function, "excel_IO(filename, sheetname, Input Cell e.i. A1, Input Value or Matrix, Output Range e.i. A1:A1)", _
                                                            FunctionSections.Unknown, True, _
                                                            New ArgumentInfo("string"), _
                                                            New ArgumentInfo("string"), _
                                                            New ArgumentInfo("string"), _
                                                            New ArgumentInfo("Matrix", True), _
                                                            New ArgumentInfo("string")), _
            New TermInfo("excel_PNGv0", TermType.Function, "excel_PNGv0(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG)"), _
            New TermInfo("excel_PNG", TermType.Function, "excel_PNG(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG, Render Option 0 - 3)"), _
            New TermInfo("excel_EMF", TermType.Function, "excel_EMF(filename, sheetname, Output Range e.i. A1:A1, Render Option 0 - 1)"), _
            New TermInfo("excel_PNGv2", TermType.Function, "excel_PNGv2(filename, sheetname, Output Range e.i. A1:A1, Export path to PNG)"), _
            New TermInfo("excel_VISIBLE", TermType.Function, "excel_VISIBLE(is visible? (yes/no) as string)"), _
            New TermInfo("excel_QUIT", TermType.Function, "excel_QUIT(close wb? (yes/no) as string, quit? (yes/no) as string, filename)")}
    End Function


    ''' <summary>
    ''' Set at the end of the first Dispose call so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' Cleanup of the COM objects runs only on an explicit Dispose, not when called with
            ' disposing False.
            If disposing Then
                Try
                    Dim eapp As Microsoft.Office.Interop.Excel.Application = GlobalVariables.excelMain


                    Dim wb_list As String = GlobalVariables.wb_list
                    Dim books As Microsoft.Office.Interop.Excel.Workbooks = eapp.Workbooks
                    Dim wb As Workbook

                    ' Each workbook in the shared application is matched against wb_list: one this
                    ' plugin opened itself is closed with its changes saved, one it only attached
                    ' to is saved but left open, and any other workbook is left alone.
                    For Each wb In books
                        Dim wb_name As String = wb.Name
                        If wb_list.Contains(String.Concat("*/\*", wb_name, "- opened")) Then
                            wb.Close(True)
                        ElseIf wb_list.Contains(String.Concat("*/\*", wb_name, "- connected")) Then
                            wb.Save()
                        End If

                    Next
                    ' The application is handed back visible and with alerts on, because excel_in
                    ' may have hidden it.
                    eapp.Visible = True
                    eapp.DisplayAlerts = True

                    ' Clearing the globals makes the next initEXCEL attach to or create an
                    ' application again instead of reusing this one.
                    eapp = Nothing
                    wb = Nothing
                    books = Nothing
                    wb_list = Nothing
                    GlobalVariables.wb_list = Nothing
                    GlobalVariables.excelMain = Nothing
                    GlobalVariables.isVisible = Nothing

                Catch ex As Exception

                End Try
            End If

        End If
        ' Set even when disposing is False, so a later explicit Dispose will not run the cleanup.
        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Opens the PNG, reads the text chunk stored under key and ends the reader before returning
    ''' the text.
    ''' </summary>
    Public Function getMetadata(ByVal file As String, key As String) As String
        Dim png As PngReader = Hjg.Pngcs.FileHelper.CreatePngReader(file)
        Dim toret As String = png.GetMetadata().GetTxtForKey(key)
        png.[End]()
        Return toret
    End Function

    ''' <summary>
    ''' Rewrites a PNG with extra text chunks by copying it into a temporary file and then replacing
    ''' the original with that file.
    ''' </summary>
    Public Shared Sub addMetadata(origFilename As String, data As Dictionary(Of String, String))
        ' The temporary name has no directory, so it resolves against the current working
        ' directory.
        Dim tmpFilename As String = "tmp.png"
        Dim reader As PngReader = Hjg.Pngcs.FileHelper.CreatePngReader(origFilename)
        Dim tmpStream As Stream = Hjg.Pngcs.FileHelper.OpenFileForWriting(tmpFilename, True)
        Dim writer As PngWriter = New PngWriter(tmpStream, reader.ImgInfo, tmpFilename)
        Try
        Dim copymask As Integer = ChunkCopyBehaviour.COPY_ALL_SAFE
        ' this will only copy the 'safe-to-copy' ancillary chunks
        writer.CopyChunksFirst(reader, copymask)

        ' Each dictionary entry becomes one text chunk on the writer; keys are unique because they
        ' come from a dictionary.
        For Each key As String In data.Keys

            writer.GetMetadata().SetText(key, data(key)).Priority = True
        Next

        ' Images with fewer than three channels, such as grayscale, are refused with an exception.
        If reader.ImgInfo.Channels < 3 Then
            Throw New Exception("This example works only with RGB/RGBA images")
        End If

        ' Rows are copied one at a time as integer lines, so the pixel data of the new file
        ' matches the original.
        For row As Integer = 0 To reader.ImgInfo.Rows - 1
            Dim line As ImageLine = reader.ReadRowInt(row)
            writer.WriteRow(line, row)
        Next

        ' Safe-to-copy chunks that sit after the image data are carried over as well.
        writer.CopyChunksLast(reader, copymask)

        writer.[End]()
        reader.[End]()
        Finally
        ' Both files are closed even when the copy fails, so the temporary file is not left open.
        tmpStream.Dispose()
        reader.[End]()
        End Try
        ' Reached only if no exception was thrown above, so a failed copy leaves the original file
        ' untouched.
        File.Delete(origFilename)
        File.Move(tmpFilename, origFilename)
    End Sub

    ''' <summary>
    ''' Adds a single key and value by wrapping them in a one-entry dictionary.
    ''' </summary>
    Public Shared Sub addMetadata(origFilename As String, key As String, value As String)
        Dim tmpDict As New Dictionary(Of String, String)
        tmpDict.Add(key, value)
        addMetadata(origFilename, tmpDict)
    End Sub
    ''' <summary>
    ''' Does nothing when an application is already stored; otherwise it attaches to a running Excel
    ''' instance through GetObject if a process named Excel exists, or starts a new one.
    ''' </summary>
    Public Shared Sub initEXCEL()
        If GlobalVariables.excelMain Is Nothing Then
            If Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                GlobalVariables.excelMain = CType(GetObject(, "Excel.Application"), Microsoft.Office.Interop.Excel.Application)
            Else
                GlobalVariables.excelMain = New Microsoft.Office.Interop.Excel.Application()
            End If
        End If

    End Sub

#Region "VB functions for User Interface through interface"

    ''' <summary>
    ''' Writes a scalar or a matrix into a sheet starting at cellIN and returns "1" on success;
    ''' connect and quit are not read.
    ''' </summary>
    Private Function excel_in(connect As String, save As String, quit As String, fileName As String, sheetName As String, cellIN As String, dataIN As TNumber) As String
        'Checking Objecttype in TNumber
        initEXCEL()
        ' Every value is turned into text for the Formula property: plain numbers and expressions
        ' get a leading "=" so Excel evaluates them, while quoted strings become literal text.
        Dim finalArray(,) As Object
        If TypeOf dataIN.obj Is TMatrix Then ' If the runtime object is a TMatrix...
            Dim tmpDataIN As TMatrix = CType(dataIN, TMatrix) ' ... cast it to TMatrix
            Dim cols As Integer = tmpDataIN.unit.GetLength(1) ' store Columns
            Dim rows As Integer = tmpDataIN.unit.GetLength(0) 'Store Rows
            ReDim finalArray(rows - 1, cols - 1) ' resize temporary Array filevariable for filling it with input values
            For i As Integer = 0 To rows - 1 ' Fill Excel variable
                For j As Integer = 0 To cols - 1
                    ' Example: "3" gives "=3"; "\"abc\"" gives abc as plain text; "2*{3+1}" fails
                    ' to parse and gives "=2*(3+1)". A value containing "*'" keeps its text
                    ' without the "=". In every case except quoted strings, the SMath decimal
                    ' symbol is swapped for Excel's separator.
                    Dim cellText As String = tmpDataIN.unit(i, j).obj.ToString
                    Dim tmpDbl As Double
                    If Double.TryParse(cellText, tmpDbl) Then
                        finalArray(i, j) = "=" & cellText.Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    ElseIf cellText.StartsWith(Chr(34)) Then
                        finalArray(i, j) = cellText.Replace(Chr(34), "")
                    ElseIf cellText.Contains("*'") Then
                        finalArray(i, j) = cellText.Replace(Chr(34), "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    Else
                        finalArray(i, j) = "=" & cellText.Replace(Chr(34), "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
                    End If
                Next
            Next

        Else ' dataIN is single value
            Dim tmpData As String = dataIN.obj.ToString
            ReDim finalArray(0, 0)
            Dim tmpDec As Decimal
            ' The scalar branch tests the value with Decimal.TryParse, whereas matrix cells use
            ' Double.TryParse.
            If Decimal.TryParse(tmpData, tmpDec) Then
                finalArray(0, 0) = "=" & tmpData.Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
            ElseIf tmpData.StartsWith(Chr(34)) Then
                finalArray(0, 0) = tmpData.Replace(Chr(34), "")
            ElseIf tmpData.Contains("*'") Then
                finalArray(0, 0) = tmpData.Replace(Chr(34), "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
            Else
                finalArray(0, 0) = "=" & tmpData.Replace(Chr(34), "″").Replace("{", "(").Replace("}", ")").Replace(GlobalProfile.DecimalSymbolStandard, GlobalVariables.excelMain.DecimalSeparator)
            End If

        End If
        Dim excel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBook As Workbook = Nothing
        Dim wb_name As String = System.IO.Path.GetFileName(fileName)
        Try

            ' The application is chosen in order: the stored one, then a running Excel process,
            ' then a new instance. In each case a workbook that is already open by file name is
            ' reused.
            If GlobalVariables.excelMain IsNot Nothing Then
                excel = GlobalVariables.excelMain
                Dim open_workbook As Boolean = False
                For Each wb As Object In excel.Workbooks
                    If wb.Name = wb_name Then
                        open_workbook = True
                        Exit For
                    End If
                Next
                If open_workbook = True Then
                    oBook = excel.Workbooks(wb_name)
                    ' A workbook is tagged only once, so a workbook first recorded as opened keeps
                    ' that tag even if it is found open later.
                    If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                        ' "connected" marks a workbook that was already open, which Dispose saves
                        ' but does not close.
                        GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- connected")
                    End If

                Else
                    If System.IO.File.Exists(fileName) = False Then Throw New Exception(String.Concat("File doesn't exist", fileName))
                    oBook = excel.Workbooks.Open(fileName)
                    If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                        ' "opened" marks a workbook this plugin opened, which Dispose closes with
                        ' saving.
                        GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- opened")
                    End If
                End If

            Else
                If Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                    excel = CType(GetObject(, "Excel.Application"), Microsoft.Office.Interop.Excel.Application)
                    Dim open_workbook As Boolean = False
                    For Each wb As Object In excel.Workbooks
                        If wb.Name = wb_name Then
                            open_workbook = True
                            Exit For
                        End If
                    Next
                    If open_workbook = True Then
                        oBook = excel.Workbooks(wb_name)
                        If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                            GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- connected")
                        End If

                    Else
                        If System.IO.File.Exists(fileName) = False Then Throw New Exception(String.Concat("File doesn't exist", fileName))
                        oBook = excel.Workbooks.Open(fileName)
                        If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                            GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- opened")
                        End If

                    End If
                Else
                    If System.IO.File.Exists(fileName) = False Then Throw New Exception(String.Concat("File doesn't exist", fileName))
                    excel = New Microsoft.Office.Interop.Excel.Application()
                    oBook = excel.Workbooks.Open(fileName)
                    If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                        GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- opened")
                    End If

                End If
            End If

        Catch ex As Exception
            If System.IO.File.Exists(fileName) = False Then Throw New Exception(String.Concat("File doesn't exist", fileName))
            ' If any step above fails, the workbook is obtained through its file moniker and the
            ' application is taken from its Parent.
            oBook = BindToMoniker(fileName)
            excel = oBook.Parent
            If Not GlobalVariables.wb_list.Contains(String.Concat("*/\*", oBook.Name, "- ")) Then
                GlobalVariables.wb_list = String.Concat(GlobalVariables.wb_list, "*/\*", oBook.Name, "- opened")
            End If
        End Try
        GlobalVariables.excelMain = excel
        ' Visibility changes only when isVisible is exactly "yes" or "no"; any other value leaves
        ' the application as it is.
        If GlobalVariables.isVisible = "yes" AndAlso GlobalVariables.excelMain.Visible = False Then
            GlobalVariables.excelMain.Visible = True
        ElseIf GlobalVariables.isVisible = "no" AndAlso GlobalVariables.excelMain.Visible = True Then
            GlobalVariables.excelMain.Visible = False
        End If
        excel.Windows(oBook.Name).Visible = True


        If oBook Is Nothing Then Throw New Exception(String.Concat("File doesn't exist", fileName))
        Dim oSheet As Worksheet = Nothing
        Dim sheetIndex As Integer

        ' A sheet name in double quotes is matched by name with the quotes removed; otherwise it
        ' must be a whole number from 1 to the worksheet count and is used as an index.
        If sheetName.StartsWith(Chr(34)) And sheetName.EndsWith(Chr(34)) Then
            For Each oSheetCurrent As Object In oBook.Worksheets
                If oSheetCurrent.Name.Equals(sheetName.Replace(Chr(34), "")) Then
                    oSheet = oSheetCurrent
                    Exit For
                End If
            Next
        ElseIf Integer.TryParse(sheetName, sheetIndex) And sheetIndex > 0 And sheetIndex <= oBook.Worksheets.Count Then
            oSheet = oBook.Worksheets(sheetIndex)
        End If
        If oSheet Is Nothing Then Throw New Exception(String.Concat("File doesn't exist", fileName))
        ' The target range grows from cellIN to the array size, so a 3 by 2 matrix written at B2
        ' fills B2:C4.
        oSheet.Range(cellIN).Resize(finalArray.GetLength(0), finalArray.GetLength(1)).Formula = finalArray

        ' Only the exact string "yes" saves the workbook; otherwise the values remain unsaved in
        ' the open workbook.
        If save = "yes" Then
            oBook.Save()
        End If


        Return "1"

    End Function

#End Region

End Class
