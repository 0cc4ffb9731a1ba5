Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Two xUnit checks on the program's window: one starts dtrArray.exe under mono and lets xdotool
''' wait up to 60 seconds for a window titled "DataReader - Array", and the other clicks Button1 of
''' a Form1 twice and compares ListBox1's items.
''' </summary>
Public Class Form1Tests
    Private Const Separador As String = "#-------------------------------------------"

    <Fact>
    Public Sub TheProgramOpensItsWindow()
        Dim program As Process = Process.Start("mono", """" & Path.Combine(AppContext.BaseDirectory, "dtrArray.exe") & """")
        Try
            Dim search As Process = Process.Start("xdotool", "search --sync --name ""DataReader - Array""")
            Assert.True(search.WaitForExit(60000), "the window did not come up")
            Assert.Equal(0, search.ExitCode)
        Finally
            program.Kill()
        End Try
    End Sub

    ' Needs MariaDB holding src/Estoque.sql and the stand-in in stubs/SqlServer running.
    <Fact>
    Public Sub TheButtonListsCategory3OnEachClick()
        Dim fields As String() = {"3", "Teclado", "89.90", "3", Separador,
                                  "4", "Mouse", "", "3", Separador,
                                  "5", "Monitor", "799.00", "3", Separador}
        Using form As New Form1()
            form.Show()
            Dim button As Button = CType(form.Controls("Button1"), Button)
            Dim list As ListBox = CType(form.Controls("ListBox1"), ListBox)
            button.PerformClick()
            Assert.Equal(fields, list.Items.Cast(Of String)())
            button.PerformClick()
            ' The second click must append the same 15 items after the first 15, so ListBox1 is
            ' not expected to be cleared between clicks.
            Assert.Equal(fields.Concat(fields), list.Items.Cast(Of String)())
        End Using
    End Sub
End Class
