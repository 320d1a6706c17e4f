' Adds six columns, five untyped and one integer, to a DataTable the caller passes in, changing
' that table in place.
Imports System.Data
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Enum


Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    Private Sub MR_CreateColumnForAdvanceDetailsGSTR122(ByVal dtAdv As DataTable)
        ' Any failing Add, such as a column name the table already has, is skipped, and the later
        ' columns are still added.
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("NatureOfDocument", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SrFrom", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SrTo", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("TotalNo", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cancelled", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("sno", GetType(Integer)))

    End Sub
End Class
