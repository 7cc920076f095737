Partial Public Class GpsForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer "

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.bmenu = New System.Windows.Forms.PictureBox
        Me.saytxt = New System.Windows.Forms.Label
        Me.desti = New System.Windows.Forms.PictureBox
        Me.RgiButton = New System.Windows.Forms.PictureBox
        Me.trace = New System.Windows.Forms.Label
        Me.ZoomOutButton = New System.Windows.Forms.PictureBox
        Me.ZoomInButton = New System.Windows.Forms.PictureBox
        Me.TalkMenuButton = New System.Windows.Forms.PictureBox
        Me.DestinationButton = New System.Windows.Forms.PictureBox
        Me.butsearch = New System.Windows.Forms.PictureBox
        Me.butcat = New System.Windows.Forms.PictureBox
        Me.MapPicture = New System.Windows.Forms.PictureBox
        Me.dtropt = New System.Windows.Forms.CheckBox
        Me.comm1 = New System.IO.Ports.SerialPort(Me.components)
        Me.dialbut = New System.Windows.Forms.Button
        Me.dialbut2 = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.bbusy = New System.Windows.Forms.Button
        Me.dsize = New System.Windows.Forms.Label
        Me.comrate = New System.Windows.Forms.TextBox
        Me.recftxt = New System.Windows.Forms.TextBox
        Me.compars = New System.Windows.Forms.TextBox
        Me.sendcmd = New System.Windows.Forms.Button
        Me.sendtxt = New System.Windows.Forms.TextBox
        Me.inbox = New System.Windows.Forms.TextBox
        Me.poscmd = New System.Windows.Forms.Button
        Me.LatLonButton = New System.Windows.Forms.Button
        Me.MinimizeBoxButton = New System.Windows.Forms.Button
        Me.comcmd = New System.Windows.Forms.Button
        Me.hangupbut = New System.Windows.Forms.Button
        Me.Timer2 = New System.Windows.Forms.Timer
        Me.compars2 = New System.Windows.Forms.TextBox
        Me.comcmd2 = New System.Windows.Forms.Button
        Me.comm2 = New System.IO.Ports.SerialPort(Me.components)
        Me.CarPicture = New System.Windows.Forms.PictureBox
        Me.instru = New System.Windows.Forms.PictureBox
        Me.butmaint = New System.Windows.Forms.PictureBox
        Me.butunits = New System.Windows.Forms.PictureBox
        Me.butdials = New System.Windows.Forms.PictureBox
        Me.butlang = New System.Windows.Forms.PictureBox
        Me.buthome = New System.Windows.Forms.PictureBox
        Me.brecordi = New System.Windows.Forms.PictureBox
        Me.PlatformButton = New System.Windows.Forms.Button
        Me.CopyrightBox = New System.Windows.Forms.PictureBox
        Me.gps2myplacesnam = New System.Windows.Forms.TextBox
        Me.LogoPicture = New System.Windows.Forms.PictureBox
        Me.helpptr = New System.Windows.Forms.Button
        Me.lastkey = New System.Windows.Forms.Label
        Me.regtext = New System.Windows.Forms.TextBox
        Me.keycodet = New System.Windows.Forms.TextBox
        Me.RegisterButton = New System.Windows.Forms.Button
        Me.bhomeg = New System.Windows.Forms.PictureBox
        Me.bhomed = New System.Windows.Forms.PictureBox
        Me.butmypg = New System.Windows.Forms.PictureBox
        Me.butmypd = New System.Windows.Forms.PictureBox
        Me.snoopy = New System.Windows.Forms.PictureBox
        Me.whatmenu = New System.Windows.Forms.PictureBox
        Me.curpos = New System.Windows.Forms.PictureBox
        Me.Timer3 = New System.Windows.Forms.Timer
        Me.bdeson = New System.Windows.Forms.PictureBox
        Me.bdesoff = New System.Windows.Forms.PictureBox
        Me.findspot = New System.Windows.Forms.PictureBox
        Me.BUTMAP = New System.Windows.Forms.PictureBox
        Me.MapGpsButton = New System.Windows.Forms.PictureBox
        Me.BMAPDES = New System.Windows.Forms.PictureBox
        Me.MapGpsDesButton = New System.Windows.Forms.PictureBox
        Me.BMAPFIND = New System.Windows.Forms.PictureBox
        Me.mapmodeptr = New System.Windows.Forms.Button
        Me.zoomptr = New System.Windows.Forms.Button
        Me.DeleteMyPlacePicture = New System.Windows.Forms.PictureBox
        Me.bwhatpage = New System.Windows.Forms.Button
        Me.dialstat = New System.Windows.Forms.Button
        Me.GpsFindCommand = New System.Windows.Forms.Button
        Me.moreinfo = New System.Windows.Forms.PictureBox
        Me.moreinfobgd = New System.Windows.Forms.PictureBox
        Me.bhome1 = New System.Windows.Forms.PictureBox
        Me.bhome2 = New System.Windows.Forms.PictureBox
        Me.bhome3 = New System.Windows.Forms.PictureBox
        Me.bhome4 = New System.Windows.Forms.PictureBox
        Me.bhome5 = New System.Windows.Forms.PictureBox
        Me.bhome6 = New System.Windows.Forms.PictureBox
        Me.talkmenu = New System.Windows.Forms.PictureBox
        Me.TalkWawButton = New System.Windows.Forms.PictureBox
        Me.btalkvel = New System.Windows.Forms.PictureBox
        Me.btalktod = New System.Windows.Forms.PictureBox
        Me.btalketa = New System.Windows.Forms.PictureBox
        Me.btalkalt = New System.Windows.Forms.PictureBox
        Me.TalkGeoButton = New System.Windows.Forms.PictureBox
        Me.resetcmd = New System.Windows.Forms.Button
        Me.butmyph = New System.Windows.Forms.PictureBox
        Me.opennmefile = New System.Windows.Forms.OpenFileDialog
        Me.filecmd = New System.Windows.Forms.Button
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.BUTREC = New System.Windows.Forms.PictureBox
        Me.butstop = New System.Windows.Forms.PictureBox
        Me.BUTPLAY = New System.Windows.Forms.PictureBox
        Me.BUTPAUSE = New System.Windows.Forms.PictureBox
        Me.BUTRWD = New System.Windows.Forms.PictureBox
        Me.BUTFWD = New System.Windows.Forms.PictureBox
        Me.AutopilotButton = New System.Windows.Forms.Button
        Me.apwindt = New System.Windows.Forms.TextBox
        Me.lplate = New System.Windows.Forms.PictureBox
        Me.YesButton = New System.Windows.Forms.Button
        Me.NoButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'bmenu
        '
        Me.bmenu.BackColor = System.Drawing.Color.DarkBlue
        Me.bmenu.Location = New System.Drawing.Point(208, 300)
        Me.bmenu.Name = "bmenu"
        Me.bmenu.Size = New System.Drawing.Size(32, 32)
        Me.bmenu.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bmenu.Visible = False
        '
        'saytxt
        '
        Me.saytxt.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.saytxt.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.saytxt.Location = New System.Drawing.Point(24, 207)
        Me.saytxt.Name = "saytxt"
        Me.saytxt.Size = New System.Drawing.Size(205, 18)
        Me.saytxt.Text = "we are in Sunninghill"
        Me.saytxt.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.saytxt.Visible = False
        '
        'desti
        '
        Me.desti.BackColor = System.Drawing.SystemColors.Highlight
        Me.desti.Location = New System.Drawing.Point(194, 21)
        Me.desti.Name = "desti"
        Me.desti.Size = New System.Drawing.Size(16, 16)
        Me.desti.Visible = False
        '
        'RgiButton
        '
        Me.RgiButton.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.RgiButton.Location = New System.Drawing.Point(64, 9)
        Me.RgiButton.Name = "rgi"
        Me.RgiButton.Size = New System.Drawing.Size(16, 16)
        Me.RgiButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'trace
        '
        Me.trace.BackColor = System.Drawing.Color.DarkBlue
        Me.trace.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold)
        Me.trace.Location = New System.Drawing.Point(16, 270)
        Me.trace.Name = "trace"
        Me.trace.Size = New System.Drawing.Size(192, 0)
        Me.trace.Text = "4.5 km@10oc 510000N0003075W"
        Me.trace.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.trace.Visible = False
        '
        'ZoomOutButton
        '
        Me.ZoomOutButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ZoomOutButton.Location = New System.Drawing.Point(20, 31)
        Me.ZoomOutButton.Name = "butz"
        Me.ZoomOutButton.Size = New System.Drawing.Size(32, 32)
        Me.ZoomOutButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'ZoomInButton
        '
        Me.ZoomInButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ZoomInButton.Location = New System.Drawing.Point(42, 31)
        Me.ZoomInButton.Name = "butx"
        Me.ZoomInButton.Size = New System.Drawing.Size(32, 32)
        Me.ZoomInButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'TalkMenuButton
        '
        Me.TalkMenuButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.TalkMenuButton.Location = New System.Drawing.Point(64, 31)
        Me.TalkMenuButton.Name = "butq"
        Me.TalkMenuButton.Size = New System.Drawing.Size(32, 32)
        Me.TalkMenuButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'DestinationButton
        '
        Me.DestinationButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.DestinationButton.Location = New System.Drawing.Point(86, 41)
        Me.DestinationButton.Name = "butd"
        Me.DestinationButton.Size = New System.Drawing.Size(32, 32)
        Me.DestinationButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'butsearch
        '
        Me.butsearch.BackColor = System.Drawing.SystemColors.HighlightText
        Me.butsearch.Location = New System.Drawing.Point(104, 41)
        Me.butsearch.Name = "butsearch"
        Me.butsearch.Size = New System.Drawing.Size(32, 32)
        Me.butsearch.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'butcat
        '
        Me.butcat.BackColor = System.Drawing.SystemColors.HighlightText
        Me.butcat.Location = New System.Drawing.Point(130, 31)
        Me.butcat.Name = "butcat"
        Me.butcat.Size = New System.Drawing.Size(32, 32)
        Me.butcat.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'MapPicture
        '
        Me.MapPicture.BackColor = System.Drawing.Color.DarkBlue
        Me.MapPicture.Location = New System.Drawing.Point(158, 0)
        Me.MapPicture.Name = "map"
        Me.MapPicture.Size = New System.Drawing.Size(70, 60)
        '
        'dtropt
        '
        Me.dtropt.BackColor = System.Drawing.SystemColors.ControlLight
        Me.dtropt.Checked = True
        Me.dtropt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.dtropt.Location = New System.Drawing.Point(64, 62)
        Me.dtropt.Name = "dtropt"
        Me.dtropt.Size = New System.Drawing.Size(54, 20)
        Me.dtropt.TabIndex = 20
        Me.dtropt.Text = "DTR"
        Me.dtropt.Visible = False
        '
        'comm1
        '
        Me.comm1.BaudRate = 4800
        Me.comm1.DtrEnable = True
        '
        'dialbut
        '
        Me.dialbut.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.dialbut.Location = New System.Drawing.Point(10, 223)
        Me.dialbut.Name = "dialbut"
        Me.dialbut.Size = New System.Drawing.Size(80, 20)
        Me.dialbut.TabIndex = 35
        Me.dialbut.Text = " "
        '
        'dialbut2
        '
        Me.dialbut2.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.dialbut2.Location = New System.Drawing.Point(86, 223)
        Me.dialbut2.Name = "dialbut2"
        Me.dialbut2.Size = New System.Drawing.Size(76, 20)
        Me.dialbut2.TabIndex = 36
        Me.dialbut2.Text = " "
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'bbusy
        '
        Me.bbusy.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.bbusy.Location = New System.Drawing.Point(3, 192)
        Me.bbusy.Name = "bbusy"
        Me.bbusy.Size = New System.Drawing.Size(20, 32)
        Me.bbusy.TabIndex = 37
        Me.bbusy.Text = "?"
        '
        'dsize
        '
        Me.dsize.BackColor = System.Drawing.SystemColors.Info
        Me.dsize.Location = New System.Drawing.Point(3, 53)
        Me.dsize.Name = "dsize"
        Me.dsize.Size = New System.Drawing.Size(60, 20)
        Me.dsize.Text = "000x000"
        Me.dsize.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'comrate
        '
        Me.comrate.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.comrate.Location = New System.Drawing.Point(0, 88)
        Me.comrate.Name = "comrate"
        Me.comrate.Size = New System.Drawing.Size(69, 19)
        Me.comrate.TabIndex = 52
        Me.comrate.Text = "4800,N,8,1"
        '
        'recftxt
        '
        Me.recftxt.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular)
        Me.recftxt.Location = New System.Drawing.Point(10, 0)
        Me.recftxt.Name = "recftxt"
        Me.recftxt.Size = New System.Drawing.Size(88, 22)
        Me.recftxt.TabIndex = 84
        Me.recftxt.Text = "NEWTRIP.NME"
        '
        'compars
        '
        Me.compars.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.compars.Location = New System.Drawing.Point(35, 121)
        Me.compars.Name = "compars"
        Me.compars.Size = New System.Drawing.Size(23, 19)
        Me.compars.TabIndex = 85
        Me.compars.Text = "1"
        '
        'sendcmd
        '
        Me.sendcmd.Location = New System.Drawing.Point(194, 90)
        Me.sendcmd.Name = "sendcmd"
        Me.sendcmd.Size = New System.Drawing.Size(46, 20)
        Me.sendcmd.TabIndex = 105
        Me.sendcmd.Text = "SEND"
        '
        'sendtxt
        '
        Me.sendtxt.Location = New System.Drawing.Point(120, 89)
        Me.sendtxt.Name = "sendtxt"
        Me.sendtxt.Size = New System.Drawing.Size(74, 23)
        Me.sendtxt.TabIndex = 106
        Me.sendtxt.Text = "AT"
        '
        'inbox
        '
        Me.inbox.Location = New System.Drawing.Point(0, 107)
        Me.inbox.Name = "inbox"
        Me.inbox.Size = New System.Drawing.Size(124, 23)
        Me.inbox.TabIndex = 111
        Me.inbox.Text = "inbox"
        '
        'poscmd
        '
        Me.poscmd.Location = New System.Drawing.Point(124, 107)
        Me.poscmd.Name = "poscmd"
        Me.poscmd.Size = New System.Drawing.Size(40, 20)
        Me.poscmd.TabIndex = 112
        Me.poscmd.Text = "POS"
        '
        'LatLonButton
        '
        Me.LatLonButton.Location = New System.Drawing.Point(164, 107)
        Me.LatLonButton.Name = "LLcmd"
        Me.LatLonButton.Size = New System.Drawing.Size(24, 20)
        Me.LatLonButton.TabIndex = 114
        Me.LatLonButton.Text = "LL"
        '
        'MinimizeBoxButton
        '
        Me.MinimizeBoxButton.Location = New System.Drawing.Point(206, 107)
        Me.MinimizeBoxButton.Name = "okorxcmd"
        Me.MinimizeBoxButton.Size = New System.Drawing.Size(34, 20)
        Me.MinimizeBoxButton.TabIndex = 117
        Me.MinimizeBoxButton.Text = ">X"
        '
        'comcmd
        '
        Me.comcmd.Location = New System.Drawing.Point(0, 122)
        Me.comcmd.Name = "comcmd"
        Me.comcmd.Size = New System.Drawing.Size(38, 20)
        Me.comcmd.TabIndex = 118
        Me.comcmd.Text = "COM"
        '
        'hangupbut
        '
        Me.hangupbut.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.hangupbut.Location = New System.Drawing.Point(158, 223)
        Me.hangupbut.Name = "hangupbut"
        Me.hangupbut.Size = New System.Drawing.Size(38, 20)
        Me.hangupbut.TabIndex = 119
        Me.hangupbut.Text = "hangup"
        '
        'compars2
        '
        Me.compars2.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.compars2.Location = New System.Drawing.Point(219, 53)
        Me.compars2.Name = "compars2"
        Me.compars2.Size = New System.Drawing.Size(18, 19)
        Me.compars2.TabIndex = 147
        Me.compars2.Text = "2"
        '
        'comcmd2
        '
        Me.comcmd2.Location = New System.Drawing.Point(173, 56)
        Me.comcmd2.Name = "comcmd2"
        Me.comcmd2.Size = New System.Drawing.Size(41, 20)
        Me.comcmd2.TabIndex = 148
        Me.comcmd2.Text = "MOD"
        '
        'comm2
        '
        Me.comm2.DtrEnable = True
        Me.comm2.PortName = "COM2"
        Me.comm2.RtsEnable = True
        '
        'CarPicture
        '
        Me.CarPicture.BackColor = System.Drawing.Color.DarkBlue
        Me.CarPicture.Location = New System.Drawing.Point(142, 56)
        Me.CarPicture.Name = "car"
        Me.CarPicture.Size = New System.Drawing.Size(24, 24)
        '
        'instru
        '
        Me.instru.BackColor = System.Drawing.Color.DarkBlue
        Me.instru.Location = New System.Drawing.Point(0, 0)
        Me.instru.Name = "instru"
        Me.instru.Size = New System.Drawing.Size(10, 10)
        Me.instru.Visible = False
        '
        'butmaint
        '
        Me.butmaint.Location = New System.Drawing.Point(176, 250)
        Me.butmaint.Name = "butmaint"
        Me.butmaint.Size = New System.Drawing.Size(32, 32)
        Me.butmaint.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butmaint.Visible = False
        '
        'butunits
        '
        Me.butunits.Location = New System.Drawing.Point(144, 240)
        Me.butunits.Name = "butunits"
        Me.butunits.Size = New System.Drawing.Size(32, 32)
        Me.butunits.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butunits.Visible = False
        '
        'butdials
        '
        Me.butdials.Location = New System.Drawing.Point(112, 240)
        Me.butdials.Name = "butdials"
        Me.butdials.Size = New System.Drawing.Size(32, 32)
        Me.butdials.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butdials.Visible = False
        '
        'butlang
        '
        Me.butlang.Location = New System.Drawing.Point(80, 240)
        Me.butlang.Name = "butlang"
        Me.butlang.Size = New System.Drawing.Size(32, 32)
        Me.butlang.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butlang.Visible = False
        '
        'buthome
        '
        Me.buthome.Location = New System.Drawing.Point(48, 240)
        Me.buthome.Name = "buthome"
        Me.buthome.Size = New System.Drawing.Size(32, 32)
        Me.buthome.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.buthome.Visible = False
        '
        'brecordi
        '
        Me.brecordi.Location = New System.Drawing.Point(16, 240)
        Me.brecordi.Name = "brecordi"
        Me.brecordi.Size = New System.Drawing.Size(32, 32)
        Me.brecordi.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.brecordi.Visible = False
        '
        'PlatformButton
        '
        Me.PlatformButton.Location = New System.Drawing.Point(186, 107)
        Me.PlatformButton.Name = "uscmd"
        Me.PlatformButton.Size = New System.Drawing.Size(24, 20)
        Me.PlatformButton.TabIndex = 166
        Me.PlatformButton.Text = "A"
        '
        'CopyrightBox
        '
        Me.CopyrightBox.BackColor = System.Drawing.Color.DarkBlue
        Me.CopyrightBox.Location = New System.Drawing.Point(0, 0)
        Me.CopyrightBox.Name = "cprbox"
        Me.CopyrightBox.Size = New System.Drawing.Size(43, 25)
        Me.CopyrightBox.Visible = False
        '
        'gps2myplacesnam
        '
        Me.gps2myplacesnam.Location = New System.Drawing.Point(107, 152)
        Me.gps2myplacesnam.Name = "gps2myplacesnam"
        Me.gps2myplacesnam.Size = New System.Drawing.Size(133, 23)
        Me.gps2myplacesnam.TabIndex = 209
        Me.gps2myplacesnam.Text = "my place"
        '
        'LogoPicture
        '
        Me.LogoPicture.BackColor = System.Drawing.Color.DarkBlue
        Me.LogoPicture.Location = New System.Drawing.Point(104, 300)
        Me.LogoPicture.Name = "logo"
        Me.LogoPicture.Size = New System.Drawing.Size(32, 32)
        Me.LogoPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoPicture.Visible = False
        '
        'helpptr
        '
        Me.helpptr.BackColor = System.Drawing.Color.White
        Me.helpptr.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.helpptr.Location = New System.Drawing.Point(8, 223)
        Me.helpptr.Name = "helpptr"
        Me.helpptr.Size = New System.Drawing.Size(12, 16)
        Me.helpptr.TabIndex = 234
        '
        'lastkey
        '
        Me.lastkey.BackColor = System.Drawing.SystemColors.Info
        Me.lastkey.Location = New System.Drawing.Point(64, 124)
        Me.lastkey.Name = "lastkey"
        Me.lastkey.Size = New System.Drawing.Size(86, 20)
        Me.lastkey.Text = "K/B="
        Me.lastkey.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'regtext
        '
        Me.regtext.Location = New System.Drawing.Point(8, 115)
        Me.regtext.Name = "regtext"
        Me.regtext.Size = New System.Drawing.Size(116, 23)
        Me.regtext.TabIndex = 259
        Me.regtext.Text = "UNREGISTERED"
        '
        'keycodet
        '
        Me.keycodet.Location = New System.Drawing.Point(16, 123)
        Me.keycodet.Name = "keycodet"
        Me.keycodet.Size = New System.Drawing.Size(80, 23)
        Me.keycodet.TabIndex = 260
        Me.keycodet.Text = "12345678"
        '
        'RegisterButton
        '
        Me.RegisterButton.Location = New System.Drawing.Point(24, 131)
        Me.RegisterButton.Name = "regcmd"
        Me.RegisterButton.Size = New System.Drawing.Size(82, 20)
        Me.RegisterButton.TabIndex = 261
        Me.RegisterButton.Text = "REGISTER"
        '
        'bhomeg
        '
        Me.bhomeg.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhomeg.Location = New System.Drawing.Point(104, 118)
        Me.bhomeg.Name = "bhomeg"
        Me.bhomeg.Size = New System.Drawing.Size(32, 32)
        Me.bhomeg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhomeg.Visible = False
        '
        'bhomed
        '
        Me.bhomed.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhomed.Location = New System.Drawing.Point(142, 126)
        Me.bhomed.Name = "bhomed"
        Me.bhomed.Size = New System.Drawing.Size(32, 32)
        Me.bhomed.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhomed.Visible = False
        '
        'butmypg
        '
        Me.butmypg.BackColor = System.Drawing.SystemColors.HighlightText
        Me.butmypg.Location = New System.Drawing.Point(120, 112)
        Me.butmypg.Name = "butmypg"
        Me.butmypg.Size = New System.Drawing.Size(32, 32)
        Me.butmypg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butmypg.Visible = False
        '
        'butmypd
        '
        Me.butmypd.BackColor = System.Drawing.SystemColors.HighlightText
        Me.butmypd.Location = New System.Drawing.Point(112, 126)
        Me.butmypd.Name = "butmypd"
        Me.butmypd.Size = New System.Drawing.Size(32, 32)
        Me.butmypd.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butmypd.Visible = False
        '
        'snoopy
        '
        Me.snoopy.BackColor = System.Drawing.SystemColors.HighlightText
        Me.snoopy.Location = New System.Drawing.Point(0, 0)
        Me.snoopy.Name = "snoopy"
        Me.snoopy.Size = New System.Drawing.Size(32, 32)
        Me.snoopy.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.snoopy.Visible = False
        '
        'whatmenu
        '
        Me.whatmenu.BackColor = System.Drawing.Color.DarkBlue
        Me.whatmenu.Location = New System.Drawing.Point(128, 142)
        Me.whatmenu.Name = "whatmenu"
        Me.whatmenu.Size = New System.Drawing.Size(32, 32)
        Me.whatmenu.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.whatmenu.Visible = False
        '
        'curpos
        '
        Me.curpos.BackColor = System.Drawing.SystemColors.HighlightText
        Me.curpos.Location = New System.Drawing.Point(136, 150)
        Me.curpos.Name = "curpos"
        Me.curpos.Size = New System.Drawing.Size(24, 24)
        Me.curpos.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.curpos.Visible = False
        '
        'bdeson
        '
        Me.bdeson.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bdeson.Enabled = False
        Me.bdeson.Location = New System.Drawing.Point(124, 151)
        Me.bdeson.Name = "bdeson"
        Me.bdeson.Size = New System.Drawing.Size(32, 32)
        Me.bdeson.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bdeson.Visible = False
        '
        'bdesoff
        '
        Me.bdesoff.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bdesoff.Enabled = False
        Me.bdesoff.Location = New System.Drawing.Point(92, -7)
        Me.bdesoff.Name = "bdesoff"
        Me.bdesoff.Size = New System.Drawing.Size(32, 32)
        Me.bdesoff.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bdesoff.Visible = False
        '
        'findspot
        '
        Me.findspot.BackColor = System.Drawing.Color.DarkBlue
        Me.findspot.Location = New System.Drawing.Point(112, 20)
        Me.findspot.Name = "findspot"
        Me.findspot.Size = New System.Drawing.Size(12, 12)
        Me.findspot.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.findspot.Visible = False
        '
        'BUTMAP
        '
        Me.BUTMAP.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTMAP.Location = New System.Drawing.Point(132, 3)
        Me.BUTMAP.Name = "BUTMAP"
        Me.BUTMAP.Size = New System.Drawing.Size(32, 32)
        Me.BUTMAP.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTMAP.Visible = False
        '
        'MapGpsButton
        '
        Me.MapGpsButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.MapGpsButton.Location = New System.Drawing.Point(118, 0)
        Me.MapGpsButton.Name = "BMAPGPS"
        Me.MapGpsButton.Size = New System.Drawing.Size(32, 32)
        Me.MapGpsButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.MapGpsButton.Visible = False
        '
        'BMAPDES
        '
        Me.BMAPDES.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BMAPDES.Location = New System.Drawing.Point(144, 0)
        Me.BMAPDES.Name = "BMAPDES"
        Me.BMAPDES.Size = New System.Drawing.Size(32, 32)
        Me.BMAPDES.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BMAPDES.Visible = False
        '
        'MapGpsDesButton
        '
        Me.MapGpsDesButton.BackColor = System.Drawing.SystemColors.HighlightText
        Me.MapGpsDesButton.Location = New System.Drawing.Point(104, 0)
        Me.MapGpsDesButton.Name = "BMAPGPSD"
        Me.MapGpsDesButton.Size = New System.Drawing.Size(32, 32)
        Me.MapGpsDesButton.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.MapGpsDesButton.Visible = False
        '
        'BMAPFIND
        '
        Me.BMAPFIND.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BMAPFIND.Location = New System.Drawing.Point(214, 192)
        Me.BMAPFIND.Name = "BMAPFIND"
        Me.BMAPFIND.Size = New System.Drawing.Size(32, 32)
        Me.BMAPFIND.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BMAPFIND.Visible = False
        '
        'mapmodeptr
        '
        Me.mapmodeptr.BackColor = System.Drawing.Color.Yellow
        Me.mapmodeptr.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.mapmodeptr.Location = New System.Drawing.Point(57, 240)
        Me.mapmodeptr.Name = "mapmodeptr"
        Me.mapmodeptr.Size = New System.Drawing.Size(8, 8)
        Me.mapmodeptr.TabIndex = 283
        Me.mapmodeptr.Visible = False
        '
        'zoomptr
        '
        Me.zoomptr.BackColor = System.Drawing.Color.Yellow
        Me.zoomptr.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.zoomptr.Location = New System.Drawing.Point(116, 250)
        Me.zoomptr.Name = "zoomptr"
        Me.zoomptr.Size = New System.Drawing.Size(8, 8)
        Me.zoomptr.TabIndex = 284
        Me.zoomptr.Visible = False
        '
        'DeleteMyPlacePicture
        '
        Me.DeleteMyPlacePicture.BackColor = System.Drawing.SystemColors.HighlightText
        Me.DeleteMyPlacePicture.Location = New System.Drawing.Point(136, 150)
        Me.DeleteMyPlacePicture.Name = "bdelmyp"
        Me.DeleteMyPlacePicture.Size = New System.Drawing.Size(32, 32)
        Me.DeleteMyPlacePicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.DeleteMyPlacePicture.Visible = False
        '
        'bwhatpage
        '
        Me.bwhatpage.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.bwhatpage.Location = New System.Drawing.Point(107, 118)
        Me.bwhatpage.Name = "bwhatpage"
        Me.bwhatpage.Size = New System.Drawing.Size(96, 32)
        Me.bwhatpage.TabIndex = 325
        Me.bwhatpage.Text = "next page"
        Me.bwhatpage.Visible = False
        '
        'dialstat
        '
        Me.dialstat.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.dialstat.Location = New System.Drawing.Point(0, 185)
        Me.dialstat.Name = "dialstat"
        Me.dialstat.Size = New System.Drawing.Size(20, 32)
        Me.dialstat.TabIndex = 447
        Me.dialstat.Visible = False
        '
        'GpsFindCommand
        '
        Me.GpsFindCommand.Location = New System.Drawing.Point(70, 88)
        Me.GpsFindCommand.Name = "gpsfindcmd"
        Me.GpsFindCommand.Size = New System.Drawing.Size(54, 22)
        Me.GpsFindCommand.TabIndex = 488
        Me.GpsFindCommand.Text = "< GPS"
        '
        'moreinfo
        '
        Me.moreinfo.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.moreinfo.Location = New System.Drawing.Point(198, 3)
        Me.moreinfo.Name = "moreinfo"
        Me.moreinfo.Size = New System.Drawing.Size(16, 16)
        Me.moreinfo.Visible = False
        '
        'moreinfobgd
        '
        Me.moreinfobgd.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.moreinfobgd.Location = New System.Drawing.Point(216, 9)
        Me.moreinfobgd.Name = "moreinfobgd"
        Me.moreinfobgd.Size = New System.Drawing.Size(16, 16)
        Me.moreinfobgd.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.moreinfobgd.Visible = False
        '
        'bhome1
        '
        Me.bhome1.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome1.Location = New System.Drawing.Point(120, 134)
        Me.bhome1.Name = "bhome1"
        Me.bhome1.Size = New System.Drawing.Size(32, 32)
        Me.bhome1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome1.Visible = False
        '
        'bhome2
        '
        Me.bhome2.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome2.Location = New System.Drawing.Point(130, 134)
        Me.bhome2.Name = "bhome2"
        Me.bhome2.Size = New System.Drawing.Size(32, 32)
        Me.bhome2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome2.Visible = False
        '
        'bhome3
        '
        Me.bhome3.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome3.Location = New System.Drawing.Point(136, 133)
        Me.bhome3.Name = "bhome3"
        Me.bhome3.Size = New System.Drawing.Size(32, 32)
        Me.bhome3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome3.Visible = False
        '
        'bhome4
        '
        Me.bhome4.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome4.Location = New System.Drawing.Point(144, 131)
        Me.bhome4.Name = "bhome4"
        Me.bhome4.Size = New System.Drawing.Size(32, 32)
        Me.bhome4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome4.Visible = False
        '
        'bhome5
        '
        Me.bhome5.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome5.Location = New System.Drawing.Point(150, 131)
        Me.bhome5.Name = "bhome5"
        Me.bhome5.Size = New System.Drawing.Size(32, 32)
        Me.bhome5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome5.Visible = False
        '
        'bhome6
        '
        Me.bhome6.BackColor = System.Drawing.SystemColors.HighlightText
        Me.bhome6.Location = New System.Drawing.Point(158, 126)
        Me.bhome6.Name = "bhome6"
        Me.bhome6.Size = New System.Drawing.Size(32, 32)
        Me.bhome6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.bhome6.Visible = False
        '
        'talkmenu
        '
        Me.talkmenu.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.talkmenu.Location = New System.Drawing.Point(224, 21)
        Me.talkmenu.Name = "talkmenu"
        Me.talkmenu.Size = New System.Drawing.Size(168, 165)
        Me.talkmenu.Visible = False
        '
        'TalkWawButton
        '
        Me.TalkWawButton.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.TalkWawButton.Location = New System.Drawing.Point(224, 31)
        Me.TalkWawButton.Name = "btalkwaw"
        Me.TalkWawButton.Size = New System.Drawing.Size(32, 32)
        Me.TalkWawButton.Visible = False
        '
        'btalkvel
        '
        Me.btalkvel.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btalkvel.Location = New System.Drawing.Point(219, 62)
        Me.btalkvel.Name = "btalkvel"
        Me.btalkvel.Size = New System.Drawing.Size(32, 32)
        Me.btalkvel.Visible = False
        '
        'btalktod
        '
        Me.btalktod.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btalktod.Location = New System.Drawing.Point(219, 98)
        Me.btalktod.Name = "btalktod"
        Me.btalktod.Size = New System.Drawing.Size(32, 32)
        Me.btalktod.Visible = False
        '
        'btalketa
        '
        Me.btalketa.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btalketa.Location = New System.Drawing.Point(219, 106)
        Me.btalketa.Name = "btalketa"
        Me.btalketa.Size = New System.Drawing.Size(32, 32)
        Me.btalketa.Visible = False
        '
        'btalkalt
        '
        Me.btalkalt.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.btalkalt.Location = New System.Drawing.Point(226, 142)
        Me.btalkalt.Name = "btalkalt"
        Me.btalkalt.Size = New System.Drawing.Size(32, 32)
        Me.btalkalt.Visible = False
        '
        'TalkGeoButton
        '
        Me.TalkGeoButton.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.TalkGeoButton.Location = New System.Drawing.Point(224, 151)
        Me.TalkGeoButton.Name = "btalkgeo"
        Me.TalkGeoButton.Size = New System.Drawing.Size(32, 32)
        Me.TalkGeoButton.Visible = False
        '
        'resetcmd
        '
        Me.resetcmd.Location = New System.Drawing.Point(148, 38)
        Me.resetcmd.Name = "resetcmd"
        Me.resetcmd.Size = New System.Drawing.Size(62, 20)
        Me.resetcmd.TabIndex = 527
        Me.resetcmd.Text = "RESET"
        '
        'butmyph
        '
        Me.butmyph.BackColor = System.Drawing.Color.DarkBlue
        Me.butmyph.Location = New System.Drawing.Point(186, 142)
        Me.butmyph.Name = "butmyph"
        Me.butmyph.Size = New System.Drawing.Size(32, 32)
        Me.butmyph.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butmyph.Visible = False
        '
        'opennmefile
        '
        Me.opennmefile.FileName = "OpenFileDialog1"
        '
        'filecmd
        '
        Me.filecmd.Location = New System.Drawing.Point(168, 15)
        Me.filecmd.Name = "filecmd"
        Me.filecmd.Size = New System.Drawing.Size(38, 17)
        Me.filecmd.TabIndex = 583
        Me.filecmd.Text = "FILE"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.Enabled = False
        Me.MenuItem1.MenuItems.Add(Me.MenuItem2)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem3)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem4)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem5)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem6)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem7)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem8)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem9)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem10)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem11)
        Me.MenuItem1.Text = ""
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "p1"
        '
        'MenuItem3
        '
        Me.MenuItem3.Text = "p2"
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "p3"
        '
        'MenuItem5
        '
        Me.MenuItem5.Text = "p4"
        '
        'MenuItem6
        '
        Me.MenuItem6.Text = "p5"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "p6"
        '
        'MenuItem8
        '
        Me.MenuItem8.Text = "p7"
        '
        'MenuItem9
        '
        Me.MenuItem9.Text = "p8"
        '
        'MenuItem10
        '
        Me.MenuItem10.Text = "p9"
        '
        'MenuItem11
        '
        Me.MenuItem11.Text = "p10"
        '
        'BUTREC
        '
        Me.BUTREC.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTREC.Location = New System.Drawing.Point(26, 172)
        Me.BUTREC.Name = "BUTREC"
        Me.BUTREC.Size = New System.Drawing.Size(32, 32)
        Me.BUTREC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTREC.Visible = False
        '
        'butstop
        '
        Me.butstop.BackColor = System.Drawing.SystemColors.HighlightText
        Me.butstop.Location = New System.Drawing.Point(58, 172)
        Me.butstop.Name = "butstop"
        Me.butstop.Size = New System.Drawing.Size(32, 32)
        Me.butstop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.butstop.Visible = False
        '
        'BUTPLAY
        '
        Me.BUTPLAY.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTPLAY.Location = New System.Drawing.Point(90, 172)
        Me.BUTPLAY.Name = "BUTPLAY"
        Me.BUTPLAY.Size = New System.Drawing.Size(32, 32)
        Me.BUTPLAY.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTPLAY.Visible = False
        '
        'BUTPAUSE
        '
        Me.BUTPAUSE.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTPAUSE.Location = New System.Drawing.Point(120, 172)
        Me.BUTPAUSE.Name = "BUTPAUSE"
        Me.BUTPAUSE.Size = New System.Drawing.Size(32, 32)
        Me.BUTPAUSE.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTPAUSE.Visible = False
        '
        'BUTRWD
        '
        Me.BUTRWD.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTRWD.Location = New System.Drawing.Point(152, 172)
        Me.BUTRWD.Name = "BUTRWD"
        Me.BUTRWD.Size = New System.Drawing.Size(32, 32)
        Me.BUTRWD.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTRWD.Visible = False
        '
        'BUTFWD
        '
        Me.BUTFWD.BackColor = System.Drawing.SystemColors.HighlightText
        Me.BUTFWD.Location = New System.Drawing.Point(182, 172)
        Me.BUTFWD.Name = "BUTFWD"
        Me.BUTFWD.Size = New System.Drawing.Size(32, 32)
        Me.BUTFWD.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.BUTFWD.Visible = False
        '
        'AutopilotButton
        '
        Me.AutopilotButton.Location = New System.Drawing.Point(44, 155)
        Me.AutopilotButton.Name = "apcmd"
        Me.AutopilotButton.Size = New System.Drawing.Size(25, 19)
        Me.AutopilotButton.TabIndex = 640
        Me.AutopilotButton.Text = "AP"
        '
        'apwindt
        '
        Me.apwindt.Location = New System.Drawing.Point(7, 154)
        Me.apwindt.Name = "apwindt"
        Me.apwindt.Size = New System.Drawing.Size(30, 23)
        Me.apwindt.TabIndex = 641
        Me.apwindt.Text = "090"
        '
        'lplate
        '
        Me.lplate.BackColor = System.Drawing.SystemColors.HighlightText
        Me.lplate.Location = New System.Drawing.Point(214, 240)
        Me.lplate.Name = "lplate"
        Me.lplate.Size = New System.Drawing.Size(8, 8)
        Me.lplate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.lplate.Visible = False
        '
        'YesButton
        '
        Me.YesButton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.YesButton.Location = New System.Drawing.Point(152, 230)
        Me.YesButton.Name = "yescmd"
        Me.YesButton.Size = New System.Drawing.Size(68, 32)
        Me.YesButton.TabIndex = 704
        Me.YesButton.Text = "YES"
        Me.YesButton.Visible = False
        '
        'NoButton
        '
        Me.NoButton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.NoButton.Location = New System.Drawing.Point(75, 228)
        Me.NoButton.Name = "nocmd"
        Me.NoButton.Size = New System.Drawing.Size(63, 32)
        Me.NoButton.TabIndex = 705
        Me.NoButton.Text = "NO"
        Me.NoButton.Visible = False
        '
        'GpsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.DarkBlue
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.NoButton)
        Me.Controls.Add(Me.YesButton)
        Me.Controls.Add(Me.lplate)
        Me.Controls.Add(Me.apwindt)
        Me.Controls.Add(Me.AutopilotButton)
        Me.Controls.Add(Me.BUTFWD)
        Me.Controls.Add(Me.BUTRWD)
        Me.Controls.Add(Me.BUTPAUSE)
        Me.Controls.Add(Me.BUTPLAY)
        Me.Controls.Add(Me.butstop)
        Me.Controls.Add(Me.BUTREC)
        Me.Controls.Add(Me.filecmd)
        Me.Controls.Add(Me.butmyph)
        Me.Controls.Add(Me.resetcmd)
        Me.Controls.Add(Me.TalkGeoButton)
        Me.Controls.Add(Me.btalkalt)
        Me.Controls.Add(Me.btalketa)
        Me.Controls.Add(Me.btalktod)
        Me.Controls.Add(Me.btalkvel)
        Me.Controls.Add(Me.TalkWawButton)
        Me.Controls.Add(Me.talkmenu)
        Me.Controls.Add(Me.helpptr)
        Me.Controls.Add(Me.bhome6)
        Me.Controls.Add(Me.bhome5)
        Me.Controls.Add(Me.bhome4)
        Me.Controls.Add(Me.bhome3)
        Me.Controls.Add(Me.bhome2)
        Me.Controls.Add(Me.bhome1)
        Me.Controls.Add(Me.bbusy)
        Me.Controls.Add(Me.bmenu)
        Me.Controls.Add(Me.moreinfo)
        Me.Controls.Add(Me.moreinfobgd)
        Me.Controls.Add(Me.saytxt)
        Me.Controls.Add(Me.GpsFindCommand)
        Me.Controls.Add(Me.dialstat)
        Me.Controls.Add(Me.snoopy)
        Me.Controls.Add(Me.RgiButton)
        Me.Controls.Add(Me.gps2myplacesnam)
        Me.Controls.Add(Me.bwhatpage)
        Me.Controls.Add(Me.DeleteMyPlacePicture)
        Me.Controls.Add(Me.zoomptr)
        Me.Controls.Add(Me.mapmodeptr)
        Me.Controls.Add(Me.instru)
        Me.Controls.Add(Me.BMAPFIND)
        Me.Controls.Add(Me.MapGpsDesButton)
        Me.Controls.Add(Me.BMAPDES)
        Me.Controls.Add(Me.MapGpsButton)
        Me.Controls.Add(Me.BUTMAP)
        Me.Controls.Add(Me.desti)
        Me.Controls.Add(Me.findspot)
        Me.Controls.Add(Me.bdesoff)
        Me.Controls.Add(Me.bdeson)
        Me.Controls.Add(Me.CarPicture)
        Me.Controls.Add(Me.curpos)
        Me.Controls.Add(Me.whatmenu)
        Me.Controls.Add(Me.butmypd)
        Me.Controls.Add(Me.butmypg)
        Me.Controls.Add(Me.bhomed)
        Me.Controls.Add(Me.bhomeg)
        Me.Controls.Add(Me.RegisterButton)
        Me.Controls.Add(Me.keycodet)
        Me.Controls.Add(Me.regtext)
        Me.Controls.Add(Me.lastkey)
        Me.Controls.Add(Me.LogoPicture)
        Me.Controls.Add(Me.trace)
        Me.Controls.Add(Me.CopyrightBox)
        Me.Controls.Add(Me.PlatformButton)
        Me.Controls.Add(Me.brecordi)
        Me.Controls.Add(Me.buthome)
        Me.Controls.Add(Me.butlang)
        Me.Controls.Add(Me.butdials)
        Me.Controls.Add(Me.butunits)
        Me.Controls.Add(Me.butmaint)
        Me.Controls.Add(Me.comcmd2)
        Me.Controls.Add(Me.compars2)
        Me.Controls.Add(Me.hangupbut)
        Me.Controls.Add(Me.comcmd)
        Me.Controls.Add(Me.MinimizeBoxButton)
        Me.Controls.Add(Me.LatLonButton)
        Me.Controls.Add(Me.poscmd)
        Me.Controls.Add(Me.inbox)
        Me.Controls.Add(Me.sendtxt)
        Me.Controls.Add(Me.sendcmd)
        Me.Controls.Add(Me.compars)
        Me.Controls.Add(Me.recftxt)
        Me.Controls.Add(Me.comrate)
        Me.Controls.Add(Me.dsize)
        Me.Controls.Add(Me.dialbut2)
        Me.Controls.Add(Me.dialbut)
        Me.Controls.Add(Me.dtropt)
        Me.Controls.Add(Me.butcat)
        Me.Controls.Add(Me.butsearch)
        Me.Controls.Add(Me.DestinationButton)
        Me.Controls.Add(Me.TalkMenuButton)
        Me.Controls.Add(Me.ZoomInButton)
        Me.Controls.Add(Me.ZoomOutButton)
        Me.Controls.Add(Me.MapPicture)
        Me.KeyPreview = True
        Me.Menu = Me.MainMenu1
        Me.Name = "gpss"
        Me.Text = "GPSSppc"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
