' Converts between latitude/longitude, a combined easting/northing space, and grid-reference text,
' choosing between an Irish and a UK lettering. LatLonToEastNorth produces the combined
' coordinates. isirish then tests a box in that space, and Irish points are shifted by +320/-173.5
' before ixytogrid, which undoes the -320/+173.5 applied inside LatLonToEastNorth. For other
' points, isinuk decides between a lettered square (looked up in SquareX, SquareY and
' SquareLetters) and plain decimal text from FormatLatLonText. xytogrid and latlon2g follow the
' same path but start from grid coordinates and from latitude/longitude respectively.
Option Strict Off
Option Explicit On

Partial Public Class GpsForm
        Inherits System.Windows.Forms.Form

    'Grid


#Region "New codes"

    Public Sub LatLonToEastNorth(ByVal latin As Object, ByVal lonin As Object, ByRef xgout As Object, ByRef ygout As Object)
        '   convert lat/long to Irish or UK Ordnance Survey NG/NT map co-ordinates
        On Error Resume Next
        Dim pi As Object, degree As Object, one As Object, negone As Object, negtwo As Object
        Dim lat As Object, lon As Object, lng As Object, latr As Object, lonr As Object, rad As Object
        Dim ee As Object, nn As Object, xg As Object, yg As Object, const1 As Object, const2 As Object
        Dim a7 As Object, a8 As Object, a9 As Object, a10 As Object, a11 As Object, a12 As Object, a13 As Object
        Dim a14 As Object, a15 As Object, a16 As Object, a17 As Object, a18 As Object, a19 As Object, b20 As Object, a21 As Object, a22 As Object
        ' Fixed polynomial coefficients, used below as cubic polynomials in rad, the squared
        ' latitude in radians.
        a7 = 297.6730308 : a8 = -4035.833005 : a9 = 21075.31931 : a10 = 6332502.309 : a11 = -30133.28311
        a12 = 405319.6626 : a13 = -2109428.575 : a14 = 3186785.893 : a15 = -5472.9871
        a16 = 250042.9691 : a17 = -3166992.355 : a18 = 6375064.175 : a19 = -281847.3318 : b20 = 1537771.461 : a21 = -2564283.884 : a22 = 1063359.643
        pi = 3.1415926535898
        degree = pi / 180 ' convert decimal degrees to radians
        ' Only negtwo is used: lng works out as (longitude + 2) degrees in radians, so -3 degrees
        ' gives -1 degree.
        one = -1 : negone = 1 : negtwo = -2
        latr = latin : lonr = lonin
        ' Wraps longitude into -180..180, so 359 becomes -1.
        If lonr > 180 Then lonr = lonr - 360
        If lonr < -180 Then lonr = lonr + 360
        lng = (lonr - negtwo) * degree
        latr = latr * degree
        lonr = lonr * degree
        rad = latr * latr : const1 = 0.001 : const2 = 0.1
        ' Calculate N
        nn = latr * (((a7 * rad + a8) * rad + a9) * rad + a10) * const1
        ' Northing is latitude times one polynomial, plus a term in lng squared; const1 scales
        ' each term by 0.001.
        nn = nn + latr * lng * lng * (((a11 * rad + a12) * rad + a13) * rad + a14) * const1
        ' Calculate E
        ee = 500 + lng * (((a15 * rad + a16) * rad + a17) * rad + a18) * const1
        ' Easting is 500 plus odd powers of lng, so a point with lonr = -2 (lng = 0) sits at 500
        ' before the offsets below.
        ee = ee + lng * lng * lng * (((a19 * rad + b20) * rad + a21) * rad + a22) * const1
        ee = ee + const2
        nn = nn + const2
        ' A negative northing is lifted by 10000 before the fixed offsets are applied.
        If nn < 0 Then nn = 10000 + nn
        nn = nn - 5529.228602
        nn = nn + 2.1
        ee = ee - 100
        ee = ee + 0.004
        nn = nn - 0.089
        xgout = ee
        ygout = nn
        ' The UK-style result decides whether the point falls in the Irish box. If it does,
        ' lltoixy recomputes it and the shift moves it into the same combined space.
        If isirish(xgout, ygout) = 1 Then
            Call lltoixy(latin, lonin, xgout, ygout)
            xgout = xgout - 320
            ygout = ygout + 173.5
        End If
        lat = latin
        lon = lonin
        xg = xgout
        yg = ygout
    End Sub
    'Irish or UK ?
    Public Function isirish(ByVal xg As Single, ByVal yg As Single) As Integer
        '   return 1 if in Irish grid
        Dim a As Integer
        a = 0
        ' Box test: for example, (0, 300) passes every check and returns 1, while (160, 600) fails
        ' both xg < 154 and yg < 595 and returns 0.
        If xg < 180 And xg > -320 And yg > 173.5 And yg < 630 Then
            ' 1 OK might be Irish
            If (xg < 154 Or yg < 595) Then
                ' OK must be Irish
                If (xg < 15 Or yg > 250) Then a = 1
            End If
        End If
        isirish = a
    End Function
    Public Function isinuk(ByVal latin As Single, ByVal lonin As Single) As Integer
        '   return 1 if UK
        Dim a As Integer
        a = 1
        ' Outside the broad latitude/longitude box the result is 0. Two corners are then cut away,
        ' for example latitude 50, longitude 0 gives 0.
        If latin < 49.9 Or latin > 61 Or lonin < -8 Or lonin > 2 Then a = 0
        If a = 0 Then GoTo quit1
        If lonin > 1.5 And latin < 52 Then a = 0
        If lonin > -1 And latin < 50.1 Then a = 0
quit1:
        isinuk = a
    End Function
    'Grid reference from xy co-ordinates
    Public Sub xytogrid(ByVal xg As Single, ByVal yg As Single, ByRef gridout As String)
        On Error Resume Next
        Dim flg As Integer, lat As Single, lon As Single, txt1 As String
        Dim e As Object, n As Object
        Dim es As Object, ns As Object, i As Object
        ' The Irish test comes first, so Irish points never reach the UK square search.
        If isirish(xg, yg) = 1 Then
            'Irish
            ixytogrid((xg + 320), (yg - 173.5), gridout)
            Exit Sub
        End If
        '
        Call XyGridToLatLon(xg, yg, lat, lon)
        flg = isinuk(lat, lon)
        If flg = 0 Then
            FormatLatLonText(lat, lon, txt1) : gridout = txt1 : Exit Sub
        End If
        '
        For i = 1 To SquareCount
            '   UK
            If xg >= SquareX(i) And xg < (SquareX(i) + 100) Then
                If yg >= SquareY(i) And yg < (SquareY(i) + 100) Then
                    ' Offsets within the square are scaled by 1000 and rounded half-up, so 12.3456
                    ' becomes 12346.
                    e = Int(0.5 + 1000 * (xg - SquareX(i)))
                    n = Int(0.5 + 1000 * (yg - SquareY(i)))
                    es = e
                    If e < 10000 Then es = "0" & es
                    If e < 1000 Then es = "0" & es
                    If e < 100 Then es = "0" & es
                    ' Together these pad to five digits: 7 becomes 00007.
                    If e < 10 Then es = "0" & es
                    ns = n
                    If n < 10000 Then ns = "0" & ns
                    If n < 1000 Then ns = "0" & ns
                    If n < 100 Then ns = "0" & ns
                    If n < 10 Then ns = "0" & ns
                    gridout = SquareLetters(i) & " " & es & " " & ns
                End If
            End If
        Next
    End Sub
    Public Sub FormatLatLonText(ByVal lat As Single, ByVal lon As Single, ByRef txt As String)
        '   convert lat and long decimals to formatted text
        Dim l As Integer
        Dim lats As String, lons As String
        lats = lat.ToString
        lons = lon.ToString
        ' Six decimals, e.g. 53.5 and -6.25 give 53.500000 -6.250000; any comma, such as a decimal
        ' comma from the current culture, is then replaced by a period.
        txt = FormatNumber(lats, 6, TriState.True) & " " & FormatNumber(lons, 6, TriState.True)
        For l = 1 To Len(txt)
            If Mid(txt, l, 1) = "," Then Mid(txt, l, 1) = "."
        Next
    End Sub
    Public Sub ixytogrid(ByVal x As Object, ByVal y As Object, ByRef g As Object)
        Dim xa As Object, ya As Object, gr0 As Object, gr1 As Object, xo As Object, yo As Object, grid As Object
        Dim z As Object, gr2 As Object
        grid = "VWXYZQRSTULMNOPFGHJKABCDE"
        xa = Int((x) / 100)
        ya = Int((y) / 100)
        ' Each 100-unit block picks one letter: column xa plus five letters per row ya. So
        ' x=250.5, y=120.25 gives z=8 and letter S.
        z = xa + 5 * ya + 1
        gr0 = Mid(grid, z, 1)
        ' Truncates rather than rounds, unlike the UK path; the example above gives 50500 and
        ' 20250, so the output is "S 50500 20250".
        xo = Int((x - xa * 100) * 1000)
        yo = Int((y - ya * 100) * 1000)
        ' Str puts a leading space before non-negative numbers, so the trims remove it before
        ' zero-padding to five characters.
        gr1 = LTrim(RTrim(Str(xo)))
        gr2 = LTrim(RTrim(Str(yo)))
        If Len(gr1) < 5 Then gr1 = Mid("000000000000", 1, 5 - Len(gr1)) & gr1
        If Len(gr2) < 5 Then gr2 = Mid("000000000000", 1, 5 - Len(gr2)) & gr2
        g = gr0 + " " + gr1 + " " + gr2
    End Sub
    Public Sub latlon2g(ByVal lat As Object, ByVal lon As Object, ByRef gridout As Object)
        On Error Resume Next
        Dim txt1 As String
        Dim flg As Integer
        Dim i As Integer
        Dim e As Single, n As Single, xgg As Single, ygg As Single
        Dim es As String, ns As String
        ' Preset text remains if no branch below assigns a result.
        gridout = "dunno???"
        Call LatLonToEastNorth(lat, lon, xgg, ygg)
        If isirish(xgg, ygg) = 1 Then
            Call ixytogrid(xgg + 320, ygg - 173.5, gridout)
            Exit Sub
        End If
        ' Tests the input latitude/longitude directly rather than converting back from the grid
        ' coordinates.
        flg = isinuk(lat, lon)
        If flg = 0 Then
            FormatLatLonText(lat, lon, txt1) : gridout = txt1 : Exit Sub
        End If
        '
        For i = 1 To SquareCount
            '   UK
            If xgg >= SquareX(i) And xgg < (SquareX(i) + 100) Then
                If ygg >= SquareY(i) And ygg < (SquareY(i) + 100) Then
                    e = Int(0.5 + 1000 * (xgg - SquareX(i)))
                    n = Int(0.5 + 1000 * (ygg - SquareY(i)))
                    es = e
                    If e < 10000 Then es = "0" & es
                    If e < 1000 Then es = "0" & es
                    If e < 100 Then es = "0" & es
                    If e < 10 Then es = "0" & es
                    ns = n
                    If n < 10000 Then ns = "0" & ns
                    If n < 1000 Then ns = "0" & ns
                    If n < 100 Then ns = "0" & ns
                    If n < 10 Then ns = "0" & ns
                    gridout = SquareLetters(i) & " " & es & " " & ns
                End If
            End If
        Next
    End Sub
    Public Sub dislat2(ByVal coslat As Single, ByVal lat0xx As Single, ByVal lon0xx As Single, _
                ByVal lat1xx As Single, ByVal lon1xx As Single, ByRef r2xx As Single)
        Dim xdxx As Single, ydxx As Single
        On Error Resume Next
        ' Flat approximation taking 111 per degree, with longitude scaled by the caller's coslat.
        ' A one-degree latitude change gives 111.
        xdxx = (lon1xx - lon0xx) * coslat * 111
        ydxx = (lat1xx - lat0xx) * 111
        r2xx = Math.Sqrt(xdxx * xdxx + ydxx * ydxx)
    End Sub
#End Region

End Class
