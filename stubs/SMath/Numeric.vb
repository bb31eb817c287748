' Stand-in for SMath Studio's plug-in SDK: see Manager.vb.
Imports SMath.Manager

Namespace SMath.Math.Numeric

   ''' <summary>
   ''' A calculated value. obj is a Double, the "text" with its quotes, or a TMatrix, and prints
   ''' as worksheet text.
   ''' </summary>
   Public Class TNumber
      Public obj As Object

      Public Sub New(ByVal obj As Object)
         Me.obj = obj
      End Sub
   End Class

   Public Class TMatrix
      Public unit As TNumber(,)

      Public Sub New(ByVal unit As TNumber(,))
         Me.unit = unit
      End Sub

      Public Shared Narrowing Operator CType(ByVal number As TNumber) As TMatrix
         Return CType(number.obj, TMatrix)
      End Operator

      ''' <summary>
      ''' mat(values row by row; rows; columns).
      ''' </summary>
      Public Overrides Function ToString() As String
         Dim parts As New List(Of String)
         For Each value As TNumber In unit
            parts.Add(value.obj.ToString())
         Next
         parts.Add(unit.GetLength(0).ToString())
         parts.Add(unit.GetLength(1).ToString())
         Return Functions.Mat & "(" & String.Join(GlobalProfile.ArgumentsSeparatorStandard, parts) & ")"
      End Function
   End Class

   Public Interface IPluginMathNumericEvaluation
      Inherits IPlugin
      Function NumericEvaluation(ByVal value As Term, ByVal args As TNumber(), ByRef result As TNumber) As Boolean
   End Interface

End Namespace
