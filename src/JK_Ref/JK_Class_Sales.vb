' Declares one delegate type in the JK_Ref namespace for methods that take a single Boolean and
' return nothing.
#Region "IMPORTS"
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

#End Region

Namespace JK_Ref
    ''' <summary>
    ''' Any Sub with exactly one ByVal Boolean parameter can be bound to this delegate.
    ''' </summary>
    Public Delegate Sub CheckBoxClickedHandler(ByVal state As Boolean)
End Namespace
