' Finds or opens the named workbook in Excel, then optionally closes it and quits the application.
' It reuses the shared excelMain instance if set, otherwise attaches to a running Excel process,
' otherwise starts a new instance. If any of that throws, it binds to the file through its COM
' moniker instead. Each workbook reached is recorded once in the shared wb_list string, tagged as
' connected or opened. The resulting application becomes excelMain and follows the shared
' isVisible setting before the close and quit flags are applied.
Imports SMath.Math
Imports SMath.MathML
Imports SMath.Manager
Imports SMath.Math.FunctionalAnalysis
Imports SMath.Units
Imports System.Xml.XPath
Imports Hjg.Pngcs
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Public Class ExcelFunctionPlugin
    Implements IPluginLowLevelEvaluation, IPluginHandleEvaluation

    ''' <summary>
    ''' Flags compare case-sensitively to "yes", and any other value counts as no. The workbook is
    ''' matched by file name only, so "reports\q1.xlsx" looks for an open workbook named "q1.xlsx"
    ''' in any folder. Returns "1" whenever no exception escapes.
    ''' </summary>
    Private Function excel_QUIT(ByVal connect As String, ByVal save As String, ByVal close As String, ByVal quit As String, ByVal fileName As String) As String
        initEXCEL()
        Dim eOBJ As Excel.Application = Nothing
        Dim wb As Excel.Workbook = Nothing
        Dim WB_NAME As String = System.IO.Path.GetFileName(fileName)
        Dim flag = False
        Try
            If Not excelMain Is Nothing Then
                eOBJ = excelMain
                ' Scanning first lets an already-open workbook be reused instead of being opened a
                ' second time.
                For Each book In eOBJ.Workbooks
                    If book.Name = WB_NAME Then
                        flag = True
                        Exit For
                    End If
                Next
                If flag Then
                    wb = eOBJ.Workbooks(WB_NAME)
                    If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                        wb_list += "*/\*" & wb.Name & "- connected"
                    End If
                Else
                    If System.IO.File.Exists(fileName) = False Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    wb = eOBJ.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                        wb_list += "*/\*" & wb.Name & "- opened"
                    End If
                End If
            Else
                ' GetObject attaches to a running instance only when an Excel process exists;
                ' otherwise a new application is created below.
                If Process.GetProcessesByName("Excel").GetLength(0) > 0 Then
                    eOBJ = CType(GetObject(, "Excel.Application"), Excel.Application)
                    For Each book In eOBJ.Workbooks
                        If book.Name = WB_NAME Then
                            flag = True
                            Exit For
                        End If
                    Next
                    If flag Then
                        wb = eOBJ.Workbooks(WB_NAME)
                        If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                            wb_list += "*/\*" & wb.Name & "- connected"
                        End If
                    Else
                        If System.IO.File.Exists(fileName) = False Then
                            Throw New Exception("File doesn't exist" & fileName)
                        End If
                        wb = eOBJ.Workbooks.Open(fileName)
                        If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                            wb_list += "*/\*" & wb.Name & "- opened"
                        End If
                    End If
                Else
                    If System.IO.File.Exists(fileName) = False Then
                        Throw New Exception("File doesn't exist" & fileName)
                    End If
                    eOBJ = New Excel.Application
                    wb = eOBJ.Workbooks.Open(fileName)
                    If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                        wb_list += "*/\*" & wb.Name & "- opened"
                    End If
                End If
            End If

        Catch ex As Exception 'connecting to workbook!
            ' This is the fallback for any failure above, including the missing-file exception,
            ' which is raised again here. BindToMoniker returns the workbook object for the file
            ' path, and its Parent is the hosting application.
            If System.IO.File.Exists(fileName) = False Then
                Throw New Exception("File doesn't exist" & fileName)
            End If
            wb = Marshal.BindToMoniker(fileName)
            eOBJ = wb.Parent
            If Not wb_list.Contains("*/\*" & wb.Name & "- ") Then
                wb_list += "*/\*" & wb.Name & "- opened"
            End If
        End Try
        ' Stored so that later calls reuse this instance. isVisible values other than "yes" or
        ' "no" leave the visibility unchanged.
        excelMain = eOBJ
        If isVisible = "yes" Then
            If Not excelMain.Visible Then
                excelMain.Visible = True
            End If
        ElseIf isVisible = "no" Then
            If excelMain.Visible Then
                excelMain.Visible = False
            End If
        End If

        If close = "yes" Then
            ' Saved only when save is "yes"; otherwise unsaved changes are discarded.
            wb.Close(save = "yes")
            wb = Nothing
        End If

        ' Quit does not depend on the close flag, and save takes effect only when close is "yes".
        If quit = "yes" Then
            eOBJ.Quit()
            eOBJ = Nothing
        End If
        Return "1"
    End Function

End Class
