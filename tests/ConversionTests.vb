' Runs pngbmpChange.exe under Mono as its users do, in a temporary folder, on images made here.
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' Each test class instance gets its own random folder under the temp path, so tests never see
    ''' one another's files.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively also removes the Desktop, Pics and output files that the tests
        ' create.
        Directory.Delete(Folder, True)
    End Sub

    Private Sub Run(ByVal args As String, Optional ByVal home As String = Nothing)
        ' The assembly path is quoted so that a path with spaces stays one argument; args is
        ' appended unquoted, so callers quote their own paths.
        Dim info As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """ " & args)
        info.UseShellExecute = False
        info.WorkingDirectory = Folder
        ' The drop tests point HOME at Folder, so the program's Desktop output lands in
        ' Folder\Desktop.
        If home IsNot Nothing Then info.EnvironmentVariables("HOME") = home
        Using program As Process = Process.Start(info)
            ' WaitForExit returns False after 60000 ms, which fails the test instead of letting it
            ' hang.
            Assert.True(program.WaitForExit(60000), "the program did not end")
        End Using
    End Sub

    Private Sub MakeImage(ByVal name As String, ByVal format As Imaging.ImageFormat)
        ' A 4 by 3 bitmap with one red pixel gives every format a small, non-blank image to write.
        Using image As New Bitmap(4, 3)
            image.SetPixel(1, 1, Color.Red)
            image.Save(Path.Combine(Folder, name), format)
        End Using
    End Sub

    ' Tells the written format by the file's first bytes.
    Private Function Kind(ByVal name As String) As String
        ' BitConverter.ToString gives the first two bytes as dash-separated hex pairs, such as
        ' "42-4D".
        Dim head As String = BitConverter.ToString(File.ReadAllBytes(Path.Combine(Folder, name)), 0, 2)
        Select Case head
            Case "42-4D" : Return "BMP"
            Case "FF-D8" : Return "JPEG"
            Case "47-49" : Return "GIF"
            Case "89-50" : Return "PNG"
            Case "49-49", "4D-4D" : Return "TIFF"
            Case "00-00" : Return "ICO"
        End Select
        ' Unknown headers come back as their hex, so a failed assertion shows the bytes that were
        ' actually written.
        Return head
    End Function

    Private Function Lines(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, name))
    End Function

    <Fact>
    Public Sub NoArgumentEndsAndWritesNothing()
        Run("")
        ' With no argument, the folder must stay completely empty: no output file and no ini file.
        Assert.Empty(Directory.GetFileSystemEntries(Folder))
    End Sub

    <Fact>
    Public Sub SavesAsBmp()
        MakeImage("red.png", Imaging.ImageFormat.Png)
        ' The argument is "source,destination" with no format field, and the expected result is
        ' BMP.
        Run("red.png,out.img")
        Assert.Equal("BMP", Kind("out.img"))
    End Sub

    <Fact>
    Public Sub SavesInTheNumberedFormat()
        MakeImage("red.png", Imaging.ImageFormat.Png)
        ' Index i pairs formats(i) with expected(i); "6", "7" and "x" all expect BMP, and each run
        ' writes its own outI file.
        Dim formats() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "x"}
        Dim expected() As String = {"BMP", "JPEG", "GIF", "PNG", "ICO", "TIFF", "BMP", "BMP", "BMP"}
        For i As Integer = 0 To formats.Length - 1
            Run("red.png,out" & i & "," & formats(i))
            Assert.Equal(expected(i), Kind("out" & i))
        Next
    End Sub

    <Fact>
    Public Sub DeletesTheSource()
        MakeImage("red.png", Imaging.ImageFormat.Png)
        ' The fourth field is "1", and with it the source file is expected to be gone after a JPEG
        ' is written.
        Run("red.png,out.img,1,1")
        Assert.Equal("JPEG", Kind("out.img"))
        Assert.False(File.Exists(Path.Combine(Folder, "red.png")))
    End Sub

    <Fact>
    Public Sub WritesProgressOnlyIntoAnExistingIni()
        MakeImage("red.png", Imaging.ImageFormat.Png)
        ' System appears in both sections, so the check proves that only the [Env] value changes
        ' and that line order and Keep survive.
        File.WriteAllLines(Path.Combine(Folder, "progress.ini"), {"[Other]", "System=0", "[Env]", "System=0", "Keep=yes"})
        Run("red.png,out.img,2,progress.ini")
        ' An ini that does not exist is not created, but the conversion still happens.
        Run("red.png,out2.img,2,missing.ini")
        Assert.Equal({"[Other]", "System=0", "[Env]", "System=2", "Keep=yes"}, Lines("progress.ini"))
        Assert.Equal("GIF", Kind("out.img"))
        Assert.Equal("GIF", Kind("out2.img"))
        Assert.False(File.Exists(Path.Combine(Folder, "missing.ini")))
    End Sub

    <Fact>
    Public Sub WritesLocalApplicationData()
        File.WriteAllText(Path.Combine(Folder, "have.ini"), "")
        Run("LocalApplicationData,have.ini")
        Run("LocalApplicationData,new.ini")
        Dim folderPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' have.ini existed but was empty and gains System=2 plus the folder path; new.ini gets
        ' only System=3.
        Assert.Equal({"[Env]", "System=2", "LocalApplicationData=" & folderPath}, Lines("have.ini"))
        Assert.Equal({"[Env]", "System=3"}, Lines("new.ini"))
    End Sub

    <Fact>
    Public Sub GetIniReadsWhatPutIniWrote()
        Dim ini As String = Path.Combine(Folder, "get.ini")
        ' PutIni and GetIni are called in-process on a Form1, and GetIni returns the given default
        ' for an absent key.
        Using form As New Form1
            form.PutIni("Env", "System", "5", ini)
            Assert.Equal("5", form.GetIni("Env", "System", "none", ini))
            Assert.Equal("none", form.GetIni("Env", "Missing", "none", ini))
        End Using
    End Sub

    <Fact>
    Public Sub DropsAPngOntoTheDesktopAsBmp()
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        Directory.CreateDirectory(Path.Combine(Folder, "Pics"))
        ' The spaces and the extra dot in the name check that only the last extension is replaced
        ' and that the quoted full path stays one argument.
        MakeImage(Path.Combine("Pics", "My a.b.png"), Imaging.ImageFormat.Png)
        Run("""" & Path.Combine(Folder, "Pics", "My a.b.png") & """", Folder)
        Assert.Equal("BMP", Kind(Path.Combine("Desktop", "My a.b.bmp")))
    End Sub

    <Fact>
    Public Sub DropsABmpOntoTheDesktopAsJpeg()
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        MakeImage("Blue.bmp", Imaging.ImageFormat.Bmp)
        Run("Blue.bmp", Folder)
        Assert.Equal("JPEG", Kind(Path.Combine("Desktop", "Blue.jpg")))
        ' Unlike DeletesTheSource, a dropped file keeps its source.
        Assert.True(File.Exists(Path.Combine(Folder, "Blue.bmp")))
    End Sub

    <Fact>
    Public Sub DropOfAMissingOrOtherFileWritesNothing()
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        File.WriteAllText(Path.Combine(Folder, "note.txt"), "")
        Run("Missing.png", Folder)
        Run("note.txt", Folder)
        ' Apart from note.txt itself, no file may exist anywhere under Folder, including Desktop.
        Assert.Empty(Directory.GetFiles(Folder, "*", SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith("note.txt")))
    End Sub
End Class
