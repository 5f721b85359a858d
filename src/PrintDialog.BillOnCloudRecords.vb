' Adds a default bill-on-cloud print record to DISTRIBUTIONPARAMETER when the given code has one
' and the record is not yet there. CreateDefaultBillOnCloudRecords maps the code to a record name
' and report file, checks the caller's table for that name, and inserts a row only when it is
' missing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Windows
Imports System.Drawing

Imports System.Data.SqlClient


Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form


#Region "CloudNemInvoicing"

    Public Sub CreateDefaultBillOnCloudRecords(ByVal dtDist As DataTable, ByVal tg As Integer)

        Dim cn As New OleDbConnection(ConnectionString)

        Dim db As Integer = 0
        Dim rName As String = ""
        Dim rptName As String = ""

        ' db keeps the raw code, which goes into REMARKSSTYLE; for example, tg 1202 inserts
        ' REMARKSSTYLE 1202 with HEADLINE10 BILLSONCLOUD_PACK.rpt.
        db = tg
        If tg = 1102 Then

            rName = "BillOnCloud_SALE"
            rptName = "BILLSONCLOUD_SALE.rpt"
        ElseIf tg = 1202 Then

            rName = "BillOnCloud_PACK"
            rptName = "BILLSONCLOUD_PACK.rpt"
        ElseIf tg = 1502 Then

            rName = "BillOnCloud_MRT"
            rptName = "BILLSONCLOUD_MRT.rpt"
        ElseIf tg = 2402 Then

            rName = "BillOnCloud_PORD"
            rptName = "BILLSONCLOUD_PORD.rpt"
        ElseIf tg = 3302 Then

            rName = "BillOnCloud_TOUT"
            rptName = "BILLSONCLOUD_TOUT.rpt"
        ElseIf tg = 31002 Then

            rName = "BillOnCloud_QUOT"
            rptName = "BILLSONCLOUD_QUOT.rpt"
        ElseIf tg = 5202 Then

            rName = "BillOnCloud_JRL"
            rptName = "BILLSONCLOUD_JRL.rpt"
        ElseIf tg = 5302 Then

            rName = "BillOnCloud_MJRL"
            rptName = "BILLSONCLOUD_MJRL.rpt"
        Else
            ' An unlisted code leaves the table untouched and never opens the connection.
            Exit Sub
        End If

        ' Only dtDist as passed in decides whether the record exists, because the database is not
        ' queried here, so the caller must supply rows loaded from DISTRIBUTIONPARAMETER.
        Dim foundItem() As DataRow = dtDist.Select("recordname='" + rName + "'", "")

        If foundItem.Length = 0 Then

            Dim sql As String = "INSERT INTO DISTRIBUTIONPARAMETER(RECORDNAME,REMARKSSTYLE,HEADLINE10) VALUES('" + rName + "'," + db.ToString + ",'" + rptName + "')"
            Using cmd As OleDbCommand = New OleDbCommand()
                cmd.Connection = cn
                cmd.CommandText = sql
                cmd.CommandType = CommandType.Text
                ' The connection opens only when an insert is needed and closes as soon as the
                ' command has run.
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            End Using

        End If


    End Sub
#End Region

End Class
