''' <summary>
''' Each plugin function provides a term to match, localized term info, and symbolic and numeric
''' evaluation that report success as a Boolean and return results by reference.
''' </summary>
Public Interface IFunction

   ReadOnly Property Info As SMath.Manager.Term


   Function GetTermInfo(ByVal lang As String) As SMath.Manager.TermInfo

   Function TryEvaluateExpression(ByVal value As SMath.Manager.Entry, ByVal context As SMath.Math.Store, ByRef result As SMath.Manager.Entry) As Boolean

   Function NumericEvaluation(ByVal value As SMath.Manager.Term, ByVal args As SMath.Math.Numeric.TNumber(), ByRef result As SMath.Math.Numeric.TNumber) As Boolean

End Interface
