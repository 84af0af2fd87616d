Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the stand-in host as its user does. The first ANAGLYPH in a drawing shows the perspective
''' box, which a background thread records and closes.
''' </summary>
Public Class AnaglyphTests
    ' Seen from the front, z up, 24 x 16 at the target: a vertical line through the target.
    Const LineDrawing As String = "VIEW 0 0 0 0 -30 0 0 0 1 24 16" & vbLf & "LINE 0 0 -5 0 0 5"
    ''' <summary>
    ''' Titles of the forms the closer thread has shut, in order; every test shares it, so a test
    ''' that checks it empties it first.
    ''' </summary>
    Shared ReadOnly boxes As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' A new random folder in the temp directory for each test instance, so the drawings and
    ''' pictures of different tests do not meet.
    ''' </summary>
    ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Shared Sub New()
        ' One background thread for the whole class polls every 100 ms and closes each open form,
        ' so a box left waiting for the user cannot hold up the run; being a background thread, it
        ' does not keep the test process alive.
        Dim closer As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(100)
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        ' The close runs through BeginInvoke on the form's own thread, since
                        ' WinForms controls must be used from the thread that made them.
                        box.BeginInvoke(New Action(Sub()
                                                       boxes.Enqueue(box.Text)
                                                       box.Close()
                                                   End Sub))
                    Next
                Loop
            End Sub) With {.IsBackground = True}
        closer.Start()
    End Sub

    Private Function Run(ParamArray lines As String()) As String
        File.WriteAllText(Path.Combine(folder, "part.dwg"), LineDrawing)
        Dim output As New StringWriter, stdout As TextWriter = Console.Out
        ' Answers are joined with line feeds plus a final one so the last is read as a line; after
        ' it ReadLine gives Nothing and the host's loop ends.
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf))
        Console.SetOut(output)
        ' The add-in path is this test assembly, the one that defines MyCommands.
        Host.Main({GetType(MyCommands).Assembly.Location, Path.Combine(folder, "part.dwg")})
        Console.SetOut(stdout)
        Return output.ToString()
    End Function

    Private Function Count(text As String, part As String) As Integer
        ' Splitting on part gives one more piece than it has matches: "a<b>c<b>" splits into three
        ' pieces, so the count is 2.
        Return text.Split({part}, StringSplitOptions.None).Length - 1
    End Function

    ''' <summary>A picture, and the columns of the non-white pixels in its middle row.</summary>
    Private Function Picture(name As String, ByRef marks As List(Of Integer)) As Bitmap
        Dim bmp As New Bitmap(Path.Combine(folder, "part-" & name & ".png"))
        ' The middle row is Height \ 2, which is row 20 for a 40-pixel picture; any pixel other
        ' than white counts as a mark.
        marks = Enumerable.Range(0, bmp.Width).Where(Function(x) bmp.GetPixel(x, bmp.Height \ 2) <> Color.FromArgb(255, 255, 255)).ToList()
        Return bmp
    End Function

    <Fact>
    Public Sub LoadWritesBannerAndHostRefusesUnknownCommand()
        Dim output As String = Run("NOSUCH")
        Assert.Contains("ANAGLYPH command loaded.", output)
        Assert.Contains("Unknown command ""NOSUCH"".", output)
        ' With no drawing open, the add-in still loads.
        Host.Main({GetType(MyCommands).Assembly.Location})
    End Sub

    <Fact>
    Public Sub OptionsKeepAnswersEnterKeepsDefaultCancelStops()
        Dim output As String = Run("ANAGLYPHOPTIONS", "0.5", "y", "AnaglyphOptions", ChrW(27), "anaglyfmožnosti", "", "")
        Assert.Equal(2, Count(output, "<0.50>"))
        Assert.Equal(2, Count(output, "Keep separate"))
        Assert.Contains("(no anaglyph)? <Yes>", output)
    End Sub

    <Fact>
    Public Sub AnaglyphSwitchesToPerspectiveThenMergesEyesRedCyan()
        While boxes.TryDequeue(Nothing)
        End While
        Dim output As String = Run("ANAGLYPHOPTIONS", "1", "", "ANAGLYPH", "ANAGLYPH", "0", "", "60", "Wireframe")
        ' Expects one perspective box in all, though ANAGLYPH runs twice.
        Assert.Equal({"Anaglyph Note"}, boxes.ToArray())
        Assert.Equal(1, Count(output, "Image width"))
        Assert.Contains("Eye distance <3.00>", output)
        Assert.Contains("Invalid input: 0", output)
        Assert.Contains("Exception in ANAGLYPH", output)
        Assert.False(File.Exists(Path.Combine(folder, "part-L.png")))
        Dim marks As List(Of Integer) = Nothing
        Using ana As Bitmap = Picture("ANA", marks)
            ' 60 wide by 40 high keeps the view's 24:16 ratio, since 60·16/24 = 40.
            Assert.Equal(New Size(60, 40), ana.Size)
            ' The line's leftmost mark is pure red and its rightmost pure cyan.
            Assert.Equal(Color.FromArgb(255, 0, 0), ana.GetPixel(marks.First(), 20))
            Assert.Equal(Color.FromArgb(0, 255, 255), ana.GetPixel(marks.Last(), 20))
        End Using
    End Sub

    <Fact>
    Public Sub AnaglyphKeepsSeparateLeftAndRightPictures()
        Run("ANAGLYPHOPTIONS", "1", "Yes", "ANAGLYPH", "ANAGLYPH", "8", "60", "")
        ' With separate pictures kept, no merged picture is expected.
        Assert.False(File.Exists(Path.Combine(folder, "part-ANA.png")))
        Dim left As List(Of Integer) = Nothing, right As List(Of Integer) = Nothing
        Picture("L", left).Dispose()
        Picture("R", right).Dispose()
        ' The line stands as far right of the centre (x = 30) for the left eye as left of it for the right.
        Assert.True(left.Single() > 31)
        ' A sum of 60 ± 1 means the two columns mirror each other about x = 30, allowing a pixel
        ' of rounding.
        Assert.InRange(left.Single() + right.Single(), 59, 61)
    End Sub

    <Fact>
    Public Sub ChannelsGoInPixelOrderAndGammaCorrectsEachChannel()
        Using bmp As New Bitmap(2, 1)
            bmp.SetPixel(0, 0, Color.FromArgb(10, 20, 30))
            bmp.SetPixel(1, 0, Color.FromArgb(40, 50, 60))
            Assert.Equal(New Byte() {10, 40}, ImageTools.ReadColor(bmp, 0))
            Assert.Equal(New Byte() {20, 50}, ImageTools.ReadColor(bmp, 1))
            Assert.Equal(New Byte() {30, 60}, ImageTools.ReadColor(bmp, 2))
            ' The pixels become (128, 128, 7) and (0, 255, 9) before the gamma step.
            ImageTools.SetColor(bmp, New List(Of Byte) From {128, 0}, New List(Of Byte) From {128, 255}, New List(Of Byte) From {7, 9})
            ImageTools.Gamma(bmp, 0.8, 2, 1)
            ' 255·(128/255)^1.25 = 107.7 and 255·(128/255)^0.5 = 180.7; gamma 1 keeps blue.
            Assert.Equal(Color.FromArgb(108, 181, 7), bmp.GetPixel(0, 0))
            ' 0 and 255 stay put under any gamma, since 0 and 1 raised to any positive power keep
            ' their value.
            Assert.Equal(Color.FromArgb(0, 255, 9), bmp.GetPixel(1, 0))
        End Using
    End Sub

End Class
