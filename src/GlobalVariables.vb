' Shared fields hold one process-wide copy of two strings and an Excel application.
Imports Microsoft.Office.Interop

Public Class GlobalVariables

   Public Shared wb_list As String = ""
   Public Shared isVisible As String = "yes"
   Public Shared excelMain As Excel.Application = Nothing


End Class
