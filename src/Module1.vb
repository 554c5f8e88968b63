' Converts a text-like file named on the command line to CR LF line endings, or, with no argument,
' installs a Send To shortcut to itself and shows usage. The extension picks the route. For .edl
' files, each byte's high bit is cleared, CR is expanded to CR LF, other control bytes are
' dropped, and the result is written beside the input. For .txt and .cap files, UTF-16 and UTF-32
' byte order marks and empty files are refused, and the file is scanned for bare CR, bare LF or
' stray control bytes; if any are found, a _TEC copy is always written and a _PRO copy is added
' when mixed LF/CR runs appear. Both routes work on a 1-based byte array with slot 0 unused, and
' every early stop shows a message box and ends the process, while a sound plays only when a run
' reaches the end.
Imports System.IO
Imports System.Windows.Forms
Imports Scripting

Module Module1

    Property App As Object

    ''' <summary>
    ''' This is the single entry point, and all state lives in locals. Each run either falls through
    ''' to the closing sound or terminates the process with End after a message box.
    ''' </summary>
    Sub main()
        Dim FSO As Scripting.FileSystemObject
        Dim File_Path As String
        Dim Ext As String
        Dim byteData() As Byte
        Dim byteCode As Byte
        Dim byteCode1 As Byte
        Dim byteCode2 As Byte
        Dim byteCode3 As Byte
        Dim Output_Data() As Byte
        Dim I As Integer
        Dim Found As Boolean
        Dim Read_Pos As Long
        Dim Write_Pos As Long
        Dim ShellObj As Object
        Dim MyShortcut As Object
        Dim Output_Path As String


        ' FSO is used only for GetExtensionName below.
        FSO = CreateObject("Scripting.FileSystemObject")
        ' Command() returns the whole argument string, and it is treated as one path. When it
        ' starts with a quote, the first and last characters are cut, so a quoted C:\a b.txt
        ' becomes C:\a b.txt.
        File_Path = Command()
        If Strings.Left(File_Path, 1) = """" Then
            File_Path = Strings.Mid(File_Path, 2, Len(File_Path) - 2)
        End If
        ' With no argument, the program installs itself: old CRLF.lnk shortcuts in Send To and on
        ' the all-users desktop are removed, a new one in Send To is pointed at CRLF.exe in the
        ' startup folder, usage is shown, and the process ends without touching any file.
        If File_Path = "" Then
            ShellObj = CreateObject("WScript.Shell")
            File.Delete(ShellObj.SpecialFolders("SendTo") & "\" & "CRLF.lnk")
            File.Delete(ShellObj.SpecialFolders("AllUsersDesktop") & "\" & "CRLF.lnk")
            MyShortcut = ShellObj.CreateShortcut(ShellObj.SpecialFolders("SendTo") & "\" & "CRLF.lnk")
            With MyShortcut
                .TargetPath = System.Windows.Forms.Application.StartupPath & "\" & "CRLF.exe"
                .Save()
            End With

            MyShortcut = Nothing
            ShellObj = Nothing

            MsgBox("《使用方法》" & vbCrLf & vbCrLf & _
                 "ファイルを選択 ⇒　右クリック ⇒　送る ⇒　【CRLF】 を選択  ", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")

            FSO = Nothing
            End
        End If

        ' The extension match is case-sensitive, so only all-lower or all-upper spellings pass and
        ' a.Txt is rejected. Ext keeps its leading dot and is reused below both to choose the
        ' route and to build output names.
        Ext = "." & FSO.GetExtensionName(File_Path)
        Select Case Ext
            Case ".edl", ".EDL", ".txt", ".TXT", ".cap", ".CAP"
                'ok
            Case Else
                MsgBox("拡張子 " & Ext & " は適用外です。終了します。" & vbCrLf & "( 処理可能拡張子：*.txt  *.cap  *.edl )", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                FSO = Nothing
                End
        End Select


        ' byteData gets Length + 1 slots and the file is read starting at index 1, so slot 0 stays
        ' zero and byteData.Length - 1 equals the file size. For example, a 3-byte file gives
        ' indices 0 to 3, with data in 1 to 3. Every loop below relies on this 1-based layout.
        Using Fs As New IO.FileStream(File_Path, IO.FileMode.Open, IO.FileAccess.Read)
            '読み込む
            ReDim byteData(CInt(Fs.Length))
            Fs.Read(byteData, 1, Fs.Length)
        End Using

        Select Case Ext
            Case ".edl", ".EDL"

                ' Output_Data starts with only the unused slot 0 and grows by ReDim Preserve one
                ' element per written byte. Write_Pos is therefore always both its upper bound and
                ' the count of bytes produced.
                Read_Pos = 0
                Write_Pos = 0
                ReDim Output_Data(0)

                ' Read_Pos is raised before use, so indices 1 to Length - 1 are read. An empty .edl
                ' file yields an empty output.
                Do While Read_Pos < byteData.Length - 1
                    Read_Pos = Read_Pos + 1
                    ' Masking with &H7F clears the high bit before classifying, so 0xC1 becomes
                    ' 0x41 and is kept as A, while 0x8D becomes 13 and is expanded like a CR.
                    ' Every masked value below 32 other than CR is dropped, including LF and tab,
                    ' so input CR LF comes out as one CR LF and a bare LF vanishes.
                    byteCode = byteData(Read_Pos) And &H7F
                    Select Case byteCode
                        Case 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                        ' Masked values never exceed 127, so this case copies only bytes 32 to
                        ' 127.
                        Case Is >= 32
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = byteCode
                    End Select

                    ' Pending window messages are processed once per input byte, here and in each
                    ' conversion loop below.
                    Application.DoEvents()
                Loop

                ' The .edl result keeps the full input name and appends .txt, so a.edl becomes
                ' a.edl.txt and the input is never overwritten.
                Output_Path = File_Path & ".txt"
                Using Fs As New IO.FileStream(Output_Path, IO.FileMode.Create, IO.FileAccess.Write)
                    ' Output_Data is also 1-based with slot 0 unused, so the write starts at offset
                    ' 1 and takes Length - 1 bytes. An empty result writes a zero-byte file.
                    Fs.Write(Output_Data, 1, Output_Data.Length - 1)
                End Using

            Case ".txt", ".TXT", ".cap", ".CAP"

                ' Output_Path is the input path minus its extension, so C:\w\log.txt gives
                ' C:\w\log and the outputs C:\w\log_TEC.txt and C:\w\log_PRO.txt. Both are deleted
                ' first, so an early stop below, or a run that writes no _PRO file, leaves no
                ' output from an earlier run.
                Output_Path = Strings.Left(File_Path, Len(File_Path) - Len(Ext))
                File.Delete(Output_Path & "_TEC" & Ext)
                File.Delete(Output_Path & "_PRO" & Ext)

                'BOM検知
                If byteData.Length >= 5 Then
                    ' Length >= 5 means at least four file bytes, in slots 1 to 4. The UTF-32
                    ' marks are tested before the two-byte ones because FF FE 00 00 also starts
                    ' with the UTF-16 little-endian mark FF FE and would otherwise be reported as
                    ' UTF-16.
                    If byteData(1) = 0 And byteData(2) = 0 And byteData(3) = &HFE And byteData(4) = &HFF Then
                        MsgBox("Unicode / UTF-32 Big endian です。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                        FSO = Nothing
                        End
                    ElseIf byteData(1) = &HFF And byteData(2) = &HFE And byteData(3) = 0 And byteData(4) = 0 Then
                        MsgBox("Unicode / UTF-32 Little endian です。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                        FSO = Nothing
                        End
                    End If
                End If

                ' Length >= 3 means at least two file bytes. Only these four byte order marks stop
                ' the run; any other leading bytes go on to the scan as single-byte text.
                If byteData.Length >= 3 Then
                    'BOMチェック
                    If byteData(1) = &HFE And byteData(2) = &HFF Then
                        MsgBox("Unicode / UTF-16 Big endian です。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                        FSO = Nothing
                        End
                    ElseIf byteData(1) = &HFF And byteData(2) = &HFE Then
                        MsgBox("Unicode / UTF-16 Little endian です。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                        FSO = Nothing
                        End
                    End If
                End If

                ' Length <= 1 means only the unused slot exists, so the file has zero bytes. A
                ' file that short already skipped both BOM checks above.
                If byteData.Length <= 1 Then
                    MsgBox("空のファイルです。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                    FSO = Nothing
                    End
                End If

                ' This pre-scan stops at the first byte the conversion would change: a bare LF, a
                ' CR not followed by LF, or a control byte other than tab. A CR LF pair is stepped
                ' over as a unit, so A CR LF B sets nothing, while A LF B sets Found at the LF.
                Read_Pos = 1
                Found = False
                Do While Read_Pos <= byteData.Length - 1
                    byteCode = byteData(Read_Pos)
                    Select Case byteCode
                        Case 10
                            Found = True
                            Exit Do
                        Case 13
                            ' AndAlso keeps the lookahead from reading past the last slot, so a CR
                            ' as the final byte counts as bare and sets Found.
                            If Read_Pos + 1 <= byteData.Length - 1 AndAlso byteData(Read_Pos + 1) = 10 Then
                                Read_Pos = Read_Pos + 1
                            Else
                                Found = True
                                Exit Do
                            End If
                        ' Tab and every byte from 32 to 255 are accepted as they are, so bytes of
                        ' multibyte text pass untouched.
                        Case 9, 32 To 255
                        Case Else
                            Found = True
                            Exit Do
                    End Select
                    Read_Pos = Read_Pos + 1
                Loop

                ' When nothing needs changing, no output is written at all and the process ends.
                If Found = False Then
                    MsgBox("不正なコードはありませんでした。処理を中止します。", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "CRLF")
                    FSO = Nothing
                    End
                End If

                ' The _TEC pass turns each bare LF, bare CR and CR LF into exactly one CR LF and
                ' copies every other byte, control bytes included. Each break is handled on its
                ' own, so CR CR LF becomes two pairs (the first CR alone, then CR LF), and LF CR
                ' also becomes two pairs.
                Read_Pos = 1
                Write_Pos = 0
                ReDim Output_Data(0)


                Do While Read_Pos <= byteData.Length - 1
                    Select Case byteData(Read_Pos)
                        Case 10
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                            Read_Pos = Read_Pos + 1
                        Case 13
                            ' A CR followed by LF consumes both bytes; the Read_Pos step after the
                            ' pair is written moves past the LF.
                            If Read_Pos + 1 <= byteData.Length - 1 AndAlso byteData(Read_Pos + 1) = 10 Then
                                Read_Pos = Read_Pos + 1
                            End If
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                            Read_Pos = Read_Pos + 1
                        Case Else
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = byteData(Read_Pos)
                            Read_Pos = Read_Pos + 1
                    End Select

                    Application.DoEvents()
                Loop

                ' The _TEC file is always written once the scan has found something.
                Using Fs As New IO.FileStream(Output_Path & "_TEC" & Ext, IO.FileMode.Create, IO.FileAccess.Write)
                    Fs.Write(Output_Data, 1, Output_Data.Length - 1)
                End Using

                ' The _PRO pass drops control bytes other than tab, CR and LF, and rewrites line
                ' breaks using up to four bytes of lookahead. Found now records whether a
                ' mixed-order break was found.
                Found = False

                Read_Pos = 1
                Write_Pos = 0
                ReDim Output_Data(0)


                Do While Read_Pos <= byteData.Length - 1

                    ' The four-byte window is refilled from the current position on every pass,
                    ' because the branches below may advance by up to four. Bytes past the end are
                    ' read as 0, and since 0 is neither CR nor LF, padding never extends a run; a
                    ' run at the end of the file is handled like one followed by ordinary text.
                    If Read_Pos = byteData.Length - 1 Then
                        byteCode = byteData(Read_Pos)
                        byteCode1 = 0
                        byteCode2 = 0
                        byteCode3 = 0
                    ElseIf Read_Pos + 1 = byteData.Length - 1 Then
                        byteCode = byteData(Read_Pos)
                        byteCode1 = byteData(Read_Pos + 1)
                        byteCode2 = 0
                        byteCode3 = 0
                    ElseIf Read_Pos + 2 = byteData.Length - 1 Then
                        byteCode = byteData(Read_Pos)
                        byteCode1 = byteData(Read_Pos + 1)
                        byteCode2 = byteData(Read_Pos + 2)
                        byteCode3 = 0
                    Else
                        byteCode = byteData(Read_Pos)
                        byteCode1 = byteData(Read_Pos + 1)
                        byteCode2 = byteData(Read_Pos + 2)
                        byteCode3 = byteData(Read_Pos + 3)
                    End If

                    ' Dropped control bytes do not set Found.
                    If byteCode < 32 And byteCode <> 13 And byteCode <> 10 And byteCode <> 9 Then

                        Read_Pos = Read_Pos + 1

                    ElseIf byteCode = 10 Then

                        ' A run of up to four LFs becomes the same number of CR LF pairs, and
                        ' longer runs continue on the next pass. If the run ends in a CR, the LFs
                        ' and that CR together yield a single CR LF and set Found. For example, LF
                        ' LF CR becomes one CR LF.
                        Read_Pos = Read_Pos + 1
                        If byteCode1 = 10 Then
                            Read_Pos = Read_Pos + 1
                            If byteCode2 = 10 Then
                                Read_Pos = Read_Pos + 1
                                If byteCode3 = 10 Then
                                    Read_Pos = Read_Pos + 1
                                    For I = 1 To 4
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 13
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 10
                                    Next I
                                ElseIf byteCode3 = 13 Then
                                    Found = True
                                    Read_Pos = Read_Pos + 1
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 13
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 10
                                Else
                                    For I = 1 To 3
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 13
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 10
                                    Next I
                                End If
                            ElseIf byteCode2 = 13 Then
                                Found = True
                                Read_Pos = Read_Pos + 1
                                Write_Pos = Write_Pos + 1
                                ReDim Preserve Output_Data(Write_Pos)
                                Output_Data(Write_Pos) = 13
                                Write_Pos = Write_Pos + 1
                                ReDim Preserve Output_Data(Write_Pos)
                                Output_Data(Write_Pos) = 10
                            Else
                                For I = 1 To 2
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 13
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 10
                                Next I
                            End If
                        ElseIf byteCode1 = 13 Then
                            Found = True
                            Read_Pos = Read_Pos + 1
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                        Else
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                        End If

                    ElseIf byteCode = 13 Then

                        ' A run of up to four CRs becomes that many CR LF pairs, and CR LF stays
                        ' one pair. If a run of two or more CRs ends in LF, the run and that LF
                        ' yield a single CR LF and set Found. For example, CR CR LF becomes one CR
                        ' LF.
                        Read_Pos = Read_Pos + 1
                        If byteCode1 = 13 Then
                            Read_Pos = Read_Pos + 1
                            If byteCode2 = 13 Then
                                Read_Pos = Read_Pos + 1
                                If byteCode3 = 13 Then
                                    Read_Pos = Read_Pos + 1
                                    For I = 1 To 4
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 13
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 10
                                    Next I
                                ElseIf byteCode3 = 10 Then
                                    Found = True
                                    Read_Pos = Read_Pos + 1
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 13
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 10
                                Else
                                    For I = 1 To 3
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 13
                                        Write_Pos = Write_Pos + 1
                                        ReDim Preserve Output_Data(Write_Pos)
                                        Output_Data(Write_Pos) = 10
                                    Next I
                                End If
                            ElseIf byteCode2 = 10 Then
                                Found = True
                                Read_Pos = Read_Pos + 1
                                Write_Pos = Write_Pos + 1
                                ReDim Preserve Output_Data(Write_Pos)
                                Output_Data(Write_Pos) = 13
                                Write_Pos = Write_Pos + 1
                                ReDim Preserve Output_Data(Write_Pos)
                                Output_Data(Write_Pos) = 10
                            Else
                                For I = 1 To 2
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 13
                                    Write_Pos = Write_Pos + 1
                                    ReDim Preserve Output_Data(Write_Pos)
                                    Output_Data(Write_Pos) = 10
                                Next I
                            End If
                        ElseIf byteCode1 = 10 Then
                            ' CR LF is kept as a single pair without setting Found. Files whose
                            ' breaks are only CR LF, bare CR or bare LF therefore never produce a
                            ' _PRO file.
                            Read_Pos = Read_Pos + 1
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                        Else
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 13
                            Write_Pos = Write_Pos + 1
                            ReDim Preserve Output_Data(Write_Pos)
                            Output_Data(Write_Pos) = 10
                        End If
                    Else
                        ' Tab and bytes 32 and above are copied unchanged.
                        Write_Pos = Write_Pos + 1
                        ReDim Preserve Output_Data(Write_Pos)
                        Output_Data(Write_Pos) = byteData(Read_Pos)
                        Read_Pos = Read_Pos + 1

                    End If

                    Application.DoEvents()
                Loop


                ' The _PRO file is written only when a mixed run was merged. For A LF CR B, the
                ' _TEC file holds A CR LF CR LF B, while this pass writes A CR LF B.
                If Found = True Then
                    Using Fs As New IO.FileStream(Output_Path & "_PRO" & Ext, IO.FileMode.Create, IO.FileAccess.Write)
                        Fs.Write(Output_Data, 1, Output_Data.Length - 1)
                    End Using
                End If

        End Select

        ' The embedded End_Sound resource plays to completion before main returns. Runs that
        ' stopped with End never reach this point, so the sound follows only a run that reached
        ' the end.
        Using Sound_Source As Stream = My.Resources.End_Sound
            My.Computer.Audio.Play(Sound_Source, AudioPlayMode.WaitToComplete)
        End Using


        FSO = Nothing
    End Sub

End Module
