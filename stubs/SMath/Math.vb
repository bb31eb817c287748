' Stand-in for SMath Studio's plug-in SDK: see Manager.vb.
Imports System.Globalization
Imports SMath.Manager
Imports SMath.Math.Numeric

Namespace SMath.Math

   ''' <summary>
   ''' The worksheet being calculated. This stand-in holds no definitions.
   ''' </summary>
   Public Class Store
      Public Property FileName As String = ""
   End Class

   Public NotInheritable Class Decision

      ''' <summary>
      ''' SMath substitutes the worksheet's definitions here; the stand-in's Store holds none, so
      ''' the terms come back as they are.
      ''' </summary>
      Public Shared Function Preprocessing(ByVal terms As Term(), ByVal store As Store) As Term()
         Return terms
      End Function

      ''' <summary>
      ''' Evaluates numbers, "text", + - * / ^, unary minus and mat.
      ''' </summary>
      Public Shared Function NumericCalculation(ByVal entry As Entry, ByVal store As Store) As TNumber
         Dim stack As New Stack(Of TNumber)
         For Each t As Term In entry.ToTerms()
            Dim args(t.ArgsCount - 1) As TNumber
            For i As Integer = args.Length - 1 To 0 Step -1
               args(i) = stack.Pop()
            Next
            stack.Push(Calculate(t, args))
         Next
         Return stack.Pop()
      End Function

      Private Shared Function Calculate(ByVal t As Term, ByVal args As TNumber()) As TNumber
         Dim value As Double
         If t.Type = TermType.String Then Return New TNumber(t.Text)
         ' Only numeric literals evaluate as operands in this stub; SMath also evaluates names
         ' such as variables and units, which this stub reports as not defined.
         If t.Type = TermType.Operand AndAlso Double.TryParse(t.Text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return New TNumber(value)
         If t.Type = TermType.Operator AndAlso args.Length = 1 AndAlso t.Text = "-" Then Return New TNumber(-Number(args(0)))
         If t.Type = TermType.Operator AndAlso args.Length = 2 Then
            Select Case t.Text
               Case "+" : Return New TNumber(Number(args(0)) + Number(args(1)))
               Case "-" : Return New TNumber(Number(args(0)) - Number(args(1)))
               Case "*" : Return New TNumber(Number(args(0)) * Number(args(1)))
               Case "/" : Return New TNumber(Number(args(0)) / Number(args(1)))
               Case "^" : Return New TNumber(System.Math.Pow(Number(args(0)), Number(args(1))))
            End Select
         End If
         If t.Type = TermType.Function AndAlso t.Text = Functions.Mat AndAlso args.Length >= 2 Then
            Dim rows As Integer = CInt(Number(args(args.Length - 2)))
            Dim cols As Integer = CInt(Number(args(args.Length - 1)))
            If rows < 1 OrElse cols < 1 OrElse rows * cols <> args.Length - 2 Then Throw New ArgumentException("mat: the values don't fill the rows and columns")
            Dim unit(rows - 1, cols - 1) As TNumber
            For i As Integer = 0 To rows * cols - 1
               unit(i \ cols, i Mod cols) = args(i)
            Next
            Return New TNumber(New TMatrix(unit))
         End If
         Throw New ArgumentException($"{t.Text} - not defined")
      End Function

      Private Shared Function Number(ByVal value As TNumber) As Double
         If TypeOf value.obj Is Double Then Return CDbl(value.obj)
         Throw New ArgumentException($"{value.obj} is not a number")
      End Function

   End Class

   Public Interface IPluginLowLevelEvaluation
      Inherits IPlugin
   End Interface

   Public Interface IPluginLowLevelEvaluationFast
      Inherits IPlugin
      Function GetTermsHandled(ByVal sessionProfile As SessionProfile) As TermInfo()
      Function TryEvaluateExpression(ByVal value As Entry, ByVal context As Store, ByRef result As Entry) As Boolean
   End Interface

End Namespace
