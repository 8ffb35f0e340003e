''' <summary>
''' Lets the user choose one place, either from the history of earlier choices or from an XML
''' place-name search, and passes its coordinates on as a one-point area. places holds the listed
''' rows as "name|lat|lon" strings from index 1, so list row r is places(r + 1). The load fills
''' places from geoplaces, a search replaces it, and selecting a row fills the name and coordinate
''' boxes. OK validates the coordinates, stores the area and settings, moves the place to the top of
''' geoplaces and sets form20OK.
''' </summary>
Public Class Form20
    Dim i As Integer
    ' Each entry, whether from the history or from a search, is "name|lat|lon" like a GeoPlace line.
    Dim places() As String

    Private Sub Form20_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        form20OK = False
        TextBox1.Text = lastplace
        TextBox2.Text = prefcountry
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = preftmargin
        ' The list starts with the places chosen before, geoplaces(1..ngp).
        ReDim places(ngp)
        For i = 1 To ngp
            places(i) = geoplaces(i)
        Next
        showplaces()
    End Sub

    Private Sub showplaces()
        Dim p() As String
        ListBox1.Items.Clear()
        ' UBound is the entry count because the load and the search both size the array with slot
        ' 0 left empty; after ReDim places(0) no row is listed.
        For i = 1 To UBound(places)
            p = Split(places(i), "|")
            If UBound(p) >= 2 Then
                ListBox1.Items.Add(p(0) & "   " & p(1) & ", " & p(2))
            Else
                ListBox1.Items.Add(places(i))
            End If
        Next
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Searches the GeoNames-style service named by the GeoNamesURL setting, e.g.
        ' http://api.geonames.org/search?username=demo, adding q, country and maxRows.
        Dim url, reply As String
        Dim n As Integer
        If Trim(TextBox1.Text) = "" Then Exit Sub
        url = prefgeonames
        ' The configured URL may already carry a query, such as a user name, so the first added
        ' parameter is joined with & rather than a second ?.
        If InStr(url, "?") = 0 Then url = url & "?" Else url = url & "&"
        url = url & "q=" & Uri.EscapeDataString(Trim(TextBox1.Text)) & "&maxRows=20"
        If Trim(TextBox2.Text) <> "" Then url = url & "&country=" & Uri.EscapeDataString(Trim(TextBox2.Text))
        ldisptt(url)
        Dim client As New System.Net.WebClient
        client.Encoding = System.Text.Encoding.UTF8
        Cursor.Current = Cursors.WaitCursor
        Try
            reply = client.DownloadString(url)
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MsgBox("Place search failed : " & ex.Message)
            Exit Sub
        End Try
        Cursor.Current = Cursors.Default

        Dim doc As XDocument
        Try
            doc = XDocument.Parse(reply)
        Catch ex As Exception
            MsgBox("Place search gave no readable answer")
            Exit Sub
        End Try
        ' The service reports a fault as <status message="..."/>.
        For Each st As XElement In doc.Descendants("status")
            ' This runs before places is cleared, so a fault reply keeps the list already shown.
            MsgBox("Place search : " & CStr(st.Attribute("message")))
            Exit Sub
        Next
        n = 0
        ' Results replace the rows in places only; geoplaces is changed only when OK is pressed.
        ReDim places(0)
        For Each g As XElement In doc.Descendants("geoname")
            n = n + 1
            ReDim Preserve places(n)
            places(n) = CStr(g.Element("name")) & ", " & CStr(g.Element("countryCode")) & "|" & _
                lstr(Val(CStr(g.Element("lat")))) & "|" & lstr(Val(CStr(g.Element("lng"))))
        Next
        showplaces()
        If n = 0 Then MsgBox("No place found")
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        Dim p() As String
        If ListBox1.SelectedIndex < 0 Then Exit Sub
        p = Split(places(ListBox1.SelectedIndex + 1), "|")
        If UBound(p) < 2 Then Exit Sub
        TextBox1.Text = p(0)
        TextBox3.Text = p(1)
        TextBox4.Text = p(2)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim lat, lon As Double
        Dim entry As String
        Dim j As Integer
        If Trim(TextBox3.Text) = "" Or Trim(TextBox4.Text) = "" Then
            MsgBox("Choose a place or type its latitude and longitude")
            Exit Sub
        End If
        ' Commas are accepted as decimal points; otherwise Val would read "51,5" as 51.
        lat = Val(Replace(TextBox3.Text, ",", "."))
        lon = Val(Replace(TextBox4.Text, ",", "."))
        If Math.Abs(lat) > 85 Or Math.Abs(lon) > 180 Then
            MsgBox("Invalid latitude or longitude")
            Exit Sub
        End If
        ' A single point: load_place widens it by the margin in tiles.
        minlata = lat : maxlata = lat
        minlona = lon : maxlona = lon
        preftmargin = Val(TextBox5.Text)
        prefcountry = Trim(TextBox2.Text)
        lastplace = Trim(TextBox1.Text)
        If lastplace = "" Then lastplace = lstr(lat) & " " & lstr(lon)

        ' The chosen place goes to the top of the history; an equal entry further down is dropped
        ' and the history keeps at most 20 places.
        entry = lastplace & "|" & lstr(lat) & "|" & lstr(lon)
        ' j becomes the slot to overwrite: the duplicate's position, else one past the end, or
        ' slot 20 when full. With 20 places and a new entry, j = 20 and the shift drops the
        ' oldest; with the entry found at 5, places 1..4 move to 2..5 over it.
        j = 0
        For i = 1 To ngp
            If geoplaces(i) = entry Then j = i : Exit For
        Next
        If j = 0 Then
            If ngp < 20 Then
                ngp = ngp + 1
                If ngp > UBound(geoplaces) Then ReDim Preserve geoplaces(ngp + 10)
            End If
            j = ngp
        End If
        For i = j To 2 Step -1
            geoplaces(i) = geoplaces(i - 1)
        Next
        geoplaces(1) = entry

        form20OK = True
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
