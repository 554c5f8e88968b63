' Runs the built CRLF.exe under mono as a user does: one path argument, a temp folder as the working
' folder, and OK pressed on any CRLF message box. Then reads the files it wrote.
Public Class CRLFTests
    Implements IDisposable

    ''' <summary>
    ''' Four folders up from the test binaries is taken as the project root, under which the built
    ''' program and the stubs folder are found.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Private Shared ReadOnly Exe As String = Path.Combine(Root, "src/bin/Debug/net48/CRLF.exe")
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.Latin1
    ''' <summary>
    ''' Each test gets its own fresh temp folder as the working folder, and Dispose deletes it with
    ''' all it holds.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateTempSubdirectory("crlf").FullName
    Private ReadOnly Home As String = Path.Combine(Work, "home")

    ''' <summary>Runs CRLF.exe with Args, presses OK on its box, and tells whether one was shown.</summary>
    Private Function Run(ParamArray Args As String()) As Boolean
        Dim Start As New ProcessStartInfo("mono") With {.WorkingDirectory = Work}
        Start.ArgumentList.Add(Exe)
        For Each Arg In Args
            Start.ArgumentList.Add(Arg)
        Next
        Start.Environment("MONO_IOMAP") = "all"
        Start.Environment("ALSA_CONFIG_PATH") = Path.Combine(Root, "stubs/asound.conf")
        Start.Environment("HOME") = Home
        ' xdotool starts alongside the program; with --sync it waits for a window titled exactly
        ' CRLF, then sends it Return.
        Using Program = Process.Start(Start), Press = Process.Start("xdotool", "search --sync --name ^CRLF$ key --window %1 Return")
            Dim Ended = Program.WaitForExit(60000)
            ' A hung program is killed before the assert fails, so no process outlives the test.
            If Not Ended Then Program.Kill()
            Assert.True(Ended, "CRLF did not end")
            Assert.Equal(0, Program.ExitCode)
            ' If xdotool ended with exit code 0 within two seconds, it found the box and pressed
            ' it; otherwise it is still waiting, so no box was shown.
            If Press.WaitForExit(2000) Then Return Press.ExitCode = 0
            Press.Kill()
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Reads end_sound.raw in the working folder, which only counts as played when it has bytes.
    ''' </summary>
    Private Function SoundPlayed() As Boolean
        Dim Sound As New FileInfo(Path.Combine(Work, "end_sound.raw"))
        Return Sound.Exists AndAlso Sound.Length > 0
    End Function

    <Fact>
    Sub EdlKeepsSevenBitsAndBreaksOnCr()
        Dim Edl = Path.Combine(Work, "list.edl")
        ' Traced: &HC1 with its top bit cleared is &H41, "A"; LF, Tab and Chr(1) are dropped; each
        ' CR becomes CRLF, giving "AA" CRLF "BCDE" CRLF.
        File.WriteAllText(Edl, "A" & ChrW(&HC1) & vbCr & "B" & vbLf & "C" & vbTab & "D" & ChrW(1) & "E" & vbCr, Latin1)
        Assert.False(Run(Edl))
        Assert.Equal("AA" & vbCrLf & "BCDE" & vbCrLf, File.ReadAllText(Edl & ".txt", Latin1))
        Assert.True(SoundPlayed())
    End Sub

    <Fact>
    Sub TxtWithLoneBreaksGetsOnlyTec()
        ' The space in the folder name checks that a path with spaces arrives as one argument.
        Dim Folder = Directory.CreateDirectory(Path.Combine(Work, "my dir")).FullName
        File.WriteAllText(Path.Combine(Folder, "memo.txt"), "a" & vbLf & "b" & vbCr & "c" & ChrW(2) & "d", Latin1)
        Assert.False(Run(Path.Combine(Folder, "memo.txt")))
        ' Lone LF and lone CR each become CRLF, and Chr(2) stays.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & ChrW(2) & "d", File.ReadAllText(Path.Combine(Folder, "memo_TEC.txt"), Latin1))
        Assert.False(File.Exists(Path.Combine(Folder, "memo_PRO.txt")))
        Assert.True(SoundPlayed())
    End Sub

    <Fact>
    Sub CapWithMixedOrderBreaksGetsTecAndPro()
        File.WriteAllText(Path.Combine(Work, "log.cap"), "a" & vbLf & vbCr & "b" & vbCr & vbCr & vbLf & "c", Latin1)
        Assert.False(Run(Path.Combine(Work, "log.cap")))
        ' Traced: LF CR gives two CRLFs and CR CR LF gives two more in TEC, while PRO keeps one
        ' CRLF per run of breaks.
        Assert.Equal("a" & vbCrLf & vbCrLf & "b" & vbCrLf & vbCrLf & "c", File.ReadAllText(Path.Combine(Work, "log_TEC.cap"), Latin1))
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c", File.ReadAllText(Path.Combine(Work, "log_PRO.cap"), Latin1))
    End Sub

    <Fact>
    Sub RefusalsShowABoxAndLeaveNoOutput()
        ' The inputs cover an upper-case extension, UTF-16 and UTF-32 byte order marks, an empty
        ' file, and one whose only break is already CRLF.
        Dim Refused = New Dictionary(Of String, String) From {
            {"memo.Txt", "a" & vbLf},
            {"utf16.txt", ChrW(&HFE) & ChrW(&HFF) & "a" & vbLf},
            {"utf32.txt", ChrW(&HFF) & ChrW(&HFE) & ChrW(0) & ChrW(0) & "a" & vbLf},
            {"empty.txt", ""},
            {"fine.txt", "a" & vbCrLf & vbTab & "b" & ChrW(&HE9)}}
        For Each Name In Refused.Keys
            Dim Input = Path.Combine(Work, Name)
            File.WriteAllText(Input, Refused(Name), Latin1)
            ' EndsWith is case-sensitive, so memo.Txt gets no stale outputs.
            If Name.EndsWith(".txt") Then
                File.WriteAllText(Path.ChangeExtension(Input, Nothing) & "_TEC.txt", "old")
                File.WriteAllText(Path.ChangeExtension(Input, Nothing) & "_PRO.txt", "old")
            End If
            Assert.True(Run(Input), Name)
        Next
        ' Only the inputs may remain, so stale TEC and PRO files must be gone and nothing new
        ' written.
        Assert.Equal(Refused.Keys.Order(), Directory.GetFiles(Work).Select(AddressOf Path.GetFileName).Order())
    End Sub

    <Fact>
    Sub NoFileInstallsTheSendToShortcut()
        Directory.CreateDirectory(Path.Combine(Home, "SendTo"))
        Directory.CreateDirectory(Path.Combine(Home, "AllUsersDesktop"))
        File.WriteAllText(Path.Combine(Home, "SendTo", "CRLF.lnk"), "old")
        File.WriteAllText(Path.Combine(Home, "AllUsersDesktop", "CRLF.lnk"), "stale")
        Assert.True(Run())
        ' Backslashes become slashes so separator style does not matter.
        Assert.Equal(Exe, File.ReadAllText(Path.Combine(Home, "SendTo", "CRLF.lnk")).Replace("\", "/"))
        Assert.False(File.Exists(Path.Combine(Home, "AllUsersDesktop", "CRLF.lnk")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Work, True)
    End Sub

End Class
