' Helpers for turning numbers into words and for reading a rate out of a delimited text field.
' AppendNumberWords adds one English word to a caller's string, and RG_ReturnGstTaxPer splits a
' "|PMS|"-separated field and returns the third piece as a number.
Imports ADODB
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation


Partial Module PmsModDos1

    ''' <summary>
    ''' rps is passed ByRef, so the word lands in the caller's variable. A value such as 45 matches
    ''' no Case and adds nothing, so "Forty Five" needs two calls, with 40 and then 5.
    ''' </summary>
    Function AppendNumberWords(ByRef F As Object, ByRef rps As Object)
        ' Any error while comparing F or appending is skipped, so rps is left as it was.
        On Error Resume Next
        ' Zero, values above 90 and non-tens between 21 and 89 add no text.
        Select Case F
            Case 1
                rps = rps + " One"
            Case 2
                rps = rps + " Two"
            Case 3
                rps = rps + " Three"
            Case 4
                rps = rps + " Four"
            Case 5
                rps = rps + " Five"
            Case 6
                rps = rps + " Six"
            Case 7
                rps = rps + " Seven"
            Case 8
                rps = rps + " Eight"
            Case 9
                rps = rps + " Nine"
            Case 10
                rps = rps + " Ten"
            Case 11
                rps = rps + " Eleven"
            Case 12
                rps = rps + " Twelve"
            Case 13
                rps = rps + " Thirteen"
            Case 14
                rps = rps + " Fourteen"
            Case 15
                rps = rps + " Fifteen"
            Case 16
                rps = rps + " Sixteen"
            Case 17
                rps = rps + " Seventeen"
            Case 18
                rps = rps + " Eighteen"
            Case 19
                rps = rps + " Nineteen"
            Case 20
                rps = rps + " Twenty"
            Case 30
                rps = rps + " Thirty"
            Case 40
                rps = rps + " Forty"
            Case 50
                rps = rps + " Fifty"
            Case 60
                rps = rps + " Sixty"
            Case 70
                rps = rps + " Seventy"
            Case 80
                rps = rps + " Eighty"
            Case 90
                rps = rps + " Ninety"
        End Select
    End Function

    ''' <summary>
    ''' Empty input returns 0.0.
    ''' </summary>
    Function RG_ReturnGstTaxPer(txtfld As String)
        Dim apos() As String
        Dim IgstTaxPer As Double = 0.0
        If txtfld <> "" Then
            apos = Split(txtfld, "|PMS|")
            ' Needs at least two separators, or apos(2) throws. Val reads only the leading digits,
            ' so "x|PMS|y|PMS|18%" gives 18 and non-numeric text gives 0.
            IgstTaxPer = Val(apos(2))
        End If
        Return IgstTaxPer

    End Function


End Module
