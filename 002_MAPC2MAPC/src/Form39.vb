''' <summary>
''' Confirms the options for converting IMG files to SQL. It shows the latitude and longitude bounds
''' held in imgtosql, then edits three of its flags plus prefimgsql. OK copies the check boxes back
''' and sets imgtosql.form39ok. Cancel keeps the flags and leaves form39ok False for the caller to
''' read.
''' </summary>
Public Class Form39

    Private Sub Form39_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        imgtosql.form39ok = False
        ' The bounds come from the TRE headers of the chosen IMG files (setbounds).
        Label1.Text = "Latitude  " & lformat(imgtosql.iminlat, "##0.00000") & " to " & lformat(imgtosql.imaxlat, "##0.00000")
        Label2.Text = "Longitude " & lformat(imgtosql.iminlon, "##0.00000") & " to " & lformat(imgtosql.imaxlon, "##0.00000")
        CheckBox1.Checked = imgtosql.prefsrtmimg
        CheckBox2.Checked = imgtosql.prefzoff
        CheckBox3.Checked = imgtosql.oversize
        CheckBox4.Checked = prefimgsql
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        imgtosql.prefsrtmimg = CheckBox1.Checked
        imgtosql.prefzoff = CheckBox2.Checked
        imgtosql.oversize = CheckBox3.Checked
        prefimgsql = CheckBox4.Checked
        imgtosql.form39ok = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
