Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the engine as a chess GUI starts it: the part's program under Mono, in a folder that
''' holds its data files, fed the protocol lines on standard input. Message boxes are dismissed
''' with xdotool, as the README says. The in-process tests run in a folder of their own, with the
''' log open as file 1, as Main leaves it.
''' </summary>
Friend Module Engine

    ''' <summary>The twenty legal replies of black to 1.e4.</summary>
    Public ReadOnly RepliesToE4 As String() = Split("a7a6 a7a5 b7b6 b7b5 c7c6 c7c5 d7d6 d7d5 e7e6 e7e5 f7f6 f7f5 g7g6 g7g5 h7h6 h7h5 b8a6 b8c6 g8f6 g8h6")

    ''' <summary>A fresh folder holding the program and the data files that ship with it.</summary>
    Function Folder() As String
        Dim Here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "milady-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        For Each F As String In Directory.GetFiles(Here)
            Select Case Path.GetExtension(F).ToLower()
                Case ".exe", ".book", ".pgn", ".txt", ".fen", ".cfg"
                    File.Copy(F, Path.Combine(Dir, Path.GetFileName(F)))
            End Select
        Next
        Return Dir
    End Function

    ''' <summary>Runs the program in a fresh folder; Cfg Nothing keeps the shipped Milady.cfg.</summary>
    Function Run(ByVal Cfg As String, ByVal Input As String, Optional ByVal Seconds As Integer = 120) As String
        Return Run(Folder(), Cfg, Input, Seconds)
    End Function

    ''' <summary>
    ''' Runs the program in Dir until it ends, or kills it after Seconds or once its output matches
    ''' Until; returns what it printed.
    ''' </summary>
    Function Run(ByVal Dir As String, ByVal Cfg As String, ByVal Input As String, ByVal Seconds As Integer, Optional ByVal Until As String = Nothing) As String
        If Cfg IsNot Nothing Then File.WriteAllText(Path.Combine(Dir, "Milady.cfg"), Cfg)
        Dim Exe As String = If(File.Exists(Path.Combine(Dir, "Milady325.exe")), "Milady325.exe", "Milady.exe")
        Dim Info As New ProcessStartInfo("mono", Exe)
        Info.WorkingDirectory = Dir
        Info.UseShellExecute = False
        Info.RedirectStandardInput = True
        Info.RedirectStandardOutput = True
        Dim Output As New Text.StringBuilder()
        Using P As Process = Process.Start(Info)
            AddHandler P.OutputDataReceived, Sub(Sender, E)
                                                 SyncLock Output
                                                     If E.Data IsNot Nothing Then Output.Append(E.Data & vbLf)
                                                 End SyncLock
                                             End Sub
            P.BeginOutputReadLine()
            P.StandardInput.Write(Input.Replace("|", vbLf))
            P.StandardInput.Flush()
            Dim Waited As Integer = 0
            Do Until P.WaitForExit(1000)
                Waited += 1
                If Waited > Seconds OrElse (Until IsNot Nothing AndAlso Regex.IsMatch(Printed(Output), Until)) Then P.Kill() : Exit Do
                If Environment.GetEnvironmentVariable("DISPLAY") <> "" Then
                    Using Key As Process = Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False})
                        Key.WaitForExit()
                    End Using
                End If
            Loop
            P.WaitForExit()
        End Using
        Return Printed(Output)
    End Function

    Private Function Printed(ByVal Output As Text.StringBuilder) As String
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' The book job (Book_Cfg) in a fresh folder whose Milady.pgn holds the game of the move lines
    ''' Moves twice ("|" between lines), with no Milady.book, then play there (Play_Cfg,
    ''' Play_Input); returns what the play printed.
    ''' </summary>
    Function After_Book(ByVal Book_Cfg As String, ByVal Play_Cfg As String, ByVal Play_Input As String, ByVal Moves As String) As String
        Dim Dir As String = Folder()
        Dim Game As String = "[Event ""x""]" & vbLf & vbLf & Moves.Replace("|", vbLf) & vbLf & "1-0" & vbLf
        File.WriteAllText(Path.Combine(Dir, "Milady.pgn"), Game & Game)
        File.Delete(Path.Combine(Dir, "Milady.book"))
        Run(Dir, Book_Cfg, "", 60)
        Xunit.Assert.True(File.Exists(Path.Combine(Dir, "Milady.book")))
        Return Run(Dir, Play_Cfg, Play_Input, 60)
    End Function

    ''' <summary>The leaf counts of depths 1 to 4 from the start position, as a Perft job prints them.</summary>
    Sub Assert_Leaf_Counts(ByVal Output As String)
        For Each Count As String In {"1 20", "2 400", "3 8902", "4 197281"}
            Dim Parts As String() = Count.Split(" "c)
            Xunit.Assert.Matches("(?m)^" & Parts(0) & " 1 \d+ " & Parts(1) & " ", Output)
        Next
    End Sub

    ''' <summary>The squares of each "move" line that the engine printed, in order.</summary>
    Function Moves(ByVal Output As String) As String()
        Return Regex.Matches(Output, "^move (\S+)", RegexOptions.Multiline).Cast(Of Match)().Select(Function(M) M.Groups(1).Value).ToArray()
    End Function

    Function FirstMove(ByVal Output As String) As String
        Return Moves(Output).FirstOrDefault()
    End Function

    Private Opened As Boolean
    Private ReadOnly Work As New System.Collections.Concurrent.BlockingCollection(Of Action)

    ''' <summary>Standard input of the in-process engine: a read runs the tests' work instead.</summary>
    Private Class Work_Reader
        Inherits TextReader
        Public Overrides Function ReadLine() As String
            Serve()
            Return Nothing
        End Function
    End Class

    Private Sub Serve()
        Do
            Work.Take()()
        Loop
    End Sub

    ''' <summary>
    ''' Once for the whole test run: makes a folder with the data files the current directory and
    ''' runs the part's Main there, on a thread of its own, with Cfg, a configuration that runs no
    ''' job, so that Main opens Logfile.log as file 1 and sets the engine up. Visual Basic keeps the
    ''' open files per thread and per assembly, so the tests' work runs on that thread (OnEngine),
    ''' after Main returns or when it waits for a line.
    ''' </summary>
    Sub InProcess(ByVal Cfg As String, ByVal Main As Action)
        If Opened Then Return
        Opened = True
        Environment.CurrentDirectory = Folder()
        File.WriteAllText("Milady.cfg", Cfg.Replace("|", vbLf))
        Console.SetIn(New Work_Reader())
        Dim T As New Threading.Thread(Sub()
                                          Main()
                                          Serve()
                                      End Sub)
        T.IsBackground = True
        T.Start()
    End Sub

    ''' <summary>Runs Body on the engine's thread and passes on what it throws.</summary>
    Sub OnEngine(ByVal Body As Action)
        Dim Failure As Exception = Nothing
        Using Done As New Threading.ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             Body()
                         Catch E As Exception
                             Failure = E
                         End Try
                         Done.Set()
                     End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

End Module
