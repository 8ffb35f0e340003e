' Stand-in for the GeoNames place search web service, used by MAPC2MAPC's "Define with Geonames"
' dialog (Form20) in runs and tests, since no such server is reachable here. It is an HttpListener
' on 127.0.0.1 that answers /search?q=NAME[&country=CC][&maxRows=N] in the service's XML layout
' from the small list of places below. Start it with "mono geonames.exe [port]" (default 8765) and
' point the program at it with the line GeoNamesURL=http://127.0.0.1:8765/search in mapc2mapc.ini.
' It prints "Listening on <url>" once it accepts requests and runs until it is stopped.

Imports System.Net
Imports System.Text

Module Program

    ' name, country code, country name, latitude, longitude
    ReadOnly places(,) As String = {
        {"London", "GB", "United Kingdom", "51.50853", "-0.12574"},
        {"Londonderry", "GB", "United Kingdom", "54.9981", "-7.30934"},
        {"Edinburgh", "GB", "United Kingdom", "55.95206", "-3.19648"},
        {"Cardiff", "GB", "United Kingdom", "51.48", "-3.18"},
        {"Keswick", "GB", "United Kingdom", "54.60039", "-3.13451"},
        {"Fort William", "GB", "United Kingdom", "56.81981", "-5.10524"},
        {"London", "CA", "Canada", "42.98339", "-81.23304"},
        {"Paris", "FR", "France", "48.85341", "2.3488"},
        {"Chamonix-Mont-Blanc", "FR", "France", "45.92375", "6.86933"},
        {"Zermatt", "CH", "Switzerland", "46.02126", "7.74912"},
        {"Hobart", "AU", "Australia", "-42.87936", "147.32941"},
        {"Queenstown", "NZ", "New Zealand", "-45.03023", "168.66271"}}

    Sub Main(args As String())
        Dim port As String = "8765"
        If args.Length > 0 Then port = args(0)
        Dim prefix As String = "http://127.0.0.1:" & port & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Listening on " & prefix & "search")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String = answer(ctx.Request.QueryString("q"), ctx.Request.QueryString("country"), ctx.Request.QueryString("maxRows"))
            Console.WriteLine(ctx.Request.Url.ToString())
            Dim b As Byte() = Encoding.UTF8.GetBytes(body)
            ctx.Response.ContentType = "text/xml;charset=UTF-8"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.OutputStream.Close()
        Loop
    End Sub

    ' Places whose name holds q (any case), in the given country if one is named.
    Function answer(q As String, country As String, maxRows As String) As String
        Dim sb As New StringBuilder
        sb.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbLf & "<geonames style=""MEDIUM"">" & vbLf)
        If String.IsNullOrEmpty(q) Then
            sb.Append("<status message=""missing parameter q"" value=""14""/>" & vbLf & "</geonames>" & vbLf)
            Return sb.ToString()
        End If
        Dim max As Integer = 100
        If Not String.IsNullOrEmpty(maxRows) Then max = CInt(Val(maxRows))
        Dim hits As New List(Of Integer)
        For i As Integer = 0 To places.GetUpperBound(0)
            If places(i, 0).IndexOf(q, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            If Not String.IsNullOrEmpty(country) AndAlso Not String.Equals(places(i, 1), country, StringComparison.OrdinalIgnoreCase) Then Continue For
            hits.Add(i)
        Next
        sb.Append("<totalResultsCount>" & hits.Count & "</totalResultsCount>" & vbLf)
        For Each i As Integer In hits.Take(max)
            sb.Append("<geoname>" & vbLf)
            sb.Append("<toponymName>" & places(i, 0) & "</toponymName>" & vbLf)
            sb.Append("<name>" & places(i, 0) & "</name>" & vbLf)
            sb.Append("<lat>" & places(i, 3) & "</lat>" & vbLf)
            sb.Append("<lng>" & places(i, 4) & "</lng>" & vbLf)
            sb.Append("<countryCode>" & places(i, 1) & "</countryCode>" & vbLf)
            sb.Append("<countryName>" & places(i, 2) & "</countryName>" & vbLf)
            sb.Append("<fcl>P</fcl>" & vbLf & "<fcode>PPL</fcode>" & vbLf)
            sb.Append("</geoname>" & vbLf)
        Next
        sb.Append("</geonames>" & vbLf)
        Return sb.ToString()
    End Function

End Module
