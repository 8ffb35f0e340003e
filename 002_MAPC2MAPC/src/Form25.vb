''' <summary>
''' Tells the user a newer version is available (startup check and Help > Check for updates) and
''' where to download it. The number comes from version(); the page sits beside version.txt.
''' </summary>
Public Class Form25
    Const downloadpage As String = "https://www.mapupdates.example/mapping/"

    Private Sub Form25_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim v As String = version()
        ' "xxx" is version()'s reply when the number could not be fetched again.
        If v = "xxx" Then
            Label1.Text = "A newer version is available"
        Else
            Label1.Text = "Version " & v & " is available"
        End If
        LinkLabel1.Text = downloadpage
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            Process.Start(downloadpage)
        Catch ex As Exception
            MsgBox("Unable to open " & downloadpage)
        End Try
    End Sub
End Class
