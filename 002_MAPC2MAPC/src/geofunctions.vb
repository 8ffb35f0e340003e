' Converts positions between image pixels, projected grid coordinates and WGS 84
' latitude/longitude for a calibrated map, and formats the results as text. A world value
' describes one map: xy2g and g2xy turn pixels into grid values and back (affine, bilinear,
' polynomial or pick-point weighted), and xy2ll, ne2ll and ll2xy dispatch on world.grid to the
' OSGB, UTM, Mercator, Swiss or configurable-grid routines, with datum shifts done by x2wgs and
' wgs2x on top of the ECEF conversions. getprj and proj2tfw fill grids(grno), datums(0) and p2p
' from projection text. Shared module state matters: osdinit must fill osd before the OS routines
' shift anything, the conic constants kNN/kFF/kro0/kc are cached under the grid name in grcalcd,
' and p2pn/p2pe/p2pz keep the last grid values for form_grid.
Option Explicit On

Imports MAPC2MAPC.Module1
Imports MAPC2MAPC.bi_linear
Imports MAPC2MAPC.polar
Imports MAPC2MAPC.Module4
Module geofunctions

  ''' <summary>
  ''' Built-in grid codes are zero or negative; any positive world.grid is used directly as an index
  ''' into grids(), which is how xy2ll, ne2ll, ll2xy and Grid_description tell a configurable grid
  ''' from these fixed ones.
  ''' </summary>
  Friend Const Grid_LL As Integer = 0
  Friend Const Grid_OS As Integer = -1
  Friend Const Grid_UTM As Integer = -2
  Friend Const Grid_Mercator As Integer = -3
  Friend Const Grid_Grid As Integer = -4
  Friend Const Grid_Swiss As Integer = -5
  Friend Const Grid_LLQuad As Integer = -6
  Friend Const Grid_LLCubic As Integer = -7
  Friend Const Grid_SphMerc As Integer = -8
  Friend Const Grid_SwissPlus As Integer = -9
  'pi
  Public kpi As Double = 3.14159265358979
  'conversion from degrees to radians
  Public kdeg2rad As Double = kpi / 180
  ''' <summary>
  ''' Projection constants for the Lambert conformal conic and Albers branches, computed in ll2g or
  ''' g2ll and reused while grcalcd still holds the same grid name; ll2g and g2ll share them, so
  ''' either one may leave values the other relies on.
  ''' </summary>
  Public kNN, kFF, kro0, kc As Double

  'variables used for projection/datumtransform
  Public p2pn As Double
  ''' <summary>
  ''' p2pn and p2pe receive the grid northing and easting of the most recent xy2ll or ll2xy call;
  ''' form_grid prints them for positive grid codes and the Swiss grid, so it shows stale values
  ''' unless one of those ran for the same point first.
  ''' </summary>
  Public p2pe As Double
  ''' <summary>
  ''' Zone last passed to ll2xy's UTM branch, stored as text; other branches store whatever zone
  ''' value the local variable held, which is zero.
  ''' </summary>
  Public p2pz As String

  ''' <summary>
  ''' Name of the grid whose LCC or Albers constants currently sit in kNN, kFF, kro0 and kc; the
  ''' cache is keyed only by name, so two grids sharing a name also share constants.
  ''' </summary>
  Public grcalcd As String

  ''' <summary>
  ''' Calibration of one image: xy2g maps pixel (x, y) to easting = x0 + x*tf1 + y*tf3 + x*y*tfxy
  ''' and northing = y0 + x*tf2 + y*tf4 + x*y*tfyx, and g2xy inverts that; grid selects the
  ''' projection routine and datum indexes datums().
  ''' </summary>
  Public Structure world
    Public tf1 As Double    'world file parameters
    Public tf2 As Double
    Public tf3 As Double
    Public tf4 As Double
    Public x0 As Double     'world file parameters
    Public y0 As Double
    ''' <summary>
    ''' When either cross term is non-zero the mapping is bilinear and g2xy hands the inverse to
    ''' revbilinear instead of solving the plain affine system.
    ''' </summary>
    Public tfxy As Double   'second order parameters
    Public tfyx As Double   'second order parameters
    Public grid As Integer  'type of grid (negative numbers indicate standard grid)
    Public datum As Integer 'datum for datum shift
    Public zone As String
    ''' <summary>
    ''' Polynomial fits for the quadratic and cubic grid codes: rows 1 and 2 give easting and
    ''' northing from pixels (used by xy2g), rows 3 and 4 give pixels from easting and northing
    ''' (used by g2xy); columns 1 to 10 hold the constant, x, y, x², xy, y², x³, x²y, y²x and y³
    ''' terms.
    ''' </summary>
    Public coeffs(,) As Double
    ''' <summary>
    ''' When True, xy2g and g2xy ignore x0/y0 and blend the pick points instead, using tf1..tf4 only
    ''' as the local slope around each point.
    ''' </summary>
    Public rubber As Boolean
    Public wide As Integer  'width of Image (in pixels)
    Public high As Integer  'height of Image (in pixels)
    ''' <summary>
    ''' diag and gdiag are the numerators of the inverse-distance weights in xy2g and g2xy; because
    ''' the weighted sums are divided by the summed weights, their size cancels out and only the
    ''' relative distances matter.
    ''' </summary>
    Public diag As Single   'diagonal of Image (in pixels)
    Public gdiag As Single   'diagonal of grid defined on Image

    ''' <summary>
    ''' Resets the mapping to zero with grid code 0 (plain latitude/longitude) and zone "0"; datum,
    ''' wide, high, diag and gdiag keep their old values. ReDim gives coeffs indices 0..4 by 0..10,
    ''' so rows 1–4 and columns 1–10 used by the fits all exist.
    ''' </summary>
    Sub Initialize()
      grid = 0
      x0 = 0
      y0 = 0
      tf1 = 0
      tf2 = 0
      tf3 = 0
      tf4 = 0
      tfxy = 0
      tfyx = 0
      zone = "0"
      rubber = False
      ReDim coeffs(4, 10)
    End Sub


  End Structure

  'define a datum
  Public Structure datum
    Public name As String
    ''' <summary>
    ''' da and df are subtracted from the WGS 84 semi-major axis and flattening to give this datum's
    ''' ellipsoid, in x2wgs, wgs2x, ll2g, g2ll and the UTM routines.
    ''' </summary>
    Public da As Double
    Public df As Double
    ''' <summary>
    ''' dx, dy and dz are ECEF translations in metres, added by x2wgs and subtracted by wgs2x.
    ''' </summary>
    Public dx As Double
    Public dy As Double
    Public dz As Double
    ''' <summary>
    ''' Scale s and rotations rx, ry, rz take part only when s is non-zero; the rotations multiply
    ''' coordinates directly, so they must be in radians. With s zero, x2wgs and wgs2x apply the
    ''' translations alone.
    ''' </summary>
    Public s As Double
    Public rx As Double
    Public ry As Double
    Public rz As Double
    ''' <summary>
    ''' Prime meridian offset in degrees: x2wgs adds it to the longitude before converting, wgs2x
    ''' subtracts it afterwards.
    ''' </summary>
    Public pm As Double
  End Structure

  'define a rectangular grid
  Public Structure grid
    Public grname As String
    Public grdatum As datum
    ''' <summary>
    ''' Projection code read by ll2g and g2ll: 1 transverse Mercator, 2 Lambert conformal conic, 3
    ''' Albers, 4 polyconic, 5 stereographic, 6 oblique Mercator, 7 Bonne; any other value leaves
    ''' their outputs untouched.
    ''' </summary>
    Public grt As Short
    ''' <summary>
    ''' Set by getprj for grids built from projection text; Grid_description then reports a
    ''' calibration-made grid instead of the name.
    ''' </summary>
    Public grmade As Boolean
    ''' <summary>
    ''' Latitude and longitude of the projection origin in degrees; grtolon is also the central
    ''' meridian.
    ''' </summary>
    Public grtolat As Double
    Public grtolon As Double
    Public grfe As Double
    Public grfn As Double
    Public grsf As Double
    Public grsz As Byte
    Public grse As Byte
    Public grsn As Byte
    ''' <summary>
    ''' Standard parallels for the conic projections; for oblique Mercator grlat1 holds the azimuth
    ''' of the centre line (projparam2grid stores azimuth parameters here) and grlat2 the angle that
    ''' rotates the result.
    ''' </summary>
    Public grlat1 As Double
    Public grlat2 As Double
    ''' <summary>
    ''' Multiplier from the grid's linear unit to metres, applied by getprj to the false origin and
    ''' by proj2tfw to the world parameters.
    ''' </summary>
    Public grunit As Double
  End Structure


  'define datum parameters for OSBG grid
  Public osd As datum
  'define datum parameters for Irish Grid
  Public igd As datum
  'show computed gridlines rectified
  Public rectify As Boolean

  'initialize osd constants
  Public Sub osdinit()
    'initialize datum parameters for OS-grid
    osd.da = 573.604
    osd.df = 0.00001196002
    ' Only the axis, flattening and translation values are set, so s stays zero and x2wgs/wgs2x
    ' use their translation-only branch for both osd and igd. Until this runs both structures hold
    ' zeros and the OS conversions shift nothing.
    osd.dx = 375
    osd.dy = -111
    osd.dz = 431
    'initialize datum parameters for I-grid
    igd.da = 796.8
    igd.df = 0.00001196002
    igd.dx = 506
    igd.dy = -122
    igd.dz = 611
  End Sub

  'projection functions
  '====================
  Public Sub os2ll(ByRef sq As String, ByRef northing As Double, ByRef easting As Double, ByRef lat As Double, ByRef lon As Double)
    ' Inverts the OSGB transverse Mercator: it finds the footpoint latitude whose meridional arc
    ' matches the northing, evaluates the standard series in powers of the easting offset from
    ' 400000, then shifts the result from the OSGB datum to WGS 84 with x2wgs and osd. easting and
    ' northing are ByRef, so a square prefix is added to them and removed again at the end.
    Dim a, b, n, n3, f, tlt, tln, flt, fln, nx, ex, sf, E2, n2, dr2g As Double
    Dim iter As Short
    Dim mult, guess As Decimal
    Dim r1, r2, r3, r4, r5, r6, r7, r8, r9, r10, r11, gx As Double
    Dim lgx, lgy As Integer
    ' Set conversion degrees to radians
    dr2g = kpi / 180
    ' Semi-major and minor axes
    a = 6377563.396
    b = 6356256.91
    ' Scale on central meridian
    sf = 0.9996012717
    ' Latitude and longitude of true origin
    tlt = 49 * dr2g
    tln = -2 * dr2g
    ' Grid coordinates at true origin
    ex = 400000
    nx = -100000
    ' Derived ellipsoidal parameters
    n = (a - b) / (a + b)
    n2 = n * n
    n3 = n * n2
    E2 = (a * a - b * b) / (a * a)

    ' "00" means easting and northing are already full metres; any other value is a two-letter 100
    ' km square, whose origin grid2m adds so the series works on full coordinates (for "TG",
    ' 600000 and 300000).
    If sq <> "00" Then       'for a four digit grid coordinate
      grid2m(sq, lgx, lgy)
      easting = easting + lgx
      northing = northing + lgy
    End If

    'iteration approach to inverse projection
    guess = (northing - nx) / (a * sf) + tlt
    iter = 0
    Do While iter <> 1
      mult = b * sf * ((1 + n + (5 * n2) / 4 + (5 * n3) / 4) * (guess - tlt) - (3 * n + 3 * n2 + (21 * n3) / 8) * Math.Sin(guess - tlt) * Math.Cos(guess + tlt) + ((15 * n2) / 8 + (15 * n3) / 8) * Math.Sin(2 * (guess - tlt)) * Math.Cos(2 * (guess + tlt)) - ((35 * n3) / 24) * Math.Sin(3 * (guess - tlt)) * Math.Cos(3 * (guess + tlt)))
      If Math.Abs(northing - nx - mult) < 0.0000001 Then
        iter = 1
      End If
      guess = (northing - nx - mult) / (a * sf) + guess
    Loop

    ' r1 and r11 are the transverse and meridional radii of curvature scaled by sf at the
    ' footpoint, and f their ratio minus one; the r2..r8 coefficients below all depend on these.
    gx = Math.Sin(guess)
    r1 = a * sf * ((1 - E2 * gx * gx) ^ (-1 / 2))
    r11 = a * sf * (1 - E2) * (1 - E2 * gx * gx) ^ (-3 / 2)
    f = r1 / r11 - 1
    r10 = Math.Tan(guess)
    fln = r10 * r10 'tan squared
    flt = Math.Cos(guess)
    r2 = r10 / (2 * r11 * r1)
    r3 = (r10 * (5 + 3 * fln + f - 9 * fln * f)) / (24 * r11 * (r1 * r1 * r1))
    r4 = (r10 * (61 + 90 * fln + 45 * fln * fln)) / (720 * r11 * (r1 * r1 * r1 * r1 * r1))
    r5 = 1 / (flt * r1)
    r6 = (r1 / r11 + 2 * fln) / (flt * 6 * (r1 * r1 * r1))
    r7 = (5 + 28 * fln + 24 * fln * fln) / (flt * 120 * (r1 * r1 * r1 * r1 * r1))
    r8 = (61 + 662 * fln + 1320 * fln * fln + 720 * fln * fln * fln) / (flt * 5040 * (r1 * r1 * r1 * r1 * r1 * r1 * r1))
    ' r9 is the distance east of the false origin in metres; latitude takes the even powers of it
    ' and longitude the odd powers, both converted from radians to degrees.
    r9 = easting - ex
    flt = (guess - r2 * (r9 * r9) + r3 * (r9 * r9 * r9 * r9) - r4 * (r9 * r9 * r9 * r9 * r9 * r9)) / dr2g
    fln = (tln + r5 * r9 - r6 * (r9 * r9 * r9) + r7 * (r9 * r9 * r9 * r9 * r9) - r8 * (r9 * r9 * r9 * r9 * r9 * r9 * r9)) / dr2g
    lon = fln
    lat = flt
    'correct for OSGB datum compared with WGS84 mostly in U.K.

    x2wgs(osd, lat, lon, 0)

    ' Undoes the square offset added above so the caller's ByRef values come back as given; with
    ' "00" lgx and lgy were never set and stay zero.
    easting = easting - lgx
    northing = northing - lgy

  End Sub

  '---------------------------------------------------------------------------
  'conversion from Geographic to OSGB-grid
  '---------------------------------------------------------------------------
  Public Sub ll2os(ByVal lat As Double, ByVal lon As Double, ByRef gsqr As String, ByRef northing As Double, ByRef easting As Double)
    ' Projects WGS 84 latitude/longitude to OSGB: the point is first moved to the OSGB datum with
    ' wgs2x, then run through the transverse Mercator series, and the result is split into a
    ' two-letter 100 km square (gsqr) plus easting and northing within it.
    Dim a, b, n, n3, tlt, tln, nx, ex, sf, E2, n2, p2, dr2g As Double
    ' The datum shift works on lat1 and lon1 so that lat keeps the value the caller passed in.
    Dim lat1 As Double = lat
    Dim lon1 As Double = lon

    Dim r1, r2, r3, r4, r5, r6, r7, r8, r9, r10, r11, r12, r13, r14, r15, r16, r17, r18 As Double
    ' Set conversion degrees to radians
    dr2g = kpi / 180

    'correct for OSGB datum compared with WGS84 mostly in U.K.
    wgs2x(osd, lat1, lon1, 0)
    ' Semi-major and minor axes
    a = 6377563.396
    b = 6356256.91
    ' Scale on central meridian
    sf = 0.9996012717
    ' Latitude and longitude of true origin
    tlt = 49 * dr2g
    tln = -2 * dr2g
    ' Grid coordinates at true origin
    ex = 400000
    nx = -100000
    ' Derived ellipsoidal parameters
    n = (a - b) / (a + b)
    n2 = n * n
    n3 = n * n2
    E2 = (a * a - b * b) / (a * a)
    '
    r9 = lat1 * dr2g
    r10 = lon1 * dr2g
    r1 = Math.Sin(r9)
    r6 = Math.Cos(r9)
    r2 = a * sf * ((1 - E2 * r1 * r1) ^ (-1 / 2))
    r3 = a * sf * (1 - E2) * (1 - E2 * r1 * r1) ^ (-3 / 2)
    r4 = r2 / r3 - 1      'eta-squared


    'Meridional arc
    r5 = b * sf * ((1 + n + ((5 * n2) / 4) + ((5 * n3) / 4)) * (r9 - tlt) - ((3 * n + 3 * n2 + ((21 * n3) / 8)) * Math.Sin(r9 - tlt) * Math.Cos(r9 + tlt)) +
        ((((15 * n2) / 8) + ((15 * n3) / 8)) * Math.Sin(2 * (r9 - tlt)) * Math.Cos(2 * (r9 + tlt))) - (((35 * n3) / 24) * Math.Sin(3 * (r9 - tlt)) * Math.Cos(3 * (r9 + tlt))))


    'northing
    r11 = Math.Tan(r9)
    r7 = r11 * r11
    ' The meridional arc r5 is measured from the 49° origin, so adding nx shifts it to grid
    ' northings.
    p2 = r5 + nx
    r8 = r2 / 2 * r1 * r6
    r12 = (r2 / 24) * r1 * (r6 * r6 * r6) * (5 - r7 + 9 * r4)
    r13 = (r2 / 720) * r1 * (r6 * r6 * r6 * r6 * r6) * (61 - 58 * r7 + r7 * r7)

    'easting
    r14 = r2 * r6
    r15 = (r2 / 6) * (r6 ^ 3) * (r2 / r3 - r7)
    r16 = (r2 / 120) * (r6 ^ 5) * (5 - 18 * r7 + r7 * r7 + 14 * r4 - 58 * r7 * r4)
    r17 = r10 - tln
    r18 = r17 * r17
    ' Northing uses even powers and easting odd powers of the longitude difference r17 from the
    ' -2° central meridian.
    northing = p2 + r8 * r18 + r12 * (r18 * r18) + r13 * (r18 * r18 * r18)

    If lat = 52.5962909090608 Then
      ldisptt("northing = " & northing)
    End If

    easting = ex + r14 * r17 + r15 * (r17 * r18) + r16 * (r17 * r18 * r18)
    If lat = 52.5962909090608 Then
      ldisptt("easting = " & easting)
    End If

    ' The square letters come from the full coordinates, nudged down by 1e-5 m so a value sitting
    ' exactly on a 100 km line falls in the lower square. Example: easting 651409.9, northing
    ' 313177.3 give "TG", then the Mod leaves 51409.9 and 13177.3.
    m2grid(Int(easting - 0.00001), Int(northing - 0.00001), gsqr)
    easting = easting Mod 100000
    northing = northing Mod 100000

  End Sub

  '-----------------------------------------------------------------------------
  'Convert Latitude, Longitude and altitude into Earth-centred,Earth-fixed Cartesian
  '-----------------------------------------------------------------------------
  Public Sub ll2ecfc(ByRef a As Double, ByRef fi As Double, ByRef lat As Double, ByRef lon As Double, ByRef h As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)
    ' Converts geodetic latitude/longitude in degrees and height into ECEF x, y, z for an
    ' ellipsoid with semi-major axis a and inverse flattening fi; fi = 0 selects a sphere, e.g. e2
    ' becomes 0, n equals a and z = (a + h)·sin(lat).
    Dim dtor As Double    ' degrees to radians
    Dim e2 As Double      ' squared eccentricity
    Dim f As Double       ' flattening
    Dim n As Double
    dtor = kpi / 180

    'calculate flattening
    If fi = 0 Then
      f = 0
    Else
      f = 1 / fi
    End If

    'calculate squared eccentricity
    e2 = (2 * f) - (f * f)

    'calculate transverse radius of curvature
    n = a / (Math.Sqrt(1 - (e2 * Math.Sin(lat * dtor) * Math.Sin(lat * dtor))))

    'convert
    x = (n + h) * Math.Cos(lat * dtor) * Math.Cos(lon * dtor)
    y = (n + h) * Math.Cos(lat * dtor) * Math.Sin(lon * dtor)
    z = ((n * (1 - e2)) + h) * Math.Sin(lat * dtor)
  End Sub

  'convert from ECFC to ll
  Public Sub ecfc2ll(ByRef a As Double, ByRef fi As Double, ByRef lat As Double, ByRef lon As Double, ByRef h As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)
    ' Reverses ll2ecfc with a closed-form approximation (theta is the parametric latitude) rather
    ' than an iteration. Longitude comes from Atan(y/x), so it is only ever between -90 and 90
    ' degrees; x2wgs and wgs2x correct the half-turn afterwards. x = 0 gives an infinite ratio and
    ' a longitude of ±90.
    Dim dtor As Double    ' degrees to radians
    Dim e2 As Double              ' squared eccentricity
    Dim ep2 As Double
    Dim b As Double
    Dim f As Double               ' flattening
    Dim n As Double
    Dim p As Double
    Dim theta As Double


    dtor = kpi / 180

    'calculate flattening
    If fi = 0 Then
      f = 0
    Else
      f = 1 / fi
    End If

    'calculate squared eccentricity
    e2 = (2 * f) - (f * f)

    'calculate b
    b = a - (f * a)

    'calculate second eccentricity squared
    ep2 = ((a * a) - (b * b)) / (b * b)

    'calculate p
    p = Math.Sqrt((x * x) + (y * y))

    'calculate theta
    theta = Math.Atan((z * a) / (p * b))

    'calculate latitude
    lat = Math.Atan((z + ep2 * b * (Math.Sin(theta) ^ 3)) / (p - (e2 * a * (Math.Cos(theta) ^ 3)))) / dtor

    'calculate longitude
    lon = Math.Atan(y / x) / dtor

    'calculate transverse radius of curvature
    n = a / (Math.Sqrt(1 - e2 * Math.Sin(lat * dtor) * Math.Sin(lat * dtor)))

    ' calculate height
    h = (p / Math.Cos(lat * dtor)) - n

  End Sub

  'convert from local grid to WGS
  Public Sub x2wgs(ByRef d As datum, ByRef lat As Double, ByRef lon As Double, Optional ByRef h As Double = 0)
    ' Moves a position from datum d to WGS 84: convert to ECEF on d's ellipsoid, apply the datum's
    ' translation (and scale and rotation when s is non-zero), then convert back on the WGS 84
    ' ellipsoid. lat and lon are overwritten in place, and h receives the new height.
    Dim a As Double
    Dim f As Double
    Dim x As Double
    Dim y As Double
    Dim z As Double
    Dim wx As Double, wy As Double, wz As Double
    Dim la As Double, lf As Double
    ' Longitude before conversion, used below to detect the half-turn that ecfc2ll's Atan can
    ' introduce.
    Dim lo As Double = lon
    'convert lat/long to ecf - cartesian coordinates (x,y,z)
    'first make ellipsoidal (a,f) - parameters from datum
    la = 6378137
    lf = 6356752.3141
    f = (la - lf) / la
    'now correct datum difference
    la = la - d.da
    f = f - d.df
    a = 1 / f

    '
    ll2ecfc(la, a, lat, lon + d.pm, h, x, y, z)
    ' With a zero scale only the three translations are applied; otherwise a seven-parameter
    ' similarity with small-angle rotations.
    If d.s = 0 Then
      wx = x + d.dx
      wy = y + d.dy
      wz = z + d.dz
    Else
      wx = (1 + d.s) * (x - (d.rz * y) + (d.ry * z)) + d.dx
      wy = (1 + d.s) * (y - (d.rx * z) + (d.rz * x)) + d.dy
      wz = (1 + d.s) * (z - (d.ry * x) + (d.rx * y)) + d.dz
    End If
    'calculate WGS 84 datum lat/long from shifted ecf coordinates
    'first make ellipsoidal (a,f) - parameters
    la = 6378137
    lf = 6356752.3141
    f = (la - lf) / la
    a = 1 / f

    ecfc2ll(la, a, lat, lon, h, wx, wy, wz)
    ' Example: lo = 120 returns from ecfc2ll as -60; the difference of 180 exceeds 170, so lon
    ' becomes -240, and the range check below adds 360, giving 120 again.
    If Math.Abs(lon - lo) > 170 Then
      'check dateline crossing
      lon = lon - 180
    End If
    If lon < -180 Then
      lon = lon + 360
    End If
  End Sub

  'convert from WGS to local grid
  Public Sub wgs2x(ByRef d As datum, ByRef lat As Double, ByRef lon As Double, Optional ByRef h As Double = 0)
    ' Reverse of x2wgs: the point goes to ECEF on WGS 84, the datum shift is subtracted (with
    ' scale 1 - s and rotations of opposite sign as the approximate inverse), and it is read back
    ' on the datum's ellipsoid, after which the prime meridian is removed.
    Dim a, f, x, y, z, wx, wy, wz, la, lf As Double
    Dim lo As Double = lon
    'convert lat/long to ecf - cartesian coordinates (x,y,z)
    'first make ellipsoidal (a,f) - parameters
    la = 6378137
    lf = 6356752.3141
    f = (la - lf) / la
    a = 1 / f
    ll2ecfc(la, a, lat, lon, h, x, y, z)
    If d.s = 0 Then
      wx = x - d.dx
      wy = y - d.dy
      wz = z - d.dz
    Else
      wx = (1 - d.s) * (x + (d.rz * y) - (d.ry * z)) - d.dx
      wy = (1 - d.s) * (y + (d.rx * z) - (d.rz * x)) - d.dy
      wz = (1 - d.s) * (z + (d.ry * x) - (d.rx * y)) - d.dz
    End If
    'calculate local datum lat/long from shifted ecf coordinates
    'first make ellipsoidal (a,f) - parameters from datum
    la = 6378137
    lf = 6356752.3141
    f = (la - lf) / la
    'now correct datum difference
    la = la - d.da
    f = f - d.df
    a = 1 / f

    ecfc2ll(la, a, lat, lon, h, wx, wy, wz)
    ' The prime meridian is taken off before the dateline checks, so the comparison with lo is
    ' made in the datum's own longitude.
    lon = lon - d.pm
    If Math.Abs(lon - lo) > 170 Then
      'check dateline crossing
      lon = lon - 180
    End If


    If lon < -180 Then
      lon = lon + 360
    End If
  End Sub

  'spheric functions
  Public Function arccos(ByRef x As Double) As Double
    ' Uses arccos(x) = π/2 − atan(x/√(1 − x²)); at x = ±1 the division gives an infinite ratio and
    ' Atan returns ±π/2, and beyond that range the square root gives NaN.
    Dim result As Double

    result = Math.Atan(-x / Math.Sqrt(-x * x + 1)) + 2 * Math.Atan(1)
    Return result
  End Function

  Public Function arcsin(ByRef x As Double) As Double
    Dim result As Double

    ' Same identity as arccos without the offset; g2ll's Albers branch uses it for its starting
    ' latitude.
    result = Math.Atan(x / Math.Sqrt(-x * x + 1))
    Return result
  End Function

  'check to see if lat/long is inside the boundary of the UK
  Public Function ingb(ByRef lat As Double, ByRef lon As Double) As Boolean
    ' A latitude/longitude rectangle; form_grid uses it to choose OSGB over UTM, and points on its
    ' edges count as outside.
    ingb = lon > -9 And lon < 2 And lat > 49.6 And lat < 61

  End Function

  'get the limits of a grid square
  Public Sub grid2m(ByVal g2g As String, ByRef g2x As Integer, ByRef g2y As Integer)
    ' The last square converted is cached in module4, so repeated calls for the same letters skip
    ' the lookup; the cache holds whatever string was passed, including its case.
    If g2g = module4.lg2g Then
      g2x = module4.lg2x
      g2y = module4.lg2y
      Exit Sub
    End If

    Dim gx, x, y As Short

    ' Letters run in rows of five across a 5×5 block, so position − 1 gives column (Mod 5) and row
    ' (\ 5). The first letter picks a 500 km block offset by 2 columns and 1 row; the second picks
    ' the 100 km square inside it. Example "TG": T is 9, giving x 1, y 0; G is 17, giving x 6, y
    ' 3, so 600000 and 300000.
    gx = InStr(1, "VWXYZQRSTULMNOPFGHJKABCDE", Mid(UCase(g2g), 1, 1)) 'get 100km square easting grid ref
    x = ((gx - 1) Mod 5) - 2    'get easting (first 100km square) remember origin is NW nor SW
    y = ((gx - 1) \ 5) - 1       'get northing (first 100km square)

    gx = InStr(1, "VWXYZQRSTULMNOPFGHJKABCDE", Mid(UCase(g2g), 2, 1)) 'get 100km square easting grid ref
    x = ((x * 5) + ((gx - 1) Mod 5))
    y = ((y * 5) + ((gx - 1) \ 5))
    g2x = x * 100000
    g2y = y * 100000
    module4.lg2g = g2g
    module4.lg2x = g2x
    module4.lg2y = g2y
  End Sub

  'get the easting and northing of a grid square
  Public Sub igrid2m(ByRef g2g As String, ByRef g2x As Integer, ByRef g2y As Integer)
    ' Single-letter version for the Irish grid: one 5×5 block of 100 km squares with no offset, so
    ' "A" (position 21) gives 0 and 400000.
    Dim gx, x, y As Short

    gx = InStr(1, "VWXYZQRSTULMNOPFGHJKABCDE", Mid(UCase(g2g), 1, 1)) 'get 100km square easting grid ref
    x = ((gx - 1) Mod 5)    'get easting (first 100km square) remember origin is NW nor SW
    y = ((gx - 1) \ 5)       'get northing (first 100km square)
    g2x = (x * 100000)
    g2y = (y * 100000)
  End Sub

  '---------------------------------------------------------------------------
  'get a gr reference from a metric grid coordinate
  '---------------------------------------------------------------------------
  Public Sub m2grid(ByVal h2x As Integer, ByVal h2y As Integer, ByRef h2g As String)
    ' Inverse of grid2m: splits metres into 100 km square indices, derives the 500 km block (x1,
    ' y1) and the square inside it (dx, dy), and looks both letters up. Example 651409, 313177: gx
    ' 6, gy 3, so dx 1, x1 1, dy 3, y1 0; the inner index is 17 (G) and the outer 9 (T), giving
    ' "TG".
    Dim gx, gy, dx, dy, x1, y1 As Short
    'easting
    gx = h2x \ 100000
    gy = h2y \ 100000
    'each square is 100 km wide an high
    dx = gx Mod 5
    x1 = gx \ 5
    'northing
    dy = gy Mod 5
    y1 = gy \ 5
    'easting
    gx = ((dy * 5) + dx) + 1
    gy = ((y1 + 1) * 5) + x1 + 2 + 1
    ' Negative coordinates give non-positive positions and the "xx" marker; positions past the 25
    ' real letters pick up the trailing x padding instead.
    If gx <= 0 Or gy <= 0 Then
      h2g = "xx"
    Else
      h2g = Mid("VWXYZQRSTULMNOPFGHJKABCDExxxxxx", gy, 1) & Mid("VWXYZQRSTULMNOPFGHJKABCDExxx", gx, 1)
    End If
  End Sub
  '---------------------------------------------------------------------------
  'conversion from Geographic to UTM-grid
  '---------------------------------------------------------------------------
  Public Sub ll2utm(ByRef lat As Double, ByRef lon As Double, ByRef zone As Integer, ByRef northing As Double, ByRef easting As Double)
    ' Zone 999 asks ll2utmx to choose the zone from the longitude, and it writes the chosen zone
    ' back through the ByRef parameter.
    Call ll2utmx(lat, lon, 0, 0, zone, northing, easting)
  End Sub

  Public Sub ll2utmx(ByVal lat As Double, ByVal lon As Double, ByVal da As Double, ByVal df As Double, ByRef zone As Integer, ByRef northing As Double, ByRef easting As Double)

    ' Transverse Mercator with UTM constants (scale 0.9996, false easting 500000, origin on the
    ' equator) on WGS 84 reduced by da and df. Southern northings come out negative; form_grid
    ' adds 10000000 itself.
    Dim a, b, e, n, n3, tlt, tln, nx, ex, sf, E2, n2, p2, dr2g As Double

    Dim r1, r2, r3, r4, r5, r6, r7, r8, r9, r10, r11, r12, r13, r14, r15, r16, r17, r18 As Double
    ' Set conversion degrees to radians
    dr2g = kpi / 180
    ' Semi-major and minor axes
    a = 6378137
    b = 6356752.3141
    e = (a - b) / a


    'decrease by datum parameters
    a = a - da          'decrease datum by departures

    e = e - df

    'now recompute b - the semiminor axis
    b = a * (1 - e)
    ' Scale on central meridian
    sf = 0.9996
    ' Latitude of true origin
    tlt = 0

    ' Example: lon -0.1 gives Int(185.9 / 6) = 30 and lon 2 gives 31; the extra 186 (rather than
    ' 180) is what makes zone numbers start at 1.
    If zone = 999 Then 'compute zone if not specified
      zone = Int((lon + 186) / 6)
    End If

    ' Central meridian of the zone: zone 30 gives -3°, zone 31 gives 3°.
    tln = ((zone - 30) * 6 - 3) * dr2g
    ' Grid coordinates at true origin
    ex = 500000
    nx = 0
    ' Derived ellipsoidal parameters
    n = (a - b) / (a + b)
    n2 = n * n
    n3 = n * n2
    E2 = (a * a - b * b) / (a * a)
    '   'conversion to utm
    r9 = lat * dr2g
    r10 = lon * dr2g
    r1 = Math.Sin(r9)
    r6 = Math.Cos(r9)
    r2 = a * sf * ((1 - E2 * r1 * r1) ^ (-1 / 2))
    r3 = a * sf * (1 - E2) * (1 - E2 * r1 * r1) ^ (-3 / 2)
    r4 = r2 / r3 - 1      'eta-squared


    'Meridional arc
    r5 = b * sf * ((1 + n + ((5 * n2) / 4) + ((5 * n3) / 4)) * (r9 - tlt) - ((3 * n + 3 * n2 + ((21 * n3) / 8)) * Math.Sin(r9 - tlt) * Math.Cos(r9 + tlt)) +
        ((((15 * n2) / 8) + ((15 * n3) / 8)) * Math.Sin(2 * (r9 - tlt)) * Math.Cos(2 * (r9 + tlt))) - (((35 * n3) / 24) * Math.Sin(3 * (r9 - tlt)) * Math.Cos(3 * (r9 + tlt))))


    'northing
    r11 = Math.Tan(r9)
    r7 = r11 * r11
    p2 = r5 + nx
    r8 = r2 / 2 * r1 * r6
    r12 = (r2 / 24) * r1 * (r6 * r6 * r6) * (5 - r7 + 9 * r4)
    r13 = (r2 / 720) * r1 * (r6 * r6 * r6 * r6 * r6) * (61 - 58 * r7 + r7 * r7)

    'easting
    r14 = r2 * r6
    r15 = (r2 / 6) * (r6 * r6 * r6) * (r2 / r3 - r7)
    r16 = (r2 / 120) * (r6 * r6 * r6 * r6 * r6) * (5 - 18 * r7 + r7 * r7 + 14 * r4 - 58 * r7 * r4)
    r17 = r10 - tln
    r18 = r17 * r17
    northing = p2 + r8 * r18 + r12 * (r18 * r18) + r13 * (r18 * r18 * r18)
    easting = ex + r14 * r17 + r15 * (r17 * r18) + r16 * (r17 * r18 * r18)
  End Sub


  'convert utm grid to lat/long
  Public Sub utmx2ll(ByRef zone As Int16, ByRef northing As Double, ByRef easting As Double, ByRef da As Double, ByRef df As Double, ByRef lat As Double, ByRef lon As Double)
    ' Inverse of ll2utmx for a given zone and datum difference, using the same footpoint iteration
    ' as os2ll (here to 1e-8 m) followed by the series in the easting offset from 500000. It does
    ' no datum shift to WGS 84; xy2ll and ne2ll call x2wgs afterwards.
    Dim a, b, e, n, n3, tlt, tln, nx, ex, sf, E2, n2, dr2g As Double
    Dim iter As Int16
    Dim mult, guess As Double
    ' Set conversion degrees to radians
    dr2g = kpi / 180
    ' Semi-major and minor axes
    a = 6378137
    b = 6356752.3141
    e = (a - b) / a


    'decrease by datum parameters
    a = a - da          'decrease datum by departures

    e = e - df

    'now recompute b - the semiminor axis
    b = a * (1 - e)
    ' Scale on central meridian
    sf = 0.9996
    ' Latitude of true origin
    tlt = 0

    tln = ((zone - 30) * 6 - 3) * dr2g
    ' Grid coordinates at true origin
    ex = 500000
    nx = 0
    ' Derived ellipsoidal parameters
    n = (a - b) / (a + b)
    n2 = n * n
    n3 = n * n2
    E2 = (a * a - b * b) / (a * a)
    'only iteration approach to inverse projection

    Dim s, g, h1, i1, j1 As Double
    ' Starts from northing / (a·sf) radians and moves the guess by the residual metres until the
    ' meridional arc matches; the northing is expected on the negative-south convention ll2utmx
    ' produces.
    guess = ((northing - nx) / (a * sf)) + tlt
    iter = 0
    Do While iter <> 1
      mult = b * sf * ((1 + n + ((5 * n2) / 4) + ((5 * n3) / 4)) * (guess - tlt) - ((3 * n + 3 * n2 + ((21 * n3) / 8)) * Math.Sin(guess - tlt) * Math.Cos(guess + tlt)) _
          + ((((15 * n2) / 8) + ((15 * n3) / 8)) * Math.Sin(2 * (guess - tlt)) * Math.Cos(2 * (guess + tlt))) - (((35 * n3) / 24) * Math.Sin(3 * (guess - tlt)) * Math.Cos(3 * (guess + tlt))))
      If Math.Abs(northing - nx - mult) < 0.00000001 Then
        iter = 1
      End If
      guess = ((northing - nx - mult) / (a * sf)) + guess
    Loop

    g = Math.Sin(guess)
    h1 = a * sf * ((1 - E2 * g * g) ^ (-1 / 2))
    i1 = a * sf * (1 - E2) * (1 - E2 * g * g) ^ (-3 / 2)
    j1 = h1 / i1 - 1      'eta-squared

    Dim lt As Double = Math.Tan(guess)
    s = lt * lt 'tan squared
    Dim ln As Double = Math.Cos(guess)
    Dim q2, q3, q4, q5, q6, q7, q8, q9, q10r, q10 As Double
    q2 = lt / (2 * i1 * h1)
    q3 = (lt * (5 + 3 * s + j1 - 9 * s * j1)) / (24 * i1 * (h1 * h1 * h1))
    q4 = (lt * (61 + 90 * s + 45 * s * s)) / (720 * i1 * (h1 * h1 * h1 * h1 * h1))
    q5 = 1 / (ln * h1)
    q6 = (h1 / i1 + 2 * s) / (ln * 6 * (h1 * h1 * h1))
    q7 = (5 + 28 * s + 24 * s * s) / (ln * 120 * (h1 * h1 * h1 * h1 * h1))
    q8 = (61 + 662 * s + 1320 * s * s + 720 * s * s * s) / (ln * 5040 * (h1 * h1 * h1 * h1 * h1 * h1 * h1))

    ' q9 is metres east of the central meridian; q10r collects even powers for latitude and q10
    ' odd powers for longitude, both in degrees.
    q9 = easting - ex
    q10r = (guess - (q2 * (q9 * q9)) + (q3 * (q9 * q9 * q9 * q9)) - (q4 * (q9 * q9 * q9 * q9 * q9 * q9))) / dr2g
    q10 = (tln + (q5 * q9) - (q6 * (q9 * q9 * q9)) + (q7 * (q9 * q9 * q9 * q9 * q9)) - (q8 * (q9 * q9 * q9 * q9 * q9 * q9 * q9))) / dr2g
    lon = q10
    lat = q10r


  End Sub
  '---------------------------------------------------------------------------
  'convert x and y coordinates to latitude and longitude
  '---------------------------------------------------------------------------
  Public Sub xy2ll(ByVal x As Int32, ByVal y As Int32, ByRef lat As Double, ByRef lon As Double, ByRef w As world)
    ' Pixel to WGS 84: xy2g gives grid values, which are kept in p2pn/p2pe for form_grid and then
    ' converted by the routine that matches w.grid. The plain latitude/longitude codes return the
    ' grid values unchanged, since their grid already is latitude/longitude.
    Dim tn, te As Double
    Dim grz As Int16
    ' Val turns the zone text into a number; text that does not start with digits gives zone 0.
    grz = Val(w.zone)
    xy2g(x, y, tn, te, w)
    p2pn = tn
    p2pe = te
    If w.grid = Grid_LL OrElse w.grid = Grid_LLQuad OrElse w.grid = Grid_LLCubic Then
      lat = tn
      lon = te
      Exit Sub
    End If
    ' Grid values here are full metres, so "00" tells os2ll not to add a square offset.
    If w.grid = Grid_OS Then
      Dim sq As String = "00"
      os2ll(sq, tn, te, lat, lon)
      Exit Sub
    End If
    ' Spherical Mercator grid values are in radians of a unit sphere: longitude is te converted to
    ' degrees and latitude is the inverse Gudermannian of tn.
    If w.grid = Grid_SphMerc Then
      lon = te / kdeg2rad
      lat = (2 * Math.Atan(Math.Exp(tn)) - kpi / 2) / kdeg2rad
    ElseIf w.grid = Grid_Mercator Then
      lon = te / kdeg2rad
      lat = merc2lat(tn)
    ElseIf w.grid = Grid_UTM Then
      ' The datum's axis and flattening differences go into the inverse projection, and the full
      ' datum shift runs only when the datum is not named "WGS 84".
      utmx2ll(grz, tn, te, datums(w.datum).da, datums(w.datum).df, lat, lon)
      If datums(w.datum).name <> "WGS 84" Then x2wgs(datums(w.datum), lat, lon, 0)
    ElseIf w.grid = Grid_Swiss Then
      sw2ll(tn, te, lat, lon)
    ElseIf w.grid = Grid_SwissPlus Then
      swp2ll(tn, te, lat, lon)
    ElseIf w.grid > Grid_LL Then
      g2ll(grids(w.grid), w.zone, tn, te, lat, lon)
    End If


  End Sub

  ''' <summary>
  ''' Same dispatch as xy2ll for an easting/northing already known, without the pixel step and
  ''' without updating p2pn or p2pe.
  ''' </summary>
  Public Sub ne2ll(ByVal te As Double, ByVal tn As Double, ByRef lat As Double, ByRef lon As Double, ByRef w As world)
    Dim grz As Int16
    If w.grid = Grid_LL Or w.grid = Grid_LLQuad Or w.grid = Grid_LLCubic Then
      lat = tn
      lon = te
      Exit Sub
    End If
    If w.grid = Grid_OS Then
      Dim sq As String = "00"
      os2ll(sq, tn, te, lat, lon)
      Exit Sub
    End If
    If w.grid = Grid_SphMerc Then
      lon = te / kdeg2rad
      lat = (2 * Math.Atan(Math.Exp(tn)) - kpi / 2) / kdeg2rad
    ElseIf w.grid = Grid_Mercator Then
      lon = te / kdeg2rad
      lat = merc2lat(tn)
    ElseIf w.grid = Grid_UTM Then
      ' CInt here raises an exception when zone text is not numeric, where xy2ll's Val quietly
      ' gives 0.
      grz = CInt(w.zone)
      utmx2ll(grz, tn, te, datums(w.datum).da, datums(w.datum).df, lat, lon)
      If datums(w.datum).name <> "WGS 84" Then x2wgs(datums(w.datum), lat, lon, 0)
    ElseIf w.grid = Grid_Swiss Then
      sw2ll(tn, te, lat, lon)
    ElseIf w.grid = Grid_SwissPlus Then
      swp2ll(tn, te, lat, lon)
    ElseIf w.grid > Grid_LL Then
      g2ll(grids(w.grid), w.zone, tn, te, lat, lon)
    End If


  End Sub

  '---------------------------------------------------------------------------
  'conversion from Geographic to default grid
  '---------------------------------------------------------------------------
  Public Sub ll2xy(ByVal lat As Double, ByVal lon As Double, ByRef x As Single, ByRef y As Single, ByRef w As world)
    ' WGS 84 to pixel: project into the grid selected by w.grid, keep the grid values in
    ' p2pn/p2pe/p2pz, then hand them to g2xy. lat and lon are ByVal, so the in-place datum shifts
    ' below do not reach the caller.
    Dim n, e, sq As Double
    Dim z As String
    Dim lx, ly As Int32
    Dim grz As Int16
    If w.grid = Grid_LL OrElse w.grid = Grid_LLQuad OrElse w.grid = Grid_LLCubic Then
      n = lat
      e = lon
    ElseIf w.grid = Grid_OS Then
      z = "00"
      ll2os(lat, lon, z, n, e)
      ' ll2os returns coordinates inside a 100 km square; grid2m adds the square's origin back so
      ' the world parameters see full OSGB metres.
      grid2m(z, lx, ly)
      n += ly
      e += lx
    ElseIf w.grid = Grid_SphMerc Then
      ' Forward spherical Mercator in radians: northing is artanh(sin lat), matching the inverse
      ' in xy2ll.
      e = lon * kdeg2rad
      sq = Math.Sin(lat * kdeg2rad)
      n = Math.Log((1 + sq) / (1 - sq)) / 2
    ElseIf w.grid = Grid_Mercator Then
      e = lon * kdeg2rad
      n = lat2merc(lat)
    ElseIf w.grid = Grid_UTM Then
      ' The point is moved into the grid's datum before projecting, and w.zone is converted to a
      ' number implicitly; non-numeric zone text raises an exception here.
      If datums(w.datum).name <> "WGS 84" Then wgs2x(datums(w.datum), lat, lon, 0)
      grz = w.zone
      ll2utmx(lat, lon, datums(w.datum).da, datums(w.datum).df, grz, n, e)
    ElseIf w.grid = Grid_Swiss Then
      ll2sw(lat, lon, n, e)
    ElseIf w.grid = Grid_SwissPlus Then
      ll2swp(lat, lon, n, e)
    ElseIf w.grid > Grid_LL Then
      ' True asks ll2g to do the WGS 84 to grid-datum shift itself.
      ll2g(grids(w.grid), lat, lon, n, e, True)
    End If
    p2pn = n
    p2pe = e
    p2pz = grz

    ' g2xy receives northing in its lat parameter and easting in lon.
    g2xy(n, e, x, y, w)
  End Sub

  Public Sub g2xy(ByVal lat As Double, ByVal lon As Double, ByRef x As Single, ByRef y As Single, ByRef w As world)
    ' Inverse of xy2g: grid values to pixel, using the inverse polynomial rows of coeffs for the
    ' fitted grids, weighted pick points for rubber sheets, revbilinear for bilinear mappings, and
    ' otherwise the exact inverse of the affine transform.
    Dim sq As Double
    Dim n, e As Double
    n = lat
    e = lon
    ' Rows 3 and 4 of coeffs are a separate fit from grid to pixel, not an algebraic inverse of
    ' rows 1 and 2, so round trips are exact only as far as the two fits agree.
    If w.grid = Grid_LLQuad Then
      x = w.coeffs(3, 1) + w.coeffs(3, 2) * e + w.coeffs(3, 3) * n + w.coeffs(3, 4) * e * e + w.coeffs(3, 5) * e * n + w.coeffs(3, 6) * n * n
      y = w.coeffs(4, 1) + w.coeffs(4, 2) * e + w.coeffs(4, 3) * n + w.coeffs(4, 4) * e * e + w.coeffs(4, 5) * e * n + w.coeffs(4, 6) * n * n
    ElseIf w.grid = Grid_LLCubic Then
      'find inverse cubic
      x = w.coeffs(3, 1) + w.coeffs(3, 2) * e + w.coeffs(3, 3) * n + w.coeffs(3, 4) * e * e + w.coeffs(3, 5) * e * n + w.coeffs(3, 6) * n * n +
          w.coeffs(3, 7) * e * e * e + w.coeffs(3, 10) * n * n * n + w.coeffs(3, 8) * e * e * n + w.coeffs(3, 9) * n * n * e
      y = w.coeffs(4, 1) + w.coeffs(4, 2) * e + w.coeffs(4, 3) * n + w.coeffs(4, 4) * e * e + w.coeffs(4, 5) * e * n + w.coeffs(4, 6) * n * n +
          w.coeffs(4, 7) * e * e * e + w.coeffs(4, 10) * n * n * n + w.coeffs(4, 8) * e * e * n + w.coeffs(4, 9) * n * n * e
    Else
      ' Each pick point j predicts the pixel as its own pixel plus the affine inverse (with
      ' determinant temp1) of the offset to the point; the predictions are averaged with weights
      ' inversely proportional to distance.
      If w.rubber Then                 'check if pick points are to be used
        Dim temp1 As Double

        temp1 = w.tf1 * w.tf4 - w.tf2 * w.tf3
        Dim dist As Double = 0
        x = 0
        y = 0
        Dim j As Integer
        For j = 1 To jpts
          'if the lat/long is listed then use it as is
          If Math.Abs(plat(j) - n) < 0.000001 AndAlso Math.Abs(plon(j) - e) < 0.000001 Then
            x = pix(j)
            y = piy(j)
            j = -1
            Exit For
          End If
          ' A zero distance would make the weight infinite, which is why exact matches are caught
          ' first; the gdiag numerator cancels in the final division.
          Dim dis As Double = (p2p.gdiag / Math.Sqrt((e - plon(j)) ^ 2 + (n - plat(j)) ^ 2))
          dist = dist + dis
          x = x + (pix(j) + (w.tf3 * (plat(j) - n) - w.tf4 * (plon(j) - e)) / temp1) * dis
          y = y + (piy(j) + (w.tf2 * (plon(j) - e) - w.tf1 * (plat(j) - n)) / temp1) * dis
        Next

        ' After a normal loop j is jpts + 1, so the sums are normalised; with no pick points dist
        ' stays zero and the result is NaN.
        If j <> -1 Then
          x = x / dist
          y = y / dist

        End If

      Else
        If w.tfxy <> 0 Or w.tfyx <> 0 Then
          revbilinear(x, y, n, e, w)
        Else
          ' Solves e = x0 + x·tf1 + y·tf3, n = y0 + x·tf2 + y·tf4 by Cramer's rule. Example: tf1 =
          ' 0.001, tf4 = -0.001, tf2 = tf3 = 0, x0 = 10, y0 = 50 and the point 10.5, 49.8 give sq
          ' = -1e-6, x = 500 and y = 200, which xy2g maps back to 10.5 and 49.8.
          sq = w.tf1 * w.tf4 - w.tf2 * w.tf3
          x = (w.tf3 * (w.y0 - n) - w.tf4 * (w.x0 - e)) / sq
          y = (w.tf2 * (w.x0 - e) - w.tf1 * (w.y0 - n)) / sq
        End If
      End If
    End If

  End Sub
  '---------------------------------------------------------------------------
  'convert Lat/Long to Swiss Grid
  '---------------------------------------------------------------------------
  Public Sub ll2sw(ByVal lat As Double, ByVal lon As Double, ByRef northing As Double, ByRef easting As Double)
    ' Converts latitude/longitude in degrees to the Swiss grid with a fixed polynomial: the inputs
    ' become arcseconds offset from a fixed point and scaled down by 10000 (phi and lambda), then
    ' cubic polynomials give easting and northing.
    Dim ee, y As Double
    Dim lambda, phi As Double
    phi = (lat * 3600 - 169028.66) / 10000
    lambda = (lon * 3600 - 26782.5) / 10000
    ee = 600072.37 + 211455.93 * lambda - 10938.51 * lambda * phi - 0.36 * lambda * phi * phi - 44.54 * lambda ^ 3
    y = 200147.07 + 308807.95 * phi + 3745.25 * lambda * lambda + 76.63 * phi * phi
    y = y - 194.56 * lambda * lambda * phi + 119.79 * phi ^ 3

    northing = y
    easting = ee

  End Sub

  '---------------------------------------------------------------------------
  'convert Swiss Grid to Lat/Long
  '---------------------------------------------------------------------------
  Public Sub sw2ll(ByVal northing As Double, ByVal easting As Double, ByRef lat As Double, ByRef lon As Double)
    ' Inverse polynomial of ll2sw: grid metres are offset from the false origin and scaled to
    ' units of 1000 km, giving phi and lambda in units of 10000 arcseconds, which the final
    ' multiply by 100/36 turns into degrees.
    Dim x As Double
    Dim y As Double
    Dim phi, lambda As Double

    y = (northing - 200000) / 1000000
    x = (easting - 600000) / 1000000
    'find lambda
    lambda = 2.6779094 + 4.728982 * x + 0.791484 * x * y + 0.1306 * x * y * y - 0.0436 * x ^ 3
    phi = 16.9023892 + 3.238272 * y - 0.270978 * x * x - 0.002528 * y * y
    phi = phi - 0.0447 * x * x * y - 0.014 * y ^ 3

    lat = phi * 100 / 36
    lon = lambda * 100 / 36

  End Sub

  '---------------------------------------------------------------------------
  'convert Lat/Long to Swiss Grid Plus
  '---------------------------------------------------------------------------
  Public Sub ll2swp(ByVal lat As Double, ByVal lon As Double, ByRef northing As Double, ByRef easting As Double)
    ' Same polynomial as ll2sw with the false origin raised by 2000000 in easting and 1000000 in
    ' northing, so results differ only by those constants.
    Dim ee, y As Double
    Dim lambda, phi As Double
    phi = (lat * 3600 - 169028.66) / 10000
    lambda = (lon * 3600 - 26782.5) / 10000
    ee = 2600072.37 + 211455.93 * lambda - 10938.51 * lambda * phi - 0.36 * lambda * phi * phi - 44.54 * lambda ^ 3
    y = 1200147.07 + 308807.95 * phi + 3745.25 * lambda * lambda + 76.63 * phi * phi
    y = y - 194.56 * lambda * lambda * phi + 119.79 * phi ^ 3
    northing = y
    easting = ee


  End Sub

  '---------------------------------------------------------------------------
  'convert Swiss Grid Plus to Lat/Long
  '---------------------------------------------------------------------------
  Public Sub swp2ll(ByVal northing As Double, ByVal easting As Double, ByRef lat As Double, ByRef lon As Double)
    ' Same inverse as sw2ll after removing the larger false origin of the extended grid.
    Dim x As Double
    Dim y As Double
    Dim phi, lambda As Double

    y = (northing - 1200000) / 1000000
    x = (easting - 2600000) / 1000000
    'find lambda
    lambda = 2.6779094 + 4.728982 * x + 0.791484 * x * y + 0.1306 * x * y * y - 0.0436 * x ^ 3
    phi = 16.9023892 + 3.238272 * y - 0.270978 * x * x - 0.002528 * y * y
    phi = phi - 0.0447 * x * x * y - 0.014 * y ^ 3

    lat = phi * 100 / 36
    lon = lambda * 100 / 36
  End Sub


  '---------------------------------------------------------------------------
  'calculate geographic (ll) to a grid reference
  '---------------------------------------------------------------------------
  Public Sub ll2g(ByVal g As grid, ByVal lat As Double, ByVal lon As Double, ByRef northing As Double, ByRef easting As Double, ByVal conv As Boolean)
    ' Projects latitude/longitude to a configurable grid g on WGS 84 adjusted by the grid datum's
    ' da and df, choosing the projection by g.grt; each branch adds the false easting and
    ' northing. Outputs that no branch handles keep the caller's values.
    Dim a, b, f, sf, tlt, tln, fe, fn, nn, n2, n3, es, R, phi, lam As Double
    Dim p1, p2, p3, p5, p6, p7, p8, p10, p10b, p10c, p10d, p11, p12, p13, p14, p15, p16, p17, p18, p19, p20 As Double
    Dim lat0, lat1r As Double
    Dim f0, f1, f2, f3, f4, f5, f6, f7, f8, f9, f10 As Double
    Dim ee, ee0, ee1, ee2 As Double

    Dim datum As datum


    datum = g.grdatum

    ' Only when conv is True and the datum is not named "WGS 84" is the point first moved to the
    ' grid's datum; callers that already hold datum coordinates pass False.
    If conv And datum.name <> "WGS 84" Then
      wgs2x(datum, lat, lon, 0)
    End If

    ' Projection variables
    a = 6378137
    b = 6356752.3141
    f = (a - b) / a

    a = a - datum.da

    f = f - datum.df

    b = a * (1 - f)

    sf = g.grsf
    tlt = g.grtolat * kdeg2rad
    tln = g.grtolon * kdeg2rad
    fe = g.grfe
    fn = g.grfn
    nn = (a - b) / (a + b)
    n2 = nn * nn
    n3 = nn * n2
    es = (a * a - b * b) / (a * a)
    R = Math.Sqrt(es)

    phi = lat * kdeg2rad
    lam = lon * kdeg2rad
    ' Bonne: p16 is the radius of the parallel's arc from the cone apex, built from the meridional
    ' arcs of the origin and point latitudes, and p17 the angle along it; the formulas divide by
    ' sin of the origin latitude, so an origin on the equator gives infinities.
    If g.grt = 7 Then
      'bonne
      p1 = Math.Cos(phi) / Math.Sqrt(1 - es * Math.Sin(phi) * Math.Sin(phi))
      p8 = Math.Cos(tlt) / Math.Sqrt(1 - es * Math.Sin(tlt) * Math.Sin(tlt))
      'meridional arcs
      p10d = a * ((1 - es / 4 - 3 * es * es / 64 - 5 * es * es * es / 256) * tlt - (3 * es / 8 + 3 * es * es / 32 + 45 * es * es * es / 1024) * Math.Sin(2 * tlt) _
                  + (15 * es * es / 256 + 45 * es * es * es / 1024) * Math.Sin(4 * tlt) - (35 * es * es * es / 3072) * Math.Sin(6 * tlt))
      p10c = a * ((1 - es / 4 - 3 * es * es / 64 - 5 * es * es * es / 256) * phi - (3 * es / 8 + 3 * es * es / 32 + 45 * es * es * es / 1024) * Math.Sin(2 * phi) _
                  + (15 * es * es / 256 + 45 * es * es * es / 1024) * Math.Sin(4 * phi) - (35 * es * es * es / 3072) * Math.Sin(6 * phi))
      p16 = a * p8 / Math.Sin(tlt) + p10d - p10c
      p17 = a * p1 * (lam - tln) / p16
      easting = p16 * Math.Sin(p17)
      northing = a * p8 / Math.Sin(tlt) - p16 * Math.Cos(p17)
      easting = g.grfe + easting
      northing = g.grfn + northing
    End If

    ' Oblique Mercator in the Hotine form: lat1r is the azimuth of the centre line and lat0
    ' rotates the (f9, f6) result into easting and northing.
    If g.grt = 6 Then
      'oblique mercator
      lat1r = g.grlat1 * kdeg2rad
      lat0 = g.grlat2 * kdeg2rad
      p10 = Math.Sqrt(1 + es * Math.Cos(tlt) ^ 4 / (1 - es))
      p11 = a * p10 * sf * Math.Sqrt(1 - es) / (1 - es * Math.Sin(tlt) ^ 2)
      p12 = Math.Tan(kpi / 4 - tlt / 2) / ((1 - R * Math.Sin(tlt)) / (1 + R * Math.Sin(tlt))) ^ (R / 2)
      p13 = p10 * Math.Sqrt(1 - es) / (Math.Cos(tlt) * Math.Sqrt(1 - es * Math.Sin(tlt) ^ 2))
      f6 = p13 * p13
      ' f6 holds B² (p13 squared) but is raised to 1 when below 1 so the square root cannot go
      ' negative.
      If (p13 * p13) < 1 Then
        f6 = 1
      End If
      p6 = p13 + Math.Sqrt(f6 - 1) * Math.Sign(tlt)
      f5 = p6 * p12 ^ p10
      p15 = (p6 - 1 / p6) / 2
      p14 = Math.Asin(Math.Sin(lat1r) / p13)
      f1 = tln - Math.Asin(p15 * Math.Tan(p14)) / p10
      p18 = p11 / p10 * Math.Atan(Math.Sqrt(f6 - 1) / Math.Cos(lat1r)) * Math.Sign(tlt)
      ' An azimuth of exactly 90 degrees makes the tangent-based offset undefined, so the centre
      ' offset p18 is taken from the longitude difference instead.
      If g.grlat1 = 90 Then
        p18 = p11 * (tln - f1)
      End If

      f3 = Math.Tan(kpi / 4 - phi / 2) / ((1 - R * Math.Sin(phi)) / (1 + R * Math.Sin(phi))) ^ (R / 2)
      f2 = f5 / f3 ^ p10
      f4 = (f2 - 1 / f2) / 2
      f7 = (f2 + 1 / f2) / 2
      f8 = Math.Sin(p10 * (lam - f1))
      f10 = (-f8 * Math.Cos(p14) + f4 * Math.Sin(p14)) / f7
      f9 = p11 * Math.Log((1 - f10) / (1 + f10)) / (2 * p10)
      Dim fct As Double = (f4 * Math.Cos(p14) + f8 * Math.Sin(p14)) / Math.Cos(p10 * (lam - f1))
      f6 = p11 * Math.Atan(fct) / p10
      ' With rectify set, the u coordinate is measured from the projection centre instead of the
      ' natural origin.
      If rectify Then
        f6 = f6 - p18
      End If

      easting = f9 * Math.Cos(lat0) + f6 * Math.Sin(lat0)
      northing = f6 * Math.Cos(lat0) - f9 * Math.Sin(lat0)


      easting = g.grfe + easting
      northing = g.grfn + northing
    End If
    'stereographic
    If g.grt = 5 Then
      ' An origin at either pole hands the point to the polar routine with fixed ellipsoid
      ' constants, grlat1 as the latitude of true scale and grtolon as the central meridian; the
      ' datum-adjusted a is not used there.
      If g.grtolat = 90.0 Or g.grtolat = -90.0 Then
        polar.polarstereo_fwd(lat, lon, 6378137.0, 0.08181919, g.grlat1, g.grtolon, easting, northing)
      Else
        ' Oblique stereographic on the conformal sphere: f10 and p5 are the conformal latitudes of
        ' the point and the origin, and p2 is the scale-dependent radius term.
        f10 = 2 * Math.Atan(Math.Sqrt((1 + Math.Sin(phi)) / (1 - Math.Sin(phi)) * ((1 - R * Math.Sin(phi)) / (1 + R * Math.Sin(phi))) ^ R)) - kpi / 2
        p5 = 2 * Math.Atan(Math.Sqrt((1 + Math.Sin(tlt)) / (1 - Math.Sin(tlt)) * ((1 - R * Math.Sin(tlt)) / (1 + R * Math.Sin(tlt))) ^ R)) - kpi / 2
        p8 = Math.Cos(tlt) / Math.Sqrt(1 - R * R * Math.Sin(tlt) * Math.Sin(tlt))
        sf = g.grsf
        p2 = 2 * a * sf * p8 / (Math.Cos(p5) * (1 + Math.Sin(p5) * Math.Sin(f10) + Math.Cos(p5) * Math.Cos(f10) * Math.Cos(lam - tln)))
        easting = p2 * Math.Cos(f10) * Math.Sin(lam - tln)
        northing = p2 * (Math.Cos(p5) * Math.Sin(f10) - Math.Sin(p5) * Math.Cos(f10) * Math.Cos(lam - tln))
      End If
      easting = g.grfe + easting
      northing = g.grfn + northing
    End If
    'polyconic
    If g.grt = 4 Then

      ' Polyconic: f0 is the angle along the point's parallel, f3 and f4 the meridional arcs of
      ' origin and point. Both easting and northing divide by sin of the latitude, so a point on
      ' the equator gives undefined results.
      f0 = (lam - tln) * Math.Sin(phi)
      'Meridional arcs
      f3 = a * ((1 - es / 4 - 3 * es * es / 64 - 5 * es * es * es / 256) * tlt - (3 * es / 8 + 3 * es * es / 32 + 45 * es * es * es / 1024) * Math.Sin(2 * tlt) +
          (15 * es * es / 256 + 45 * es * es * es / 1024) * Math.Sin(4 * tlt) - (35 * es * es * es / 3072) * Math.Sin(6 * tlt))
      f4 = a * ((1 - es / 4 - 3 * es * es / 64 - 5 * es * es * es / 256) * phi - (3 * es / 8 + 3 * es * es / 32 + 45 * es * es * es / 1024) * Math.Sin(2 * phi) +
          (15 * es * es / 256 + 45 * es * es * es / 1024) * Math.Sin(4 * phi) - (35 * es * es * es / 3072) * Math.Sin(6 * phi))
      'transverse radius of curvature
      p5 = a / Math.Sqrt(1 - es * Math.Sin(phi) * Math.Sin(phi))
      p1 = Math.Cos(phi)
      'easting
      easting = p5 * p1 / Math.Sin(phi) * Math.Sin(f0)
      'northing
      northing = f4 - f3 + p5 * p1 / Math.Sin(phi) * (1 - Math.Cos(f0))
      easting = g.grfe + easting
      northing = g.grfn + northing
    End If
    'LCC
    If g.grt = 2 Then
      ' Lambert conformal conic: the cone constant kNN, kFF and the origin radius kro0 depend only
      ' on the grid, so they are computed once per grid name and kept in module fields.
      R = Math.Sqrt(es)
      If g.grname <> grcalcd Then
        lat1r = g.grtolat * kdeg2rad
        lat0 = g.grlat1 * kdeg2rad
        p5 = g.grlat2 * kdeg2rad
        ' Equal standard parallels would make the log ratio below divide zero by zero, so the
        ' second parallel is moved 0.01 degree north.
        If g.grlat1 = g.grlat2 Then
          p5 = (g.grlat2 + 0.01) * kdeg2rad
        End If

        p8 = Math.Cos(lat0) / Math.Sqrt(1 - es * Math.Sin(lat0) * Math.Sin(lat0))
        p2 = Math.Cos(p5) / Math.Sqrt(1 - es * Math.Sin(p5) * Math.Sin(p5))
        f9 = Math.Tan(kpi / 4 - lat1r / 2) / ((1 - R * Math.Sin(lat1r)) / (1 + R * Math.Sin(lat1r))) ^ (R / 2)
        f8 = Math.Tan(kpi / 4 - lat0 / 2) / ((1 - R * Math.Sin(lat0)) / (1 + R * Math.Sin(lat0))) ^ (R / 2)
        f10 = Math.Tan(kpi / 4 - p5 / 2) / ((1 - R * Math.Sin(p5)) / (1 + R * Math.Sin(p5))) ^ (R / 2)
        kNN = (Math.Log(p8) - Math.Log(p2)) / (Math.Log(f8) - Math.Log(f10))
        kFF = p8 / (kNN * f8 ^ kNN)
        kro0 = a * kFF * f9 ^ kNN
        grcalcd = g.grname
      End If

      ' f7 is the isometric-latitude term t of the point; radius p16 = a·F·t^n and the angle n·(λ
      ' − λ0) then give easting and northing relative to the apex radius kro0.
      f7 = Math.Tan(kpi / 4 - phi / 2) / ((1 - R * Math.Sin(phi)) / (1 + R * Math.Sin(phi))) ^ (R / 2)
      p16 = a * kFF * f7 ^ kNN
      f0 = kNN * (lam - tln)

      easting = p16 * Math.Sin(f0)
      northing = kro0 - p16 * Math.Cos(f0)

      easting = g.grfe + easting
      northing = g.grfn + northing
    End If
    'albers
    If g.grt = 3 Then
      'basic parameters (see Snyder, 1988)
      R = Math.Sqrt(es)

      'calculate local parameters
      If g.grname <> grcalcd Then
        ' Albers: ee0, ee1 and ee2 are the authalic q values of the origin and the two standard
        ' parallels, and p8, p2 the m values of the parallels; from them come the cone constant
        ' kNN, kc and the origin radius kro0, cached by grid name like the LCC constants.
        lat1r = g.grtolat * kdeg2rad
        lat0 = g.grlat1 * kdeg2rad
        p5 = g.grlat2 * kdeg2rad
        If g.grlat1 = g.grlat2 Then
          p5 = (g.grlat2 + 0.01) * kdeg2rad
        End If
        p12 = Math.Sin(lat1r)
        p14 = Math.Log((1 - R * p12) / (1 + R * p12))
        ee0 = (1 - es) * (p12 / (1 - es * p12 * p12) - (1 / (2 * R)) * p14)
        p12 = Math.Sin(lat0)
        p14 = Math.Log((1 - R * p12) / (1 + R * p12))
        ee1 = (1 - es) * (p12 / (1 - es * p12 * p12) - (1 / (2 * R)) * p14)
        p12 = Math.Sin(p5)
        p14 = Math.Log((1 - R * p12) / (1 + R * p12))
        ee2 = (1 - es) * (p12 / (1 - es * p12 * p12) - (1 / (2 * R)) * p14)
        p8 = Math.Cos(lat0) / Math.Sqrt(1 - es * Math.Sin(lat0) * Math.Sin(lat0))
        p2 = Math.Cos(p5) / Math.Sqrt(1 - es * Math.Sin(p5) * Math.Sin(p5))
        kNN = (p8 * p8 - p2 * p2) / (ee2 - ee1)
        kc = p8 * p8 + kNN * (ee1)

        kro0 = a * Math.Sqrt(kc - kNN * ee0) / kNN
        grcalcd = g.grname
      End If
      ' The point's own q value gives radius p16; kNN and kc here must come from an Albers
      ' computation, since the LCC branch writes the same kNN without kc.
      p13 = Math.Sin(phi)
      p14 = Math.Log((1 - R * p13) / (1 + R * p13))
      ee = (1 - es) * (p13 / (1 - es * p13 * p13) - (1 / (2 * R)) * p14)
      'compute easting and northing
      p16 = a * Math.Sqrt(kc - kNN * ee) / kNN
      f0 = kNN * (lam - tln)

      easting = p16 * Math.Sin(f0)
      northing = kro0 - p16 * Math.Cos(f0)
      easting = g.grfe + easting
      northing = g.grfn + northing
    End If
    'tmerc
    If g.grt = 1 Then
      ' Transverse Mercator with the grid's own origin, scale and false values; same series as
      ' ll2os and ll2utmx, with p17 adding the false northing to the meridional arc.
      p3 = Math.Sin(phi)
      p7 = Math.Cos(phi)
      'composite meridonial radii
      p1 = a * sf * ((1 - es * p3 * p3) ^ (-1 / 2))
      p16 = a * sf * (1 - es) * (1 - es * p3 * p3) ^ (-3 / 2)
      p2 = p1 / p16 - 1

      'Meridional arc
      p10b = b * sf * ((1 + nn + (5 * n2 / 4) + (5 * n3 / 4)) * (phi - tlt) - ((3 * nn + (3 * n2) + (21 * n3 / 8)) * Math.Sin(phi - tlt) * Math.Cos(phi + tlt)) +
                      ((((15 * n2) / 8) + ((15 * n3) / 8)) * Math.Sin(2 * (phi - tlt)) * Math.Cos(2 * (phi + tlt))) - (((35 * n3) / 24) * Math.Sin(3 * (phi - tlt)) * Math.Cos(3 * (phi + tlt))))


      'northing
      f0 = Math.Tan(phi)
      f2 = f0 * f0
      p17 = p10b + fn
      p18 = (p1 / 2) * p3 * p7
      p19 = (p1 / 24) * p3 * (p7 ^ 3) * (5 - f2 + (9 * p2))
      p20 = (p1 / 720) * p3 * (p7 ^ 5) * (61 - (58 * f2) + (f2 * f2))

      'easting
      f3 = p1 * p7
      f4 = (p1 / 6) * (p7 ^ 3) * (p1 / p16 - f2)
      f5 = (p1 / 120) * (p7 ^ 5) * (5 - (18 * f2) + (f2 * f2) + (14 * p2) - (58 * f2 * p2))
      f6 = lam - tln
      northing = p17 + p18 * (f6 ^ 2) + p19 * (f6 ^ 4) + p20 * (f6 ^ 6)
      easting = fe + f3 * f6 + f4 * (f6 ^ 3) + f5 * (f6 ^ 5)
    End If

  End Sub

  '---------------------------------------------------------------------------
  'calculate a grid reference to geographic (ll)
  '---------------------------------------------------------------------------
  Public Sub g2ll(ByRef g As grid, ByRef sq As String, ByRef northing As Double, ByRef easting As Double, ByRef lat As Double, ByRef lon As Double)
    ' Inverse of ll2g for a configurable grid: chooses the projection by g.grt, recovers
    ' latitude/longitude on the grid's ellipsoid (WGS 84 reduced by da and df) and moves it to WGS
    ' 84 with x2wgs unless the datum is named "WGS 84". Outputs stay as given when no branch
    ' matches.
    Dim a, b, f As Double
    Dim x, y As Double
    Dim n2, n3, R, nn, nn2, nn3 As Double
    Dim f0, f1, f2, f3, f4, f5, f6, f7, f8, f9, f10, f11, f12, f13, f14, f15, f16, f17, f18, f19, f20, f21, f22, f24, f25 As Double
    Dim f10a, f10b, f10c, f7th, f10th, f16th, f18th, k2r, k6r, k8r, s6 As Double
    Dim lat0 As Double
    Dim jj As Int16
    Dim i1, i2 As Integer
    Dim fe, fn, sf, toe, tmer As Double
    Dim datum As datum


    datum = g.grdatum

    a = 6378137
    b = 6356752.3141
    f = (a - b) / a

    a = a - datum.da

    f = f - datum.df

    b = a * (1 - f)


    ' Despite the name, n2 is the squared eccentricity e², and R is e.
    n2 = (a * a - b * b) / (a * a)
    R = Math.Sqrt(n2)

    ' Details of grid
    sf = g.grsf
    toe = g.grtolat * kdeg2rad
    tmer = g.grtolon * kdeg2rad
    fe = g.grfe
    fn = g.grfn

    ' Bonne inverse: f12 is the radius from the cone apex signed by the origin latitude, f13 the
    ' rectifying latitude, and f14 the footpoint latitude from the series in n3 = (1 − √(1 − e²))
    ' / (1 + √(1 − e²)).
    If g.grt = 7 Then
      'bonne
      f8 = Math.Cos(toe) / Math.Sqrt(1 - n2 * Math.Sin(toe) * Math.Sin(toe))
      f10a = a * ((1 - n2 / 4 - 3 * n2 * n2 / 64 - 5 * n2 * n2 * n2 / 256) * toe - (3 * n2 / 8 + 3 * n2 * n2 / 32 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(2 * toe) _
                  + (15 * n2 * n2 / 256 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(4 * toe) - (35 * n2 * n2 * n2 / 3072) * Math.Sin(6 * toe))

      ' easting and northing are ByRef, so after this branch the caller holds them with the false
      ' origin removed.
      easting = easting - g.grfe
      northing = northing - g.grfn
      f12 = Math.Sqrt(easting * easting + (a * f8 / Math.Sin(toe) - northing) ^ 2)
      f12 = Math.Abs(f12) * Math.Sign(toe)

      'beta
      f13 = (a * f8 / Math.Sin(toe) + f10a - f12) / (a * (1 - n2 / 4 - 3 * n2 * n2 / 64 - 5 * n2 * n2 * n2 / 256))
      n3 = (1 - Math.Sqrt(1 - n2)) / (1 + Math.Sqrt(1 - n2))

      f14 = f13 + (3 * n3 / 2 - 27 * n3 ^ 3 / 32) * Math.Sin(2 * f13) + (21 * n3 * n3 / 16 - 55 * n3 ^ 4 / 32) * Math.Sin(4 * f13) + 151 * n3 ^ 3 / 96 * Math.Sin(6 * f13) + 1097 * n3 ^ 4 / 512 * Math.Sin(8 * f13)

      f15 = Math.Cos(f14) / Math.Sqrt(1 - n2 * Math.Sin(f14) * Math.Sin(f14))
      f18 = tmer + (f12 * Math.Atan(easting / (a * f8 / Math.Sin(toe) - northing)) / (a * f15))

      lat = f14 / kdeg2rad
      lon = f18 / kdeg2rad

      If datum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    ' Oblique Mercator inverse: recomputes the same centre-line constants as ll2g, unrotates the
    ' grid offset by grlat2 into (f10b, f10c), and recovers latitude through the conformal
    ' latitude series.
    If g.grt = 6 Then
      'oblique mercator
      k8r = g.grlat1 * kdeg2rad
      k6r = g.grlat2 * kdeg2rad
      f9 = Math.Sqrt(1 + n2 * Math.Cos(toe) ^ 4 / (1 - n2))
      f10 = a * f9 * sf * Math.Sqrt(1 - n2) / (1 - n2 * Math.Sin(toe) ^ 2)
      f13 = Math.Tan(kpi / 4 - toe / 2) / ((1 - R * Math.Sin(toe)) / (1 + R * Math.Sin(toe))) ^ (R / 2)
      f14 = f9 * Math.Sqrt(1 - n2) / (Math.Cos(toe) * Math.Sqrt(1 - n2 * Math.Sin(toe) ^ 2))
      f21 = f14 * f14
      If (f14 * f14) < 1 Then
        f21 = 1
      End If
      f15 = f14 + Math.Sqrt(f21 - 1) * Math.Sign(toe)
      f20 = f15 * f13 ^ f9
      f17 = (f15 - 1 / f15) / 2
      f16 = Math.Asin(Math.Sin(k8r) / f14)
      f19 = tmer - Math.Asin(f17 * Math.Tan(f16)) / f9
      f18 = f10 / f9 * Math.Atan(Math.Sqrt(f21 - 1) / Math.Cos(k8r)) * Math.Sign(toe)

      If g.grlat1 = 90 Then
        f18 = f10 * (tmer - f19)
      End If

      ' The false origin is removed here and added back at the end of the branch, so the caller's
      ' ByRef values come out unchanged.
      easting = easting - g.grfe
      northing = northing - g.grfn

      f10b = easting * Math.Cos(k6r) - northing * Math.Sin(k6r)
      f10c = northing * Math.Cos(k6r) + easting * Math.Sin(k6r)
      If rectify Then
        f10c = f10c + f18
      End If

      f11 = 1 / Math.Exp(f9 * f10b / f10)
      f12 = (f11 - 1 / f11) / 2
      f13 = (f11 + 1 / f11) / 2

      f14 = Math.Sin(f9 * f10c / f10)
      f8 = (f14 * Math.Cos(f16) + f12 * Math.Sin(f16)) / f13


      f7 = (f20 / Math.Sqrt((1 + f8) / (1 - f8))) ^ (1 / f9)
      f17 = Math.PI / 2 - 2 * Math.Atan(f7)

      f4 = f17 + Math.Sin(2 * f17) * (n2 / 2 + 5 * n2 * n2 / 24 + n2 * n2 * n2 / 12 + 13 * n2 * n2 * n2 * n2 / 360)

      f4 = f4 + Math.Sin(4 * f17) * (7 * n2 * n2 / 48 + 29 * n2 * n2 * n2 / 240 + 811 * n2 * n2 * n2 * n2 / 11520)
      f4 = f4 + Math.Sin(6 * f17) * (7 * n2 * n2 * n2 / 120 + 81 * n2 * n2 * n2 * n2 / 1120)
      f4 = f4 + Math.Sin(8 * f17) * (4279 * n2 * n2 * n2 * n2 / 161280)

      f2 = f19 - Math.Atan((f12 * Math.Cos(f16) - f14 * Math.Sin(f16)) / Math.Cos(f9 * f10c / f10)) / f9

      lat = f4 / kdeg2rad
      lon = f2 / kdeg2rad
      easting = easting + g.grfe
      northing = northing + g.grfn
      If datum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    'stereographic
    If g.grt = 5 Then
      ' Stereographic inverse: f21 and f24 are offsets from the false origin; an origin at either
      ' pole goes to the polar routine, mirroring the forward branch.
      f21 = easting - g.grfe
      f24 = northing - g.grfn

      If g.grtolat = 90.0 Or g.grtolat = -90.0 Then
        polar.polarstereo_inv(f21, f24, 6378137.0, 0.08181919, g.grlat1, g.grtolon, lat, lon)
      Else
        f0 = n2 * n2
        f3 = f0 * n2
        f8 = f3 * n2
        'determine latitude of interest point, phi
        f25 = 2 * Math.Atan(Math.Sqrt((1 + Math.Sin(toe)) / (1 - Math.Sin(toe)) * ((1 - R * Math.Sin(toe)) / (1 + R * Math.Sin(toe))) ^ R)) - kpi / 2

        f7 = Math.Sqrt(f21 * f21 + f24 * f24)
        f9 = Math.Cos(toe) / Math.Sqrt(1 - R * R * Math.Sin(toe) * Math.Sin(toe))
        sf = g.grsf
        f6 = 2 * Math.Atan(f7 * Math.Cos(f25) / (2 * a * sf * f9))
        ' f2 is the conformal latitude of the point; the series in powers of e² (n2, f0, f3, f8)
        ' turns it back into geodetic latitude.
        f2 = Math.Asin(Math.Cos(f6) * Math.Sin(f25) + (f24 * Math.Sin(f6) * Math.Cos(f25)) / f7)
        f4 = f2 + (n2 / 2 + 5 * f0 / 24 + f3 / 12 + 13 * f8 / 360) * Math.Sin(2 * f2) + (7 * f0 / 48 + 29 * f3 / 240 + 811 * f8 / 11520) * Math.Sin(4 * f2) _
            + (7 * f3 / 120 + 81 * f8 / 1120) * Math.Sin(6 * f2) + (4279 * f8 / 161280) * Math.Sin(8 * f2)
        'determine longitude of interest point, theta
        f5 = tmer + Math.Atan(f21 * Math.Sin(f6) / (f7 * Math.Cos(f25) * Math.Cos(f6) - f24 * Math.Sin(f25) * Math.Sin(f6)))

        lat = f4 / kdeg2rad
        lon = f5 / kdeg2rad
      End If
      'datum to WGS84
      If datum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    'polyconic
    If g.grt = 4 Then
      ' Polyconic inverse by iteration: f22 is the scaled northing plus the origin's arc and f17
      ' the squared scaled distance, and each pass corrects the latitude f12 with a Newton step.
      x = easting - g.grfe
      y = northing - g.grfn
      f22 = (a * ((1 - n2 / 4 - 3 * n2 * n2 / 64 - 5 * n2 * n2 * n2 / 256) * toe - (3 * n2 / 8 + 3 * n2 * n2 / 32 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(2 * toe) _
                  + (15 * n2 * n2 / 256 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(4 * toe) - (35 * n2 * n2 * n2 / 3072) * Math.Sin(6 * toe)) + y) / a
      f17 = (x * x) / (a * a) + f22 * f22
      jj = 0
      f12 = f22

      ' The loop ends when two successive latitudes differ by less than 1e-7 radians; f16th and
      ' f12 then hold the values from the last pass.
      While (jj = 0)
        f7th = a * ((1 - n2 / 4 - 3 * n2 * n2 / 64 - 5 * n2 * n2 * n2 / 256) * f12 - (3 * n2 / 8 + 3 * n2 * n2 / 32 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(2 * f12) _
                      + (15 * n2 * n2 / 256 + 45 * n2 * n2 * n2 / 1024) * Math.Sin(4 * f12) - (35 * n2 * n2 * n2 / 3072) * Math.Sin(6 * f12))
        f5 = f7th / a
        f21 = 1 - n2 / 4 - 3 * n2 * n2 / 64 - 5 * n2 * n2 * n2 / 256 - (3 * n2 / 8 + 3 * n2 * n2 / 32 + 45 * n2 * n2 * n2 / 1024) * Math.Cos(2 * f12) + (15 * n2 * n2 / 256 + 45 * n2 * n2 * n2 / 1024) * Math.Cos(4 * f12) - (35 * n2 * n2 * n2 / 3072) * Math.Cos(6 * f12)
        f16th = Math.Sqrt(1 - n2 * Math.Sin(f12) * Math.Sin(f12)) * Math.Tan(f12)
        lat0 = f12 - (f22 * (f16th * f5 + 1) - f5 - 0.5 * (f5 * f5 + f17) * f16th) /
            (n2 * Math.Sin(2 * f12) * (f5 * f5 + f17 - 2 * f22 * f5) / 4 * f16th + (f22 - f5) * (f16th * f21 - 2 / Math.Sin(2 * f12)) - f21)
        If Math.Abs(f12 - lat0) < 0.0000001 Then
          jj = 1
        End If
        f12 = lat0
      End While

      ' Longitude follows from the converged latitude; like the forward branch this divides by sin
      ' of the latitude.
      f18 = Math.Asin(x * f16th / a) / Math.Sin(f12) + tmer
      lat = f12 / kdeg2rad
      lon = f18 / kdeg2rad
      If datum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    'Lambert conformal conic
    If g.grt = 2 Then
      ' Lambert conformal conic inverse, sharing the name-keyed kNN/kFF/kro0 cache with ll2g so
      ' either direction can fill it for the other.
      R = Math.Sqrt(n2)
      If g.grname <> grcalcd Then
        'calculations if grid parameters have changed
        f10th = g.grtolat * kdeg2rad
        k8r = g.grlat1 * kdeg2rad
        f5 = g.grlat2 * kdeg2rad
        If g.grlat1 = g.grlat2 Then
          f5 = (g.grlat2 + 0.01) * kdeg2rad
        End If

        f20 = Math.Cos(k8r) / Math.Sqrt(1 - n2 * Math.Sin(k8r) * Math.Sin(k8r))
        f18th = Math.Cos(f5) / Math.Sqrt(1 - n2 * Math.Sin(f5) * Math.Sin(f5))
        f9 = Math.Tan(kpi / 4 - f10th / 2) / ((1 - R * Math.Sin(f10th)) / (1 + R * Math.Sin(f10th))) ^ (R / 2)
        f10 = Math.Tan(kpi / 4 - k8r / 2) / ((1 - R * Math.Sin(k8r)) / (1 + R * Math.Sin(k8r))) ^ (R / 2)
        f11 = Math.Tan(kpi / 4 - f5 / 2) / ((1 - R * Math.Sin(f5)) / (1 + R * Math.Sin(f5))) ^ (R / 2)
        kNN = (Math.Log(f20) - Math.Log(f18th)) / (Math.Log(f10) - Math.Log(f11))
        kFF = f20 / (kNN * f10 ^ kNN)
        kro0 = a * kFF * f9 ^ kNN
        grcalcd = g.grname
      End If
      x = easting - g.grfe
      y = northing - g.grfn
      ' f21 is the angle from the central meridian at the cone apex; longitude is that angle
      ' divided by the cone constant plus the central meridian.
      f21 = Math.Atan(x / (kro0 - y))

      f13 = Math.Sqrt(x * x + (kro0 - y) * (kro0 - y)) * Math.Sign(kNN)
      f8 = (f13 / (a * kFF)) ^ (1 / kNN)

      ' Latitude starts as the spherical value for t = f8 and is refined by repeating the formula
      ' with the eccentricity factor until two passes agree to 1e-8 radians.
      f6 = kpi / 2 - 2 * Math.Atan(f8)
      jj = 0
      While (jj = 0)
        f3 = 1 - R * Math.Sin(f6)
        f4 = 1 + R * Math.Sin(f6)
        f7 = kpi / 2 - 2 * Math.Atan(f8 * (f3 / f4) ^ (R / 2))
        If Math.Abs(f7 - f6) < 0.00000001 Then
          jj = 1
        End If
        f6 = f7
      End While
      lat = f7 / kdeg2rad
      f22 = f21 / kNN + g.grtolon * kdeg2rad
      lon = f22 / kdeg2rad
      If datum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    'albers
    If g.grt = 3 Then
      ' Albers inverse: recomputes or reuses kNN, kc and kro0 the same way as ll2g, then finds q
      ' (f19) from the radius and solves for latitude.
      R = Math.Sqrt(n2)
      If g.grname <> grcalcd Then
        'calculations if grid parameters have changed
        f10th = g.grtolat * kdeg2rad
        k8r = g.grlat1 * kdeg2rad
        f5 = g.grlat2 * kdeg2rad
        If g.grlat1 = g.grlat2 Then
          f5 = (g.grlat2 + 0.01) * kdeg2rad
        End If

        s6 = Math.Sin(f10th)
        k2r = Math.Log((1 - R * s6) / (1 + R * s6))
        f10 = (1 - n2) * (s6 / (1 - n2 * s6 * s6) - 1 / (2 * R) * k2r)
        s6 = Math.Sin(k8r)
        k2r = Math.Log((1 - R * s6) / (1 + R * s6))
        f9 = (1 - n2) * (s6 / (1 - n2 * s6 * s6) - 1 / (2 * R) * k2r)
        s6 = Math.Sin(f5)
        k2r = Math.Log((1 - R * s6) / (1 + R * s6))
        f11 = (1 - n2) * (s6 / (1 - n2 * s6 * s6) - 1 / (2 * R) * k2r)
        f20 = Math.Cos(k8r) / Math.Sqrt(1 - n2 * Math.Sin(k8r) * Math.Sin(k8r))
        f18th = Math.Cos(f5) / Math.Sqrt(1 - n2 * Math.Sin(f5) * Math.Sin(f5))
        kNN = (f20 * f20 - f18th * f18th) / (f11 - f9)
        kc = f20 * f20 + kNN * f9
        kro0 = a * Math.Sqrt(kc - kNN * f10) / kNN
        grcalcd = g.grname
      End If

      x = easting - g.grfe
      y = northing - g.grfn
      f21 = Math.Atan(x / (kro0 - y))
      f13 = Math.Sqrt(x * x + (kro0 - y) * (kro0 - y))
      ' f19 is the authalic q value of the point; arcsin(q/2) is a spherical first guess for the
      ' iteration below.
      f19 = (kc - f13 * f13 * kNN * kNN / (a * a)) / kNN
      f6 = arcsin(f19 / 2)
      jj = 0
      ' Each pass applies the standard Albers correction f3·f4 to the latitude until it changes by
      ' less than 1e-8 radians.
      While (jj = 0)
        s6 = Math.Sin(f6)
        k2r = Math.Log((1 - R * s6) / (1 + R * s6)) / (2 * R)
        f3 = f19 / (1 - n2) - s6 / (1 - n2 * s6 * s6) + k2r
        f4 = (1 - n2 * s6 * s6) ^ 2 / (2 * Math.Cos(f6))
        f7 = f6 + f3 * f4
        If Math.Abs(f7 - f6) < 0.00000001 Then
          jj = 1
        End If
        f6 = f7
      End While
      lat = f7 / kdeg2rad
      f22 = f21 / kNN + g.grtolon * kdeg2rad
      lon = f22 / kdeg2rad
      ' This branch tests g.grdatum.name, the same datum copied into datum above.
      If g.grdatum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If
    End If

    'transverse mercator
    If g.grt = 1 Then
      ' Transverse Mercator inverse: the footpoint iteration of os2ll and utmx2ll with the grid's
      ' origin, scale and false values, then the series in the easting offset.
      nn = (a - b) / (a + b)
      nn2 = nn * nn
      nn3 = nn * nn2
      f11 = (northing - fn) / (a * sf) + toe
      jj = 0
      While jj <> 1
        f7th = b * sf * ((1 + nn + 5 * nn2 / 4 + 5 * nn3 / 4) * (f11 - toe) - (3 * nn + 3 * nn2 + 21 * nn3 / 8) * Math.Sin(f11 - toe) * Math.Cos(f11 + toe) +
            (15 * nn2 / 8 + 15 * nn3 / 8) * Math.Sin(2 * (f11 - toe)) * Math.Cos(2 * (f11 + toe)) - 35 * nn3 / 24 * Math.Sin(3 * (f11 - toe)) * Math.Cos(3 * (f11 + toe)))
        If Math.Abs(northing - fn - f7th) < 0.00000001 Then
          jj = 1
        End If
        f11 = (northing - fn - f7th) / (a * sf) + f11
      End While
      f8 = Math.Sin(f11)
      f16 = a * sf * (1 - n2 * f8 * f8) ^ (-1 / 2)
      f18 = a * sf * (1 - n2) * (1 - n2 * f8 * f8) ^ (-3 / 2)
      f5 = f16 / f18 - 1      'eta-squared

      f6 = Math.Tan(f11)
      f0 = f6 * f6 'tan squared
      f9 = Math.Cos(f11)
      f13 = f6 / (2 * f18 * f16)
      f14 = (f6 * (5 + 3 * f0 + f5 - 9 * f0 * f5)) / (24 * f18 * (f16 ^ 3))
      f15 = (f6 * (61 + 90 * f0 + 45 * f0 * f0)) / (720 * f18 * (f16 ^ 5))
      f10 = 1 / (f9 * f16)
      f12 = (f16 / f18 + 2 * f0) / (f9 * 6 * (f16 ^ 3))
      f1 = (5 + 28 * f0 + 24 * f0 * f0) / (f9 * 120 * (f16 ^ 5))
      f2 = (61 + 662 * f0 + 1320 * f0 * f0 + 720 * f0 * f0 * f0) / (f9 * 5040 * (f16 ^ 7))


      f3 = easting - fe
      f4 = (f11 - f13 * (f3 ^ 2) + f14 * (f3 ^ 4) - f15 * (f3 ^ 6)) / kdeg2rad
      f7 = (tmer + f10 * f3 - f12 * (f3 ^ 3) + f1 * (f3 ^ 5) - f2 * (f3 ^ 7)) / kdeg2rad

      lon = f7
      lat = f4

      If g.grdatum.name <> "WGS 84" Then
        x2wgs(datum, lat, lon, 0)
      End If

      ' i1 and i2 are never assigned in this method, so both are zero and these lines leave
      ' easting and northing as they were.
      easting = easting - i2
      northing = northing - i1
    End If

  End Sub
  '---------------------------------------------------------------------------
  'convert from pixels to grid ref
  '---------------------------------------------------------------------------
  Public Sub xy2g(ByVal x As Int64, ByVal y As Int64, ByRef gn As Double, ByRef ge As Double, ByVal w As world)
    ' Pixel to grid: quadratic or cubic polynomial fits from rows 1 and 2 of coeffs, pick-point
    ' blending for rubber sheets, and otherwise the affine or bilinear world transform. gn
    ' receives northing-like values and ge easting-like ones.
    Dim p9, p10, s8, s13 As Double
    If w.grid = Grid_LLQuad Then
      s8 = x
      s13 = y
      p10 = w.coeffs(1, 1) + w.coeffs(1, 2) * x + w.coeffs(1, 3) * y + w.coeffs(1, 4) * s8 * s8 + w.coeffs(1, 5) * s8 * s13 + w.coeffs(1, 6) * s13 * s13
      p9 = w.coeffs(2, 1) + w.coeffs(2, 2) * x + w.coeffs(2, 3) * y + w.coeffs(2, 4) * s8 * s8 + w.coeffs(2, 5) * s8 * s13 + w.coeffs(2, 6) * s13 * s13
    ElseIf w.grid = Grid_LLCubic Then
      s8 = x
      s13 = y
      p10 = w.coeffs(1, 1) + w.coeffs(1, 2) * x + w.coeffs(1, 3) * y + w.coeffs(1, 4) * s8 * s8 + w.coeffs(1, 5) * s8 * s13 + w.coeffs(1, 6) * s13 * s13 +
           w.coeffs(1, 7) * (s8 * s8 * s8) + w.coeffs(1, 10) * (s13 * s13 * s13) + w.coeffs(1, 8) * s8 * s8 * s13 + w.coeffs(1, 9) * s13 * s13 * s8
      p9 = w.coeffs(2, 1) + w.coeffs(2, 2) * x + w.coeffs(2, 3) * y + w.coeffs(2, 4) * s8 * s8 + w.coeffs(2, 5) * s8 * s13 + w.coeffs(2, 6) * s13 * s13 +
            w.coeffs(2, 7) * (s8 * s8 * s8) + w.coeffs(2, 10) * (s13 * s13 * s13) + w.coeffs(2, 8) * s8 * s8 * s13 + w.coeffs(2, 9) * s13 * s13 * s8
    Else
      ' Each pick point predicts the grid value as its own coordinates plus the local slopes
      ' tf1..tf4 times the pixel offset; predictions are averaged with weights p2p.diag /
      ' distance.
      If w.rubber Then                 'check if pick points are to be used
        Dim summm As Double = 0
        p10 = 0
        p9 = 0
        Dim i As Integer
        For i = 1 To jpts
          ' A pixel equal to a pick point's pixel returns that pick point's coordinates exactly;
          ' setting i to -1 marks this and also avoids the zero distance below.
          If x = pix(i) AndAlso y = piy(i) Then
            p10 = plon(i)
            p9 = plat(i)
            i = -1
            Exit For
          End If
          Dim dist As Double = (p2p.diag / Math.Sqrt((x - pix(i)) ^ 2 + (y - piy(i)) ^ 2))
          summm = summm + dist
          p10 = p10 + (plon(i) + (x - pix(i)) * w.tf1 + (y - piy(i)) * w.tf3) * dist
          p9 = p9 + (plat(i) + (x - pix(i)) * w.tf2 + (y - piy(i)) * w.tf4) * dist
        Next
        ' After a complete loop i is jpts + 1, so the sums are divided by the total weight; with
        ' no pick points that total is zero and the result is NaN.
        If i <> -1 Then
          p10 = p10 / summm
          p9 = p9 / summm
        End If
      Else
        ' Example with x0 = 10, y0 = 50, tf1 = 0.001, tf4 = -0.001 and all other terms zero: pixel
        ' (500, 200) gives easting 10.5 and northing 49.8.
        p10 = w.x0 + x * w.tf1 + y * w.tf3 + x * y * w.tfxy
        p9 = w.y0 + x * w.tf2 + y * w.tf4 + x * y * w.tfyx
      End If
    End If

    gn = p9
    ge = p10


  End Sub

  ''' <summary>
  ''' Converts a position in tile units at zoom z (the world is 2^z units wide, origin top-left) to
  ''' latitude/longitude on the spherical Mercator; e.g. z = 1, x = y = 1 gives n = 2, both angles
  ''' zero, so the point is 0, 0.
  ''' </summary>
  Friend Sub xyz2ll(ByVal x As Double, ByVal y As Double, ByVal z As Int32, ByRef lat As Double, ByRef lon As Double)
    '/////////////////////////////////////////////////////////////////////////////
    Dim n As Double = Math.Pow(2, z)
    Dim MCLON As Double = x / (n / (kpi * 2)) - kpi          'MCLON = minus corrected longitude
    Dim MCLAT As Double = kpi - y / (n / (kpi * 2))
    lon = MCLON / kdeg2rad
    lat = (2 * Math.Atan(Math.Exp(MCLAT)) - kpi / 2) / kdeg2rad
  End Sub
  ''' <summary>
  ''' Integer overload with the same formula; passing a tile's integer x and y gives the
  ''' latitude/longitude of its top-left corner.
  ''' </summary>
  Friend Sub xyz2ll(ByVal x As Int32, ByVal y As Int32, ByVal z As Int32, ByRef lat As Double, ByRef lon As Double)
    '/////////////////////////////////////////////////////////////////////////////
    Dim n As Double = Math.Pow(2, z)
    Dim MCLON As Double = x / (n / (kpi * 2)) - kpi          'MCLON = minus corrected longitude
    Dim MCLAT As Double = kpi - y / (n / (kpi * 2))
    lon = MCLON / kdeg2rad
    lat = (2 * Math.Atan(Math.Exp(MCLAT)) - kpi / 2) / kdeg2rad

  End Sub
  ''' <summary>
  ''' Inverse of xyz2ll: longitude is shifted by π and latitude mapped through artanh(sin lat), then
  ''' both are scaled so 2π spans 2^z units; y grows southwards.
  ''' </summary>
  Friend Sub ll2xyz(ByRef x As Double, ByRef y As Double, ByVal z As Int32, ByVal lat As Double, ByVal lon As Double)
    '/////////////////////////////////////////////////////////////////////////////

    Dim n As Double = Math.Pow(2, z)
    Dim MCLON As Double = lon * kdeg2rad          'MCLON = minus corrected longitude
    Dim MCLAT As Double = Math.Log((1 + Math.Sin(lat * kdeg2rad)) / (1 - Math.Sin(lat * kdeg2rad))) / 2
    x = (MCLON + kpi) * (n / (kpi * 2))
    y = (kpi - MCLAT) * (n / (kpi * 2))

  End Sub
  Public Function Grid_description(w As world) As String
    ' The checks run in sequence and later matches overwrite earlier ones, so for a positive code
    ' a calibration-made grid reports "(Grid from calibration)" instead of its name; the cubic fit
    ' and Grid_Grid codes have no entry and stay "Unknown".
    Grid_description = "Unknown"
    If w.grid = Grid_LL Then Grid_description = "Latitude/Longitude"
    If w.grid = Grid_OS Then Grid_description = "OSGB"
    If w.grid = Grid_UTM Then Grid_description = "UTM zone " + w.zone
    If w.grid = Grid_Mercator Then Grid_description = "Mercator"
    If w.grid = Grid_Swiss Then Grid_description = "Swiss Grid"
    If w.grid = Grid_LLQuad Then Grid_description = "Quadrilateral fit"
    If w.grid = Grid_SphMerc Then Grid_description = "Spherical Mercator"
    If w.grid = Grid_SwissPlus Then Grid_description = "Swiss Grid Plus (LZ95)"
    If w.grid > Grid_LL Then Grid_description = grids(w.grid).grname
    If w.grid > Grid_LL AndAlso grids(w.grid).grmade Then Grid_description = "(Grid from calibration)"
  End Function
  'bring a longitude back into the range -180 to 180
  Friend Function unaleut(lon As Double) As Double
    ' Example: 190 becomes -170 and -540 becomes -180; -180 and 180 themselves are left as they
    ' are.
    While (lon < -180)
      lon = 360 + lon
    End While
    While (lon > 180)
      lon = lon - 360
    End While
    Return lon
  End Function
  'deal with 180 antimeridian if selected
  Friend Function doaleut(lon As Double) As Double
    ' When aleut is set, western longitudes are moved to 180..360 so a map spanning the 180°
    ' meridian has continuous values; unaleut undoes this.
    If aleut AndAlso lon < 0 Then lon = 360 + lon
    Return lon
  End Function
  Friend Function form_coordinates(lat As Double, lon As Double, degf As Integer) As String
    ' Any degf other than 1, 2 or 3 leaves the result "xx".
    form_coordinates = "xx"


    ' The longitude is brought back into -180..180 first, so values made continuous by doaleut
    ' print normally.
    lon = unaleut(lon)
    If degf = 1 Then
      ' Decimal degrees to five places, with a trailing space.
      form_coordinates = Format(lat, "###0.00000") & " " & Format(lon, "###0.00000") & " "
    End If
    Dim g, h, f As Double
    If degf = 2 Then

      If lat >= 0 Then
        form_coordinates = "N"
      Else
        form_coordinates = "S"
      End If
      ' Degrees and decimal minutes with hemisphere letters and a degree sign (Chr(176)); e.g.
      ' -33.5, 151.25 gives "S 33°30.0000  E 151°15.0000".
      g = Math.Abs(lat)
      h = Int(g)
      g = (g - h) * 60
      form_coordinates = form_coordinates & " " & Format(h, "##0") & Chr(176) & Format(g, "00.0000")

      If lon >= 0 Then
        form_coordinates = form_coordinates & "  E"
      Else
        form_coordinates = form_coordinates & "  W"
      End If
      g = Math.Abs(lon)
      h = Int(g)
      g = (g - h) * 60
      form_coordinates = form_coordinates & " " & Format(h, "##0") & Chr(176) & Format(g, "00.0000")

    End If
    If degf = 3 Then

      If lat >= 0 Then
        form_coordinates = "N"
      Else
        form_coordinates = "S"
      End If
      g = Math.Abs(lat)
      ' The 1e-8 added before truncating stops a value such as 29.999999999 minutes from flooring
      ' to 29 and printing 60.00 seconds.
      h = Int(g + 0.00000001)
      g = (g - h) * 60
      f = (Int(g + 0.00000001))
      g = (g - f) * 60
      form_coordinates = form_coordinates & " " & Format(h, "##0") & Chr(176) & Format(f, "00") & "'" & Format(g, "00.00")

      If lon >= 0 Then
        form_coordinates = form_coordinates & "  E"
      Else
        form_coordinates = form_coordinates & "  W"
      End If
      g = Math.Abs(lon)
      h = Int(g + 0.00000001)
      g = (g - h) * 60
      f = (Int(g + 0.00000001))
      g = (g - f) * 60
      form_coordinates = form_coordinates & " " & Format(h, "##0") & Chr(176) & Format(f, "00") & "'" & Format(g, "00.00")

    End If

  End Function
  Friend Function xyz2q(ByVal x As Int32, ByVal y As Int32, ByVal z As Int32) As String
    '/////////////////////////////////////////////////////////////////////////////
    'convert x, y and z of tiles to Quadkey values

    Dim s As String = ""
    ' Builds the key from the least significant bit upwards by prefixing one digit per level (x
    ' bit + 2 × y bit). Example x = 3, y = 5, z = 3: digits 3, then 1, then 2, giving "213"; a
    ' zoom of 0 gives an empty key.
    Dim xx As Int32 = x
    Dim yy As Int32 = y

    For i As Int32 = 1 To z
      s = (xx Mod 2 + (yy Mod 2) * 2) & s
      xx = xx \ 2
      yy = yy \ 2
    Next
    Return s
  End Function

  Friend Sub q2xyz(q As String, ByRef x As Int32, ByRef y As Int32, ByRef z As Int32)
    '/////////////////////////////////////////////////////////////////////////////
    'convert Quadkey values to x, y and z

    x = 0
    y = 0
    ' Each character shifts x and y left one bit and adds its bits back: "213" yields x = 3, y = 5
    ' and z = 3. Characters other than 1, 2 or 3 add nothing, the same as "0".
    For i As Int32 = 1 To Len(q)
      x = x * 2
      y = y * 2
      Dim st As Char = Mid(q, i, 1)
      If st = "1" Or st = "3" Then x = x + 1
      If st = "2" Or st = "3" Then y = y + 1
    Next
    z = Len(q)
  End Sub
  Friend Function calc_zoom(avcos As Double) As Integer
    'Returns zoom level at which pixel resolution is closest to the scale resolution

    Dim c1 As Double
    ' c1 halves with each zoom step, and the accepted band of c1/d3 spans slightly more than a
    ' factor of two, so at most two consecutive zooms can match and the later, higher one wins;
    ' with no match the result is 0. d3a keeps c1 without the preference adjustment.
    Dim zoomat As Integer
    For i As Int32 = 0 To 22
      c1 = 12756274 * kpi * avcos / (256 * (2 ^ i)) * prefzoomadj / 100
      If c1 / d3 < 1.4285 And c1 / d3 > 0.7071 Then
        zoomat = i
        d3a = c1 / prefzoomadj * 100
      End If
    Next

    Return zoomat
  End Function
  'calculate a mercator y coordinate
  Friend Function lat2merc(lat As Double) As Double
    Dim e As Double = 0.081819191
    ' A one-entry cache keyed by latitude; its initial pair 0 → 0 is already correct, since
    ' latitude 0 maps to 0.
    Static lastT As Double = 0
    Static lastlat As Double = 0
    If lat = lastlat Then
      Return lastT
    End If
    Dim sl As Double = e * Math.Sin(lat * kdeg2rad)
    lastlat = lat
    lastT = (Math.Log(Math.Tan(kpi / 4 + lat * kdeg2rad / 2) * (((1 - sl) / (1 + sl)) ^ (e / 2))))
    Return lastT
  End Function
  'and a spherical mercator
  Friend Function lat2sph(lat As Double) As Double
    ' Spherical counterpart of lat2merc (no eccentricity term), the same formula as ll2xy's
    ' spherical Mercator branch.
    Return (Math.Log((1 + Math.Sin(lat * kdeg2rad)) / (1 - Math.Sin(lat * kdeg2rad)))) / 2
  End Function

  'inverse of mercator - returns a latitude
  Friend Function merc2lat(tn As Double) As Double
    Dim e As Double = 0.081819191       'eccentricity of ellipse
    Dim lat As Double
    Dim newchi, ts, phi As Double
    ' One-entry cache mirroring lat2merc; the starting pair 0 → 0 is correct for the equator.
    Static lastT As Double = 0
    Static lastlat As Double = 0
    If tn = lastT Then
      merc2lat = lastlat
      Exit Function
    End If
    ' Fixed-point iteration: start from the spherical inverse and recompute latitude with the
    ' eccentricity factor until successive values differ by less than 1e-7 radians; the result is
    ' returned in degrees.
    ts = Math.Exp(-tn)     'convert y to isometric latitude
    'use first estimate of Chi as Gudermannian of isometric latitude
    newchi = kpi / 2 - 2 * Math.Atan(ts)
    lat = 99999
    Dim done As Boolean = False
    'iterate until converged
    While done = False
      phi = e * Math.Sin(newchi)
      lat = kpi / 2 - 2 * Math.Atan(ts * ((1 - phi) / (1 + phi)) ^ (e / 2))
      If Math.Abs(lat - newchi) < (0.0000001) Then
        done = True
      Else
        newchi = lat
      End If
    End While
    lat = lat / kdeg2rad
    lastT = tn
    lastlat = lat
    Return lat
  End Function
  Friend Sub proj2grt(prjgut As String)
    ' Maps a projection name, compared in lower case, to grids(grno).grt; names not listed leave
    ' grt unchanged, which getprj set to 0 beforehand. The Mercator names store the negative
    ' built-in codes, which ll2g and g2ll do not handle.
    If LCase(prjgut) = "albers equal area" Then grids(grno).grt = 3
    If LCase(prjgut) = "albers_conic_equal_area" Then grids(grno).grt = 3
    If LCase(prjgut) = "albers" Then grids(grno).grt = 3
    If LCase(prjgut) = "mercator" Then grids(grno).grt = Grid_Mercator
    If LCase(prjgut) = "mercator_1sp" Then grids(grno).grt = Grid_Mercator
    If LCase(prjgut) = "mercator_2sp" Then grids(grno).grt = Grid_Mercator
    If LCase(prjgut) = "mercator (variant a)" Then grids(grno).grt = Grid_Mercator
    If LCase(prjgut) = "mercator (variant b)" Then grids(grno).grt = Grid_Mercator
    If LCase(prjgut) = "lambert conformal conic" Then grids(grno).grt = 2
    If LCase(prjgut) = "lambert_conformal_conic" Then grids(grno).grt = 2
    If LCase(prjgut) = "lambert conic conformal (1sp)" Then grids(grno).grt = 2
    If LCase(prjgut) = "lambert_conformal_conic_2sp" Then grids(grno).grt = 2
    If LCase(prjgut) = "lambert conformal conic 2sp" Then grids(grno).grt = 2
    If LCase(prjgut) = "lambert conic conformal (2sp)" Then grids(grno).grt = 2
    If LCase(prjgut) = "polyconic" Then grids(grno).grt = 4
    If LCase(prjgut) = "american polyconic" Then grids(grno).grt = 4
    If LCase(prjgut) = "transverse mercator" Then grids(grno).grt = 1
    If LCase(prjgut) = "transverse_mercator" Then grids(grno).grt = 1
    If LCase(prjgut) = "gauss_kruger" Then grids(grno).grt = 1
    If LCase(prjgut) = "stereographic" Then grids(grno).grt = 5
    If LCase(prjgut) = "polar stereographic" Then grids(grno).grt = 5
    If LCase(prjgut) = "double_stereographic" Then grids(grno).grt = 5
    If LCase(prjgut) = "stereographic_north_pole" Then grids(grno).grt = 5
    If LCase(prjgut) = "oblique stereographic" Then grids(grno).grt = 5
    If LCase(prjgut) = "polar stereographic variant (a)" Then grids(grno).grt = 5
    If LCase(prjgut) = "oblique_mercator" Then grids(grno).grt = 6
    If LCase(prjgut) = "oblique mercator" Then grids(grno).grt = 6
    If LCase(prjgut) = "hotine oblique mercator (variant b)" Then grids(grno).grt = 6
    If LCase(prjgut) = "hotine_oblique_mercator_azimuth_center" Then grids(grno).grt = 6
    If LCase(prjgut) = "bonne" Then grids(grno).grt = 7
    If LCase(prjgut) = "mercator_auxiliary_sphere" Then grids(grno).grt = Grid_SphMerc
    If LCase(prjgut) = "popular visualisation pseudo mercator" Then grids(grno).grt = Grid_SphMerc

  End Sub

  Friend Sub projparam2grid(param As String, pval As Double)
    ' Copies one named projection parameter into grids(grno) or datums(0) by name, compared in
    ' lower case; unknown names are ignored. Values stay in the text's units until getprj rescales
    ' them.
    If LCase(param) = "central_meridian" Then grids(grno).grtolon = pval
    If LCase(param) = "longitude_of_center" Then grids(grno).grtolon = pval
    If LCase(param) = "longitude of natural origin" Then grids(grno).grtolon = pval
    If LCase(param) = "longitude of false origin" Then grids(grno).grtolon = pval
    If LCase(param) = "longitude of projection centre" Then grids(grno).grtolon = pval
    If LCase(param) = "latitude_of_origin" Then grids(grno).grtolat = pval
    If LCase(param) = "latitude of natural origin" Then grids(grno).grtolat = pval
    If LCase(param) = "latitude of false origin" Then grids(grno).grtolat = pval
    If LCase(param) = "latitude_of_center" Then grids(grno).grtolat = pval
    If LCase(param) = "latitude of projection centre" Then grids(grno).grtolat = pval
    ' A first standard parallel also fills the second, so a one-parallel definition ends with
    ' equal parallels (which the conic code then separates by 0.01°); a second-parallel entry must
    ' come later in the text to take effect.
    If LCase(param) = "standard_parallel_1" Then
      grids(grno).grlat1 = pval
      grids(grno).grlat2 = pval
    End If
    If LCase(param) = "latitude of 1st standard parallel" Then
      grids(grno).grlat1 = pval
      grids(grno).grlat2 = pval
    End If
    If LCase(param) = "standard_parallel_2" Then
      grids(grno).grlat2 = pval
    End If
    If LCase(param) = "latitude of 2nd standard parallel" Then
      grids(grno).grlat2 = pval
    End If
    If LCase(param) = "false_easting" Then grids(grno).grfe = pval
    If LCase(param) = "false_northing" Then grids(grno).grfn = pval
    If LCase(param) = "false easting" Then grids(grno).grfe = pval
    If LCase(param) = "false northing" Then grids(grno).grfn = pval
    If LCase(param) = "easting at false origin" Then grids(grno).grfe = pval
    If LCase(param) = "northing at false origin" Then grids(grno).grfn = pval
    If LCase(param) = "easting at projection centre" Then grids(grno).grfe = pval
    If LCase(param) = "northing at projection centre" Then grids(grno).grfn = pval

    If LCase(param) = "scale_factor" Then grids(grno).grsf = pval
    If LCase(param) = "scale factor at natural origin" Then grids(grno).grsf = pval
    ' Azimuth and rectified-angle parameters share grlat1, so whichever comes last in the text
    ' wins.
    If LCase(param) = "azimuth" Then grids(grno).grlat1 = pval
    If LCase(param) = "azimuth of initial line" Then grids(grno).grlat1 = pval
    If LCase(param) = "rectified_grid_angle" Then grids(grno).grlat1 = pval
    If LCase(param) = "angle from rectified to skew grid" Then grids(grno).grlat1 = pval
    ' Axis translations go into datums(0), the datum getprj builds; the grid code does not point
    ' grids(grno).grdatum at it.
    If LCase(param) = "x-axis translation" Then datums(0).dx = pval
    If LCase(param) = "y-axis translation" Then datums(0).dy = pval
    If LCase(param) = "z-axis translation" Then datums(0).dz = pval

  End Sub

  Friend Sub getprj(ByRef prjdata As String)
    Dim p, q As String

    Dim vs(50) As String
    ' Resets grids(grno) and datums(0) to neutral defaults so that anything missing from the text
    ' keeps a known value; the projection text is consumed in place, because gutprj deletes each
    ' section it returns.
    grids(grno).grname = "from projection"
    grids(grno).grt = 0
    grids(grno).grmade = True
    grids(grno).grtolat = 0
    grids(grno).grtolon = 0
    grids(grno).grsf = 1
    grids(grno).grfe = 0
    grids(grno).grfn = 0
    grids(grno).grsz = 0
    grids(grno).grse = 7
    grids(grno).grsn = 7
    grids(grno).grlat1 = 0
    grids(grno).grlat2 = 0
    grids(grno).grunit = 1
    datums(0).name = "XXX"
    ' Projection-style text names the projection under PROJECTION, method-style text under METHOD;
    ' when neither is present grt stays 0.
    p = gutprj("PROJECTION", prjdata)
    If p = "" Then p = gutprj("METHOD", prjdata)
    If p = "" Then
      grids(grno).grt = 0
    Else
      proj2grt(p)
    End If

    ' Mercator text that mentions code 3857 or Web_Mercator is treated as spherical Mercator.
    If grids(grno).grt = Grid_Mercator Then
      If InStr(prjdata, """3857""") Then grids(grno).grt = Grid_SphMerc
      If InStr(prjdata, "Web_Mercator") Then grids(grno).grt = Grid_SphMerc
    End If

    ' Since gutprj removes each PARAMETER section, repeated calls walk through them in order until
    ' none is left; the final pass runs with an empty section.
    Do
      p = gutprj("PARAMETER", prjdata)
      text_parse(p, True, ",,", vs)
      projparam2grid(vs(1), Val(vs(2)))
    Loop While (p <> "")


    ' The ellipsoid is read before DATUM so that its brackets are removed first; gutprj stops at
    ' the first closing bracket, and the DATUM section is then short enough to hold just the name.
    If InStr(prjdata, "ELLIPSOID") Then
      p = gutprj("ELLIPSOID", prjdata)
    Else
      p = gutprj("SPHEROID", prjdata)
    End If

    datums(0).da = 0
    datums(0).df = 0
    If p <> "" Then
      text_parse(p, True, ",,,", vs)
      ' da is the difference from the WGS 84 semi-major axis; a zero inverse flattening skips the
      ' division and sets df to the constant alone.
      datums(0).da = 6378137 - Val(vs(2))
      If Val(vs(3)) = 0 Then datums(0).df = 0.003352811 Else datums(0).df = 0.003352811 - 1 / Val(vs(3))
    End If
    ' ufa starts at the degree-to-radian factor, so unless a grad unit replaces it the angle
    ' rescaling below multiplies by 1.
    Dim ufa As Double = 0.017453292519943295
    Do
      p = gutprj("UNIT", prjdata)
      If p = "" Then p = gutprj("ANGLEUNIT", prjdata)
      If p = "" Then Exit Do
      text_parse(p, True, ",,,", vs)
      ' Degree, unknown and empty units are consumed and skipped; a grad unit sets the angular
      ' factor and continues; the first other unit is taken as the linear unit and ends the loop.
      If LCase(vs(1)) <> "degree" Then
        If LCase(vs(1)) <> "unknown" Then
          If LCase(vs(1)) <> "" Then
            If LCase(vs(1)) <> "grad" Then
              grids(grno).grunit = Val(vs(2))
              Exit Do
            End If
            ufa = Val(vs(2))
          End If
        End If
      End If
    Loop
    p = gutprj("PRIMEM", prjdata)
    Dim primem As Double = 0
    If p <> "" Then
      text_parse(p, True, ",,,", vs)
      primem = Val(vs(2))
    End If
    ' Angles are rescaled from the text's angular unit to degrees, the prime meridian is added to
    ' the central meridian, and the false origin is converted to metres by grunit.
    grids(grno).grtolat = grids(grno).grtolat * ufa / 0.017453292519943295
    grids(grno).grtolon = grids(grno).grtolon * ufa / 0.017453292519943295
    grids(grno).grlat1 = grids(grno).grlat1 * ufa / 0.017453292519943295
    grids(grno).grlat2 = grids(grno).grlat2 * ufa / 0.017453292519943295
    grids(grno).grtolon = grids(grno).grtolon + primem
    grids(grno).grfe = grids(grno).grfe * grids(grno).grunit
    grids(grno).grfn = grids(grno).grfn * grids(grno).grunit
    ' Only the three translations are read; non-zero values override any earlier translation
    ' parameters, and scale and rotation entries are not used.
    q = gutprj("TOWGS84", prjdata)
    If q <> "" Then
      text_parse(q, False, ",,,,,", vs)
      If Val(vs(2)) <> 0 Then datums(0).dx = Val(vs(2))
      If Val(vs(3)) <> 0 Then datums(0).dy = Val(vs(3))
      If Val(vs(4)) <> 0 Then datums(0).dz = Val(vs(4))
    End If

    ' The datum name is the text before the first comma, or the whole section when there is none;
    ' a comma in the first two positions leaves the "XXX" placeholder.
    q = gutprj("DATUM", prjdata)

    If q <> "" Then
      Dim ix As Int32 = InStr(q, ",")

      If ix = 0 Then
        datums(0).name = q
        Exit Sub
      End If
      If ix > 2 Then datums(0).name = Left(q, ix - 1)

    End If

  End Sub
  Private Function gutprj(param As String, ByRef prjdata As String) As String
    'get a segment of prjdata (like this   param["data"]  ) and return the data 
    Dim ix As Int32 = InStr(prjdata, param & "[")
    If ix = 0 Then gutprj = "" : Exit Function
    ' The section ends at the first closing bracket, so nested sections are cut short; a missing
    ' bracket shows a message and ends the program.
    Dim jx As Int32 = InStr(Mid(prjdata, ix), "]")
    If jx = 0 Then
      lmsgbox("Invalid PRJ data : " & prjdata)
      End
    End If
    Dim s As String = Mid(prjdata, ix, jx)
    ' Every occurrence of the section text is removed, and the commas it leaves doubled or before
    ' a bracket are tidied up.
    prjdata = Replace(prjdata, s, "")
    prjdata = Replace(prjdata, ",,", ",")
    prjdata = Replace(prjdata, ",]", "]")


    s = Replace(s, param & "[", "")
    s = Replace(s, "]", "")
    s = Replace(s, """", "")
    If Right(s, 1) = "," Then s = Left(s, Len(s) - 1)

    ' A METHOD section can carry further items after its name, so only the part before the first
    ' comma is kept.
    If param = "METHOD" Then
      If InStr(s, ",") Then
        s = Left(s, InStr(s, ",") - 1)
      End If
    End If

    gutprj = s
  End Function
  ''tfw parameters into coordinate
  Friend Sub proj2tfw(prjdata As String)
    Dim vs(20) As String
    'new parameters
    p2p.x0 = -999999999
    Dim i As Integer
    ' The offsets 10 and 14 are the lengths of the searched labels, so Mid starts just after the
    ' opening bracket.
    i = InStr(LCase(prjdata), "origin = (")
    If i Then
      Dim s As String = Mid(prjdata, i + 10)
      Dim x As Integer = InStr(s, ")")
      text_parse(Mid(s, 1, x - 1), True, ",", vs)
      p2p.x0 = Val(vs(1))
      p2p.y0 = Val(vs(2))
    End If
    i = InStr(LCase(prjdata), "pixel size = (")
    If i Then
      Dim s As String = Mid(prjdata, i + 14)
      Dim x As Integer = InStr(s, ")")
      text_parse(Mid(s, 1, x - 1), True, ",", vs)
      p2p.tf1 = Val(vs(1))
      p2p.tf4 = Val(vs(2))
      p2p.tf2 = 0
      p2p.tf3 = 0
    End If
    ' GDAL's geotransform order is origin x, pixel width, row rotation, origin y, column rotation,
    ' pixel height, so the rotations go to tf3 and tf2, matching the x·tf1 + y·tf3 form xy2g uses.
    i = InStr(LCase(prjdata), "geotransform = ")
    If i Then
      text_parse(Replace(Replace(Mid(prjdata, i + 15), "  ", " "), ", ", ","), True, ",, ,, ", vs)

      p2p.x0 = Val(vs(1))
      p2p.tf1 = Val(vs(2))
      p2p.tf3 = Val(vs(3))
      p2p.y0 = Val(vs(4))
      p2p.tf2 = Val(vs(5))
      p2p.tf4 = Val(vs(6))
    End If
    ' Mercator values larger than any angle are taken to be metres; they are divided by the radius
    ' 6378137 and the scale kf at the standard parallel, and the central meridian is added to x0,
    ' giving the radian units the Mercator branches of xy2ll and ll2xy expect. The outline points
    ' in cvlat/cvlon are scaled the same way.
    If (Math.Abs(p2p.x0) > 180 Or Math.Abs(p2p.y0) > 90) And (p2p.grid = Grid_Mercator Or p2p.grid = Grid_SphMerc) Then
      If grids(grno).grlat1 <> 0 Then grids(grno).grtolat = grids(grno).grlat1
      Dim latr1 As Double = grids(grno).grtolat * kdeg2rad
      Dim kf As Double = Math.Cos(latr1) / Math.Sqrt(1 - 0.00669 * Math.Sin(latr1) * Math.Sin(latr1))
      p2p.x0 = p2p.x0 / 6378137 / kf + grids(grno).grtolon * kdeg2rad
      p2p.y0 = p2p.y0 / 6378137 / kf
      p2p.tf1 = p2p.tf1 / 6378137 / kf
      p2p.tf2 = p2p.tf2 / 6378137 / kf
      p2p.tf3 = p2p.tf3 / 6378137 / kf
      p2p.tf4 = p2p.tf4 / 6378137 / kf
      For qq As Integer = 1 To ncvert
        cvlat(qq) = cvlat(qq) / 6378137 / kf
        cvlon(qq) = cvlon(qq) / 6378137 / kf
      Next
    End If

    ' Finally everything, outline points included, is multiplied by grunit so linear units other
    ' than metres end up in metres.
    p2p.tf1 = p2p.tf1 * grids(grno).grunit
    p2p.tf2 = p2p.tf2 * grids(grno).grunit
    p2p.tf3 = p2p.tf3 * grids(grno).grunit
    p2p.tf4 = p2p.tf4 * grids(grno).grunit
    p2p.x0 = p2p.x0 * grids(grno).grunit
    p2p.y0 = p2p.y0 * grids(grno).grunit
    For qq As Integer = 1 To ncvert
      cvlat(qq) = cvlat(qq) * grids(grno).grunit
      cvlon(qq) = cvlon(qq) * grids(grno).grunit
    Next
  End Sub
  'convert lat/long to a grid reference (OSGB inside the UK, UTM elsewhere)
  Friend Function form_grid(lat2 As Double, lon2 As Double) As String
    ' Chooses the text for a position: OSGB square and 5-digit easting/northing inside the ingb
    ' box, otherwise UTM zone, band letter, 6-digit easting and 7-digit northing; a custom or
    ' Swiss grid instead shows the last p2pe/p2pn, and Mercator shows metres on the sphere.
    Dim qs As String
    Dim gs As String
    Dim ng, eg As Double
    lon2 = unaleut(lon2)
    ' Positions beyond 80° latitude give an empty result, matching the band letters, which only
    ' cover -80 to 84.
    If Math.Abs(lat2) > 80 OrElse Math.Abs(lon2) > 180 Then form_grid = "" : Exit Function
    If ingb(lat2, lon2) Then
      Call ll2os(lat2, lon2, gs, ng, eg)
      qs = gs & " " & Format(eg, "00000") & " " & Format(ng, "00000")
    Else
      Dim gz As Int32 = 999
      Call ll2utm(lat2, lon2, gz, ng, eg)
      ' Bands are 8° wide from -80, so lat 51.5 gives Int(131.5/8) + 1 = 17, the letter U; ll2utm
      ' returned the zone it chose through gz.
      Dim zs As String = Mid("CDEFGHJKLMNPQRSTUVWXxxx", (Int((lat2 + 80) / 8) + 1), 1)
      If ng < 0 Then ng = 10000000 + ng
      qs = Format(gz, "00") & zs & " " & Format(eg, "000000") & " " & Format(ng, "0000000")
    End If
    ' These overrides ignore the lat/lon just converted and use the module values left by the last
    ' xy2ll or ll2xy call.
    If p2p.grid > 0 Or p2p.grid = Grid_Swiss Then qs = "Grid : " & Format(p2pe, "######0") & " " & Format(p2pn, "######0")
    If p2p.grid = Grid_Mercator Then qs = CInt(lon2 * kdeg2rad * 6378137) & " " & CInt(lat2merc(lat2) * 6378137)
    form_grid = qs
  End Function

  Friend Sub mgrs2utm(mgrs As String, ByRef uzone As Int32, ByRef easting As Int32, ByRef northing As Int32)
    ' Parses MGRS such as "4QFJ12345678": spaces are removed, an odd length gets a leading 0 so
    ' the zone has two digits, and the digit part must be 4, 6, 8 or 10 long. Errors show a
    ' message and return uzone = -1.
    mgrs = Replace(mgrs, " ", "")

    If Len(mgrs) < 7 Then MsgBox("MGRS too short") : uzone = -1 : Exit Sub
    mgrs = UCase(mgrs)
    ' Example: "4QFJ12345678" (12 characters) becomes "04QFJ12345678", so zone 4, band Q, column
    ' F, row J, and digits "12345678", read as 12340 and 56780.
    If Len(mgrs) Mod 2 = 0 Then mgrs = "0" & mgrs
    uzone = Val(Left(mgrs, 2))
    Dim sqq As String = Mid(mgrs, 6)
    Dim seast, snorth As Int32
    If Len(sqq) = 4 Then
      seast = Val(Mid(sqq, 1, 2)) * 1000
      snorth = Val(Mid(sqq, 3, 2)) * 1000
    ElseIf Len(sqq) = 6 Then
      seast = Val(Mid(sqq, 1, 3)) * 100
      snorth = Val(Mid(sqq, 4, 3)) * 100
    ElseIf Len(sqq) = 8 Then
      seast = Val(Mid(sqq, 1, 4)) * 10
      snorth = Val(Mid(sqq, 5, 4)) * 10
    ElseIf Len(sqq) = 10 Then
      seast = Val(Mid(sqq, 1, 5))
      snorth = Val(Mid(sqq, 6, 5))
    Else
      MsgBox("MGRS too short or too long")
      uzone = -1 : Exit Sub
    End If
    '' convert it to a UTM easting and northing
    Dim ecol, erow As String
    ecol = Mid(mgrs, 4, 1)    ''letter for easting 100,000 meter sq
    erow = Mid(mgrs, 5, 1)    '' letter for northing 100,000 meter sq
    'miss first A false easting
    Dim eline, nline As Int32
    eline = InStr("ABCDEFGHJKLMNPQRSTUVWXY", ecol)
    If eline = 0 Then MsgBox("Invalid column") : uzone = -1 : Exit Sub
    If eline > 16 Then eline = eline - 16
    If eline > 8 Then eline = eline - 8
    easting = (eline - 0) * 100000 + seast
    ' Row letters repeat every 2,000,000 m and are offset by five letters in even zones; in zone 4
    ' J is position 4, i.e. 300000 within the cycle.
    If uzone Mod 2 = 0 Then
      '' even zone - use even northing row letters
      nline = InStr("FGHJKLMNPQRSTUVABCDE", erow)
    Else
      nline = InStr("ABCDEFGHJKLMNPQRSTUV", erow)
    End If
    If nline = 0 Then MsgBox("Invalid row") : uzone = -1 : Exit Sub
    '' Convert it to northing (on a +/- 2,000,000 meter scale)
    Dim nll As String
    nll = Mid(mgrs, 3, 1)   '' letter value for latitude band
    Dim nsth As Double
    Dim i As Int32
    ' For northern bands the 2,000,000 m cycle is found by trying i = 0..10 until the candidate
    ' lies between the UTM northings of the band's southern and northern edges on the zone's
    ' central meridian; for band Q (16°–24°) i = 1 gives 2356780.
    If nll >= "N" Then
      nsth = (InStr("NPQRSTUVWX", nll) - 1) * 8  '' standard northern zones
      Dim t1, t2, t3 As Double
      Dim zn As Int32
      zn = 999
      ll2utm(nsth, ((uzone - 30) * 6 - 3), zn, t1, t2)
      ll2utm(nsth + 8, ((uzone - 30) * 6 - 3), zn, t3, t2)
      ' If no cycle fits, the message appears and the method returns with uzone as parsed and
      ' northing unchanged, without the -1 marker.
      For i = 0 To 10
        If (i * 2000000 + (nline - 1) * 100000 + snorth) >= t1 And (i * 2000000 + (nline - 1) * 100000 + snorth) <= t3 Then Exit For
      Next
      If i = 11 Then MsgBox("Invalid zone block") : Exit Sub
      northing = (i * 2000000 + (nline - 1) * 100000 + snorth)
    Else
      ' Southern bands are tested on the false-northing-free scale; after the test the cycle and
      ' row are recomputed from the band's southern edge plus 10000000, and a row earlier in the
      ' cycle than that edge moves up by 20 rows (one full cycle).
      nsth = (InStr("CDEFGHJKLM", nll) - 1) * 8 - 80 '' southern zones
      Dim t1, t2, t3, t4 As Double
      Dim zn As Int32
      zn = 999
      ll2utm(nsth, ((uzone - 30) * 6 - 3), zn, t1, t2)
      ll2utm(nsth + 8, ((uzone - 30) * 6 - 3), zn, t3, t2)
      For i = 0 To 10
        If (i * 2000000 + (nline - 1) * 100000 + snorth - 10000000) >= t1 And (i * 2000000 + (nline - 1) * 100000 + snorth - 10000000) <= t3 Then Exit For
      Next
      If i = 11 Then MsgBox("Invalid zone block") : Exit Sub
      ll2utm(nsth, ((uzone - 30) * 6 - 3), zn, t4, t2)
      t4 = 10000000 + t4
      i = Int(t4) \ 2000000
      If (nline - 1) * 100000 < (Int(t4) Mod 2000000) Then nline = nline + 20
      northing = i * 2000000 + (nline - 1) * 100000 + snorth
      northing = northing - 10000000
    End If
  End Sub

  Friend Sub utm2mgrs(ByRef mgrs As String, uzone As Int32, easting As Int32, northing As Int32)

    Dim mrow, mcol As String
    Dim lat4, lon4 As Double
    ' Turns UTM into MGRS: utmx2ll (with no datum change) gives the latitude that selects the band
    ' letter, then the column letter comes from the zone (mod 3) and easting, and the row letter
    ' from the northing within its 2,000,000 m cycle.
    Dim z1 As Int16 = uzone
    Dim n1 As Double = northing
    Dim e1 As Double = easting
    utmx2ll(z1, n1, e1, 0, 0, lat4, lon4)
    easting = e1
    northing = n1
    uzone = z1
    ' mcol holds the band letter; 88 + lat in the south makes -80 fall into C. In the north the
    ' last letter repeats so latitudes up to 88 still find a letter.
    If (lat4 >= 0) Then
      mcol = Mid("NPQRSTUVWXX", (Int(lat4 / 8) + 1), 1)
    End If
    If (lat4 < 0) Then
      mcol = Mid("CCDEFGHJKLM", (Int((88 + lat4) / 8) + 1), 1)
    End If
    mrow = "?"
    Dim mrowa As String = mrow
    ' Example continuing from mgrs2utm: zone 4 (4 mod 3 = 1) and easting 612340 give position 6,
    ' F; the column sets change with zone mod 3.
    If uzone Mod 3 = 1 Then mrow = Mid("ABCDEFGH", (easting \ 100000) + 0, 1)
    If uzone Mod 3 = 2 Then mrow = Mid("JKLMNPQR", (easting \ 100000) + 0, 1)
    If uzone Mod 3 = 0 Then mrow = Mid("STUVWXYZ", (easting \ 100000) + 0, 1)
    ' Adding 10000000 makes southern (negative) northings positive before the cycle position is
    ' taken: 2356780 gives 356780, position 4, J in an even zone.
    If uzone Mod 2 = 1 Then
      'odd zones
      mrowa = Mid("ABCDEFGHJKLMNPQRSTUV", ((northing + 10000000) Mod 2000000) \ 100000 + 1, 1)
    End If
    If uzone Mod 2 = 0 Then
      mrowa = Mid("FGHJKLMNPQRSTUVABCDE", ((northing + 10000000) Mod 2000000) \ 100000 + 1, 1)
    End If

    ' Digits are the last five of the easting and northing: 612340 and 2356780 give
    ' "4QFJ1234056780".
    mgrs = uzone & mcol & mrow & mrowa & Format(easting Mod 100000, "00000") & Format((northing + 10000000) Mod 100000, "00000")

  End Sub


  Friend Function gdal_config() As String
    ' Sets PROJ_LIB to the projlib folder beside the configured gdal_translate.exe and returns the
    ' start of a --config GDAL_DATA argument naming the gdal-data folder; the path is lower-cased
    ' by LCase and the returned text ends right after it.
    System.Environment.SetEnvironmentVariable("PROJ_LIB", Replace(LCase(prefgdal), "gdal_translate.exe", "projlib"))
    gdal_config = " --config GDAL_DATA """ & Replace(LCase(prefgdal), "gdal_translate.exe", "gdal-data")
  End Function

End Module
