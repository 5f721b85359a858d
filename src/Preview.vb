Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The DOS print preview (PrintDialog, "Show Print Preview (DOS)"): shows the print file
''' WAreaAppPath\print.txt read-only in a fixed-pitch box, without the printer's control codes.
''' </summary>
Friend Class Preview
    Inherits System.Windows.Forms.Form
    Public WithEvents Text1 As New TextBox

    Private Sub Preview_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Me.Text = "Print Preview"
        Me.WindowState = FormWindowState.Maximized
        Text1.Multiline = True : Text1.ReadOnly = True : Text1.WordWrap = False
        Text1.ScrollBars = ScrollBars.Both : Text1.Dock = DockStyle.Fill
        Text1.Font = New Font(FontFamily.GenericMonospace, 10)
        Me.Controls.Add(Text1)
        ' ESC with its one-byte argument (j, !, -, W) or alone, then the pitch and page bytes.
        Text1.Text = Regex.Replace(File.ReadAllText(WAreaAppPath & "\print.txt", System.Text.Encoding.Default), "\x1B[-j!W]?.|[\x0C\x0E\x0F\x12\x14]", "", RegexOptions.Singleline)
        Text1.Select(0, 0)
    End Sub
End Class
