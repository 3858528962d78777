' Shared fields; readCell and writeCell quit the Excel instance stored here.
Imports Microsoft.Office.Interop

Public Class Globals
     Public Shared WbList As String = "", Visible As Boolean = True, Excel As Excel.Application = Nothing
End Class
