' Reads the first row of the parameter table through OLE DB and, when its tearoffreport flag is
' true, writes a printer control string chosen by the tearspaceReport setting to file number 1.
' The connection string comes from asModSaleInvoicePrint. File 1 must already be open for output
' before TearOffReport_NET is called, since the method writes to it without opening it.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports AlneLor.asModSaleInvoicePrint

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    Public Sub TearOffReport_NET()
        Dim DRP As DataTable = New DataTable

        ' Errors from here on are skipped rather than raised, so a failed query leaves DRP empty
        ' and the row count check below ends the method quietly.
        On Error Resume Next
        Dim DAP As OleDbDataAdapter = New OleDbDataAdapter
        Dim CNNP As OleDbConnection = New OleDbConnection
        CNNP.ConnectionString = asModSaleInvoicePrint.ConnectionString
        CNNP.Open()
        Dim TearSQLP As String = String.Empty
        TearSQLP = "select * from parameter"
        DAP = New OleDbDataAdapter(TearSQLP, CNNP)
        ' Fill copies the rows into the DataTable, and only row 0 is read below, so the connection
        ' can be closed before the values are used.
        DAP.Fill(DRP)
        CNNP.Close()
        If DRP.Rows.Count = 0 Then Exit Sub

        ' The stored text is converted to Boolean implicitly, so a value such as True or a
        ' non-zero number enables the output and False or 0 skips it.
        If DRP.Rows(0)("tearoffreport").ToString() Then
            ' The text is compared with the integer cases numerically, and any value outside 0 to
            ' 23 matches no case, so nothing is written.
            Select Case DRP.Rows(0)("tearspaceReport").ToString()
                Case 0
                    ' Each case sends one to four groups, each starting with characters 0x1B and
                    ' 0x6A: cases 0 to 5 send one group, 6 to 11 send two, 12 to 17 three, and 18
                    ' to 23 four. Every group except the last ends in Chr(&HD8). The last group's
                    ' third character follows the same six-step order in each block, chosen by the
                    ' value mod 6. For example, 8 gives one &HD8 group followed by a group ending
                    ' in "H", since 8 mod 6 is 2.
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(0))
                Case 1
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + "$")
                Case 2
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + "H")
                Case 3
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + "l")
                Case 4
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&H90))
                Case 5
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HB4))
                Case 6
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(0))
                Case 7
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "$")
                Case 8
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "H")
                Case 9
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "l")
                Case 10
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&H90))
                Case 11
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HB4))
                Case 12
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(0))
                Case 13
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "$")
                Case 14
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "H")
                Case 15
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "l")
                Case 16
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&H90))
                Case 17
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HB4))
                Case 18
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(0))
                Case 19
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "$")
                Case 20
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "H")
                Case 21
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + "l")
                Case 22
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&H90))
                Case 23
                    Print(1, ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HD8) + ChrW(&H1B) + ChrW(&H6A) + Chr(&HB4))
            End Select
        End If

    End Sub

End Class
