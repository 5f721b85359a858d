' Launches the program under mono with no arguments and polls the X window tree until a window
' named MDIParent1 appears. It then builds that form in this process to check its top-level menus.
Imports System.Diagnostics
Imports System.Windows.Forms

Public Class StartTests
    ''' <summary>Started with no command line, Sub Main shows the menu window with its Sale and Other Entry menus.</summary>
    <Fact>
    Public Sub NoCommandLineShowsTheMenuWindow()
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ProgramDir, "AlneLor.exe") & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim shown As Boolean = False
        Using p As Process = Process.Start(psi)
            Try
                ' Polling every half second stops on the window, on the process exiting, or after
                ' 60 seconds.
                Dim until As Date = Now.AddSeconds(60)
                Do Until shown OrElse p.HasExited OrElse Now > until
                    Threading.Thread.Sleep(500)
                    Using w As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                        shown = w.StandardOutput.ReadToEnd().Contains("""MDIParent1""")
                    End Using
                Loop
            Finally
                ' Killing the process keeps its window from lingering after the test.
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
        Assert.True(shown, "the menu window did not show")
        Using f As New AlneLor.MDIParent1
            ' Every top-level item is cast to ToolStripMenuItem, so the check expects only menus
            ' there, in this order.
            Dim menus = f.MenuStrip.Items.Cast(Of ToolStripMenuItem)().Select(Function(m) m.Text).ToArray()
            Assert.Equal({"Sale", "Other Entry"}, menus)
        End Using
    End Sub
End Class
