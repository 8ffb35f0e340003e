''' <summary>
''' Converts datum names between the spellings in mydatums and those in ozidatums, and projection
''' names to and from small integer codes. The datum lookups are case-insensitive and work by
''' matching index in the two parallel arrays; when nothing matches, the input comes back unchanged.
''' The projection functions use positions in myproj, where code 0 means none.
''' </summary>
Module ozitrans
    Friend regmod As Integer = 142857
    ''' <summary>
    ''' mydatums and ozidatums pair by index, so both must keep the same length and order; e.g.
    ''' "S-42" at index 17 maps to "S42".
    ''' </summary>
    Dim mydatums() As String = New String() _
             {"potsdam", _
              "ascension island '58", _
              "astronomic stn '52", _
              "Australian Geod '66", _
              "Australian Geod '84", _
              "GDA94-1994", _
              "Austria MGI", _
              "Bogota Obsrvatry", _
              "ED50 Spain Portugal", _
              "Geodetic Datum '49", _
              "Israel", _
              "ISTS 073 ASTRO '69", _
              "Nahrwn Saudi Arabia", _
              "NTF", _
              "Prov So Amricn '56", _
              "Prov So Chilean '63", _
              "Pulkovo 1942 Russia", _
              "S-42", _
              "South American '69", _
              "Wake-Eniwetok '60"}
    Dim ozidatums() As String = New String() _
             {"potsdam rauenberg dhdn", _
              "ascension island 1958", _
              "astronomic stn 1952", _
              "Australian Geodetic 1966", _
              "Australian Geodetic 1984", _
              "Australian Geocentric 1994 (GDA94)", _
              "Austrian", _
              "Bogota Observatory", _
              "European 1950 (Spain and Portugal)", _
              "Geodetic Datum 1949", _
              "Israeli", _
              "ISTS 073 ASTRO 1969", _
              "Nahrwn Saudi Arbia", _
              "NTF France", _
              "Prov So Amrican 1956", _
              "Prov So Chilean 1963", _
              "Pulkovo 1942 (1)", _
              "S42", _
              "South American 1969", _
              "Wake-Eniwetok 1960"}

    ''' <summary>
    ''' Index 0 is the empty entry that stands for no projection; indices 1 to 7 are the codes that
    ''' oziproj returns and oziname accepts.
    ''' </summary>
    Dim myproj() As String = New String() _
            {"", _
             "Transverse Mercator", _
             "Lambert Conformal Conic", _
             "Albers Equal Area", _
             "Polyconic", _
             "Stereographic", _
             "Oblique Mercator", _
             "Bonne"}
    Friend Function my2ozi(ByVal d1 As String) As String
        Dim a0 As Integer
        my2ozi = d1
        For a0 = 0 To UBound(mydatums)
            If LCase(d1) = LCase(mydatums(a0)) Then
                my2ozi = ozidatums(a0)
                Exit For
            End If
        Next
    End Function
    Friend Function ozi2my(ByVal d1 As String) As String
        Dim a0 As Integer
        ozi2my = d1
        For a0 = 0 To UBound(ozidatums)
            If LCase(d1) = LCase(ozidatums(a0)) Then
                ozi2my = mydatums(a0)
                Exit For
            End If
        Next
    End Function
    Friend Function oziproj(ByVal s As String) As Integer
        Dim a0 As Integer
        For a0 = 1 To UBound(myproj)
            ' Compares s against the first Len(s) characters of each entry, so a prefix such as
            ' "lambert" returns 2; the first entry that matches wins.
            If LCase(s) = Left(LCase(myproj(a0)), Len(s)) Then
                oziproj = a0
                Exit Function
            End If
        Next
        oziproj = 0
    End Function
    Friend Function oziname(ByVal i As String) As String
        ' CDbl throws on text that is not numeric, and CInt rounds fractions to even, so "2.5"
        ' gives code 2 and "1.6" also gives 2.
        If CDbl(i) > 0 And CDbl(i) <= UBound(myproj) Then
            oziname = myproj(CInt(i))
        Else
            oziname = ""
        End If
    End Function
End Module
