Imports System.Globalization
Imports MyFITS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared set-up: a temporary folder for the test files (test.runsettings gives the test host a
''' home of its own for the settings), the invariant culture, the program's main window and FITS
''' files written with MyFITS.
''' </summary>
Public Module TestEnvironment
    Public ReadOnly Home As String = CreateHome()

    Private Function CreateHome() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "photort-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Home, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The program's main window (its default instance), shown.</summary>
    Public Function MainWindow() As Global.PhotoRT.PhotoRT
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim main As Global.PhotoRT.PhotoRT = Global.My.MyProject.Forms.PhotoRT
        If Not main.Visible Then main.Show()
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>
    ''' Runs action while a timer answers each message box it shows with the button whose text is
    ''' answer (or closes it); returns the boxes' captions and texts.
    ''' </summary>
    Public Function AnswerMessageBoxes(action As Action, Optional answer As String = "") As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                                       If box Is Nothing Then Return
                                       ' The message box draws its text itself; it is read from the box's string fields.
                                       Dim fields = box.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(f) f.FieldType Is GetType(String))
                                       shown.Add(box.Text & ": " & String.Join(" ", fields.Select(Function(f) f.GetValue(box))))
                                       Dim button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                                       If button IsNot Nothing Then button.PerformClick() Else box.Close()
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    ''' <summary>Starts a loopback stand-in server (python3 script under stubs/) and returns it with the address it printed.</summary>
    Public Function StartStub(script As String, arguments As String, ByRef address As String) As Process
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        Dim start As New ProcessStartInfo("python3", """" & Path.Combine(stubs, script) & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim server As Process = Process.Start(start)
        address = server.StandardOutput.ReadLine()
        Return server
    End Function

    ''' <summary>Writes image (x, y) as a FITS file with the given header keys.</summary>
    Public Function WriteFits(file As String, image As Double(,), Optional precision As TypeCode = TypeCode.UInt16, Optional keys As String() = Nothing) As String
        Dim fits As New FITSImage(file, True)
        fits.SetImage(image)
        If keys IsNot Nothing Then
            For i As Integer = 0 To keys.Length - 1 Step 2
                fits.Header.SetKey(keys(i), keys(i + 1))
            Next
        End If
        fits.WriteImage(file, precision, False)
        Return file
    End Function

    ''' <summary>A background level plus Gaussian stars (x, y, peak, sigma), one after another in stars.</summary>
    Public Function StarField(width As Integer, height As Integer, background As Double, ParamArray stars As Double()) As Double(,)
        Dim image(width - 1, height - 1) As Double
        For x As Integer = 0 To width - 1
            For y As Integer = 0 To height - 1
                image(x, y) = background
                For s As Integer = 0 To stars.Length - 1 Step 4
                    Dim r2 As Double = (x - stars(s)) ^ 2 + (y - stars(s + 1)) ^ 2
                    image(x, y) += stars(s + 2) * Math.Exp(-r2 / (2 * stars(s + 3) ^ 2))
                Next
            Next
        Next
        Return image
    End Function
End Module
