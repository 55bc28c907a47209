' Declares a structure nested in Form1 that bundles a path string with three further strings as
' one record.
Imports Sage.Manufacturing.BusinessObjects
Imports Excel = Microsoft.Office.Interop.Excel
Imports Sage.ObjectStore
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Common.Syscon


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Being a Structure, assigning or passing it by value copies all four fields, so edits to a
    ''' copy leave the original unchanged.
    ''' </summary>
    Structure CompStructure
        Dim sPath As String
        Dim sNominal As String
        Dim sCC As String
        Dim sDept As String
    End Structure


End Class
