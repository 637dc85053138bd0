' Holds a shared file-kind string and a per-instance Excel workbook.
Imports Microsoft.Office.Interop

Public Class GlobalVariables
    Public Shared FileKind As String
    Public twb As Excel.Workbook
End Class
