' Draws the spoken-options menu and turns map taps and searches into positions, destinations and
' extra-info screens, all through fields shared across the GpsForm partial class. A tap goes
' through domaptap, which either stops help or sound playback, opens the extra info for a marked
' point near the tap, logs a record when dmode is 2, or stores the tapped point in latx/lonx and
' moves the curpos marker there. Because domaptap sets ndtaps to -1, the next Destination button
' press copies the tapped point in as the destination; dogotfind sets ndtaps to 0 and butd_Click
' sets it to 1, so later presses only switch the destination on and off. A search runs dosearch
' from the tapped point or from GPS, then dogotfind shows the result as a temporary destination
' and keeps it only if the yes/no answer is not 0. displaymoreinfo shows the picture and plays the
' sounds named by the file root in refmorefind.
Imports System.threading
Imports System.IO
Imports System.globalization
Imports System.math
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics
Imports System.Drawing.Font
Imports System.Drawing.Rectangle
Imports System.Drawing.Pen
Imports System.Drawing.SolidBrush
Imports System.Windows.Forms.Control
Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Paints the menu onto a fresh dwidth x dheight bitmap, one row per option: a button at x 0
	''' showing BOKSPEAK when its talk flag is above 0 and BQUIET otherwise, then two text lines,
	''' the first black or light gray by that flag and the second always gray. With _vgaFactor 1 and
	''' bsize 40, eta is 42, so the third row (btalktod) has its button top at 2 + 84 = 86 and its
	''' text lines at 10 + 84 = 94 and 94 + 12 = 106.
	''' </summary>
	Sub showtalkmenu()
		On Error Resume Next
		' Static locals, so each bitmap is loaded on the first call only and then shared by every
		' option button.
		Static foreimage2 As New Bitmap(_dataPath & "BQUIET.BMP")
		Static foreimage3 As New Bitmap(_dataPath & "BOKSPEAK.BMP")
		' Each option button redraws the menu here, so onspeak follows the options at once.
		If talkwaw + talkvel + talktod + talketa + talkalt + talkgeo = 0 Then onspeak = 0 Else onspeak = 1

		Dim dx As Single, i As Integer
		Dim nn As Integer
		Dim eta As Single, rval As String, rtxt As String, mngra As New Bitmap(dwidth, dheight), grafx As Graphics, myFont1 As New Font("Arial", 7, FontStyle.Bold), br As New SolidBrush(System.Drawing.Color.Red), myPen As Pen

		' tt1 is the vertical gap between a row's first and second text line.
		Dim tt1 As Single = 12 * _vgaFactor
		dx = _vgaFactor * 10
		Dim dxb As Single = _vgaFactor * 2
		eta = bsize + dxb

		talkmenu.Width = dwidth : talkmenu.Height = dheight
		talkmenu.Left = 0 : talkmenu.Top = 0
		talkmenu.Visible = True
		talkmenu.BringToFront()

		bmenu.BringToFront()
		bbusy.BringToFront()
		bbusy.Visible = False

		grafx = Graphics.FromImage(mngra)
		grafx.Clear(System.Drawing.Color.White)
		' The new bitmap goes in before the old one is disposed, so the PictureBox never holds a
		' disposed image.
		Dim oldmenu As Image = talkmenu.Image
		talkmenu.Image = mngra
		If oldmenu IsNot Nothing Then oldmenu.Dispose()
		talkmenu.Refresh()
		Me.Refresh()

		TalkWawButton.BringToFront()
		TalkWawButton.Left = 0 : TalkWawButton.Top = dxb
		TalkWawButton.Visible = True
		If talkwaw > 0 Then
			TalkWawButton.Image = foreimage3
			br.Color = System.Drawing.Color.Black
		Else
			TalkWawButton.Image = foreimage2
			br.Color = System.Drawing.Color.LightGray
		End If
		rval = t1waw
		translate(rval, rtxt)
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx)
		rval = t2waw
		translate(rval, rtxt)
		br.Color = System.Drawing.Color.Gray
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + tt1)

		btalkvel.BringToFront()
		btalkvel.Left = 0 : btalkvel.Top = dxb + eta
		btalkvel.Visible = True
		If talkvel > 0 Then
			btalkvel.Image = foreimage3
			br.Color = System.Drawing.Color.Black
		Else
			btalkvel.Image = foreimage2
			br.Color = System.Drawing.Color.LightGray
		End If
		rval = t1vel
		translate(rval, rtxt)
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2))
		rval = t2vel
		translate(rval, rtxt)
		br.Color = System.Drawing.Color.Gray
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) + tt1)

		btalktod.BringToFront()
		btalktod.Left = 0 : btalktod.Top = dxb + eta * 2
		btalktod.Visible = True
		If talktod > 0 Then
			btalktod.Image = foreimage3
			br.Color = System.Drawing.Color.Black
		Else
			btalktod.Image = foreimage2
			br.Color = System.Drawing.Color.LightGray
		End If
		rval = t1tod
		translate(rval, rtxt)
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 2)
		rval = t2tod
		translate(rval, rtxt)
		br.Color = System.Drawing.Color.Gray
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 2 + tt1)

		btalketa.BringToFront()
		btalketa.Left = 0 : btalketa.Top = dxb + eta * 3
		btalketa.Visible = True
		If talketa > 0 Then
			btalketa.Image = foreimage3
			br.Color = System.Drawing.Color.Black
		Else
			btalketa.Image = foreimage2
			br.Color = System.Drawing.Color.LightGray
		End If
		rval = t1eta
		translate(rval, rtxt)
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 3)
		rval = t2eta
		translate(rval, rtxt)
		br.Color = System.Drawing.Color.Gray
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 3 + tt1)

		btalkalt.BringToFront()
		btalkalt.Left = 0 : btalkalt.Top = dxb + eta * 4
		btalkalt.Visible = True
		If talkalt > 0 Then
			btalkalt.Image = foreimage3
			br.Color = System.Drawing.Color.Black
		Else
			btalkalt.Image = foreimage2
			br.Color = System.Drawing.Color.LightGray
		End If
		rval = t1alt
		translate(rval, rtxt)
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 4)
		rval = t2alt
		translate(rval, rtxt)
		br.Color = System.Drawing.Color.Gray
		grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 4 + tt1)

		' The geo option gets a row only in portrait layout, because the sixth row only fits when
		' the screen is taller than wide.
		If dheight > dwidth Then
			TalkGeoButton.BringToFront()
			TalkGeoButton.Left = 0 : TalkGeoButton.Top = dxb + eta * 5
			TalkGeoButton.Visible = True
			If talkgeo > 0 Then
				TalkGeoButton.Image = foreimage3
				br.Color = System.Drawing.Color.Black
			Else
				TalkGeoButton.Image = foreimage2
				br.Color = System.Drawing.Color.LightGray
			End If
			rval = t1geo
			translate(rval, rtxt)
			grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 5)
			rval = t2geo
			translate(rval, rtxt)
			br.Color = System.Drawing.Color.Gray
			grafx.DrawString(rtxt, myFont1, br, bsize + dx, dx + (bsize + 2) * 5 + tt1)
		End If

		' nn must match the number of rows drawn above: 6 in portrait, 5 otherwise.
		If dheight > dwidth Then
			nn = 6
		Else
			nn = 5
		End If
		' Each frame is a box from bsize + dwa to dwidth - dwa with a pointed tab at x = bsize.
		' With _vgaFactor 1 the box spans dd - 5 to dd + 5, and dd is 15, 57, 99 and so on, which
		' puts the box around each row's text.
		Dim dwa As Single = 6 * _vgaFactor : Dim dwb As Single = 2 * _vgaFactor : Dim dwc As Single = 3 * _vgaFactor
		myPen = New Pen(System.Drawing.Color.Gray, 1)
		For i = 1 To nn
			Dim bx As Single = bsize
			Dim dd As Single = dx * 1.5 + (bsize + 2) * (i - 1)
			grafx.DrawLine(myPen, CInt(bx), CInt(dd), CInt(bx + dwa), CInt(dd - dwb))
			grafx.DrawLine(myPen, CInt(bx + dwa), CInt(dd - dwb), CInt(bx + dwa), CInt(dd - dwb - dwc))
			grafx.DrawLine(myPen, CInt(bx + dwa), CInt(dd - dwb - dwc), CInt(dwidth - dwa), CInt(dd - dwb - dwc))
			grafx.DrawLine(myPen, CInt(dwidth - dwa), CInt(dd - dwb - dwc), CInt(dwidth - dwa), CInt(dd + dwb + dwc))
			grafx.DrawLine(myPen, CInt(dwidth - dwa), CInt(dd + dwb + dwc), CInt(bx + dwa), CInt(dd + dwb + dwc))
			grafx.DrawLine(myPen, CInt(bx + dwa), CInt(dd + dwb + dwc), CInt(bx + dwa), CInt(dd + dwb))
			grafx.DrawLine(myPen, CInt(bx + dwa), CInt(dd + dwb), CInt(bx), CInt(dd))
		Next

		talkmenu.Image = mngra
		grafx.Dispose() : myFont1.Dispose() : br.Dispose() : myPen.Dispose()
		' The control and minimize boxes stay hidden while the menu is up.
		ControlBox = False
		MinimizeBox = False
		Me.Refresh()

	End Sub

	''' <summary>
	''' lastdmode keeps the current display mode before dmode becomes 13, so the menu can later go
	''' back to it. stopwaw is cleared first so a previous stop request does not carry over.
	''' </summary>
	Sub OpenTalkMenu()
		On Error Resume Next
		buttonfeedback(6)
		stopwaw = 0
		showtalkmenu()
		lastdmode = dmode
		dmode = 13
	End Sub

	''' <summary>
	''' Has two behaviours. When ndtaps is -1, set by domaptap after a tap, the tapped point
	''' latx/lonx becomes the destination under the name domaptap put in nampos, and the extra-info
	''' and rgi state are reset. Otherwise the press turns destion on or off.
	''' </summary>
	Private Sub butd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DestinationButton.Click
		On Error Resume Next
		buttonfeedback(4)
		usesoundq = 0
		If ndtaps = -1 Then
			ndtaps = 1
			latdest = latx : londest = lonx
			FormatLatLonText(latdest, londest, gdest)
			namdest = nampos
			wavdest = destinatwav
			loadrgi() : monirgi()
			automapll(latdest, londest)
			autopanll(latdest, londest)
			afternewmap() : caldisdirdes() : drawinstru() : MapPicture.Refresh()
			destion = 1 : instru.Visible = True
			Dim foreimage1 As New Bitmap(_dataPath & "DESTION.BMP")
			DestinationButton.Image = foreimage1
			sayanddisp("the destination is ON", "DESTION.WAV")
			refmorefind = ""
			' File.Delete does not throw when the file is absent, so this step is harmless on a
			' first run.
			File.Delete(_dataPath & "REFMORE.TXT")
			_rgiCount = 0 : rgifile = ""
			readrgifile() : forcemaprefresh()
			drawalldfb()
			' ndtaps is set to 1 above, so the next press goes to the on/off branch until another
			' tap sets it back to -1.
			Exit Sub
		Else

			If destion = 0 Then
				destion = 1 : desti.Visible = True : instru.Visible = True
				Dim foreimage1 As New Bitmap(_dataPath & "DESTION.BMP")
				DestinationButton.Image = foreimage1
				drawinstru() : readrgifile() : forcemaprefresh()
				sayanddisp("the destination is ON", "DESTION.WAV")
			Else
				destion = 0 : instru.Visible = False
				Dim foreimage2 As New Bitmap(_dataPath & "DESTIOFF.BMP")
				DestinationButton.Image = foreimage2
				desti.Visible = False
				drawinstru() : forcemaprefresh()
				sayanddisp("the destination is OFF", "DESTIOFF.WAV")
				' Turning the destination off also drops mapmode 1, so usemapmode centres on GPS
				' again instead of the midpoint to the destination.
				mapmode = 0 : readrgifile() : forcemaprefresh()
			End If
		End If
		findspot.Visible = False
		' This runs only on the on/off path; the tap path has already exited.
		ndtaps = 1
	End Sub

	Private Sub map_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MapPicture.Click

	End Sub

	''' <summary>
	''' Setting xmode to 1 makes usemapmode, butsearch_Click and dobutsearch use the tapped point in
	''' latx/lonx instead of GPS. The marker is reset to 24 px and hidden until domaptap places it
	''' again, which is why domaptap's half-width becomes 12.
	''' </summary>
	Sub usertap()
		On Error Resume Next
		ttap = seconds()
		xmode = 1
		curpos.Width = 24
		curpos.Height = 24
		curpossize = 24
		curpos.Visible = False
	End Sub

	''' <summary>
	''' Taps that land on an overlay control are turned into map coordinates by adding the control's
	''' position and the xpan/ypan offsets, then handled like map taps.
	''' </summary>
	Private Sub curpos_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles curpos.MouseDown
		On Error Resume Next
		Dim qx As Single, qy As Single
		qx = e.X : qy = e.Y : qx = qx + curpos.Left + xpan : qy = qy + curpos.Top + ypan : domaptap(qx, qy)
	End Sub

	Private Sub desti_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles desti.MouseDown
		On Error Resume Next
		Dim qx As Single, qy As Single
		qx = e.X : qy = e.Y : qx = qx + desti.Left + xpan : qy = qy + desti.Top + ypan : domaptap(qx, qy)
	End Sub

	Private Sub car_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CarPicture.MouseDown
		On Error Resume Next
		Dim qx As Single, qy As Single
		qx = e.X : qy = e.Y : qx = qx + CarPicture.Left + xpan : qy = qy + CarPicture.Top + ypan : domaptap(qx, qy)
	End Sub

	''' <summary>
	''' Taps on the map itself go to domaptap with the PictureBox's own coordinates, unchanged.
	''' </summary>
	Private Sub map_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MapPicture.MouseDown
		On Error Resume Next
		domaptap(e.X, e.Y)
	End Sub

	''' <summary>
	''' Shifts only points strictly inside latitude 18–23 and longitude -161 to -154. For example,
	''' (21.3, -157.8) becomes (21.29685, -157.7974); points on the box edges are left as they are.
	''' </summary>
	Sub AdjustForHawaii(ByRef lat As Single, ByRef lon As Single)
		If lon < -154 And lon > -161 Then
			If lat > 18 And lat < 23 Then
				lat = lat - 0.00315 : lon = lon + 0.0026
			End If
		End If
	End Sub

	''' <summary>
	''' The checks run in a fixed order and the first match wins: stop help, stop sound, marked
	''' point with extra info, record logging in dmode 2, and only after those a move of the tap
	''' position.
	''' </summary>
	Sub domaptap(ByVal xx As Single, ByVal yy As Single)
		On Error Resume Next
		Dim i As Integer
		Dim x1 As Single, y1 As Single, dist As Single, hwdg As Single
		Dim fx As Single, fy As Single, tapwhere As String

		' ndtaps is set before the early exits, so even a tap that only stops help or sound arms
		' the Destination button to take latx/lonx.
		ndtaps = -1
		If helpinprogress > 0 Then
			stophelp = 1 : Exit Sub
		End If
		If wawinprogress > 0 Then
			stopwaw = 1 : Exit Sub
		End If
		For i = 1 To 10
			mapll2xdyd(latwhat(i), lonwhat(i), _mapPixelX, _mapPixelY)
			' mapll2xdyd gives the original bitmap's pixels; the tap is in the displayed, stretched ones.
			If _originalBitmapWidth < dwidth Or _originalBitmapHeight < dheight Then _mapPixelX = _mapPixelX * _bitmapWidth / _originalBitmapWidth : _mapPixelY = _mapPixelY * _bitmapHeight / _originalBitmapHeight
			' A hit is any point within 6 px on both axes, so the target is a 13 x 13 px square.
			' Only points with a non-empty morewhat count, and the lowest matching index is used.
			If Math.Abs(xx - _mapPixelX) < 7 And Math.Abs(yy - _mapPixelY) < 7 Then
				If Len(morewhat(i)) > 0 Then
					latfind = latwhat(i) : lonfind = lonwhat(i)
					namfind = namwhat(i) : wavfind = wavwhat(i)
					FormatLatLonText(latfind, lonfind, gfind)
					refmorefind = morewhat(i)
					displayit(namfind)
					' Both lastdmode and lastdmodemore keep the mode in use before dmode 10, so
					' the extra-info screen can go back to it.
					lastdmodemore = dmode : lastdmode = dmode : dmode = 10
					displaymoreinfo() : Exit Sub
				End If
			End If
		Next
		' In dmode 2 a tap logs the GPS position, not the tapped point. A heading of 7 is written
		' as "007", and the quoted time and date mark the record in both NEWTRAP files.
		If dmode = 2 Then

			Dim timetap As String = "" & Chr(34) & "GATSO:" & Format(_ownHeading, "000") & "/" & Now.ToShortTimeString & "/" & Now.ToShortDateString & "" & Chr(34) & ""
			Dim rtxt As String = "" & Str(longps) & "," & Str(latgps) & "," & timetap
			Dim fp As System.IO.StreamWriter
			fp = System.IO.File.AppendText(_dataPath & "NEWTRAP.TXT")
			fp.WriteLine(rtxt)
			fp.Close()
			rtxt = "LSPEED,," & Format(latgps, "00.000000") & " " & Format(longps, "000.000000") & "," & timetap & ","
			fp = System.IO.File.AppendText(_dataPath & "NEWTRAP.GTX")
			fp.WriteLine(rtxt)
			fp.Close()
			' The tap is logged as a percentage of the screen. Str puts a space before positive
			' numbers, so xx - xpan = 120 with dwidth 240, and yy - ypan = 80 with dheight 320,
			' gives "TAP 50 25".
			rtxt = "TAP" & Str(Int(100 * (xx - xpan) / dwidth)) & Str(Int(100 * (yy - ypan) / dheight))
			If recon > 0 Then
				fp = System.IO.File.AppendText(_dataPath & recfile)
				fp.WriteLine(rtxt)
				fp.Close()
			End If
			sayanddisp(rtxt, "ok.wav")
			Exit Sub
		End If
		MapPixelToLatLon(xx, yy, fx, fy)
		FormatLatLonText(fx, fy, tapwhere)
		latx = fx : lonx = fy
		' _lastTapLatitude/_lastTapLongitude hold the previous tap, so a move under 1000 gives a heading. A
		' longer jump sets hdgx to -1.
		lllltorb(_lastTapLatitude, _lastTapLongitude, latx, lonx, dist, hwdg)
		If dist < 1000 Then 'dist is how far the new coord is from the previous one
			hdgx = hwdg
		Else
			hdgx = -1
		End If
		_lastTapLatitude = latx : _lastTapLongitude = lonx
		latpos = latx : lonpos = lonx
		' nampos is given the translated word "destination", so butd_Click has a name for the
		' tapped point if it becomes the destination.
		translate("destination", nampos)
		usertap() : wasfind = 0
		' With mapmode 1 the map is centred halfway between the tapped point and the destination,
		' so both stay in view.
		If mapmode = 1 Then
			x1 = (latx + latdest) / 2
			y1 = (lonx + londest) / 2
			automapll(x1, y1)
			autopanll(x1, y1)
		Else
			automapll(latpos, lonpos)
			autopanll(latpos, lonpos)
		End If
		inbox.Text = tapwhere
		LatLonToPixel(latx, lonx, _mapPixelX, _mapPixelY)
		_curposHalfWidth = curpos.Width / 2
		curpos.Visible = False
		' The marker is centred on the tap pixel; usertap has just set it to 24 px, so it is
		' offset by 12 px.
		curpos.Top = _mapPixelY - _curposHalfWidth : curpos.Left = _mapPixelX - _curposHalfWidth
		drawcurpos() : curpos.Visible = True : curpos.Refresh()
	End Sub

	Private Sub car_Click(ByVal sender As Object, ByVal e As System.EventArgs)

	End Sub

	Private Sub desti_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles desti.Click

	End Sub

	Private Sub rgi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RgiButton.Click
		On Error Resume Next
		RgiButton.Visible = False
		If helpinprogress > 0 Then
			stophelp = 1 : Exit Sub
		End If
	End Sub

	Private Sub screenpic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

	End Sub


	Private Sub butz_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ZoomOutButton.Click
		On Error Resume Next
		buttonfeedback(2)
		zoomout()
	End Sub

	Private Sub butx_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ZoomInButton.Click
		On Error Resume Next
		buttonfeedback(2)
		zoomin1()
	End Sub

	''' <summary>
	''' Pans to the centre chosen by usemapmode; automap1 below does the same for the map choice.
	''' </summary>
	Sub autopan1()
		On Error Resume Next
		Dim x As Single, y As Single
		usemapmode(x, y)
		autopanll(x, y)
	End Sub

	''' <summary>
	''' Chooses the map centre. mapmode 0 uses GPS, 1 the midpoint between the destination and GPS
	''' (or the tapped point when xmode &gt; 0), 2 the destination and 3 the last find. When xmode
	''' &gt; 0 the tapped point replaces every mode except 1. For any other mapmode with xmode 0,
	''' nothing is assigned, so callers passing fresh locals get 0, 0.
	''' </summary>
	Sub usemapmode(ByRef lat As Single, ByRef lon As Single)
		On Error Resume Next
		If mapmode = 0 Then
			lat = latgps : lon = longps
		End If
		If mapmode = 1 Then
			lat = (latgps + latdest) / 2 : lon = (longps + londest) / 2
			If xmode > 0 Then lat = (latx + latdest) / 2 : lon = (lonx + londest) / 2
		End If
		If mapmode = 2 Then lat = latdest : lon = londest
		If mapmode = 3 Then lat = latfind : lon = lonfind
		If xmode > 0 And mapmode <> 1 Then lat = latx : lon = lonx
	End Sub


	Sub automap1()
		On Error Resume Next
		Dim x As Single, y As Single
		usemapmode(x, y)
		automapll(x, y)
	End Sub

	''' <summary>
	''' A search starts over only when its origin has moved more than 0.3 from the last anchor;
	''' putinmenu runs and nfound goes back to 0. Otherwise nfound is kept, so dogotfind announces
	''' the next nearest result instead of the nearest.
	''' </summary>
	Private Sub butsearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butsearch.Click
		On Error Resume Next
		Dim latq As Single, lonq As Single
		Dim dhy As Single, disth As Single
		buttonfeedback(7)
		If xmode = 0 Then latq = latgpsp : lonq = longpsp Else latq = latx : lonq = lonx
		lllltorb(_searchAnchorLatitude, _searchAnchorLongitude, latq, lonq, disth, dhy)
		If disth > 0.3 Then
			_searchAnchorLatitude = latq : _searchAnchorLongitude = lonq
			putinmenu()
			nfound = 0
		End If
		dobutsearch(searchtxt)
	End Sub

	''' <summary>
	''' onspeak is forced to 1 so the search is always announced, and it is put back on both exits.
	''' </summary>
	Sub dobutsearch(ByVal txtin As String)

		Dim myWav As String, gx As String, namd As String, refm As String, gd As String
		Dim latd As Single, lond As Single, ndests As Single, ddist As Single
		On Error Resume Next
		Dim oldonspeak As Object = onspeak : onspeak = 1 : usesoundq = 0
		sayanddisp("Searching  for " & catnamsel & " ...", "OK.WAV")
		searching = 1

		dobusy(System.Drawing.Color.Cyan, "S") : findspot.Visible = False : findspot.Refresh()
		Do
			If xmode > 0 Then ttap = seconds()
			If xmode > 0 Then
				dosearch(txtin, latx, lonx, selfile, latd, lond, namd, gx, myWav, ndests, ddist, refm)
			Else
				dosearch(txtin, latgps, longps, selfile, latd, lond, namd, gx, myWav, ndests, ddist, refm)
			End If
			If xmode > 0 Then ttap = seconds()
			' A "NULL" result while nfound > 0 resets nfound and searches again. _nullSearchCount
			' persists between calls: the first and second NULL in a row retry, the third ends the
			' loop and resets the count. When nfound is 0 the loop ends at once and the count
			' stays as it is.
			If nfound > 0 Then
				If namd = "NULL" Then
					_nullSearchCount = _nullSearchCount + 1
					If _nullSearchCount < 3 Then
						nfound = 0
					Else
						_nullSearchCount = 0 : Exit Do
					End If
				Else
					_nullSearchCount = 0 : Exit Do
				End If
			Else
				Exit Do
			End If
		Loop
		usesoundq = 0
		' A "NULL" name at this point means no result, so the find is never shown and wavdest goes
		' back to its default sound.
		If namd = "NULL" Then
			sayanddisp("I can't find " + catnamsel, "icantfin.wav")
			wavdest = destinatwav : searching = 0 : onspeak = oldonspeak
			Exit Sub
		End If
		dobusy(System.Drawing.Color.Cyan, "S") : FormatLatLonText(latd, lond, gd)
		inbox.Text = gd
		dogotfind(latd, lond, namd, myWav, gd, refm, nfound)
		onspeak = oldonspeak

	End Sub

	''' <summary>
	''' Puts the found place in as the destination for now, after saving the old destination name,
	''' sound, on/off state and coordinates. It redraws the map and directions, announces the
	''' result, and asks yes/no; an answer of 0 restores everything saved. mapmode is forced to 1 so
	''' the view frames the result and the current position, and it is restored at the end.
	''' </summary>
	Sub dogotfind(ByVal lat As Single, ByVal lon As Single, ByVal nam As String, ByVal wav As String, ByVal g As String, ByVal refmore As String, ByVal nfound As Integer)
		On Error Resume Next
		Dim oldonspeak As Integer = onspeak
		Dim gx As String
		Dim latd As Single, lond As Single

		moreinfobgd.Visible = False : moreinfo.Visible = False
		searching = 1
		latfind = lat : lonfind = lon : namfind = nam
		wavfind = wav : gfind = g : refmorefind = refmore
		Dim oldver As Integer = mapmode
		mapmode = 1
		displayit(namfind)
		' The old destination's coordinates and text are copied before they are overwritten, so a
		' "no" answer can restore them.
		latd = latdest : lond = londest : gx = gdest

		Dim oldwavdest As String = wavdest, oldnam As String = namdest, oldondest As Integer = destion
		destion = 1
		namdest = nam
		latdest = latfind : londest = lonfind
		FormatLatLonText(latdest, londest, gdest)
		wavdest = wavfind
		destion = 1
		readrgifile() : loadrgi() : monirgi()
		automap1()
		autopan1()
		forcemaprefresh()
		caldisdirdes()
		drawinstru()
		usesoundq = 0
		onspeak = 1
		endphrase()
		clrshowsay()
		displayit(namfind)

		' nfound 1 is announced with the nearest-result phrase and the chosen category sound; any
		' higher count uses the next-nearest phrase.
		If nfound = 1 Then
			sound("theneare.wav")
			sound(selwave)
			sound("is.wav")
		End If
		If nfound > 1 Then
			sound("nextnear.wav")
		End If
		endphrase() : clrshowsay()
		caldisdirdes()
		usesoundq = 0
		' talktod is set to 1 only for saydirdes and then put back, so the user's option is left
		' as it was.
		Dim tt As Integer = talktod : talktod = 1
		saydirdes()
		endphrase() : talktod = tt
		gotmoreinfo = 0
		Dim rtx2 As String, rt2 As String
		rtx2 = "shall I make this the new destination ?"
		translate(rtx2, rt2)
		_yesNoText = rt2
		clrshowsay()
		sayanddisp(rt2, "NEWDESTI.WAV")
		endphrase()
		askyesno()

		' An answer of 0 undoes the temporary destination with the values saved above.
		If _yesNoAnswer = 0 Then
			latdest = latd : londest = lond : gdest = gx
			wavdest = oldwavdest : destion = oldondest : namdest = oldnam
		End If

		If destion = 0 Then
			instru.Visible = False
		Else
			caldisdirdes() : drawinstru() : instru.Visible = True : MapPicture.Refresh()
			Dim foreimage1 As New Bitmap(_dataPath & "DESTION.BMP")
			DestinationButton.Image = foreimage1
		End If
		readrgifile()
		findspot.Visible = True
		drawfindspot()
		onspeak = oldonspeak
		searching = 0
		timer1off = 0
		wasfind = 1
		' ndtaps 0 makes the next Destination button press switch on or off instead of taking an
		' old tap.
		ndtaps = 0
		' When the find has an extra-info root, that screen opens in dmode 10; otherwise a
		' leftover dmode 10 goes back to mode 1.
		If Len(refmorefind) > 0 Then
			lastdmodemore = dmode : lastdmode = dmode : dmode = 10
			displaymoreinfo()
		Else
			If dmode = 10 Then dmode = 1 : showorhide()
		End If
		mapmode = oldver : searching = 0

	End Sub

	''' <summary>
	''' Holds the root shown last, so asking again for the same root can be told apart from a first
	''' request.
	''' </summary>
	Dim _lastMoreInfoRoot As Object 'carries the file root over between calls rather than using nfound
	Sub displaymoreinfo()

		'Displays the more info picture - refmorefind holds the file root that must be displayed.
		'it could be Root# (and it plays a few wavs - Root1,2,3..) or Root
		'If the same root is asked for again, Root1,2,3.. are played with more pictures
		Dim k As Integer, tnam As String, png0c As Integer, myWav As String
		On Error Resume Next

		Dim nam As String = refmorefind
		gotmoreinfo = 0 : doingmore = 1 : png0c = 0
		' On the first request for a "Root#" root, png0c is 1 and doingmore is 0: the loop checks
		' only Root1, plays nothing inside the loop, and plays BMORE.WAV at the end if anything
		' was found. Asking again for the same root leaves png0c at 0, so Root1 to Root9 and then
		' Root0 are shown in turn with their sounds.
		If nam <> _lastMoreInfoRoot Then  'if same file try next k value
			_lastMoreInfoRoot = nam
			If Mid(nam, Len(nam), 1) = "#" Then png0c = 1 : doingmore = 0
		End If

		Dim png As Integer = 0
		If Mid(nam, Len(nam), 1) = "#" Then
			png = 1 : k = 1
			nam = Mid(nam, 1, Len(nam) - 1) & "1"
		End If
		Do
			If File.Exists(_dataPath & nam & ".WAV") Then gotmoreinfo = 1
			tnam = ""
			' The checks overwrite each other, so when several picture files share a name, JPG
			' wins over GIF and GIF over BMP.
			If File.Exists(_dataPath & nam & ".BMP") Then tnam = nam & ".BMP"
			If File.Exists(_dataPath & nam & ".GIF") Then tnam = nam & ".GIF"
			If File.Exists(_dataPath & nam & ".JPG") Then tnam = nam & ".JPG"
			' A root with a WAV but no picture still gets the generic MOREINFO picture.
			If gotmoreinfo > 0 And Len(tnam) = 0 Then If File.Exists(_dataPath & "MOREINFO.BMP") Then tnam = "MOREINFO.BMP"
			If Len(tnam) > 0 Then
				gotmoreinfo = 1
				Dim pica As New Bitmap(_dataPath & tnam)
				moreinfo.Top = 0 : moreinfo.Left = 0

				' Fits the picture, keeping its shape, into dwidth x (dheight - trace.Height).
				' Example: a 240 x 320 screen with a 20 px trace gives a 240 x 300 area with ratio
				' 0.8; a 400 x 300 picture (1.333) becomes 240 x 180 with top (300 - 180) / 2 =
				' 60.
				Dim dd As Single = pica.Width : Dim dc As Single = pica.Height : Dim hw As Single = dd / dc
				Dim dbhx As Single = dheight - trace.Height : Dim dbhy As Single = dwidth / dbhx
				If hw > dbhy Then
					dd = dwidth
					dc = dd / hw
					moreinfo.Top = (dbhx - dc) / 2
				Else
					dc = dbhx : dd = dc * hw : moreinfo.Left = (dwidth - dd) / 2
				End If
				Dim dhw As Single = hw / dbhy
				' When the shapes differ by less than 10%, the picture is stretched to fill the
				' whole area. A 200 x 240 picture (0.833, dhw 1.04) fills the 240 x 300 area
				' exactly.
				If dhw > 0.9 And dhw < 1.1 Then dc = dbhx : dd = dwidth : moreinfo.Top = 0 : moreinfo.Left = 0
				moreinfobgd.Top = 0 : moreinfobgd.Left = 0 : moreinfobgd.Width = dwidth : moreinfobgd.Height = dbhx
				moreinfobgd.BackColor = System.Drawing.Color.White : moreinfo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
				moreinfo.Width = dd : moreinfo.Height = dc
				moreinfo.Image = pica
				moreinfo.Visible = True : moreinfobgd.Visible = True
				moreinfo.Refresh()
				showorhide()
				traceit(namfind)
				' The trace bar sits below the picture area, at the bottom of the screen.
				trace.Top = dheight - trace.Height
			End If
			If File.Exists(_dataPath & nam & ".MOR") Then gotmoreinfo = 1
			If Mid(nam, Len(nam), 1) = "#" Then
				myWav = Mid(nam, 1, Len(nam) - 1) & ".WAV"
			Else
				myWav = nam & ".WAV"
			End If
			If gotmoreinfo > 0 Then
				' For a single root with a picture, BMORE.WAV is played when the root's own WAV
				' exists; with no picture, the root's WAV itself is played.
				If png = 0 Then
					If Len(tnam) > 0 Then
						If File.Exists(_dataPath & myWav) Then playwav("BMORE.WAV")
					Else
						If File.Exists(_dataPath & myWav) Then playwav(myWav)
					End If
				Else
					Application.DoEvents() 'added 27nov09 to allow for big file loop search result to be seen quicker
					' Sounds in the numbered sequence play only on a repeat request; k is never 0
					' in this branch, so each existing RootN.WAV is played directly.
					If doingmore > 0 Then
						If Len(tnam) > 0 And k = 0 Then
							If File.Exists(_dataPath & myWav) Then playwav("BMORE.WAV")
						Else
							If File.Exists(_dataPath & myWav) Then playwav(myWav)
						End If
					End If
				End If
			End If
			' k runs 1 to 9 and then wraps to 0 with png cleared, so Root0 gets one last pass that
			' uses the single-root sound rules and then ends the loop.
			If png > 0 And png0c = 0 Then
				k = k + 1
				If k > 9 Then k = 0 : png = 0
				nam = Mid(nam, 1, Len(nam) - 1) & Trim(Str(k))
			Else
				Exit Do
			End If
		Loop
		doingmore = 0
		' After a first "Root#" request, BMORE.WAV signals that more is available when the same
		' root is asked for again.
		If gotmoreinfo > 0 Then
			If png0c > 0 Then
				png0c = 0 : playwav("BMORE.WAV")
			End If
		End If
	End Sub


End Class
