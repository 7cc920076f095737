Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

' Test helper: starts the form on a fresh copy of the program's data folder and reaches its
' private members by name.
Public Module Probe
    ' Every text shown in saytxt and in trace since the form was made.
    Public ReadOnly Said As New List(Of String)
    Public ReadOnly Traced As New List(Of String)
    Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    Public ReadOnly Property ExeDir As String
        Get
            Return Path.GetDirectoryName(GetType(GpsApp.GpsForm).Assembly.Location)
        End Get
    End Property

    ' Puts the data folder beside the exe back as src/data has it.
    Public Sub ResetData()
        Dim src As String = Path.Combine(ExeDir, "..", "..", "..", "..", "src", "data")
        Dim keep As New HashSet(Of String)({".dll", ".exe", ".pdb", ".config", ".json", ".xml"})
        For Each f In Directory.GetFiles(ExeDir)
            If Not keep.Contains(Path.GetExtension(f).ToLower()) Then File.Delete(f)
        Next
        For Each f In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim dest As String = Path.Combine(ExeDir, f.Substring(src.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            File.Copy(f, dest, True)
        Next
    End Sub

    ' Makes the form as Main does and pumps its messages until start-up (gpssstart) has run;
    ' the timers are then stopped so that a test drives the subs itself.
    Public Function StartForm(Optional keepTimers As Boolean = False) As GpsApp.GpsForm
        Dim f As New GpsApp.GpsForm()
        Said.Clear()
        Traced.Clear()
        AddHandler CType(GetF(f, "saytxt"), Control).TextChanged, Sub(c, e) Said.Add(CType(c, Control).Text)
        AddHandler CType(GetF(f, "trace"), Control).TextChanged, Sub(c, e) Traced.Add(CType(c, Control).Text)
        f.Show()
        Dim t0 As Date = Now
        Do While Not CType(GetF(f, "Timer1"), Timer).Enabled AndAlso (Now - t0).TotalSeconds < 60
            Application.DoEvents()
        Loop
        If Not keepTimers Then
            For Each n In {"Timer1", "Timer2", "Timer3"}
                CType(GetF(f, n), Timer).Enabled = False
            Next
        End If
        Return f
    End Function

    Public Function Member(t As Type, name As String) As MemberInfo
        Do While t IsNot Nothing
            Dim m As MemberInfo = t.GetField(name, Flags)
            If m Is Nothing Then m = t.GetProperty(name, Flags)
            If m IsNot Nothing Then Return m
            t = t.BaseType
        Loop
        Throw New MissingMemberException(name)
    End Function

    Public Function GetF(o As Object, name As String) As Object
        Dim m = Member(o.GetType(), name)
        If TypeOf m Is FieldInfo Then Return CType(m, FieldInfo).GetValue(o)
        Return CType(m, PropertyInfo).GetValue(o, Nothing)
    End Function

    Public Sub SetF(o As Object, name As String, v As Object)
        Dim m = Member(o.GetType(), name)
        If TypeOf m Is FieldInfo Then
            Dim fi = CType(m, FieldInfo)
            fi.SetValue(o, Convert.ChangeType(v, fi.FieldType))
        Else
            CType(m, PropertyInfo).SetValue(o, v, Nothing)
        End If
    End Sub

    Public Function Text(o As Object, control As String) As String
        Return CType(GetF(o, control), Control).Text
    End Function

    ' Calls a sub or function by name, private ones too.
    Public Function Run(o As Object, name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, Flags).Invoke(o, args)
    End Function

    ' Clicks a control as a user would: its Click handlers run.
    Public Sub Click(o As Object, control As String)
        Dim c = CType(GetF(o, control), Control)
        GetType(Control).GetMethod("OnClick", Flags).Invoke(c, {EventArgs.Empty})
    End Sub

    ' How many pixels of the drawing bitmap have the colour.
    Public Function Pixels(bmp As Drawing.Bitmap, c As Drawing.Color) As Integer
        Dim n As Integer = 0
        For x = 0 To bmp.Width - 1
            For y = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb() = c.ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    ' A timer that closes each modal box (a MsgBox) as a user would; its Tag counts them.
    Public Function BoxCloser() As Timer
        Dim t As New Timer With {.Interval = 300, .Tag = 0}
        AddHandler t.Tick, Sub()
                               For Each box In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Modal).ToArray()
                                   t.Tag += 1 : box.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ' Presses the form's answer button while askyesno waits on it.
    Public Sub AnswerNext(f As GpsApp.GpsForm, yes As Boolean)
        f.BeginInvoke(New MethodInvoker(Sub() Click(f, If(yes, "YesButton", "NoButton"))))
    End Sub
End Module
