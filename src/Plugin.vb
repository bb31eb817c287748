Imports Microsoft.Office.Interop       'Needed for Excel
Imports SMath.Manager                  'Interface to SMath program
Imports SMath.Math                     'SMath - Types
Imports SMath.Math.Numeric             'SMath - Types used in the example
Imports System.IO
Imports System.Runtime.InteropServices 'Necessary for OLE/COM exchange
Imports System.Reflection              'For Assembly name and version

''' <summary>
''' Discovers every IFunction class in this assembly, creates instances from each class's
''' Arguments field, and forwards evaluation to the first instance whose Info equals the incoming
''' term.
''' </summary>
Public Class Plugin

   Implements SMath.Math.IPluginLowLevelEvaluationFast
   Implements SMath.Math.Numeric.IPluginMathNumericEvaluation

   'Plugin implementation in managed code

   Public Shared ExcelApp As Excel.Application
   Private Shared _terms As SMath.Manager.TermInfo()                   'hold the function terms
   Private Shared _functions As List(Of IFunction) 'holds the functions to add to SMath

   Public Sub Initialize() Implements SMath.Math.IPluginLowLevelEvaluationFast.Initialize

      ' A new list is created on each Initialize; GetTermsHandled and both evaluation entry
      ' points read it, so Initialize must run first.
      _functions = New List(Of IFunction)

      Dim is64bit As Boolean = Marshal.SizeOf(GetType(IntPtr)) = 8
      Dim ver As Version
      ver = ExecAssembly.GetName().Version
      ' Build counts days from this base and Revision counts two-second units. For example,
      ' version 1.0.7000.21600 gives the base plus 7000 days plus 43200 seconds (12 hours).
      Dim buildDate As DateTime = New DateTime(2000, 1, 1)
      buildDate = buildDate.AddDays(ver.Build)
      buildDate = buildDate.AddSeconds(ver.Revision * 2)
      Array.ForEach({
                     New With {.Text = $"OS: {Environment.OSVersion}"}, 'Report platforms
                     New With {.Text = $".Net: {Environment.Version}"},
                     New With {.Text = $"{If(is64bit, "64", "32")}-bit"},
                     New With {.Text = $"{AssemblyTitle}, version {ver}, {buildDate}"}}, Sub(line) LogInfo($"[Plugin.Initialize()] {line.Text}"))

      'Import all functions and report the discovery in the log file found in the assembly location (%appdata%)
      Try
         Dim types As Type() = ExecAssembly.GetTypes()
         Dim classes As Type() = Array.FindAll(types, Function(t) t.IsClass And GetType(IFunction).IsAssignableFrom(t))
         For Each item In classes
            ' Each class needs a public static Integer() field named Arguments, with one
            ' instance per value, built through a constructor taking that Integer. A class
            ' without the field is found but never registered.
            Dim f As FieldInfo = item.GetField("Arguments", BindingFlags.GetField Or BindingFlags.Public Or BindingFlags.Static)
            Array.ForEach(If(f Is Nothing, New Integer() {}, CType(f.GetValue(Nothing), Integer())), Sub(ByVal arg As Integer) _functions.Add(CType(Activator.CreateInstance(item, arg), IFunction)))
         Next
         ' The log always shows the "ENG" term info, whatever the session language.
         _functions.ConvertAll(Function(f) f.GetTermInfo("ENG")).ConvertAll(Function(x) New With {.Text = x.Text, .ArgsCount = x.ArgsCount, .Description = x.Description}).ForEach(Sub(item) LogInfo("[Plugin.Initialize()] {0}({1}) - {2}", item.Text, item.ArgsCount, item.Description))
      Catch ex As Exception
         ' Any failure stops discovery, but functions added before it stay registered.
         LogError("[Plugin.Initialize()] {0}", ex.Message)
      End Try
      LogInfo($"[Plugin.Initialize()] Successfully. {_functions.Count} function(s) loaded.")
   End Sub

   'value = input
   'context = program lines above input
   'result = output

   Public Function TryEvaluateExpression(ByVal value As Entry, ByVal context As Store, ByRef result As Entry) As Boolean Implements SMath.Math.IPluginLowLevelEvaluationFast.TryEvaluateExpression
      ' Cleared first so the ByRef result is defined when no function matches.
      result = Nothing
      Dim f As IFunction = _find(value.ToTerm())

      Return f IsNot Nothing AndAlso f.TryEvaluateExpression(value, context, result)
   End Function

   Public Function NumericEvaluation(ByVal value As Term, ByVal args As TNumber(), ByRef result As TNumber) As Boolean Implements SMath.Math.Numeric.IPluginMathNumericEvaluation.NumericEvaluation
      Dim f As IFunction = _find(value)

      Return f IsNot Nothing AndAlso f.NumericEvaluation(value, args, result)
   End Function

   ''' <summary>
   ''' Find returns the first match only, or Nothing when none matches.
   ''' </summary>
   Private _find As Func(Of Term, IFunction) = Function(t) _functions.Find(Function(f) f.Info.Equals(t))

   '==========================
   'Discard objects created
   '==========================
   Public Sub Dispose() Implements SMath.Math.IPluginLowLevelEvaluationFast.Dispose
      Try
         'Swallow object cleanup process exception
         ExcelApp?.Quit()
         ' Deleting the log here keeps it for one session only. If Quit throws, the delete is
         ' skipped.
         If File.Exists(LogFile) Then File.Delete(LogFile)
      Catch
      End Try
   End Sub

   '===================================
   'Get terms handled by this function
   '===================================
   Public Function GetTermsHandled(ByVal sessionProfile As SessionProfile) As TermInfo() Implements SMath.Math.IPluginLowLevelEvaluationFast.GetTermsHandled
      ' Cached in a Shared field on the first call, so the language of that first session
      ' profile stays for all later calls.
      If _terms IsNot Nothing Then Return _terms
      _terms = _functions.ConvertAll(Function(f) f.GetTermInfo(sessionProfile.CurrentLanguage.Abbr)).ToArray()
      Return _terms
   End Function


   ' ------------------------------
   ' AssemblyTitle property: loaded automatically
   '
   Public Shared ReadOnly Property AssemblyTitle As String
      Get
         ' Get all Attributes applied to this assembly
         Dim attributes() As Object = ExecAssembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
         ' If there is at least one Attribute, return its value (i.e Title property)
         If (attributes.Length > 0) Then
            Dim titleAttribute As AssemblyTitleAttribute = CType(attributes(0), AssemblyTitleAttribute)
            ' An empty title falls back to the file name below.
            If (titleAttribute.Title <> "") Then
               Return titleAttribute.Title
            End If
         End If
         ' If it e.g. does not have a title Attribute, 
         ' return the Assembly name (i.e. the file name without dll or exe)
         Return IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
      End Get
   End Property


   ' ------------------------------
   ' ExecAssembly property: get assembly information on this assembly (Version number, ...)
   ' This is needed to get the Assembly version number to fill in the logfile header.
   '
   Public Shared ReadOnly Property ExecAssembly As System.Reflection.Assembly
      Get
         Return System.Reflection.Assembly.GetExecutingAssembly
      End Get
   End Property

   ' ------------------------------
   ' AssemblyDirectory property: get path and filename of the assembly, where this dll is stored
   ' < SMath AppData folder >\Plugins\<plugin file name>
   '
   Public Shared ReadOnly Property AssemblyDirectory As String
      Get
         ' CodeBase is a URI; LocalPath turns it into a file system path.
         Return IO.Path.GetDirectoryName(New Uri(ExecAssembly.CodeBase).LocalPath)
      End Get
   End Property

   ' ------------------------------
   ' LogFile property: get the path and filename of the error and information logfile
   '
   Public Shared ReadOnly Property LogFile As String
      Get
         Return IO.Path.Combine(AssemblyDirectory, AssemblyTitle & ".log")
      End Get
   End Property

   ' ------------------------------
   ' Log function: central logging function
   ' Entries are written into LogFile, in a standard format:
   ' "dd.MM.yyyy HH:mm:ss [INFO ] Custom info".
   ' 
   Private Shared Sub Log(ByVal format As String, ByVal ParamArray list As Object())
      ' The message is used as a composite format string, so literal braces in it must be
      ' doubled.
      With String.Format(format, list)
         'with the resulting ouput
         Dim custominfo As String = String.Format("{0:dd.MM.yyyy HH:mm:ss} {1}{2}", DateTime.Now, .ToString, Environment.NewLine)
         ' File write failures are ignored.
         Try
            'write the result as an append line in LogFile
            System.IO.File.AppendAllText(LogFile, custominfo, System.Text.Encoding.UTF8)
         Catch
            'Swallow errors
         End Try
      End With
   End Sub

   ' ------------------------------
   ' LogInfo function: Log informational logging
   '
   Public Shared Sub LogInfo(ByVal format As String, ByVal ParamArray list As Object())
      ' Both prefixes are five characters inside the brackets, so log columns line up.
      Log("[INFO ] " & format, list)
   End Sub

   ' ------------------------------
   ' LogError function: Log error logging
   '
   Public Shared Sub LogError(ByVal format As String, ByVal ParamArray list As Object())
      Log("[ERROR] " & format, list)
   End Sub

End Class
