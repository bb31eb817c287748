' Stand-in for SMath Studio's plug-in SDK (SMath Studio is the host program that loads the
' plug-in; no registry serves its SDK). It holds only the members that the plug-in and the
' example call. Terms are postfix: the arguments first, then the term that takes them.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace SMath.Manager

   Public Enum TermType
      Operand
      [Operator]
      [Function]
      [String]
   End Enum

   Public Enum FunctionSections
      Unknown
   End Enum

   Public Class Term
      Public ReadOnly Property Text As String
      Public ReadOnly Property Type As TermType
      Public ReadOnly Property ArgsCount As Integer

      Public Sub New(ByVal text As String, ByVal type As TermType, ByVal argsCount As Integer)
         Me.Text = text
         Me.Type = type
         Me.ArgsCount = argsCount
      End Sub

      Public Overrides Function Equals(ByVal obj As Object) As Boolean
         Dim other As Term = TryCast(obj, Term)
         Return other IsNot Nothing AndAlso other.Text = Text AndAlso other.Type = Type AndAlso other.ArgsCount = ArgsCount
      End Function

      Public Overrides Function GetHashCode() As Integer
         Return Text.GetHashCode() Xor ArgsCount
      End Function
   End Class

   ''' <summary>
   ''' One argument in a function's description; SMath lists them, this stand-in only counts them.
   ''' </summary>
   Public Class ArgumentInfo
      Public Sub New(ByVal type As String, Optional ByVal flag As Boolean = False)
      End Sub
   End Class

   Public Class TermInfo
      Public ReadOnly Property Text As String
      Public ReadOnly Property Description As String
      ''' <summary>The number of listed arguments, -1 where none were listed.</summary>
      Public Property ArgsCount As Integer = -1

      Public Sub New(ByVal text As String, ByVal type As TermType, ByVal description As String)
         Me.Text = text
         Me.Description = description
      End Sub

      Public Sub New(ByVal text As String, ByVal type As TermType, ByVal description As String, ByVal section As FunctionSections, ByVal flag As Boolean, ByVal ParamArray arguments As ArgumentInfo())
         Me.New(text, type, description)
         ArgsCount = arguments.Length
      End Sub
   End Class

   Public Class Language
      ''' <summary>
      ''' Always ENG in this stub, whatever language the SMath session uses.
      ''' </summary>
      Public ReadOnly Property Abbr As String = "ENG"
   End Class

   Public Class SessionProfile
      Public ReadOnly Property CurrentLanguage As New Language()
   End Class

   Public NotInheritable Class GlobalProfile
      Public Shared ReadOnly DecimalSymbolStandard As Char = "."c
      Public Shared ReadOnly ArgumentsSeparatorStandard As Char = ";"c
   End Class

   Public NotInheritable Class Functions
      Public Const Mat As String = "mat"
   End Class

   ''' <summary>
   ''' A worksheet expression as postfix terms. Items are the root term's arguments.
   ''' </summary>
   Public Class Entry
      Private ReadOnly _terms As Term()

      Private Sub New(ByVal terms As Term())
         _terms = terms
      End Sub

      Public Shared Function Create(ByVal terms As Term()) As Entry
         Return New Entry(terms)
      End Function

      Public Function ToTerm() As Term
         Return _terms(_terms.Length - 1)
      End Function

      Public Function ToTerms() As Term()
         Return _terms
      End Function

      Public ReadOnly Property Items As Entry()
         Get
            Dim result(ToTerm().ArgsCount - 1) As Entry
            Dim last As Integer = _terms.Length - 2
            For i As Integer = result.Length - 1 To 0 Step -1
               ' Walks back to the first term of the argument that ends at last.
               Dim first As Integer = last
               Dim needed As Integer = _terms(first).ArgsCount
               While needed > 0
                  first -= 1
                  needed += _terms(first).ArgsCount - 1
               End While
               result(i) = New Entry(_terms.Skip(first).Take(last - first + 1).ToArray())
               last = first - 1
            Next
            Return result
         End Get
      End Property
   End Class

   Public Module TermsConverter

      ''' <summary>
      ''' Parses a worksheet expression: numbers, "text", names, name(a;b;…), + - * / ^, unary
      ''' minus and parentheses.
      ''' </summary>
      <Extension>
      Public Function ToTerms(ByVal text As String) As Term()
         Dim terms As New List(Of Term)
         Dim position As Integer = 0
         ParseOperations(text, position, terms, 0)
         SkipSpaces(text, position)
         If position < text.Length Then Throw New ArgumentException($"Unexpected '{text(position)}' in {text}")
         Return terms.ToArray()
      End Function

      Public Function ToString(ByVal terms As Term()) As String
         Dim stack As New Stack(Of String)
         For Each t As Term In terms
            Dim args(t.ArgsCount - 1) As String
            For i As Integer = args.Length - 1 To 0 Step -1
               args(i) = stack.Pop()
            Next
            If t.Type = TermType.Function Then
               stack.Push(t.Text & "(" & String.Join(GlobalProfile.ArgumentsSeparatorStandard, args) & ")")
            ElseIf t.Type = TermType.Operator Then
               stack.Push("(" & If(args.Length = 1, t.Text & args(0), args(0) & t.Text & args(1)) & ")")
            Else
               stack.Push(t.Text)
            End If
         Next
         Return stack.Pop()
      End Function

      ''' <summary>
      ''' SMath keeps text encoded inside its terms; this stand-in keeps it as it is typed.
      ''' </summary>
      Public Function DecodeText(ByVal text As String) As String
         Return text
      End Function

      Private Sub SkipSpaces(ByVal text As String, ByRef position As Integer)
         While position < text.Length AndAlso Char.IsWhiteSpace(text(position))
            position += 1
         End While
      End Sub

      Private Function NextIs(ByVal text As String, ByRef position As Integer, ByVal symbol As Char) As Boolean
         SkipSpaces(text, position)
         If position < text.Length AndAlso text(position) = symbol Then
            position += 1
            Return True
         End If
         Return False
      End Function

      ' Level 0 is a sum of level-1 products, whose factors are unary terms.
      Private Sub ParseOperations(ByVal text As String, ByRef position As Integer, ByVal terms As List(Of Term), ByVal level As Integer)
         Dim symbols As String = If(level = 0, "+-", "*/")
         Dim symbol As String = Nothing
         Do
            If level = 0 Then ParseOperations(text, position, terms, 1) Else ParseUnary(text, position, terms)
            If symbol IsNot Nothing Then terms.Add(New Term(symbol, TermType.Operator, 2))
            SkipSpaces(text, position)
            If position >= text.Length OrElse Not symbols.Contains(text(position)) Then Exit Do
            symbol = text(position)
            position += 1
         Loop
      End Sub

      Private Sub ParseUnary(ByVal text As String, ByRef position As Integer, ByVal terms As List(Of Term))
         If NextIs(text, position, "-"c) Then
            ParseUnary(text, position, terms)
            terms.Add(New Term("-", TermType.Operator, 1))
            Return
         End If
         ParsePrimary(text, position, terms)
         If NextIs(text, position, "^"c) Then
            ParseUnary(text, position, terms)
            terms.Add(New Term("^", TermType.Operator, 2))
         End If
      End Sub

      Private Sub ParsePrimary(ByVal text As String, ByRef position As Integer, ByVal terms As List(Of Term))
         If NextIs(text, position, "("c) Then
            ParseOperations(text, position, terms, 0)
            If Not NextIs(text, position, ")"c) Then Throw New ArgumentException($"')' expected in {text}")
            Return
         End If
         Dim start As Integer = position
         If position >= text.Length Then Throw New ArgumentException($"Value expected in {text}")
         Dim c As Char = text(position)
         If c = """"c Then
            Dim closing As Integer = text.IndexOf(""""c, position + 1)
            If closing < 0 Then Throw New ArgumentException($"Unclosed text in {text}")
            position = closing + 1
            terms.Add(New Term(text.Substring(start, position - start), TermType.String, 0))
         ElseIf Char.IsDigit(c) OrElse c = GlobalProfile.DecimalSymbolStandard Then
            While position < text.Length AndAlso (Char.IsDigit(text(position)) OrElse text(position) = GlobalProfile.DecimalSymbolStandard)
               position += 1
            End While
            terms.Add(New Term(text.Substring(start, position - start), TermType.Operand, 0))
         ElseIf Char.IsLetter(c) OrElse c = "_"c Then
            While position < text.Length AndAlso (Char.IsLetterOrDigit(text(position)) OrElse text(position) = "_"c)
               position += 1
            End While
            Dim name As String = text.Substring(start, position - start)
            If Not NextIs(text, position, "("c) Then
               terms.Add(New Term(name, TermType.Operand, 0))
               Return
            End If
            Dim count As Integer = 0
            If Not NextIs(text, position, ")"c) Then
               Do
                  ParseOperations(text, position, terms, 0)
                  count += 1
               Loop While NextIs(text, position, GlobalProfile.ArgumentsSeparatorStandard)
               If Not NextIs(text, position, ")"c) Then Throw New ArgumentException($"')' expected in {text}")
            End If
            terms.Add(New Term(name, TermType.Function, count))
         Else
            Throw New ArgumentException($"Unexpected '{c}' in {text}")
         End If
      End Sub

   End Module

   Public Module Converter

      ''' <summary>
      ''' Swaps the decimal symbol and the argument separator outside "text".
      ''' </summary>
      <Extension>
      Public Function CorrectExpressionString(ByVal text As String, ByVal oldDecimal As Char, ByVal newDecimal As Char, ByVal oldSeparator As Char, ByVal newSeparator As Char) As String
         Dim result As New StringBuilder(text.Length)
         Dim inText As Boolean = False
         For Each c As Char In text
            If c = """"c Then inText = Not inText
            If inText Then
               result.Append(c)
            ElseIf c = oldDecimal Then
               result.Append(newDecimal)
            ElseIf c = oldSeparator Then
               result.Append(newSeparator)
            Else
               result.Append(c)
            End If
         Next
         Return result.ToString()
      End Function

   End Module

   Public Interface IPlugin
      Inherits IDisposable
      Sub Initialize()
   End Interface

   Public Interface IPluginHandleEvaluation
      Inherits IPlugin
      Function GetTermsHandled(ByVal sessionProfile As SessionProfile) As TermInfo()
      Function ExpressionEvaluation(ByVal root As Term, ByVal args As Term()(), ByRef store As SMath.Math.Store, ByRef result As Term()) As Boolean
   End Interface

End Namespace
