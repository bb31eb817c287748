Imports System.IO
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports Xunit

Public Class PluginTests
   Inherits WorkbookTest

   ''' <summary>
   ''' xUnit makes a new instance of the class for each test, so every test gets its own Plugin.
   ''' </summary>
   Private ReadOnly Served As New Plugin()

   <Fact>
   Public Sub Evaluation_GoesToTheFunctionWhoseTermMatches()
      Served.Initialize()
      MakeBook("out.xlsx", Sub(sheet)
                              sheet.Cell("A1").Value = 1
                              sheet.Cell("B2").Value = 4
                           End Sub)
      Dim request As Entry = Entry.Create("excel_OUT(""out.xlsx"";1;""A1:B2"")".ToTerms())
      Dim result As Entry = Nothing
      ' A1 holds 1 and B2 holds 4, the blank B1 and A2 read as 0, and the result terms print back
      ' as mat(1;0;0;4;2;2).
      Assert.True(Served.TryEvaluateExpression(request, Store, result))
      Assert.Equal("mat(1;0;0;4;2;2)", TermsConverter.ToString(result.ToTerms()))
      Assert.Same(GlobalVariables.excelMain, Plugin.ExcelApp)

      Dim number As TNumber = Nothing
      ' NumericEvaluation takes values that are already calculated: text keeps its quotes, and the
      ' path is absolute.
      Dim args As TNumber() = {New TNumber("""" & Path.Combine(Folder, "out.xlsx") & """"), New TNumber(1.0), New TNumber("""A1:B2""")}
      Assert.True(Served.NumericEvaluation(request.ToTerm(), args, number))
      Assert.Equal("mat(1;0;0;4;2;2)", number.obj.ToString())

      ' excel_OUT with two arguments is not handled, so the call answers False and sets result to
      ' Nothing.
      Assert.False(Served.TryEvaluateExpression(Entry.Create("excel_OUT(1;2)".ToTerms()), Store, result))
      Assert.Null(result)
   End Sub

   <Fact>
   Public Sub InitializeLogsTheFunctions_DisposeQuitsExcelAndDeletesTheLog()
      If File.Exists(Plugin.LogFile) Then File.Delete(Plugin.LogFile)
      Served.Initialize()
      Dim log As String = File.ReadAllText(Plugin.LogFile)
      ' Each loaded function is logged with its name, argument count and description.
      Assert.Contains("[Plugin.Initialize()] excel_IN(5) - excel_IN(save?", log)
      Assert.Contains("[Plugin.Initialize()] excel_QUIT(3) - excel_QUIT(close wb?", log)
      Assert.Contains("Successfully. 9 function(s) loaded.", log)
      Assert.Equal(9, Served.GetTermsHandled(New SessionProfile()).Length)

      MakeBook("out.xlsx", Sub(sheet) sheet.Cell("A1").Value = 1)
      ' Evaluating excel_OUT gives Dispose an open workbook to close.
      Served.TryEvaluateExpression(Entry.Create("excel_OUT(""out.xlsx"";1;""A1"")".ToTerms()), Store, Nothing)
      Served.Dispose()
      Assert.Empty(Plugin.ExcelApp.Workbooks)
      Assert.False(File.Exists(Plugin.LogFile))
   End Sub

End Class
