Imports System.IO
Imports SMath.Manager
Imports Xunit

''' <summary>
''' Each test builds a workbook with MakeBook, runs one worksheet expression through Evaluate, then
''' checks the returned text and, through Saved, what a cell holds afterwards.
''' </summary>
Public Class ExcelFunctionPluginTests
   Inherits WorkbookTest

   <Fact>
   Public Sub GetTermsHandled_ListsTheNineFunctions()
      Dim terms As TermInfo() = Handler.GetTermsHandled(New SessionProfile())
      Assert.Equal({"excel_IN", "excel_OUT", "excel_IO", "excel_PNGv0", "excel_PNG", "excel_EMF", "excel_PNGv2", "excel_VISIBLE", "excel_QUIT"}, terms.Select(Function(t) t.Text))
      ' Every description must begin with its function's name followed by an opening parenthesis.
      Assert.All(terms, Sub(t) Assert.StartsWith(t.Text & "(", t.Description))
   End Sub

   <Fact>
   Public Sub ExcelIn_WritesMatrixAsFormulasAndSaves()
      Dim book As String = MakeBook("in.xlsx", Sub(sheet) sheet.Cell("A1").Value = 0)
      ' mat(1;2;3;4;2;2) lists a 2 by 2 matrix row by row, so 1 and 2 fill A1:B1 and 3 and 4 fill
      ' A2:B2, each stored as a formula such as =1.
      Assert.Equal("1", Evaluate("excel_IN(""yes"";""in.xlsx"";1;""A1"";mat(1;2;3;4;2;2))"))
      Assert.Equal({"=1", "=2", "=3", "=4"}, {"A1", "B1", "A2", "B2"}.Select(Function(a) Saved(book, a)))
   End Sub

   <Fact>
   Public Sub ExcelIn_LoneValuesAndSheetByName()
      Dim book As String = MakeBook("in.xlsx", Sub(sheet) sheet.Cell("A1").Value = 0, "Second")
      ' The sheet is chosen by its name, and this first write asks for no save.
      Evaluate("excel_IN(""no"";""in.xlsx"";""Second"";""A1"";2.5)")
      Evaluate("excel_IN(""yes"";""in.xlsx"";""Second"";""A2"";""text"")")
      ' The first call's 2.5 is still expected on disk after the second call's save; numbers are
      ' stored as formulas, and text is stored without its quotes.
      Assert.Equal("=2.5", Saved(book, "A1", 2))
      Assert.Equal("text", Saved(book, "A2", 2))
      Assert.Equal("0", Saved(book, "A1", 1))
   End Sub

   <Fact>
   Public Sub ExcelIn_MissingFileOrSheet_FileDoesntExist()
      MakeBook("in.xlsx", Sub(sheet) sheet.Cell("A1").Value = 0)
      ' A missing file and a missing sheet number give the same message.
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_IN(""yes"";""none.xlsx"";1;""A1"";1)")).Message)
      Assert.StartsWith("File doesn't exist", Assert.ThrowsAny(Of Exception)(Function() Evaluate("excel_IN(""yes"";""in.xlsx"";2;""A1"";1)")).Message)
   End Sub

   <Fact>
   Public Sub ExcelOut_ReadsRangeAsMatrix()
      MakeBook("out.xlsx", Sub(sheet)
                              sheet.Cell("A1").Value = 1
                              sheet.Cell("B1").Value = 2
                              sheet.Cell("A2").Value = 3
                              sheet.Cell("B2").Value = 4
                           End Sub)
      ' Values come row by row, followed by the row and column counts, which is the same layout
      ' excel_IN takes.
      Assert.Equal("mat(1;2;3;4;2;2)", Evaluate("excel_OUT(""out.xlsx"";1;""A1:B2"")"))
   End Sub

   <Fact>
   Public Sub ExcelOut_CellKinds()
      MakeBook("out.xlsx", Sub(sheet)
                              sheet.Cell("A1").Value = 1.5
                              sheet.Cell("B1").Value = "hello"
                              sheet.Cell("C1").FormulaA1 = "A1*2"
                              sheet.Cell("D1").FormulaA1 = "1/0"
                              sheet.Cell("E1").Value = 0.00000015
                           End Sub)
      Assert.Equal("1.5", Evaluate("excel_OUT(""out.xlsx"";1;""A1"")"))
      Assert.Equal("""hello""", Evaluate("excel_OUT(""out.xlsx"";1;""B1"")"))
      ' C1 holds =A1*2, so 1.5 * 2 = 3 comes back, not the formula.
      Assert.Equal("3", Evaluate("excel_OUT(""out.xlsx"";1;""C1"")"))
      Assert.Equal("""#DIV/0!""", Evaluate("excel_OUT(""out.xlsx"";1;""D1"")"))
      ' The value is compared as a number to 12 decimal places rather than as text.
      Assert.Equal(0.00000015, CDbl(Evaluate("excel_OUT(""out.xlsx"";1;""E1"")")), 12)
      ' Empty F1 and F2 read as zeros in a 2-row, 1-column matrix.
      Assert.Equal("mat(0;0;2;1)", Evaluate("excel_OUT(""out.xlsx"";1;""F1:F2"")"))
   End Sub

   <Fact>
   Public Sub ExcelIO_WritesInputAndReadsTheSheetsFormula()
      MakeBook("io.xlsx", Sub(sheet) sheet.Cell("B1").FormulaA1 = "A1*2")
      Assert.Equal("10", Evaluate("excel_IO(""io.xlsx"";1;""A1"";5;""B1"")"))
   End Sub

   <Fact>
   Public Sub ExcelVisible_TakesYesOrNo()
      Assert.Equal("1", Evaluate("excel_VISIBLE(""no"")"))
      Assert.False(GlobalVariables.excelMain.Visible)
      ' Any other word returns the message as text and leaves isVisible at the "no" set by the
      ' call before.
      Assert.Equal("""use yes/no as an input""", Evaluate("excel_VISIBLE(""maybe"")"))
      Assert.Equal("no", GlobalVariables.isVisible)
   End Sub

   <Fact>
   Public Sub ExcelQuit_ClosesWithoutSaving()
      Dim book As String = MakeBook("quit.xlsx", Sub(sheet) sheet.Cell("A1").Value = 1)
      Evaluate("excel_IN(""no"";""quit.xlsx"";1;""A1"";5)")
      ' The books are closed and A1 on disk still holds 1, so the 5 written with "no" is dropped.
      Assert.Equal("1", Evaluate("excel_QUIT(""yes"";""no"";""quit.xlsx"")"))
      Assert.Empty(GlobalVariables.excelMain.Workbooks)
      Assert.Equal("1", Saved(book, "A1"))
   End Sub

   <Fact>
   Public Sub Dispose_SavesOpenedAndConnectedWorkbooks_ClosesOnlyOpened()
      Dim opened As String = MakeBook("opened.xlsx", Sub(sheet) sheet.Cell("A1").Value = 1)
      Dim connected As String = MakeBook("connected.xlsx", Sub(sheet) sheet.Cell("A1").Value = 1)
      ' connected.xlsx is opened through Excel itself, while opened.xlsx is opened only through
      ' excel_IN.
      ExcelFunctionPlugin.initEXCEL()
      Dim excel As Microsoft.Office.Interop.Excel.Application = GlobalVariables.excelMain
      excel.Workbooks.Open(connected)
      Evaluate("excel_IN(""no"";""opened.xlsx"";1;""A1"";5)")
      Evaluate("excel_IN(""no"";""connected.xlsx"";1;""A1"";6)")
      ' Dispose is expected to save both books but leave only connected.xlsx open.
      Handler.Dispose()
      Assert.Equal("=5", Saved(opened, "A1"))
      Assert.Equal("=6", Saved(connected, "A1"))
      Assert.Equal({"connected.xlsx"}, excel.Workbooks.Cast(Of Object).Select(Function(b) CStr(b.Name)))
   End Sub

End Class
