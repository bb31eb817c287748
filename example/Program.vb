' The start: does SMath Studio's part and no more. It loads the plug-in classes from
' XLSXupdate.dll, initializes them, and evaluates the worksheet expressions given on its command
' line through them:
'    Example.exe <worksheet path> [expression …]
' With no expression it lists the functions each plug-in handles.
Imports System.IO
Imports System.Reflection
Imports SMath.Manager
Imports SMath.Math

Module Program

   Sub Main(ByVal args As String())
      Dim library As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XLSXupdate.dll"))
      Dim plugins As New List(Of IPlugin)
      For Each t As Type In library.GetTypes()
         If t.IsPublic AndAlso t.IsClass AndAlso GetType(IPlugin).IsAssignableFrom(t) Then plugins.Add(CType(Activator.CreateInstance(t), IPlugin))
      Next
      Dim profile As New SessionProfile()
      For Each plugin As IPlugin In plugins
         plugin.Initialize()
         Dim terms As TermInfo() = If(TypeOf plugin Is IPluginHandleEvaluation, CType(plugin, IPluginHandleEvaluation).GetTermsHandled(profile), CType(plugin, IPluginLowLevelEvaluationFast).GetTermsHandled(profile))
         If args.Length < 2 Then
            Console.WriteLine(plugin.GetType().Name)
            For Each info As TermInfo In terms
               Console.WriteLine($"   {info.Text} - {info.Description}")
            Next
         End If
      Next

      Dim store As New Store()
      If args.Length > 0 Then store.FileName = Path.GetFullPath(args(0))
      For Each expression As String In args.Skip(1)
         Try
            Console.WriteLine($"{expression} = {Evaluate(plugins, Entry.Create(expression.ToTerms()), store)}")
         Catch ex As Exception
            Console.WriteLine($"{expression} : {ex.Message}")
         End Try
      Next

      For Each plugin As IPlugin In plugins
         plugin.Dispose()
      Next
   End Sub

   ' The low-level plug-ins are asked first, then the handlers; SMath evaluates what none takes.
   Private Function Evaluate(ByVal plugins As List(Of IPlugin), ByVal expression As Entry, ByVal store As Store) As String
      Dim result As Term() = Nothing
      For Each plugin As IPluginLowLevelEvaluationFast In plugins.OfType(Of IPluginLowLevelEvaluationFast)()
         Dim answer As Entry = Nothing
         If result Is Nothing AndAlso plugin.TryEvaluateExpression(expression, store, answer) Then result = answer.ToTerms()
      Next
      For Each plugin As IPluginHandleEvaluation In plugins.OfType(Of IPluginHandleEvaluation)()
         Dim answer As Term() = Nothing
         If result Is Nothing AndAlso plugin.ExpressionEvaluation(expression.ToTerm(), Array.ConvertAll(expression.Items, Function(item) item.ToTerms()), store, answer) Then result = answer
      Next
      Return Decision.NumericCalculation(If(result Is Nothing, expression, Entry.Create(result)), store).obj.ToString()
   End Function

End Module
