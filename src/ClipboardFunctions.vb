''' <summary>
''' Exposes user32 clipboard calls to managed code. A caller opens the clipboard, checks for a
''' format or reads that format's handle, and then closes it again, because the clipboard stays open
''' until CloseClipboard is called.
''' </summary>
Public Class ClipboardFunctions

   ' Invoke APIS
   Public Declare Function OpenClipboard Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
   Public Declare Function EmptyClipboard Lib "user32.dll" () As Boolean
   Public Declare Function SetClipboardData Lib "user32.dll" (ByVal uFormat As Integer, ByVal hWnd As IntPtr) As IntPtr
   Public Declare Function CloseClipboard Lib "user32.dll" () As Boolean
   Public Declare Function GetClipboardData Lib "user32.dll" (ByVal uFormat As Integer) As IntPtr
   Public Declare Function IsClipboardFormatAvailable Lib "user32.dll" (ByVal uFormat As Integer) As Short

End Class
