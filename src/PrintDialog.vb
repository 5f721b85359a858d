' Declares part of a Windows Forms dialog: designer controls, private state fields, a public DAO
' recordset, registry constants, and ANSI advapi32 functions to open a key, read a value and close
' it.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public CommonDialog1Save As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblPartyStateCode As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents pbBillOnCloudHelp As PictureBox

    Dim W_PrintSel As Short
    Dim printDetination_ As Short
    Dim rloadrpt As Boolean

    Public Mytable1500 As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' These are registry value type codes, as reported through lpType, and HKEY_LOCAL_MACHINE is
    ''' 0x80000002 read as a signed 32-bit Integer.
    ''' </summary>
    Public Const REG_DWORD As Integer = 4
    Public Const REG_BINARY As Integer = 3
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646
    Public MenuDisp As Integer

    Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' lpData is passed ByVal as a String, so the caller must supply a buffer sized beforehand;
    ''' lpcbData carries that size in and the written byte count out.
    ''' </summary>
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' Releases a key handle that RegOpenKey returned through phkResult.
    ''' </summary>
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer

End Class
