' Draws map symbols and rotated labels onto the form's bitmap mapbit, and supplies small helpers
' for degree-cell file names, colour codes and time of day. DrawLandmark and textrot each open
' their own Graphics on mapbit; doline draws through the form's mapg instead. textrot also uses
' tmpbit as a scratch image: text is drawn there unrotated and then copied pixel by pixel onto
' mapbit. vvecnames builds one file name per whole-degree cell of the map area through
' LatLonToFileName. Font sizes are divided by _vgaFactor throughout.
Option Strict Off
Option Explicit On
Partial Public Class GpsForm
	Inherits System.Windows.Forms.Form
	
    'main common variables
    'map
	'draw local map common variables

    Sub DrawLandmark(ByVal xd1 As Single, ByVal yd1 As Single, ByVal lmcat As String, ByVal size As Integer, ByVal col As System.Drawing.Color, ByVal nam As String)
        'local mark symbols

        Dim gr As System.Drawing.Graphics

        ' Picks a symbol by exact match of lmcat against a fixed set of codes. Each branch draws
        ' and then exits, and any unmatched code falls through to the plain bar at the end. Most
        ' symbols are drawn twice: a wider black pass, then a narrower coloured pass on top, which
        ' leaves a black outline. Errors are ignored, so a failed draw leaves a partial symbol
        ' instead of raising.
        On Error Resume Next
        gr = System.Drawing.Graphics.FromImage(mapbit)

        ' Two passes. Pass 0 is black with width size*0.3+1, and pass 1 is red with width
        ' size*0.3; the ring radius is the width minus 3. For size 20 this gives black width 7 at
        ' radius 4, then red width 6 at radius 3.
        If lmcat = "D52" Then
            Dim col1 As System.Drawing.Color
            col1 = System.Drawing.Color.Black
            Dim i As Integer
            For i = 0 To 1
                Dim i2 As Integer = size * 0.3 + (1 - i)
                Dim mypen As New System.Drawing.Pen(col1, i2)
                Dim i3 As Single = i2 - 3
                gr.DrawEllipse(mypen, xd1 - i3, yd1 - i3, i3 * 2, i3 * 2)
                col1 = System.Drawing.Color.Red
            Next
            Dim myFont As New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            Dim s As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            ' Labels appear only when size exceeds 12, half a size to the right of the point and 8
            ' pixels above it; every labelled branch below uses the same rule.
            If size > 12 Then gr.DrawString("train", myFont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub

        End If

        ' Same two-pass ring as D52, with a light green inner pass and a different label.
        If lmcat = "D53" Then
            Dim col1 As System.Drawing.Color
            col1 = System.Drawing.Color.Black
            Dim i As Integer
            For i = 0 To 1
                Dim i2 As Integer = size * 0.3 + (1 - i)
                Dim myPen As New System.Drawing.Pen(col1, i2)
                Dim i3 As Single = i2 - 3
                gr.DrawEllipse(myPen, xd1 - i3, yd1 - i3, i3 * 2, i3 * 2)
                col1 = System.Drawing.Color.LightGreen
            Next
            Dim myFont As New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            Dim s As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("bus", myFont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        'golf course
        If lmcat = "D81" Then
            Dim i2 As Single
            Dim i3 As Single
            Dim mypen2 As New System.Drawing.Pen(System.Drawing.Color.Black, Int(size / 2.0#) + 1)
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            ' Flattened light green ellipse centred on the point, 2*(size*0.3+1) wide and half as
            ' tall; size 20 gives a pen of 8 and a box of 14 by 7.
            i2 = size * 0.3 + 2
            Dim mypen = New System.Drawing.Pen(System.Drawing.Color.LightGreen, i2)
            i3 = i2 - 1
            gr.DrawEllipse(mypen, xd1 - i3, yd1 - (i3 / 2), i3 * 2, i3)

            ' Black flag: a pole from size+1 above the point to 1 below it, plus three strokes
            ' meeting at the top to form a pennant to the right. The same lines are then redrawn
            ' in light green with thinner pens, so the black shows as an outline.
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.Black, 3)
            gr.DrawLine(mypen2, xd1, yd1 - size - 1, xd1, yd1 + 1)
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.Black, 4)
            gr.DrawLine(mypen2, xd1, yd1 - size, xd1 + (size / 3.0!), yd1 - size)
            gr.DrawLine(mypen2, xd1, yd1 - size + 2, xd1 + (size / 3.0!) + 2, yd1 - size)
            gr.DrawLine(mypen2, xd1, yd1 - size + 4, xd1 + (size / 3.0!), yd1 - size)

            mypen2 = New System.Drawing.Pen(System.Drawing.Color.LightGreen, 1)
            gr.DrawLine(mypen2, xd1, yd1 - size, xd1, yd1)
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.LightGreen, 2)
            gr.DrawLine(mypen2, xd1, yd1 - size, xd1 + (size / 3.0!), yd1 - size)
            gr.DrawLine(mypen2, xd1, yd1 - size + 2, xd1 + (size / 3.0!) + 1, yd1 - size)
            gr.DrawLine(mypen2, xd1, yd1 - size + 4, xd1 + (size / 3.0!), yd1 - size)
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("golf", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D43" Then
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            ' A black bar Int(size/2)+2 thick and size/2+2 long, then a white bar 2 thinner and 2
            ' shorter. For size 20 the black spans x-6 to x+6 at width 12 and the white spans x-5
            ' to x+5 at width 10, giving a white square with a 1-pixel border.
            Dim mypen2 As New System.Drawing.Pen(System.Drawing.Color.Black, Int(size / 2) + 2)
            gr.DrawLine(mypen2, xd1 - (size / 4.0!) - 1, yd1, xd1 + (size / 4.0!) + 1, yd1)
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.White, Int(size / 2))
            gr.DrawLine(mypen2, xd1 - (size / 4.0!), yd1, xd1 + (size / 4.0!), yd1)
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("school", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D82" Then
            Dim i As Integer, i2 As Integer, i3 As Integer

            Dim i4 As Integer
            Dim col1 As System.Drawing.Color
            col1 = System.Drawing.Color.Black
            ' The outer loop makes a black pass at width 4, then a white pass at width 2, and
            ' black strokes extend 1 pixel further at both ends. The inner loop draws three
            ' crosses at x offsets -size/3, 0 and +size/3. Each cross is 3/4 size tall with an arm
            ' size/2 wide at half its height. The middle cross is raised by size/6, rounded
            ' because i4 is Integer.
            For i2 = 0 To 1
                For i3 = -1 To 1
                    i = 2 + (1 - i2) * 2
                    Dim mypen As New System.Drawing.Pen(col1, i)
                    If i3 = 0 Then i4 = yd1 - (size / 6.0#) Else i4 = yd1
                    gr.DrawLine(mypen, xd1 + i3 * size / 3.0!, i4 + (1 - i2), xd1 + i3 * size / 3.0!, i4 - size * 3 / 4.0! - (1 - i2))
                    gr.DrawLine(mypen, xd1 + i3 * size / 3.0! - size / 4.0! - (1 - i2), i4 - size / 2.0!, xd1 + i3 * size / 3.0! + size / 4.0! + (1 - i2), i4 - size / 2.0!)
                Next
                col1 = System.Drawing.Color.White
            Next
            Dim myFont As New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            Dim s As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("cem.", myFont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        'forest
        If lmcat = "D85" Then
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            ' Green bar with a black outline, built the same way as D43 but with the black pen
            ' only 1 pixel wider.
            Dim mypen2 As New System.Drawing.Pen(System.Drawing.Color.Black, Int(size / 2) + 1)
            gr.DrawLine(mypen2, xd1 - (size / 4.0!) - 1, yd1, xd1 + (size / 4.0!) + 1, yd1)
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.Green, Int(size / 2))
            gr.DrawLine(mypen2, xd1 - size / 4.0!, yd1, xd1 + (size / 4.0!), yd1)
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("park/forest", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D70" Then
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            ' Vertical mast size tall, with a base crossbar size/4 wide, drawn black at width 5
            ' and then white at width 3.
            Dim mypen As New System.Drawing.Pen(System.Drawing.Color.Black, 5)
            gr.DrawLine(mypen, xd1, yd1 - size - 1, xd1, yd1 + 1)
            gr.DrawLine(mypen, xd1 - (size / 8.0!) - 1, yd1, xd1 + (size / 8.0!) + 1, yd1)
            mypen = New System.Drawing.Pen(System.Drawing.Color.White, 3)
            gr.DrawLine(mypen, xd1, yd1 - size, xd1, yd1)
            gr.DrawLine(mypen, xd1 - (size / 8.0!), yd1, xd1 + (size / 8.0!), yd1)
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("tower", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D31" Then
            Dim i As Integer

            ' A black bar, then a white bar, form a box, and a red H goes on top. For size 20 the
            ' black pen is 18 wide over x-9 to x+9 and the white pen is 14 wide over x-7 to x+7.
            ' i2 is 5, so the H is 5 wide and 10 tall.
            i = size * 0.7 + 4
            Dim i2 As Integer
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            Dim mypen As New System.Drawing.Pen(System.Drawing.Color.Black, i)
            gr.DrawLine(mypen, xd1 - (size * 0.35!) - 2, yd1, xd1 + (size * 0.35!) + 2, yd1)
            i = size * 0.7
            mypen = New System.Drawing.Pen(System.Drawing.Color.White, i)
            gr.DrawLine(mypen, xd1 - size * 0.35!, yd1, xd1 + (size * 0.35!), yd1)
            i = 2
            i2 = size / 4.0#
            mypen = New System.Drawing.Pen(System.Drawing.Color.Red, i)
            gr.DrawLine(mypen, xd1 - (i2 / 2.0!), yd1, xd1 + (i2 / 2.0!), yd1)
            gr.DrawLine(mypen, xd1 - (i2 / 2.0!), yd1 - (i2), xd1 - (i2 / 2.0!), yd1 + (i2))
            gr.DrawLine(mypen, xd1 + (i2 / 2.0!), yd1 - (i2), xd1 + (i2 / 2.0!), yd1 + (i2))
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("hospital", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D51" Then
            Dim myfont As System.Drawing.Font
            Dim s As System.Drawing.SolidBrush

            ' Five strokes start at the point. One goes up 0.7 size, two short legs go down a
            ' quarter size to either side, and two diagonals run from half a size above down to
            ' half a size to each side. They are drawn black at Int(size/8)+2, then cyan 2 pixels
            ' thinner along the same lines.
            Dim mypen2 As New System.Drawing.Pen(System.Drawing.Color.Black, Int(size / 8) + 2)
            gr.DrawLine(mypen2, xd1, yd1, xd1, yd1 - (size * 0.7!))
            gr.DrawLine(mypen2, xd1, yd1, xd1 - size / 4.0!, yd1 + (size / 4.0!))
            gr.DrawLine(mypen2, xd1, yd1, xd1 + (size / 4.0!), yd1 + (size / 4.0!))
            gr.DrawLine(mypen2, xd1, yd1 - size / 2.0!, xd1 - (size / 2.0!), yd1)
            gr.DrawLine(mypen2, xd1, yd1 - size / 2.0!, xd1 + (size / 2.0!), yd1)
            mypen2 = New System.Drawing.Pen(System.Drawing.Color.Cyan, Int(size / 8.0#))
            gr.DrawLine(mypen2, xd1, yd1, xd1, yd1 - (size * 0.7!))
            gr.DrawLine(mypen2, xd1, yd1, xd1 - (size / 4.0!), yd1 + (size / 4.0!))
            gr.DrawLine(mypen2, xd1, yd1, xd1 + (size / 4.0!), yd1 + (size / 4.0!))
            gr.DrawLine(mypen2, xd1, yd1 - size / 2.0!, xd1 - (size / 2.0!), yd1)
            gr.DrawLine(mypen2, xd1, yd1 - size / 2.0!, xd1 + (size / 2.0!), yd1)
            myfont = New System.Drawing.Font("Arial", 9 / _vgaFactor, System.Drawing.FontStyle.Bold)
            s = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
            If size > 12 Then gr.DrawString("airfield", myfont, s, xd1 + (size * 0.5), yd1 - 8)
            Exit Sub
        End If

        If lmcat = "D44" Then
            Dim i As Integer, i2 As Integer, i3 As Single
            Dim col1 As System.Drawing.Color
            col1 = System.Drawing.Color.Black
            For i = 0 To 1
                i2 = 2 + ((1 - i) * 2)
                Dim mypen As New System.Drawing.Pen(col1, i2)
                gr.DrawLine(mypen, xd1, yd1 + (1 - i), xd1, yd1 - (size * 3 / 2.0!) - (1 - i))
                gr.DrawLine(mypen, xd1 - (size / 2.0!) - (1 - i), yd1 - size, xd1 + (size / 2.0!) + (1 - i), yd1 - size)
                i2 = size * 0.3 + (1 - i)
                mypen = New System.Drawing.Pen(col1, i2)
                i3 = i2 - 1
                gr.DrawEllipse(mypen, xd1 - i3, yd1 - i3, i3 * 2, i3 * 2)
                gr.DrawEllipse(mypen, xd1 - 2, yd1 - 2, 4, 4)
                col1 = System.Drawing.Color.White
            Next
            Exit Sub
        End If

        ' Fallback for unknown codes: a horizontal bar size/2 long, black at Int(size/4)+1, then
        ' light green 1 pixel thinner.
        Dim mypen3 As New System.Drawing.Pen(System.Drawing.Color.Black, Int(size / 4.0#) + 1)
        gr.DrawLine(mypen3, xd1 - (size / 4.0!) - 1, yd1, xd1 + (size / 4.0!) + 1, yd1)
        mypen3 = New System.Drawing.Pen(System.Drawing.Color.LightGreen, Int(size / 4.0#))
        gr.DrawLine(mypen3, xd1 - (size / 4.0!), yd1, xd1 + (size / 4.0!), yd1)
    End Sub

    ''' <summary>
    ''' Draws through mapg rather than a Graphics opened on mapbit. shapecodeval does not affect the
    ''' drawing, and errors are discarded.
    ''' </summary>
    Sub doline(ByVal pen As System.Drawing.Pen, ByVal xd1 As Single, ByVal yd1 As Single, ByVal xd2 As Single, ByVal yd2 As Single, ByVal shapecodeval As Integer)
        'draw line on screen
        On Error Resume Next
        mapg.DrawLine(pen, xd1, yd1, xd2, yd2)
    End Sub

    ''' <summary>
    ''' Renders text unrotated into tmpbit, then copies each pixel that differs from the background
    ''' colour onto mapbit, rotated about (xd, yd). The background colour is sampled from mapbit at
    ''' the centre point and painted under the text in tmpbit, so only glyph pixels differ from it.
    ''' </summary>
    Sub textrot(ByVal xd As Single, ByVal yd As Single, ByVal a As Single, ByVal size As Single, ByVal colour As Integer, ByVal t As String)
        'draw rotated text centred at x,y
        'a = angle to rotate text counterclockwise, in degrees
        Dim col As Color
        Dim x1 As Single
        Dim sina As Single
        Dim cosa As Single
        Dim ix As Integer
        Dim ixmax As Integer
        Dim i As Integer
        Dim iy As Integer
        Dim pix As Color
        Dim xx As Single
        Dim yy As Single
        Dim yadd As Single
        Dim ylen As Single

        Dim gr1 As Graphics = System.Drawing.Graphics.FromImage(mapbit)
        Dim gr As Graphics = System.Drawing.Graphics.FromImage(tmpbit)

        Dim myfont As Font
        myfont = New Font("Arial", size / _vgaFactor, FontStyle.Bold)
        Dim s As SolidBrush = New SolidBrush(Color.Black)

        'write rotated text
        yadd = size * 0.5 + 5

        ' yadd is half the scanned height and ylen half the scanned width, estimated as yadd per
        ' character times half the text length. For size 10 and "ABC", yadd is 10 and ylen is 15,
        ' so rows 1 to 19 and columns 0 to 29 are scanned.
        ylen = (yadd) * Len(t) * 0.5
        sina = (System.Math.Sin(a * 3.14159 / 180))
        cosa = (System.Math.Cos(a * 3.14159 / 180))

        'get background colour for bitmap of pixel being rotated
        col = mapbit.GetPixel(xd, yd)

        'set background as same colour
        Dim mypen As Pen = New Pen(col, 20)
        ' A 20-pixel pen centred on y=10 fills rows 0 to 20 of tmpbit, from x 0 to 2*ylen, with
        ' the sampled colour. This erases any earlier text in that band.
        gr.DrawLine(mypen, 0, 10, ylen * 2, 10)

        'write rotated text in bigger bitmap
        gr.DrawString(t, myfont, s, 0, 0)
        iy = yadd * 2 - 1
        ixmax = ylen * 2 - 1
        For i = 1 To iy
            yy = i - yadd
            ' Offsets from the centre, x1 across and yy down, map to x = xd + x1*cosa + yy*sina
            ' and y = yd + yy*cosa - x1*sina. With y pointing down, a positive angle turns the
            ' text counterclockwise. At a=90, a pixel to the right of the centre lands above it.
            xx = (yy * sina) + xd
            yy = (yy * cosa) + yd
            For ix = 0 To ixmax
                pix = tmpbit.GetPixel(ix, i)
                x1 = ix - ylen

                'set pixel if not original colour
                If pix <> col Then
                    ' SetPixel takes whole coordinates, so rotated positions are rounded. At
                    ' angles other than right angles, some target pixels may be hit twice and
                    ' others missed. GetPixel and SetPixel throw outside the bitmap, and this
                    ' routine has no error handler.
                    mapbit.SetPixel(x1 * cosa + xx, yy - x1 * sina, pix)
                End If
            Next
        Next
        gr1.Dispose() : gr.Dispose() : myfont.Dispose() : s.Dispose() : mypen.Dispose()
        Exit Sub

    End Sub

    Sub vvecnames(ByVal namestyle As String)
        'vector text names

        'display names from list at start of session
        On Error GoTo L0
        Dim dislev As Integer, basey As Single
        Dim nam As String
        Dim lat11 As Single
        Dim lon11 As Single

        ' Characters 2-3 give dislev and characters 4-5 give basey in tenths, so "N0512" yields
        ' dislev 5 and basey 1.2. Val returns 0 for non-numeric text.
        basey = Val(Mid(namestyle, 4, 2)) / 10.0#
        dislev = Val(Mid(namestyle, 2, 2))

        ' Visits each whole-degree cell. Fix truncates toward zero, and a start above the end
        ' gives no iterations. Any error jumps to L0 and ends the routine.
        For lat11 = Fix(maplat1) To Fix(maplat2)
            For lon11 = Fix(maplon1) To Fix(maplon2)


                ' The name comes from the cell corner plus "V.VEC", and its existence is checked
                ' under _dataPath.
                LatLonToFileName(lat11, lon11, nam)
                nam = nam & "V.VEC"

                System.IO.File.Exists(_dataPath & nam)
            Next
        Next

L0: End Sub


    ' Builds a two-digit latitude, a hemisphere letter, a three-digit longitude and a letter,
    ' returned through the ByRef f. For example, 51.5 and -0.2 give "51N000W". Zero gives S or W,
    ' because the test is strictly greater than zero.
    Sub LatLonToFileName(ByVal lat As Single, ByVal lon As Single, ByRef f As String)
        'convert lat,lon to file name
        On Error Resume Next
        Dim ns As String
        Dim ew As String

        If lat > 0 Then ns = "N" Else ns = "S"
        If lon > 0 Then ew = "E" Else ew = "W"
        f = Format(Math.Abs(Fix(lat)), "00") & ns & Format(Math.Abs(Fix(lon)), "000") & ew
    End Sub

    ''' <summary>
    ''' Maps codes 0, 1, 8, 12 and 14 to colours. Any other code leaves the result at the default
    ''' Color value, Color.Empty. The tests are separate Ifs, but at most one can match.
    ''' </summary>
    Function vcolor(ByVal i As Integer) As System.Drawing.Color

        If i = 0 Then vcolor = Color.Black

        If i = 1 Then vcolor = Color.DarkBlue
        If i = 12 Then vcolor = Color.Red
        If i = 14 Then vcolor = Color.Yellow
        If i = 8 Then vcolor = Color.DarkGray
    End Function

    Function seconds() As Single
        ' Local time of day from 0 to 86399, so 13:05:09 gives 47109; the count restarts at
        ' midnight. The three fields come from one reading of the clock.
        Dim n As Date = DateAndTime.Now
        ' A Single holds whole numbers up to 16777216 exactly, so the largest result, 86399, is
        ' returned without rounding.
        seconds = DateAndTime.Hour(n) * 3600 + DateAndTime.Minute(n) * 60 + DateAndTime.Second(n)
    End Function

End Class
