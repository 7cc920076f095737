' Paints text and dials onto two off-screen bitmaps and writes the user's settings to text files
' under _dataPath. dousanames scans the N.VEC tiles under the map and draws place names onto
' mapbit. drawinstru runs calceta, then drawclock, which paints the ring, clock ticks, destination
' pointer and status text onto instrug and calls drawcompass for the north, east, south and west
' marks; the finished instrubit then goes to the instru control. savecfg rebuilds GPSS.CFG one
' line at a time through savepad, so the order of those calls is the file layout, and it also
' rewrites the smaller flag and settings files. Almost every routine starts with On Error Resume
' Next, so a failing step is skipped and the rest of the routine still runs.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Microsoft.Win32
Imports System.Math

Partial Public Class GpsForm
	Inherits System.Windows.Forms.Form
	
	
	''' <summary>
	''' For each whole-degree tile near the map it reads the tile's N.VEC file twice. The first pass
	''' picks one region name to draw large and grey in the middle of the map. The second pass draws
	''' up to 20 place names that lie inside the map, each at its own position.
	''' </summary>
	Public Sub dousanames()
		On Error Resume Next
		
		Dim f1name As String
		Dim vecname As String
		Dim lst As Single
		Dim lwid As Single
		Dim fs As Single
		Dim nam As String
		Dim lat, lon As Single
		Dim ngot As Integer
		Dim sd As Single
		Dim x1, y1, x2, y2, sx2 As Single
		Dim aline As String
		Dim latdegper, analat, analon, avelat, avelon As Single
		Dim txtx, txty As Single
		Dim ceffect As Single
		Dim flatx As Single
		Dim fsize, llfa As Single
		Dim yy As Integer
		Dim namfont As Font
		Dim nambrush As SolidBrush
		Dim placefont As Font
		Dim placebrush As SolidBrush
		
		Dim graphe As Graphics = Graphics.FromImage(mapbit)
		
		If usenvec > 0 Then
			
			f1name = ""
			nam = ""
			
			'USE 'N.VEC' FILES FOR INFO AND DISPLAY
			'lat - quad from
			'lon - quad from
			
			'pad lat long search
			If latdegper < 60 Then
				flatx = 0.1
			Else
				flatx = 0.3
			End If
			
			' The map extent is widened by flatx degrees on every side, so tiles touching the edge
			' of the view are searched too.
			Dim lat2, lon2, latm, lonm As Single
			lon2 = maplon2 + flatx
			latm = maplat1 - flatx
			lonm = maplon1 - flatx
			lat2 = maplat2 + flatx
			
			Dim ilatm, ilon2, ilat2, ilonm, ylat2, ylonm As Single
			' Fix truncates toward zero. With latm 51.1 and lat2 51.9, both become 51, so the
			' loops cover a single row of tiles.
			ylat2 = Fix(lat2)
			ylonm = Fix(lonm)
			ilatm = Fix(latm)
			ilon2 = Fix(lon2)
			
			For ilat2 = ilatm To ylat2
				
				For ilonm = ylonm To ilon2
					
					' vecname comes back holding the tile's base name, and the suffix makes the
					' actual file name looked up under _dataPath.
					LatLonToFileName(ilat2, ilonm, vecname)
					vecname = vecname & "N.VEC"
					
					If File.Exists(_dataPath & vecname) Then
						
						Dim srvec As StreamReader
						srvec = File.OpenText(_dataPath & vecname)
						f1name = ""
						
						Do While srvec.EndOfStream = False
							
							aline = srvec.ReadLine
							'Deal with each line of N.VEC file
							lat = Val(Mid(aline, 1, 10))
							' Each record is fixed-column: latitude in columns 1-10 and longitude
							' in 12-22. Val yields 0 for a field that isn't numeric.
							lon = Val(Mid(aline, 12, 11))
							
							' The name starts at column 24. After getstr, ngot is used as the
							' start of the trailing size field, so the name must end before it.
							ngot = 24
							getstr(aline, ngot, nam)
							fs = Val(Mid(aline, ngot, Len(aline) - ngot + 1))
							'font size
							
							avelat = (maplat1 + maplat2) / 2
							avelon = (maplon1 + maplon2) / 2
							ceffect = 0.017453277
							
							' latdegper is the number of km per degree of longitude at the map's
							' mean latitude, where 0.017453277 is degrees to radians. At 60
							' degrees, cos is 0.5, which gives 55.5 km.
							latdegper = Cos(avelat * ceffect) * 111
							
							' The analysis point lies a quarter of the way across the map from its
							' minimum corner. x1/y1 and x2/y2 are the entry's km offsets from the
							' centre and from that point.
							analon = maplon1 + 0.25 * (maplon2 - maplon1)
							analat = maplat1 + 0.25 * (maplat2 - maplat1)
							
							x1 = (lon - avelon) * latdegper
							y1 = (lat - avelat) * 111
							
							x2 = (lon - analon) * latdegper
							y2 = (lat - analat) * 111
							
							sx2 = x1 * x1 + y1 * y1
							sd = x2 * x2 + y2 * y2
							
							' An entry qualifies only when both its distance to the centre and its
							' distance to the quarter point are less than fs. All values are
							' compared squared. With fs 20 and a centre distance of 12 km, 144 <
							' 400. The last qualifying line in the file wins.
							If sx2 < fs * fs Then
								If sd < fs * fs Then
									f1name = nam
								End If
							End If
							
						Loop 
						
						srvec.Close()
						
						' The font shrinks with name length: 80 for up to 9 characters, 40 for
						' 10-18, and 20 beyond that. The left edge assumes each character is about
						' fsize/2 wide, so "KENT" at 80 starts 80 px left of centre.
						If Len(f1name) > 0 Then
							fsize = 80
							If Len(f1name) > 9 Then
								fsize = 40
							End If
							If Len(f1name) > 18 Then
								fsize = 20
							End If
							txtx = _bitmapWidth / 2 - (fsize * Len(f1name)) / 4
							txty = _bitmapHeight / 2 - fsize
							namfont = New Font("Arial", fsize / _vgaFactor, FontStyle.Bold)
							nambrush = New SolidBrush(Color.Gray)
							graphe.DrawString(f1name, namfont, nambrush, txtx, txty)
							namfont.Dispose() : nambrush.Dispose()
						End If
						
						'Now calculate suitable size for font
						lllltorb(maplat1, maplon1, maplat1, maplon2, lwid, lst)
						' Half the width of the map's top edge, as returned by lllltorb, picks the
						' place-name font. When it is over 10 the font is 9.75, otherwise 18.
						lwid = lwid / 2
						llfa = 18
						If lwid > 10 Then
							llfa = 9.75
						End If
						
						' yy counts every entry inside the map, but only the first 20 are drawn.
						' Later entries are still read and counted.
						yy = 0
						
						Dim srvec2 As StreamReader
						srvec2 = File.OpenText(_dataPath & vecname)
						
						Do While srvec2.EndOfStream = False
							
							aline = srvec2.ReadLine
							' Deal with each line of N.VEC file
							lat = Val(Mid(aline, 1, 10))
							lon = Val(Mid(aline, 12, 11))
							ngot = 24
							getstr(aline, ngot, nam)
							fs = Val(Mid(aline, ngot, Len(aline) - ngot + 1))
							' The bounds are strict, so a name exactly on a map edge is skipped.
							If lat > maplat1 Then
								If lat < maplat2 Then
									If lon > maplon1 Then
										If lon < maplon2 Then
											yy = yy + 1
											' Longitude maps linearly to x, and latitude maps to y
											' with north at the top. A point halfway across in
											' longitude lands at _bitmapWidth/2.
											txtx = ((lon - maplon1) * _bitmapWidth) / (maplon2 - maplon1)
											txty = ((maplat2 - lat) * _bitmapHeight) / (maplat2 - maplat1)
											' The text is shifted left by about half its estimated
											' width, so the name is centred on its point.
											txtx = txtx - (llfa * Len(nam)) / 4
											If yy <= 20 Then
												placefont = New Font("Arial", llfa / _vgaFactor, FontStyle.Bold)
												placebrush = New SolidBrush(Color.Black)
												graphe.DrawString(nam, placefont, placebrush, txtx, txty)
												placefont.Dispose() : placebrush.Dispose()
											End If
										End If
									End If
								End If
							End If
							
						Loop 
						srvec2.Close()
					End If 'file exists
				Next 
			Next 
		End If
		' One Graphics object serves all tiles and is released only here; the drawn text stays in
		' mapbit.
		graphe.Dispose()
		
	End Sub
	
	''' <summary>
	''' Toggles the caption between "&gt;X" and "&gt;OK" and turns the minimize box on or off to
	''' match. Any other caption is left as it is. When noexperi is set, donoexperi runs instead.
	''' </summary>
	Private Sub okorxcmd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MinimizeBoxButton.Click
		On Error Resume Next
		
		If noexperi > 0 Then
			Call donoexperi()
		ElseIf MinimizeBoxButton.Text = ">X" Then 
			MinimizeBoxButton.Text = ">OK"
            Me.ControlBox = True
            Me.MinimizeBox = True
		ElseIf MinimizeBoxButton.Text = ">OK" Then 
			MinimizeBoxButton.Text = ">X"
            Me.ControlBox = True
            Me.MinimizeBox = False
        End If
	End Sub
	
	Private Sub dtropt_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles dtropt.CheckStateChanged
	End Sub
	
	''' <summary>
	''' Steps the position format through 0, 3, 1 and back to 0, then speaks and shows the GPS fix
	''' in the new format.
	''' </summary>
	Private Sub LLcmd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles LatLonButton.Click
		On Error Resume Next
		
		'CHANGE AND DISPLAY LAT LON OR UTM FORMAT
		If noexperi > 0 Then
			Call donoexperi()
			Exit Sub
		End If
		' Any value other than 0, 1 or 3 is left unchanged, and then none of the formatters below
		' fill res.
		If _positionFormat = 3 Then
			_positionFormat = 1
		ElseIf _positionFormat = 0 Then 
			_positionFormat = 3
		ElseIf _positionFormat = 1 Then 
			_positionFormat = 0
		End If
		
		Dim res As String
		If _positionFormat = 0 Then
			ll2txt15(latgps, longps, res)
		End If
		If _positionFormat = 3 Then
			FormatLatLonText(latgps, longps, res)
		End If
		If _positionFormat = 1 Then
            latlon2g(latgps, longps, res)
		End If
		Call sayanddisp(res, "OK.WAV")
	End Sub
	
	''' <summary>
	''' calceta runs before drawclock so that whatever it updates is in place when the dial is
	''' painted. The bitmap is then attached to instru and the form is redrawn.
	''' </summary>
	Public Sub drawinstru()
		On Error Resume Next
		
		Call calceta()
		
		Call drawclock()
		
		instru.Image = instrubit
		Me.Refresh()
	End Sub
	
	''' <summary>
	''' All positions are on a nominal 100 by 100 grid centred at (50,50) and multiplied by
	''' _vgaFactor.
	''' </summary>
	Public Sub drawclock()
		On Error Resume Next
		
		instrug.Clear(Color.SlateGray)
		
		Dim xtoothe As Single
		Dim whi1 As Single
		Dim adeg As String
		Dim ytooth As Single
		Dim a2, a1, a5, bx1, by1 As Single
		Dim a3, a4, txtxax As Single
		Dim dif As Single
		Dim lst, llf, zx, ceffect As Single
		Dim whichcol As Color
		
		Dim brush As SolidBrush
		Dim brush2 As SolidBrush
		Dim scrnpen As Pen
		Dim scrnpen2 As New Pen(Color.Black, 1)
		Dim whatpix As Single
		Dim font2size As Single
		Dim spe As String
		Dim axv As String
		Dim nb1 As Single
		Dim cbx, cby As Single
		Dim satfont, dialfont, spdfont, bigfont, namfont As Font
		
		scrnpen2.Width = 1 * _vgaFactor
		instrug.DrawLine(scrnpen2, 0, 0, 99 * _vgaFactor, 0)
		instrug.DrawLine(scrnpen2, 99 * _vgaFactor, 0, 99 * _vgaFactor, 99 * _vgaFactor)
		instrug.DrawLine(scrnpen2, 99 * _vgaFactor, 99 * _vgaFactor, 0, 99 * _vgaFactor)
		instrug.DrawLine(scrnpen2, 0, 99 * _vgaFactor, 0, 0)
		
		scrnpen2.Width = 40 * _vgaFactor
		
		' The radius is set back by half the pen width so that the stroke's outer edge sits at 45.
		' At factor 1, a 40-wide pen gives radius 25, and the band then runs from 5 to 45.
		whatpix = 45 * _vgaFactor - scrnpen2.Width / 2
		
		bx1 = 50 * _vgaFactor - whatpix
		by1 = 50 * _vgaFactor - whatpix
		cbx = whatpix * 2
		cby = whatpix * 2
		instrug.DrawEllipse(scrnpen2, bx1, by1, cbx, cby)
		
		scrnpen2.Width = 2 * _vgaFactor
		scrnpen2.Color = Color.LightGray
		' With a 2-wide pen the radius becomes 44, which draws a thin light-grey rim at the outer
		' edge of the band.
		whatpix = 45 * _vgaFactor - scrnpen2.Width / 2
		bx1 = 50 * _vgaFactor - whatpix
		by1 = 50 * _vgaFactor - whatpix
		cbx = whatpix * 2
		cby = whatpix * 2
		instrug.DrawEllipse(scrnpen2, bx1, by1, cbx, cby)
		
		'white centre
		
		scrnpen2.Width = 5 * _vgaFactor
		scrnpen2.Color = Color.White
		whatpix = 2 * _vgaFactor
		bx1 = 50 * _vgaFactor - whatpix
		by1 = 50 * _vgaFactor - whatpix
		cbx = whatpix * 2
		cby = whatpix * 2
		instrug.DrawEllipse(scrnpen2, bx1, by1, cbx, cby)
		
		' The status colour is kept in whichcol and reused later for the speed and altitude text.
		If tavlast = "A" Then
			scrnpen2.Color = Color.LightGreen
		Else
			scrnpen2.Color = Color.Yellow
		End If
		'yellow ring at 3 o'clock
		
		whichcol = scrnpen2.Color
		scrnpen2.Width = 6 * _vgaFactor
		whatpix = 3 * _vgaFactor
		bx1 = 86 * _vgaFactor
		by1 = 6 * _vgaFactor
		cbx = whatpix * 2
		cby = whatpix * 2
		instrug.DrawEllipse(scrnpen2, bx1, by1, cbx, cby)
		
		'black centre
		
		scrnpen2.Color = Color.Black
		scrnpen2.Width = 1
		whatpix = 7 * _vgaFactor
		bx1 = 82 * _vgaFactor
		by1 = 2 * _vgaFactor
		cbx = whatpix * 2
		cby = whatpix * 2
		instrug.DrawEllipse(scrnpen2, bx1, by1, cbx, cby)
		
		' Counts at or above 10 get a smaller font and a shifted origin.
		If nsats < 10 Then 'satellites
			satfont = New Font("Arial", 8, FontStyle.Regular)
		Else
			satfont = New Font("Arial", 6, FontStyle.Regular)
		End If
		brush2 = New SolidBrush(Color.Black)
		If nsats < 10 Then
			bx1 = 87 * _vgaFactor
			by1 = 3 * _vgaFactor
		Else
			bx1 = 85 * _vgaFactor
			by1 = 4 * _vgaFactor
		End If
		' A count of zero or less shows "?" instead of a number.
		If nsats > 0 Then
			instrug.DrawString(Trim(Str(nsats)), satfont, brush2, bx1, by1)
		Else 
			scrnpen2.Color = Color.Yellow
			instrug.DrawString("?", satfont, brush2, bx1, by1)
			
		End If
		'prints sat number on the disc
		
		lst = 45
		' xmode 0 uses the own heading and GPS fix. Otherwise it uses hdgx and latx/lonx.
		If xmode = 0 Then
			llf = _lastOwnHeading
			lllltorb(latgps, longps, latdest, londest, dif, lst)
		Else
			llf = hdgx
			lllltorb(latx, lonx, latdest, londest, dif, lst)
		End If
		' zx is the bearing to the destination relative to the heading, so the pointer points up
		' when the destination is dead ahead. A bearing of 90 and a heading of 60 gives 30
		' degrees, about one o'clock.
		zx = lst - llf
		'lst is bearing (conversion of dif)
		
		ceffect = 0.017453277 '(pi/ 180 )
		
		whatpix = 40 * _vgaFactor
		a1 = Int(zx)
		' The pointer tip sits at radius 40. a2..a5 lie 2 px either side of the centre, at right
		' angles to the pointer, and form the base of a narrow arrow.
		xtoothe = 50 * _vgaFactor + whatpix * Sin(a1 * ceffect)
		ytooth = 50 * _vgaFactor - whatpix * Cos(a1 * ceffect)
		a2 = 50 * _vgaFactor + 2 * Sin((a1 + 90) * ceffect)
		a3 = 50 * _vgaFactor - 2 * Cos((a1 + 90) * ceffect)
		a4 = 50 * _vgaFactor + 2 * Sin((a1 - 90) * ceffect)
		a5 = 50 * _vgaFactor - 2 * Cos((a1 - 90) * ceffect)
		
		scrnpen = New Pen(Color.White, 3)
		scrnpen2.Color = Color.White
		scrnpen2.Width = 2 * _vgaFactor
		
		' The pointer is drawn only while a destination is set and the distance from lllltorb is
		' at least 0.003.
		If (destion > 0) And (dif >= 0.003) Then
			instrug.DrawLine(scrnpen, a2, a3, xtoothe, ytooth)
			instrug.DrawLine(scrnpen, a4, a5, xtoothe, ytooth)
			instrug.DrawLine(scrnpen, 50 * _vgaFactor, 50 * _vgaFactor, xtoothe, ytooth)
		End If
		
		scrnpen2.Width = 2 * _vgaFactor
		
		font2size = 8
		dialfont = New Font("Arial", font2size, FontStyle.Italic)
		brush = New SolidBrush(Color.Yellow)
		
		' Draws twelve clock ticks 30 degrees apart, between radius 41 and 45. For example, 3
		' gives angle 90 and a tick from (95,50) to (91,50) at factor 1.
		whi1 = 1
		Do While whi1 <= 12
			
			scrnpen2.Color = Color.LightGray
			brush.Color = Color.LightGray
			' Hours 11, 12 and 1 are yellow for ahead, 5 to 7 are red for behind, and the rest are
			' light grey.
			If (whi1 >= 11) Or (whi1 <= 1) Then
				scrnpen2.Color = Color.Yellow
				brush.Color = Color.Yellow
			End If
			
			If (whi1 >= 5) And (whi1 <= 7) Then
				scrnpen2.Color = Color.Red
				brush.Color = Color.Red
			End If
			
			
			a1 = whi1 * 30
			xtoothe = 50 * _vgaFactor + 45 * _vgaFactor * Sin(a1 * ceffect)
			ytooth = 50 * _vgaFactor - 45 * _vgaFactor * Cos(a1 * ceffect)
			a2 = 50 * _vgaFactor + 41 * _vgaFactor * Sin(a1 * ceffect)
			a3 = 50 * _vgaFactor - 41 * _vgaFactor * Cos(a1 * ceffect)
			' Labels sit at radius 34. They are shifted up and left because DrawString places the
			' text's top-left corner at the point, and the shift grows with _vgaFactor.
			a4 = 50 * _vgaFactor + 34 * _vgaFactor * Sin(a1 * ceffect) - 4 - (_vgaFactor - 1) * 10
			a5 = 50 * _vgaFactor - 34 * _vgaFactor * Cos(a1 * ceffect) - 6 - (_vgaFactor - 1) * 5
			
			' At factor 1 this adds nothing. At factor 2 it moves a4 out by 4 percent.
			a4 = a4 + (_vgaFactor - 1) * (a4) * 8 / 200
			
			instrug.DrawLine(scrnpen2, xtoothe, ytooth, a2, a3)
			adeg = Trim(Str((whi1)))
			
			instrug.DrawString(adeg, dialfont, brush, a4, a5)
			whi1 = whi1 + 1
		Loop 
		
		' tahead is drawn in yellow because the brush keeps the colour of the last tick, 12. A
		' 4-character label starts at x 37, and each extra character moves it 2 left.
		txtxax = (37 - 2 * (Len(tahead) - 4)) * _vgaFactor
		instrug.DrawString(tahead, dialfont, brush, txtxax, 27 * _vgaFactor)
		brush.Color = Color.Red
		instrug.DrawString(tbehind, dialfont, brush, 33 * _vgaFactor, 63 * _vgaFactor)
		brush.Color = Color.LightGray
		txtxax = (20 - 2 * (Len(tleft) - 4)) * _vgaFactor
		instrug.DrawString(tleft, dialfont, brush, txtxax, 38 * _vgaFactor)
		instrug.DrawString(tright, dialfont, brush, 58 * _vgaFactor, 38 * _vgaFactor)
		
		' The compass marks are drawn after the ticks, so they lie on top of them.
		Call drawcompass()
		
		'font size of speed text
		spdfont = New Font("Arial", 10, FontStyle.Bold)
		brush.Color = whichcol
		
		instrug.DrawString(speedtext, spdfont, brush, 3 * _vgaFactor, 0 * _vgaFactor)
		
		' The altitude shows in metres or feet, or as a blank when no altitude is available.
		If altavail = 0 Then
			spe = " "
		ElseIf onmetric > 0 Then 
			spe = Str(altm) & "m"
		Else
			spe = Str(altft) & "f"
		End If
		
		If altavail > 0 Then
			ceffect = climbrate
			axv = "^"
			If climbrate > 0 Then
				axv = "^"
			Else
				axv = "v"
				ceffect = -climbrate
			End If
			If climbrate = 0 Then
				axv = "  "
			End If
			' Dividing by 3.281 converts the climb rate from feet to metres. A rate of -500 shows
			' as 152 followed by "v".
			If onmetric > 0 Then
				ceffect = ceffect / 3.281
			End If
			axv = spe & "  " & Trim(Str(Int(ceffect))) & axv
			
			' With zero climb only the altitude is shown, with no rate or arrow.
			If climbrate = 0 Then
				axv = spe
			End If
			instrug.DrawString(axv, spdfont, brush, 3 * _vgaFactor, 13 * _vgaFactor)
		End If
		
		' font for distance and times
		bigfont = New Font("Arial", 12, FontStyle.Bold)
		brush.Color = Color.White
		nb1 = 9
		
		If destion > 0 Then
			' Text width is estimated at 9 px per character times _vgaFactor. The distance is
			' centred, and the time-to-go is right-aligned one character in from the edge.
			instrug.DrawString(disboxbig, bigfont, brush, instru.Width * 0.5 - _vgaFactor * nb1 * Len(disboxbig) * 0.5, instru.Height * 0.5 + 18 * _vgaFactor)
			instrug.DrawString(timetil, bigfont, brush, instru.Width - _vgaFactor * nb1 * (1 + Len(timetil)), instru.Height - 17 * _vgaFactor)
			
			instrug.DrawString(timeta, bigfont, brush, 3 * _vgaFactor, instru.Height - 17 * _vgaFactor) 'time
		End If
		'destination name
		font2size = 10
		' The destination-name font is 10, or 8 for more than 7 characters, or 7 for more than 14.
		' It is then cut by a further tenth when _vgaFactor is above 1.5.
		If Len(namdest) > 7 Then
			font2size = 8
		End If
		If Len(namdest) > 14 Then
			font2size = 7
		End If
		If _vgaFactor > 1.5 Then
			font2size = font2size * 0.9
		End If
		
		namfont = New Font("Arial", font2size, FontStyle.Bold)
		
		If destion > 0 Then
			instrug.DrawString(namdest, namfont, brush, instru.Width * 0.5 - _vgaFactor * 3 * font2size / 8 * Len(namdest) - font2size * 0.5 + 4, instru.Height * 0.5 + 6)
		End If
		
	End Sub
	
	''' <summary>
	''' Draws the compass marks between radius 37 and 49, rotated against the heading so that north
	''' stays fixed on the dial.
	''' </summary>
	Public Sub drawcompass()
		On Error Resume Next
		
		Dim compas As Single
		Dim rotang, a1, a2, a3 As Single
		Dim ceffect As Single
		Dim bx1, by1, bx2, by2 As Single
		Dim segsize, segsize2 As Single
		
		Dim scrnpen As Pen
		
		' xmode picks the heading source, the same way drawclock picks it for the pointer.
		If xmode = 0 Then
			compas = _lastOwnHeading
		Else
			compas = hdgx
		End If
		' A negative heading means no compass is drawn at all.
		If compas < 0 Then
			Exit Sub
		End If
		
		ceffect = 0.017453277 '(pi/ 180 )
		
		' Rotating by 360 minus the heading moves north the opposite way. With a heading of 90,
		' north sits at nine o'clock and east at twelve.
		rotang = (360 - compas) * ceffect
		a1 = (-compas + 90) * ceffect
		a2 = (-compas + 180) * ceffect
		a3 = (-compas + 270) * ceffect
		
		segsize = 0.14 '(pi/ 22.5 )
		segsize2 = segsize / 2
		
		scrnpen = New Pen(Color.Cyan, 2)
		
		'Drawing segments
		bx1 = 50 * _vgaFactor + 37 * _vgaFactor * Sin(rotang - segsize2)
		' Three strokes, inner-left to outer-left, outer-left to inner-right, then inner-right to
		' outer-right, draw an N about 8 degrees wide at north. East, south and west each get a
		' single radial tick.
		by1 = 50 * _vgaFactor - 37 * _vgaFactor * Cos(rotang - segsize2)
		bx2 = 50 * _vgaFactor + 49 * _vgaFactor * Sin(rotang - segsize2)
		by2 = 50 * _vgaFactor - 49 * _vgaFactor * Cos(rotang - segsize2)
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		bx1 = 50 * _vgaFactor + 37 * _vgaFactor * Sin(rotang + segsize2)
		by1 = 50 * _vgaFactor - 37 * _vgaFactor * Cos(rotang + segsize2)
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		bx2 = 50 * _vgaFactor + 49 * _vgaFactor * Sin(rotang + segsize2)
		by2 = 50 * _vgaFactor - 49 * _vgaFactor * Cos(rotang + segsize2)
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		bx1 = 50 * _vgaFactor + 37 * _vgaFactor * Sin(a1)
		by1 = 50 * _vgaFactor - 37 * _vgaFactor * Cos(a1)
		bx2 = 50 * _vgaFactor + 49 * _vgaFactor * Sin(a1)
		by2 = 50 * _vgaFactor - 49 * _vgaFactor * Cos(a1)
		'EAST
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		bx2 = 50 * _vgaFactor + 49 * _vgaFactor * Sin(a2)
		by2 = 50 * _vgaFactor - 49 * _vgaFactor * Cos(a2)
		bx1 = 50 * _vgaFactor + 37 * _vgaFactor * Sin(a2)
		by1 = 50 * _vgaFactor - 37 * _vgaFactor * Cos(a2)
		'SOUTH
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		bx2 = 50 * _vgaFactor + 49 * _vgaFactor * Sin(a3)
		by2 = 50 * _vgaFactor - 49 * _vgaFactor * Cos(a3)
		bx1 = 50 * _vgaFactor + 37 * _vgaFactor * Sin(a3)
		by1 = 50 * _vgaFactor - 37 * _vgaFactor * Cos(a3)
		'WEST
		instrug.DrawLine(scrnpen, bx1, by1, bx2, by2)
		
		
	End Sub
	Private Sub dialstat_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		On Error Resume Next
		
		' Saves the screen to SCREEN.BMP under the name given to savescreen.
		Call savescreen("SCREEN.BMP")
	End Sub
	
	Private Sub inbox_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles inbox.TextChanged
		
	End Sub
	
	''' <summary>
	''' Zooms the map to the place typed in inbox, turning on auto-pan and automatic map choice, and
	''' switches to display mode 1.
	''' </summary>
	Private Sub poscmd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles poscmd.Click
		On Error Resume Next
		If noexperi > 0 Then
			Call donoexperi()
			Exit Sub
		End If
		_minMapWidth = 0
		autopanon = 1
		automapsel = 1
		Call zoominto(inbox.Text)
		' The previous display mode is kept in dmodewas before it is overwritten.
		dmodewas = dmode
		dmode = 1
		Call showorhide()
		Call hideexp()
		' xmode 1 makes the dial and compass use hdgx and latx/lonx. Those are seeded here from
		' the current GPS fix, with ttap holding the time of the switch.
		xmode = 1
		
		ttap = seconds()
		latx = latgps
		lonx = longps
	End Sub
	
	''' <summary>
	''' Hides every experimental control and clears saytxt. Both the map and the form are refreshed
	''' so the hidden controls disappear at once.
	''' </summary>
	Public Sub hideexp()
		On Error Resume Next
		
		saytxt.Visible = False
		saytxt.Text = ""
		GpsFindCommand.Visible = False
		sendcmd.Visible = False
		sendtxt.Visible = False
		comrate.Visible = False
		inbox.Visible = False
		poscmd.Visible = False
		gps2myplacesnam.Visible = False
		LatLonButton.Visible = False
		PlatformButton.Visible = False
		MinimizeBoxButton.Visible = False
		comcmd.Visible = False
		comcmd2.Visible = False
		compars.Visible = False
		compars2.Visible = False
		MapPicture.Refresh()
		Me.Refresh()
	End Sub
	
	Private Sub mapcmd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		On Error Resume Next
		
		If noexperi > 0 Then
			Call donoexperi()
			Exit Sub
		End If
		Call savecfg()
		
	End Sub
	
	''' <summary>
	''' GPSS.CFG is positional: it is deleted and then rebuilt one savepad line per value, so
	''' inserting or reordering a call shifts every later setting.
	''' </summary>
	Public Sub savecfg()
		On Error Resume Next
		
		traceitran("saving GPSS.CFG ...")
		File.Delete(_dataPath & "GPSS.CFG")
		Call savepad(gdest, "Destination Location")
		' The destination name is written only while a destination is set; otherwise the line
		' holds "NULL".
		If destion > 0 Then
			Call savepad(namdest, "")
		Else
			Call savepad("NULL", "")
		End If
		Call savepad(wavdest, "Destination sound")
		Call savepad(ghome, "Home Location")
		
		Call savepad(gpscomport, "GPS com port COM1,COM2")
        Call savepad(comport2, "2nd port")
        Call savepad("NULL", "Traffic data port")

        ' Both correction lines and several of the following ones always write fixed values,
        ' whatever the current settings.
        Call savepad("0", "GPS correction metres East")
		Call savepad("0", "GPS correction metres North")
		Call savepad(Trim(Str(platform)), "Platform 0=car,1=boat,2=aircraft,3=balloon,4=man")
		
		Call savepad(Trim(Str(Int(_speedThreshold))), "Speed in kmph before new heading")
		
		Call savepad("NO", "Text to Speech Available")
		Call savepad("\japan\", "was for Japanese sounds. not used")
		Call savepad(" ", "Path for extra maps")
		Call savepad(TimeString & " " & DateString, "Last update")
		Call savepad(" ", "The above lines configure GPSS and should")
		Call savepad(" ", "only be edited with great care !")
		
		' The metric and nautical choices are stored only as the presence or absence of these
		' files.
		Call makeordelfile(onmetric, "METRIC.CFG")
		Call makeordelfile(onnautical, "NAUTICAL.CFG")
		
		
		'SAVE MISC SCREEN 1 STUFF
		Dim swrefmore As StreamWriter
		File.Delete(_dataPath & "REFMORE.TXT")
		swrefmore = File.AppendText(_dataPath & "REFMORE.TXT")
		swrefmore.WriteLine(refmorefind)
		swrefmore.Close()
		
		Call savegpsslast()
		
		Dim aline As String
		Dim ihome As Integer
		
		' With no homes, ppchomes.txt is not touched, so an older file keeps its contents.
		If nhomes > 0 Then
			File.Delete(_dataPath & "ppchomes.txt")
			Dim srh As StreamWriter
			srh = File.AppendText(_dataPath & "ppchomes.txt")
			srh.WriteLine(nhomes)
			For ihome = 1 To nhomes
				' After the count line, each home takes one comma-joined line for indices 1 to
				' nhomes.
				aline = homebmpn(ihome) & "," & homewavn(ihome) & "," & homegn(ihome) & "," & homenamn(ihome)
				srh.WriteLine(aline)
			Next 
			srh.Close()
		End If
		
		'SAVE TALK SETTINGS
		Dim swtalkuser As StreamWriter
		' TALKUSER.TXT has a header line followed by seven values, in the order the header lists
		' them.
		File.Delete(_dataPath & "TALKUSER.TXT")
		swtalkuser = File.AppendText(_dataPath & "TALKUSER.TXT")
		swtalkuser.WriteLine("TALKUSER.TXT waw, vel, tod, eta, alt, geo, speak")
		swtalkuser.WriteLine(talkwaw)
		swtalkuser.WriteLine(talkvel)
		swtalkuser.WriteLine(talktod)
		swtalkuser.WriteLine(talketa)
		swtalkuser.WriteLine(talkalt)
		swtalkuser.WriteLine(talkgeo)
		swtalkuser.WriteLine(onspeak)
		swtalkuser.Close()
		
		Dim swlangu As StreamWriter
		File.Delete(_dataPath & "LANGUSER.TXT")
		swlangu = File.AppendText(_dataPath & "LANGUSER.TXT")
		swlangu.WriteLine("LANGUSER.TXT language being spoken. 0=English.")
		swlangu.WriteLine(language)
		swlangu.Close()
		traceit(" ")
		
	End Sub
	
	''' <summary>
	''' Without an error handler, a failure here passes up to the caller.
	''' </summary>
	Public Sub savecom()
		Dim sw As StreamWriter
		
		' The rate is copied to comratet and written as the only line of GPS.COM.
		comratet = comrate.Text
		
		File.Delete(_dataPath & "GPSS.COM")
		sw = File.AppendText(_dataPath & "GPSS.COM")
		sw.WriteLine(comratet)
		sw.Close()
	End Sub
	
	''' <summary>
	''' Writes the last fix, the time and the altitude to GPSSLAST.TXT, one value per line.
	''' </summary>
	Public Sub savegpsslast()
		On Error Resume Next
		
		Dim swgpsslast As StreamWriter
		Dim latlon As String
		
		' Without GPS data the old file is kept, not erased.
		If _gotGpsData > 0 Then
			FormatLatLonText(latgps, longps, latlon)
			File.Delete(_dataPath & "GPSSLAST.TXT")
			swgpsslast = File.AppendText(_dataPath & "GPSSLAST.TXT")
			swgpsslast.WriteLine(latlon)
			swgpsslast.WriteLine(TimeString & " " & DateString)
			swgpsslast.WriteLine(altavail)
			swgpsslast.WriteLine(altm)
			swgpsslast.Close()
		End If
		
	End Sub
	
	''' <summary>
	''' Appends one GPSS.CFG line, opening and closing the file each time.
	''' </summary>
	Public Sub savepad(ByVal t As String, ByVal tt As String)
		On Error Resume Next
		
		Dim sw2 As StreamWriter
		sw2 = File.AppendText(_dataPath & "GPSS.CFG")
		' Values shorter than 24 characters are padded to column 25, where the description starts.
		' "COM1" gets 20 spaces. Longer values are written without their description.
		If Len(t) < 24 Then
			sw2.WriteLine(t & Space(24 - Len(t)) & tt)
		Else
			sw2.WriteLine(t)
		End If
		sw2.Close()
	End Sub
	
	''' <summary>
	''' The file's presence is the flag. Zero deletes it, and any other value appends a date line,
	''' which creates the file if needed.
	''' </summary>
	Public Sub makeordelfile(ByRef i As Short, ByRef f As String)
		On Error Resume Next
		
		Dim tw As StreamWriter
		' Deleting a file that is already absent does not raise an error.
		If i = 0 Then
			File.Delete(_dataPath & f)
		Else
			tw = File.AppendText(_dataPath & f)
			tw.WriteLine(DateString)
			tw.Close()
		End If
	End Sub
	
	Private Sub sendcmd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles sendcmd.Click
		On Error Resume Next
		
		If noexperi > 0 Then
			Call donoexperi()
			Exit Sub
		End If
		
		' The carriage return is added before the newline that WriteLine itself writes.
		comm2.WriteLine(sendtxt.Text & Chr(13))
	End Sub
	
	''' <summary>
	''' Switches the dial back to the own GPS heading before playback starts.
	''' </summary>
	Public Sub dobutplay()
		On Error Resume Next
		
		buttonfeedback(0)
		xmode = 0
		startplay()
	End Sub
	
	''' <summary>
	''' Playback starts only when no recording is running.
	''' </summary>
	Public Sub startplay()
		On Error Resume Next
		
		'start replay of recfilename
		If recon = 0 Then
			' On a first start it opens the file named in recftxt, ticks every 500 ms and resets
			' the play position and counters. If playback is already running, only the speed is
			' reset.
			If playon = 0 Then
				Dim p As New Bitmap(_dataPath & "PLAYISON.BMP")
				brecordi.Image = p
				playfile = recftxt.Text
				recftxt.BackColor = Color.LightGreen
				playon = 1
				playloc = 0
				Timer1.Interval = 500
				playspeed = 1
				' srplay stays open after this method returns.
				srplay = File.OpenText(_dataPath & playfile)
				_hpCount = 0
				Call afternewmap()
				MapPicture.Refresh()
				usesoundq = 0
				
				Call sayanddisp("OK - playing back " & playfile, "OK.WAV")
			Else
				' Pressing play again during playback only returns the speed to normal.
				playspeed = 1
			End If
			
		End If
	End Sub
End Class
