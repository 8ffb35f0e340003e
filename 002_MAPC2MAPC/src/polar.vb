Option Explicit On

''' <summary>
''' Ellipsoidal polar stereographic projection (Snyder, Map Projections - A Working Manual,
''' formulas 21-33 to 21-40, 7-9, 15-9 and 3-5). Angles are in degrees, x and y in the units of a,
''' without false easting or northing (the callers add them). The pole is the one on the side of
''' the latitude of true scale latc: the south pole when latc is negative. A latc of +-90 gives
''' true scale at the pole (scale factor 1 there).
''' </summary>
Module polar

  ''' <summary>
  ''' Latitude lat, longitude lon to x, y. a is the semi-major axis, e the eccentricity, lon0 the
  ''' central meridian (straight down from the pole on the map).
  ''' </summary>
  Friend Sub polarstereo_fwd(ByVal lat As Double, ByVal lon As Double, ByVal a As Double, ByVal e As Double, ByVal latc As Double, ByVal lon0 As Double, ByRef x As Double, ByRef y As Double)
    Dim pm, phi, phic, lam, lam0, t, rho As Double
    ' A southern pole is worked as a northern one with latitude and longitude negated.
    If latc < 0 Then pm = -1.0 Else pm = 1.0
    phi = pm * lat * Math.PI / 180.0
    phic = pm * latc * Math.PI / 180.0
    lam = pm * lon * Math.PI / 180.0
    lam0 = pm * lon0 * Math.PI / 180.0
    t = polar_t(phi, e)
    rho = polar_rho_per_t(a, e, phic) * t
    x = pm * rho * Math.Sin(lam - lam0)
    y = -pm * rho * Math.Cos(lam - lam0)
  End Sub

  ''' <summary>
  ''' x, y to latitude lat and longitude lon; the inverse of polarstereo_fwd with the same a, e,
  ''' latc and lon0. Longitude comes back in -180 to 180.
  ''' </summary>
  Friend Sub polarstereo_inv(ByVal x As Double, ByVal y As Double, ByVal a As Double, ByVal e As Double, ByVal latc As Double, ByVal lon0 As Double, ByRef lat As Double, ByRef lon As Double)
    Dim pm, phic, lam0, rho, t, chi, phi, lam As Double
    Dim e2, e4, e6, e8 As Double
    If latc < 0 Then pm = -1.0 Else pm = 1.0
    phic = pm * latc * Math.PI / 180.0
    lam0 = pm * lon0 * Math.PI / 180.0
    x = pm * x
    y = pm * y
    rho = Math.Sqrt(x * x + y * y)
    t = rho / polar_rho_per_t(a, e, phic)
    ' Conformal latitude, then the series for the geodetic latitude (Snyder 3-5).
    chi = Math.PI / 2 - 2 * Math.Atan(t)
    e2 = e * e : e4 = e2 * e2 : e6 = e4 * e2 : e8 = e4 * e4
    phi = chi + (e2 / 2 + 5 * e4 / 24 + e6 / 12 + 13 * e8 / 360) * Math.Sin(2 * chi) _
        + (7 * e4 / 48 + 29 * e6 / 240 + 811 * e8 / 11520) * Math.Sin(4 * chi) _
        + (7 * e6 / 120 + 81 * e8 / 1120) * Math.Sin(6 * chi) _
        + (4279 * e8 / 161280) * Math.Sin(8 * chi)
    If rho = 0 Then
      lam = lam0
    Else
      lam = lam0 + Math.Atan2(x, -y)
    End If
    phi = pm * phi
    lam = pm * lam
    ' Back into -pi to pi.
    lam = lam - 2 * Math.PI * Math.Floor((lam + Math.PI) / (2 * Math.PI))
    lat = phi * 180.0 / Math.PI
    lon = lam * 180.0 / Math.PI
  End Sub

  ''' <summary>
  ''' Snyder 15-9: t = tan(pi/4 - phi/2) / ((1 - e sin phi) / (1 + e sin phi))^(e/2).
  ''' </summary>
  Private Function polar_t(ByVal phi As Double, ByVal e As Double) As Double
    Dim es As Double = e * Math.Sin(phi)
    Return Math.Tan(Math.PI / 4 - phi / 2) / Math.Pow((1 - es) / (1 + es), e / 2)
  End Function

  ''' <summary>
  ''' rho / t for true scale at phic: a m_c / t_c (Snyder 21-34), or at the pole
  ''' 2 a / sqrt((1+e)^(1+e) (1-e)^(1-e)) (Snyder 21-33 with k0 = 1).
  ''' </summary>
  Private Function polar_rho_per_t(ByVal a As Double, ByVal e As Double, ByVal phic As Double) As Double
    Dim mc, tc As Double
    If Math.Abs(phic - Math.PI / 2) < 0.0000000001 Then
      Return 2 * a / Math.Sqrt(Math.Pow(1 + e, 1 + e) * Math.Pow(1 - e, 1 - e))
    End If
    mc = Math.Cos(phic) / Math.Sqrt(1 - e * e * Math.Sin(phic) * Math.Sin(phic))
    tc = polar_t(phic, e)
    Return a * mc / tc
  End Function

End Module
