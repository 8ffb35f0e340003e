Imports MAPC2MAPC

' MGRS references both ways (geofunctions mgrs2utm, utm2mgrs) and plus codes (olc). Expected
' values follow the MGRS lettering: 100 km column letters A-H, J-R, S-Z by zone Mod 3, row letters
' ABCDEFGHJKLMNPQRSTUV repeating every 2,000,000 m, starting at F in even zones; bands of 8° from
' C at 80°S.
Public Class GridReferenceTests

    ' Odd zone, 1 m digits, row letter S (16 rows up): 31U ES 12345 67890 = 512345 E, 5667890 N.
    <Fact>
    Public Sub MgrsNorthReadsRowLettersInOrder()
        Dim z, e, n As Integer
        geofunctions.mgrs2utm("31UES1234567890", z, e, n)
        Assert.Equal(31, z)
        Assert.Equal(512345, e)
        Assert.Equal(5667890, n)
    End Sub

    ' One-digit even zone at 100 m: 4Q FJ 123 678 = 612300 E, 2367800 N (Hawaii).
    <Fact>
    Public Sub MgrsEvenZoneShortReferenceIsPaddedAndShifted()
        Dim z, e, n As Integer
        geofunctions.mgrs2utm("4QFJ123678", z, e, n)
        Assert.Equal(4, z)
        Assert.Equal(612300, e)
        Assert.Equal(2367800, n)
    End Sub

    ' Sydney: zone 56, 334900 E, 6252288 N (UTM south) = 56H LH 34900 52288; the program's
    ' northing is negative there.
    <Fact>
    Public Sub MgrsSouthGivesNegativeNorthing()
        Dim z, e, n As Integer
        geofunctions.mgrs2utm("56H LH 34900 52288", z, e, n)
        Assert.Equal(56, z)
        Assert.Equal(334900, e)
        Assert.Equal(6252288 - 10000000, n)
    End Sub

    ' The reverse, north (CN Tower 17T 630084 4833438) and south (Sydney as above).
    <Fact>
    Public Sub UtmToMgrsLettersBothHemispheres()
        Dim m As String = ""
        geofunctions.utm2mgrs(m, 17, 630084, 4833438)
        Assert.Equal("17TPJ3008433438", m)
        geofunctions.utm2mgrs(m, 56, 334900, 6252288 - 10000000)
        Assert.Equal("56HLH3490052288", m)
    End Sub

    ' Open Location Code specification example, with one grid digit (4 x 5 cells) more, and its
    ' 4-digit form padded to the separator.
    <Fact>
    Public Sub PlusCodeGivesThePublishedExample()
        Assert.Equal("8FVC9G8F+6X", olc.OLCEncode(47.36559, 8.524997, 10))
        Assert.Equal("8FVC9G8F+6XQ", olc.OLCEncode(47.36559, 8.524997, 11))
        Assert.Equal("8FVC0000+", olc.OLCEncode(47.36559, 8.524997, 4))
    End Sub

End Class
