' Stand-in for Excel's interop assembly: see Application.vb.
Imports System.IO
Imports ClosedXML.Excel

Public Class Workbooks
   Implements IEnumerable

   Private ReadOnly _app As Application
   Friend ReadOnly Books As New List(Of Workbook)

   Friend Sub New(ByVal app As Application)
      _app = app
   End Sub

   ''' <summary>
   ''' This stub takes only a workbook name, while Excel's Workbooks.Item also takes a 1-based
   ''' index.
   ''' </summary>
   Default Public ReadOnly Property Item(ByVal name As String) As Workbook
      Get
         Dim book As Workbook = Books.Find(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
         If book Is Nothing Then Throw New ArgumentException($"No open workbook named {name}")
         Return book
      End Get
   End Property

   ''' <summary>
   ''' Excel's further options (update links, read-only, password, …) change nothing here.
   ''' </summary>
   Public Function Open(ByVal Filename As String, ByVal ParamArray options As Object()) As Workbook
      Dim book As New Workbook(_app, Filename)
      Books.Add(book)
      Return book
   End Function

   ''' <summary>
   ''' Walks a copy, so that a workbook closed inside For Each doesn't end the loop.
   ''' </summary>
   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return Books.ToArray().GetEnumerator()
   End Function
End Class

Public Class Workbook
   Private ReadOnly _book As XLWorkbook
   Friend ReadOnly Window As New Window()

   Public ReadOnly Property Name As String
   Public ReadOnly Property Parent As Application
   Public ReadOnly Property Worksheets As Worksheets

   Friend Sub New(ByVal app As Application, ByVal fileName As String)
      Parent = app
      Name = Path.GetFileName(fileName)
      _book = New XLWorkbook(fileName)
      Worksheets = New Worksheets(_book)
   End Sub

   Public Sub Save()
      _book.Save()
   End Sub

   Public Sub Close(ByVal SaveChanges As Boolean)
      If SaveChanges Then Save()
      Parent.Workbooks.Books.Remove(Me)
      _book.Dispose()
   End Sub

   ''' <summary>
   ''' Does nothing in this stub, while Excel makes this workbook the active one.
   ''' </summary>
   Public Sub Activate()
   End Sub
End Class

Public Class Worksheets
   Implements IEnumerable

   Private ReadOnly _sheets As List(Of Worksheet)

   Friend Sub New(ByVal book As XLWorkbook)
      _sheets = book.Worksheets.Select(Function(s) New Worksheet(s)).ToList()
   End Sub

   Public ReadOnly Property Count As Integer
      Get
         Return _sheets.Count
      End Get
   End Property

   ''' <summary>
   ''' 1-based, as in Excel.
   ''' </summary>
   Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
      Get
         ' This stub takes only a number, while Excel's Worksheets.Item also takes a sheet name.
         Return _sheets(index - 1)
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return _sheets.GetEnumerator()
   End Function
End Class

Public Class Worksheet
   Private ReadOnly _sheet As IXLWorksheet

   Friend Sub New(ByVal sheet As IXLWorksheet)
      _sheet = sheet
   End Sub

   Public ReadOnly Property Name As String
      Get
         Return _sheet.Name
      End Get
   End Property

   ''' <summary>
   ''' Cell1 is an address such as "A1" or "A1:B2"; a Cell2 address makes Cell1:Cell2.
   ''' </summary>
   Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
      Get
         Return New Range(_sheet.Range(CStr(Cell1) & If(TypeOf Cell2 Is String, ":" & CStr(Cell2), "")))
      End Get
   End Property

   ''' <summary>
   ''' Does nothing in this stub, while Excel makes this sheet the active one.
   ''' </summary>
   Public Sub Activate()
   End Sub
End Class
