' Stand-in for Excel's interop assembly: see Application.vb.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports ClosedXML.Excel
Imports ClosedXML.Excel.CalcEngine.Exceptions

Public Class Range
   Implements IEnumerable

   ' Excel's error values: the exception ClosedXML throws for each, the code that Value gives
   ' and the text that the cell shows.
   Private Shared ReadOnly Errors As New Dictionary(Of Type, (Code As Integer, Text As String)) From {
      {GetType(NullValueException), (-2146826288, "#NULL!")},
      {GetType(DivisionByZeroException), (-2146826281, "#DIV/0!")},
      {GetType(CellValueException), (-2146826273, "#VALUE!")},
      {GetType(CellReferenceException), (-2146826265, "#REF!")},
      {GetType(NameNotRecognizedException), (-2146826259, "#NAME?")},
      {GetType(NumberException), (-2146826252, "#NUM!")},
      {GetType(NoValueAvailableException), (-2146826246, "#N/A")}}

   Private ReadOnly _cells As IXLRange
   ' What For Each and Count walk: the cells, or the rows of Rows, or the columns of Columns.
   Private ReadOnly _parts As IXLRange()

   Friend Sub New(ByVal cells As IXLRange, Optional ByVal parts As IEnumerable(Of IXLRange) = Nothing)
      _cells = cells
      _parts = If(parts, cells.Cells().Select(Function(c) c.AsRange())).ToArray()
   End Sub

   Public ReadOnly Property Rows As Range
      Get
         Return New Range(_cells, _cells.Rows().Select(Function(r) r.AsRange()))
      End Get
   End Property

   Public ReadOnly Property Columns As Range
      Get
         Return New Range(_cells, _cells.Columns().Select(Function(c) c.AsRange()))
      End Get
   End Property

   Public ReadOnly Property Count As Integer
      Get
         Return _parts.Length
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return _parts.Select(Function(part) New Range(part)).GetEnumerator()
   End Function

   ''' <summary>The first cell's row number.</summary>
   Public ReadOnly Property Row As Integer
      Get
         Return _cells.RangeAddress.FirstAddress.RowNumber
      End Get
   End Property

   ''' <summary>The first cell's column number.</summary>
   Public ReadOnly Property Column As Integer
      Get
         Return _cells.RangeAddress.FirstAddress.ColumnNumber
      End Get
   End Property

   ''' <summary>In points.</summary>
   Public ReadOnly Property Width As Double
      Get
         Return _cells.Columns().Sum(Function(c) ColumnPoints(c.WorksheetColumn()))
      End Get
   End Property

   ''' <summary>In points.</summary>
   Public ReadOnly Property Height As Double
      Get
         Return _cells.Rows().Sum(Function(r) r.WorksheetRow().Height)
      End Get
   End Property

   Public ReadOnly Property RowHeight As Double
      Get
         Return Height
      End Get
   End Property

   ' Excel's column width counts characters of 7 pixels (Calibri 11) with 5 pixels of padding; a
   ' pixel is 0.75 point.
   Private Shared Function ColumnPoints(ByVal column As IXLColumn) As Double
      Return System.Math.Truncate(column.Width * 7 + 5) * 0.75
   End Function

   Public Function Resize(ByVal RowSize As Integer, ByVal ColumnSize As Integer) As Range
      Return New Range(_cells.Worksheet.Range(Row, Column, Row + RowSize - 1, Column + ColumnSize - 1))
   End Function

   ''' <summary>
   ''' Takes an Object(,) of the range's shape: text starting with "=" is a formula, other text a
   ''' value.
   ''' </summary>
   Public WriteOnly Property Formula As Object
      Set(ByVal value As Object)
         Dim values As Object(,) = CType(value, Object(,))
         For r As Integer = 0 To values.GetLength(0) - 1
            For c As Integer = 0 To values.GetLength(1) - 1
               Dim text As String = CStr(values(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c))
               If text.StartsWith("=") Then
                  _cells.Cell(r + 1, c + 1).FormulaA1 = text.Substring(1)
               Else
                  _cells.Cell(r + 1, c + 1).Value = text
               End If
            Next
         Next
      End Set
   End Property

   ''' <summary>
   ''' The computed values: a 1-based Object(,) for several cells, the bare value for one. A
   ''' number is a Double, an empty cell Nothing, an error its Int32 code.
   ''' </summary>
   Public ReadOnly Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
      Get
         Dim rows As Integer = _cells.RowCount()
         Dim cols As Integer = _cells.ColumnCount()
         If rows * cols = 1 Then Return CellValue(_cells.FirstCell())
         Dim values As Array = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
         For r As Integer = 1 To rows
            For c As Integer = 1 To cols
               values.SetValue(CellValue(_cells.Cell(r, c)), r, c)
            Next
         Next
         Return values
      End Get
   End Property

   Private Shared Function CellValue(ByVal cell As IXLCell) As Object
      If cell.IsEmpty() Then Return Nothing
      Dim value As Object
      Try
         value = cell.Value
      Catch ex As CalcEngineException
         Return Errors(ex.GetType()).Code
      End Try
      If TypeOf value Is String OrElse TypeOf value Is Boolean OrElse Not IsNumeric(value) Then Return value
      Return CDbl(value)
   End Function

   Public Sub [Select]()
   End Sub

   ''' <summary>
   ''' Draws the cells' shown text on a grid, a pixel for each 0.75 point, and puts the picture on
   ''' the clipboard. Every appearance and format gives this Bitmap.
   ''' </summary>
   Public Sub CopyPicture(ByVal Appearance As XlPictureAppearance, ByVal Format As XlCopyPictureFormat)
      Dim picture As New Bitmap(Pixels(Width), Pixels(Height))
      Using g As Graphics = Graphics.FromImage(picture), font As New Font(FontFamily.GenericSansSerif, 11)
         g.Clear(Color.White)
         Dim top As Integer = 0
         For r As Integer = 1 To _cells.RowCount()
            Dim h As Integer = Pixels(_cells.Row(r).WorksheetRow().Height)
            Dim left As Integer = 0
            For c As Integer = 1 To _cells.ColumnCount()
               Dim w As Integer = Pixels(ColumnPoints(_cells.Column(c).WorksheetColumn()))
               g.DrawRectangle(Pens.LightGray, left, top, w, h)
               g.DrawString(ShownText(_cells.Cell(r, c)), font, Brushes.Black, New RectangleF(left, top, w, h))
               left += w
            Next
            top += h
         Next
      End Using
      ' Excel fills the clipboard from its own process; here an STA thread of its own does.
      Dim failure As Exception = Nothing
      Dim copy As New Thread(Sub()
                                Try
                                   Clipboard.SetImage(picture)
                                Catch ex As Exception
                                   failure = ex
                                End Try
                             End Sub)
      copy.SetApartmentState(ApartmentState.STA)
      copy.Start()
      copy.Join()
      If failure IsNot Nothing Then Throw failure
   End Sub

   Private Shared Function Pixels(ByVal points As Double) As Integer
      Return CInt(System.Math.Round(points / 0.75))
   End Function

   Private Shared Function ShownText(ByVal cell As IXLCell) As String
      Try
         Return If(cell.HasFormula, Convert.ToString(cell.Value), cell.GetFormattedString())
      Catch ex As CalcEngineException
         Return Errors(ex.GetType()).Text
      End Try
   End Function
End Class
