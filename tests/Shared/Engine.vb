Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Starts the engine as a chess GUI starts it: Milady.exe under Mono, in a fresh folder that holds
''' the data files beside it and the given Milady.cfg, fed the protocol lines on standard input.
''' Message boxes are dismissed with xdotool, as the README says.
''' </summary>
Friend Module Engine

    ''' <summary>The twenty legal replies of black to 1.e4.</summary>
    Public ReadOnly RepliesToE4 As String() = Split("a7a6 a7a5 b7b6 b7b5 c7c6 c7c5 d7d6 d7d5 e7e6 e7e5 f7f6 f7f5 g7g6 g7g5 h7h6 h7h5 b8a6 b8c6 g8f6 g8h6")

    ''' <summary>Cfg Nothing keeps the shipped Milady.cfg.</summary>
    Function Run(ByVal Cfg As String, ByVal Input As String, Optional ByVal Seconds As Integer = 120) As String
        Dim Here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "milady-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        For Each F As String In Directory.GetFiles(Here)
            Select Case Path.GetExtension(F).ToLower()
                Case ".exe", ".book", ".pgn", ".txt", ".fen", ".cfg"
                    File.Copy(F, Path.Combine(Dir, Path.GetFileName(F)))
            End Select
        Next
        If Cfg IsNot Nothing Then File.WriteAllText(Path.Combine(Dir, "Milady.cfg"), Cfg)

        Dim Exe As String = If(File.Exists(Path.Combine(Dir, "Milady325.exe")), "Milady325.exe", "Milady.exe")
        Dim Info As New ProcessStartInfo("mono", Exe)
        Info.WorkingDirectory = Dir
        Info.UseShellExecute = False
        Info.RedirectStandardInput = True
        Info.RedirectStandardOutput = True
        Using P As Process = Process.Start(Info)
            Dim Output = P.StandardOutput.ReadToEndAsync()
            P.StandardInput.Write(Input)
            P.StandardInput.Flush()
            Dim Waited As Integer = 0
            Do Until P.WaitForExit(1000)
                Waited += 1
                If Waited > Seconds Then P.Kill() : Exit Do
                If Environment.GetEnvironmentVariable("DISPLAY") <> "" Then
                    Using Key As Process = Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False})
                        Key.WaitForExit()
                    End Using
                End If
            Loop
            P.WaitForExit()
            Return Output.Result
        End Using
    End Function

    ''' <summary>The squares of the first "move" line that the engine printed.</summary>
    Function FirstMove(ByVal Output As String) As String
        For Each L As String In Output.Split(ChrW(10))
            If L.StartsWith("move ") Then Return L.Substring(5).Trim()
        Next
        Return ""
    End Function

End Module
