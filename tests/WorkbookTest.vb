Imports System.IO
Imports ClosedXML.Excel
Imports SMath.Manager
Imports SMath.Math
Imports Xunit

' The plug-in keeps its Excel instance and workbook list in shared fields, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts with no Excel instance, in a folder of its own that holds a saved worksheet,
''' and evaluates worksheet expressions as SMath hands them to the plug-in.
''' </summary>
Public MustInherit Class WorkbookTest
   Implements IDisposable

   Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
   Protected ReadOnly Store As New Store()
   Protected ReadOnly Handler As New ExcelFunctionPlugin()

   Protected Sub New()
      GlobalVariables.excelMain = Nothing
      GlobalVariables.wb_list = ""
      GlobalVariables.isVisible = "yes"
      Directory.CreateDirectory(Folder)
      Store.FileName = Path.Combine(Folder, "calc.sm")
      File.WriteAllText(Store.FileName, "")
   End Sub

   ''' <summary>
   ''' Saves a workbook with a sheet "Data" (and any further sheets named) that fill fills in.
   ''' </summary>
   Protected Function MakeBook(ByVal name As String, ByVal fill As Action(Of IXLWorksheet), ParamArray ByVal moreSheets As String()) As String
      Dim bookPath As String = Path.Combine(Folder, name)
      Using book As New XLWorkbook()
         fill(book.AddWorksheet("Data"))
         For Each sheet As String In moreSheets
            book.AddWorksheet(sheet)
         Next
         book.SaveAs(bookPath)
      End Using
      Return bookPath
   End Function

   ''' <summary>
   ''' What the saved file holds in a cell: "=formula", or the value as text.
   ''' </summary>
   Protected Shared Function Saved(ByVal bookPath As String, ByVal address As String, Optional ByVal sheet As Integer = 1) As String
      Using book As New XLWorkbook(bookPath)
         Dim found As IXLCell = book.Worksheet(sheet).Cell(address)
         Return If(found.HasFormula, "=" & found.FormulaA1, found.GetString())
      End Using
   End Function

   Protected Function Evaluate(ByVal expression As String) As String
      Dim entry As Entry = Entry.Create(expression.ToTerms())
      Dim result As Term() = Nothing
      Assert.True(Handler.ExpressionEvaluation(entry.ToTerm(), Array.ConvertAll(entry.Items, Function(item) item.ToTerms()), Store, result))
      Return Decision.NumericCalculation(Entry.Create(result), Store).obj.ToString()
   End Function

   Public Sub Dispose() Implements IDisposable.Dispose
      GlobalVariables.excelMain?.Quit()
      Directory.Delete(Folder, True)
   End Sub

End Class
