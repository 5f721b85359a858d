Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module PmsModDos1
    Function ProdColumnHeader(ByRef Tabs() As Short, ByRef tval() As String, Optional ByVal PT As Short = 0) As Object
    End Function
    Function InsertSpace(ByVal NoOfLines As Object, ByRef Tabs() As Short, ByRef RowTabs() As Short, ByRef RowVal() As String, ByVal HeadCount As Object, ByVal RowCount As Object) As Object
    End Function
    Function RG_ReturnSaleQuery(ByVal Dtable As String, ByVal InvNo As Object, ByVal Mtable As String) As String
    End Function
End Module
