' Stand-in for Excel's interop assembly (Excel is a host program and no registry serves its
' interop). It holds only the members that the plug-in calls, and hands the spreadsheet work
' (files, cells, formulas) to ClosedXML. There is no Excel window: Visible, Activate and Select
' change nothing that can be seen.

Public Enum XlPictureAppearance
   xlScreen = 1
   xlPrinter = 2
End Enum

Public Enum XlCopyPictureFormat
   xlBitmap = 2
   xlPicture = -4147
End Enum

Public Class Application
   Public ReadOnly Property Workbooks As Workbooks
   Public ReadOnly Property Windows As Windows
   Public Property Visible As Boolean
   Public Property DisplayAlerts As Boolean = True

   ''' <summary>
   ''' ClosedXML reads and writes formulas with a point, whatever the culture.
   ''' </summary>
   Public ReadOnly Property DecimalSeparator As String = "."

   Public Sub New()
      Workbooks = New Workbooks(Me)
      Windows = New Windows(Me)
   End Sub

   ''' <summary>
   ''' Closes every workbook without saving it.
   ''' </summary>
   Public Sub Quit()
      For Each book As Workbook In Workbooks
         book.Close(False)
      Next
   End Sub
End Class

Public Class ApplicationClass
   Inherits Application
End Class

Public Class Window
   Public Property Visible As Boolean = True
End Class

''' <summary>
''' The workbooks' windows, by workbook name.
''' </summary>
Public Class Windows
   Private ReadOnly _app As Application

   Friend Sub New(ByVal app As Application)
      _app = app
   End Sub

   Default Public ReadOnly Property Item(ByVal name As String) As Window
      Get
         Return _app.Workbooks(name).Window
      End Get
   End Property
End Class
