''' <summary>
''' Serves one of ExcelFunctionPlugin's worksheet functions through Plugin, which creates one
''' instance for each value of Arguments: the function's place in ExcelFunctionPlugin's terms.
''' </summary>
Public Class ExcelFunction

   Implements IFunction

   ''' <summary>
   ''' Each value is an index into the terms that ExcelFunctionPlugin.GetTermsHandled returns, and
   ''' into ArgsCounts. All three must stay in the same order and have the same length.
   ''' </summary>
   Public Shared Arguments As Integer() = {0, 1, 2, 3, 4, 5, 6, 7, 8}

   ' The argument count that ExpressionEvaluation checks for each function, in the same order.
   Private Shared ReadOnly ArgsCounts As Integer() = {5, 3, 5, 4, 5, 4, 4, 1, 3}
   Private Shared ReadOnly Handler As New ExcelFunctionPlugin()
   Private ReadOnly _termInfo As SMath.Manager.TermInfo

   Public Sub New(ByVal index As Integer)
      ' Sets the argument count on the TermInfo taken from the handler's list, so GetTermInfo
      ' reports the count the handler checks.
      _termInfo = Handler.GetTermsHandled(Nothing)(index)
      _termInfo.ArgsCount = ArgsCounts(index)
      Info = New SMath.Manager.Term(_termInfo.Text, SMath.Manager.TermType.Function, ArgsCounts(index))
   End Sub

   Public ReadOnly Property Info As SMath.Manager.Term Implements IFunction.Info

   Public Function GetTermInfo(ByVal lang As String) As SMath.Manager.TermInfo Implements IFunction.GetTermInfo
      Return _termInfo
   End Function

   Public Function TryEvaluateExpression(ByVal value As SMath.Manager.Entry, ByVal context As SMath.Math.Store, ByRef result As SMath.Manager.Entry) As Boolean Implements IFunction.TryEvaluateExpression
      Dim terms As SMath.Manager.Term() = Nothing
      Try
         ' Returns False when the handler rejects the name or the argument count, and result is
         ' left unset.
         If Not Handler.ExpressionEvaluation(value.ToTerm(), Array.ConvertAll(value.Items, Function(item) item.ToTerms()), context, terms) Then Return False
      Finally
         ' Runs whether the handler returns, rejects or throws, so Plugin.ExcelApp is always reset
         ' to the shared Excel instance.
         Plugin.ExcelApp = GlobalVariables.excelMain
      End Try
      result = SMath.Manager.Entry.Create(terms)
      Return True
   End Function

   Public Function NumericEvaluation(ByVal value As SMath.Manager.Term, ByVal args As SMath.Math.Numeric.TNumber(), ByRef result As SMath.Math.Numeric.TNumber) As Boolean Implements IFunction.NumericEvaluation
      Dim store As New SMath.Math.Store()
      Dim terms As SMath.Manager.Term() = Nothing
      Try
         ' Each number is turned back into text and parsed again. A new Store replaces the
         ' caller's context, so the handler sees none of the worksheet's variables or file name.
         If Not Handler.ExpressionEvaluation(value, Array.ConvertAll(args, Function(arg) SMath.Manager.TermsConverter.ToTerms(arg.obj.ToString())), store, terms) Then Return False
      Finally
         Plugin.ExcelApp = GlobalVariables.excelMain
      End Try
      result = SMath.Math.Decision.NumericCalculation(SMath.Manager.Entry.Create(terms), store)
      Return True
   End Function

End Class
