Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2
    Public Function ParaMeterValue(ByVal d1 As String, ByVal d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
    End Function
    Function ParameterValueNextThird(ByRef d1 As String, ByRef d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        ParameterValueNextThird = ParameterValueNextFour(d1, d4, MyTempSale)
    End Function
    Public Function DecimalUpto24Num(ByVal value_Fld As Object) As Object
    End Function
    Public Sub PrintStyle()
    End Sub
    Public Function Invoice4444ProductAdd(ByRef TempSaledetail As Object, ByRef Tab2() As Short, ByRef Tval2() As String, ByRef pt2 As Object, ByRef FldName As Object, Optional ByRef FLD1 As Object = "") As Object
    End Function
    Function TaxCalOnAmtProduct(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String)
    End Function
    Public Function InterestDiscountPrint4444(ByVal pcode As Integer, ByVal invno As String, ByVal invdate As Date, ByVal invamount As Double) As Object
    End Function
End Module
