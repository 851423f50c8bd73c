' About window that shows a version number, opens a mail link and a web page through the shell,
' enlarges the logo picture while the mouse is over it, and closes itself when it loses focus.
Imports System.Windows.Forms.Application
Imports System.Data.OleDb
Imports System.IO.Path

Public Class about
    Private Sub about_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Reads the file version of webcam.exe in the application folder, not this assembly's
        ' version, so the label follows that executable.
        Me.lblVersion.Text = "Version: " & Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\webcam.exe").FileVersion
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Diagnostics.Process.Start("mailto:info@vendor.example")
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        ' Passes a bare host name to Process.Start, which hands it to the shell to open.
        Diagnostics.Process.Start("www.vendor.example")

    End Sub

    ''' <summary>
    ''' Width grows by 30 while Left moves by 15, so the picture widens evenly on both sides;
    ''' MouseLeave reverses both changes exactly.
    ''' </summary>
    Private Sub PictureBox2_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseEnter
        Me.PictureBox2.Width = 330
        Me.PictureBox2.Height = 100
        Me.PictureBox2.Left -= 15

    End Sub

    Private Sub PictureBox2_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseLeave
        Me.PictureBox2.Width = 300
        Me.PictureBox2.Height = 100
        Me.PictureBox2.Left += 15

    End Sub

    ''' <summary>
    ''' Closing on Deactivate means that clicking any other window dismisses the form.
    ''' </summary>
    Private Sub about_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Me.Close()
    End Sub
End Class
