' Compiles a C or C++ source with gcc or g++ into foo.exe beside the application, or runs a given
' .exe directly, then runs the program on each case of a data set and compares its output with the
' expected output. Main only picks the file name, and Test drives everything else. Test builds the
' compile command, calls RunCom, picks a Data reader, and calls RunExe once per case until
' Data.Next returns False. State passes through module fields rather than parameters: the status
' text, language tag, program name, time and memory totals and report writer. Test must set these
' before RunCom and RunExe read them, and w writes through the report writer that Test opens and
' closes.
Imports System.IO
Imports System.Diagnostics

Module Module1
    Private tmpout As String = ""
    ''' <summary>
    ''' zt is the current status text, which RunExe overwrites on each failing case, so after a
    ''' mixed run the final status is the last failure's verdict. hz is the language tag and m_File
    ''' the program's base name, both read by RunCom and RunExe.
    ''' </summary>
    Private zt, errorf, hz, m_File As String
    ''' <summary>
    ''' Both totals grow only in RunExe on accepted cases and are reset in Test, MemoryBytes only by
    ''' its zero start.
    ''' </summary>
    Private RunTimeMS As Integer, MemoryBytes As Long
    Private m_Report As Boolean
    Private Type As Enums.DataType = Enums.DataType.Free
    Private m_Stream As StreamWriter


    ''' <summary>
    ''' 程序入口点
    ''' </summary>
    ''' <param name="args">输入文件名</param>
    Public Sub Main(ByVal args() As String)
        ReStatus()
        '判断是否有文件名
        If args.GetUpperBound(0) = 0 Then
            ' GetUpperBound(0) = 0 means exactly one argument; with none or several, the user is
            ' prompted for the name instead.
            Test(args(0))
        Else
            Try
                Console.Write("Please input filename what you want to judge: ")
                Test(Console.ReadLine)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End If
        ' Waits for a key so the console window stays open to show the result.
        Console.ReadKey()
    End Sub

    ''' <summary>
    ''' 测试
    ''' </summary>
    ''' <param name="FileName">待评测的程序文件名</param>
    Public Sub Test(ByVal FileName As String)
        ReStatus()
        Dim sDir, p As String, Total, Passed As Integer
        Dim a As String = ""
        Dim b As String = ""
        Dim Data As Data
        Dim d As New FileInfo(FileName)
        Dim p0() As String = d.FullName.Split(IO.Path.DirectorySeparatorChar)
        p = p0(p0.GetUpperBound(0))
        ' The name is the last path segment less its extension, so C:\work\Prog.name.cpp gives
        ' "Prog.name". This value also names the report, the data folder and the process image
        ' killed on a timeout.
        sDir = IO.Path.GetFileNameWithoutExtension(p)
        m_File = sDir

        Console.Write("Do you need a text report (Y/N) ?")
        ' Only an exact "y" or "Y" enables the report; any other answer leaves m_Report False so w
        ' writes to the console only.
        If Console.ReadLine().ToUpper = "Y" Then
            ' The path is relative, so the report lands in the current working directory rather
            ' than the application directory.
            m_Stream = New IO.StreamWriter(sDir & "-Report.txt", False)
            m_Report = True
            m_Stream.AutoFlush = True
            m_Stream.WriteLine(sDir & " - TextReport Powered by OfflineJudger")
        Else
            m_Report = False
        End If

        Console.Write("Data format (Free/Vijos) ?")
        ' On an unparsed answer TryParse writes the enum's zero value to Type, and the Case Else
        ' below falls back to FreeData.
        [Enum].TryParse(Of Enums.DataType)(Console.ReadLine, Type)

        ' errorf is only read by RunCom's Pascal branch.
        errorf = IO.Path.Combine(My.Application.Info.DirectoryPath, sDir & "(error).txt")

        '生成编译命令
        Select Case d.Extension
            Case ".cpp"
                hz = "cpp"
                a = "cmd.exe /c g++ " & """" & FileName & """" & " -O2 -o " & """" & IO.Path.Combine(My.Application.Info.DirectoryPath, "foo.exe") & """"
            Case ".c"
                hz = "c"
                a = "cmd.exe /c gcc " & """" & FileName & """" & " -O2 -o " & """" & IO.Path.Combine(My.Application.Info.DirectoryPath, "foo.exe") & """"
            Case ".exe"
                hz = "exe"
                a = "copy " & """" & FileName & """" & " " & """" & "foo.exe" & """"
            Case Else
                hz = "not supported"
                a = "cmd.exe /c " & """" & "@echo The language is not supported." & """"
        End Select

        w("File name: " & sDir & "." & hz)
        w("Data format: " & Type.ToString)

        '调用命令提示符编译
        zt = "Compiling"
        ReStatus(zt)
        If hz <> "exe" Then
            ' foo.exe is deleted before compiling because RunCom decides success by whether it
            ' exists, so a stale binary from an earlier run cannot count as a pass.
            b = IO.Path.Combine(My.Application.Info.DirectoryPath, "foo.exe")
            Try
                IO.File.Delete(b)
            Catch ex As Exception
            End Try
        Else
            b = FileName
        End If
        ' OrElse short-circuits, so an .exe input skips RunCom and runs the given file itself.
        If (hz = "exe" OrElse RunCom(a, hz = "pas")) Then
            zt = "Running"
            ReStatus(zt)
            Total = 0
            Passed = 0

            Select Case Type
                Case Enums.DataType.Free
                    ' The data set is a folder named after the program, beside the source file.
                    Data = New FreeData(IO.Path.Combine(d.DirectoryName, sDir))
                Case Enums.DataType.Vijos
                    Data = New VijosData(IO.Path.Combine(d.DirectoryName, sDir))
                Case Else
                    Data = New FreeData(IO.Path.Combine(d.DirectoryName, sDir))
            End Select
            RunTimeMS = 0

            ' TMP holds RunExe's captured output files and is removed once all cases have run.
            If Directory.Exists(IO.Path.Combine(My.Application.Info.DirectoryPath, "TMP")) = False Then Directory.CreateDirectory(IO.Path.Combine(My.Application.Info.DirectoryPath, "TMP"))
            Do While Data.Next()
                ' Total here is the zero-based index of the case about to run, and the time is the
                ' sum over cases accepted so far.
                zt = "Running #" & Total.ToString() & " - " & RunTimeMS.ToString() & "ms"
                ReStatus(zt)
                ' Total + 1 makes reported test numbers start at 1.
                If RunExe(Data.InputFile(), Data.OutputFile(), b, Total + 1, Data.TimeLimit, Data.MemoryLimit) Then Passed += 1
                Total += 1
            Loop

            DeleteDir(IO.Path.Combine(My.Application.Info.DirectoryPath, "TMP"))

            ' When Total is 0 this also matches (0 = 0), but the check below then overwrites the
            ' status with "Internal Error".
            If Total = Passed Then
                zt = "Accepted"
                ReStatus(zt)
            End If

            If Total = 0 Then
                zt = "Internal Error"
                ReStatus(zt)
                w("Data set not found.")
                w("")
                w("Usage:")
                w("EXAMPLE")
                w("|   Prog.name.cpp")
                w("|")
                w("\---Prog.name")
                w("        Config[Optional](TimeLimit=1000;MemoryLimit=134217728)")
                w("        input0.txt")
                w("        input1.txt")
                w("        input2.txt")
                w("        input[N].txt")
                w("        output0.txt")
                w("        output1.txt")
                w("        output2.txt")
                w("        output[N].txt")
            Else
                ' Score is passed over total, rounded; 7 of 10 gives 70. Time and memory are sums
                ' over accepted cases only, and memory is summed in bytes, hence the division by 1024.
                w("Score:" & FormatNumber((Passed / Total) * 100, 0) & ", Time usage: " & RunTimeMS.ToString & "ms, Memory usage: " & (MemoryBytes / 1024) & "KB")
            End If
        Else
            zt = "Compile Error"
            ReStatus(zt)
            Total = 100
            Passed = 0
        End If

        ' For a failing run zt still holds the verdict RunExe set on the last failing case.
        w("Status: " & zt)
        ReStatus(zt)

        '删除替身
        If hz <> "exe" Then
            Try
                IO.File.Delete(b)
            Catch ex As Exception
            End Try
        End If
        IO.File.Delete(IO.Path.Combine(My.Application.Info.DirectoryPath, FileName & ".o"))
        If m_Report Then m_Stream.Close()
    End Sub

    ''' <summary>
    ''' The parameter has no type, so any value is accepted and printed with its default string
    ''' form.
    ''' </summary>
    Public Sub w(ByVal str)
        If (m_Report) Then m_Stream.WriteLine(str)
        Console.WriteLine(str)
    End Sub


    ''' <summary>
    ''' 编译测试程序
    ''' </summary>
    ''' <param name="File">调用命令提示符编译的命令</param>
    ''' <param name="Pascal">是否是Pascal</param>
    ''' <returns>是否编译成功</returns>
    Public Function RunCom(ByVal File As String, ByVal Pascal As Boolean) As Boolean

        ' Compile time is kept in UsedMS, apart from the run-time total.
        Dim a, b As String, p As New Process
        Dim spi As ProcessStartInfo
        Dim UsedMS As Double
        Dim rd As StreamReader, StartTime As Date, ts As TimeSpan

        ' The trailing space guarantees InStr finds a space even when there are no arguments. For
        ' "cmd.exe /c g++ ..." the executable becomes "cmd.exe" and the arguments "/c g++ ...".
        If Mid(File, Len(File), 1) <> " " Then File = File & " "
        a = Mid(File, 1, InStr(File, " ") - 1)

        spi = New ProcessStartInfo(a)

        spi.UseShellExecute = False
        spi.RedirectStandardOutput = True
        spi.RedirectStandardError = True
        spi.CreateNoWindow = True
        spi.Arguments = Mid(File, InStr(File, " ") + 1)

        p.StartInfo = spi

        p.Start()
        ' Both streams are read while the compiler runs, so a full pipe cannot block it.
        Dim ErrRead = p.StandardError.ReadToEndAsync(), OutRead = p.StandardOutput.ReadToEndAsync()
        ' The compiler gets at most 5000 ms; after that the code below kills it.
        p.WaitForExit(5000)

        StartTime = Now
        ' The time runs from process start to after the wait, so a compile that times out reports
        ' about 5000 ms.
        ts = StartTime.Subtract(p.StartTime)

        UsedMS = Math.Max(Fix(ts.TotalMilliseconds), 0)

        ' p is the cmd.exe wrapper, so the compiler stages are killed by image name before the
        ' wrapper itself.
        If Not p.HasExited Then
            Shell("taskkill /f /im cc1plus.exe", AppWinStyle.Hide)
            Shell("taskkill /f /im cc1.exe", AppWinStyle.Hide)
            p.Kill()
        End If

        Dim error1 As String = ""
        If Pascal Then
            ' Pascal's error is written into a file.
            If IO.File.Exists(errorf) Then
                rd = New StreamReader(errorf, True)
                If Not rd.EndOfStream Then
                    error1 = Replace(rd.ReadToEnd, IO.Path.Combine(My.Application.Info.DirectoryPath, m_File & "." & hz).ToLower, "Test." & hz)
                    error1 = Replace(error1, (m_File & "." & hz).ToLower, "Test." & hz)
                    error1 = Replace(error1, IO.Path.Combine(My.Application.Info.DirectoryPath, "run\fpc\bin\go32v2\fpc.cfg").ToLower, "fpc.cfg")
                    error1 = Replace(error1, "Invalid keyboard code specified" & vbCrLf, "")
                End If
                rd.Close()
                IO.File.Delete(errorf)
            End If
        Else
            ' Stderr is preferred, and stdout is used only when stderr is empty.
            error1 = ErrRead.Result
            If error1 = "" Then error1 = OutRead.Result
        End If

        p.Close()

        ' This text appears only on failure, because b is printed only when foo.exe is missing.
        If error1 = "" Then error1 = "Compile time limit exceeded."

        b = "Error(s):"
        If error1 <> "" Then b = b & vbCrLf & error1
        ' Slashes become backslashes first so the full source path in the next line matches
        ' Windows-style paths in the compiler output. The source path is then shown as Test.<ext>
        ' and the application directory as "\".
        b = Replace(b, "/", "\")
        b = Replace(b, IO.Path.Combine(My.Application.Info.DirectoryPath, m_File & "." & hz), "Test." & hz)
        b = Replace(b, My.Application.Info.DirectoryPath, "\")
        ' Success is judged only by whether foo.exe exists, not by the exit code or the compiler's
        ' messages.
        If IO.File.Exists(IO.Path.Combine(My.Application.Info.DirectoryPath, "foo.exe")) Then
            w("Compile successful(" & UsedMS.ToString & "ms)")
            Return True
        Else
            w("Compile fail")
            w(b)
            Return False
        End If
    End Function

    ''' <summary>
    ''' 执行测试
    ''' </summary>
    ''' <param name="Inputs">输入数据文件地址</param>
    ''' <param name="Outputs">正确的结果文件数据</param>
    ''' <param name="File">测试程序文件</param>
    ''' <param name="i">测试数据编号</param>
    ''' <returns>是否返回正确</returns>
    Public Function RunExe(ByVal Inputs As String, ByVal Outputs As String, ByVal File As String, ByVal i As Integer, ByVal TimeLimit As Integer, ByVal MemoryLimit As Integer) As Boolean

        Dim p As New Process, a As String, spi As ProcessStartInfo, UsedMS As Double
        Dim StartTime As Date, ts As TimeSpan
        Dim ExpectedOut As String, Mem As Integer, chk As Boolean
        ExpectedOut = ""
        Mem = 0
        ' The temporary output name comes from the current time down to ten-thousandths of a
        ' second, so each case writes a separate file under TMP.
        tmpout = IO.Path.Combine(My.Application.Info.DirectoryPath, "TMP", Format(Now, "yyyy_MM_dd_HH_mm_ss_ffff") & ".txt")
        ' cmd /c does the redirection: the input file is fed to stdin and stdout goes to tmpout.
        ' The extra outer quotes keep cmd from stripping the quotes around the program path.
        File = "Cmd.exe /c " & """" & """" & File & """" & " < " & """" & Inputs & """" & " > " & """" & tmpout & """" & """"
        ' The expected output is read before the program starts, so reading it does not count
        ' toward the case's time.
        Dim rd As New StreamReader(Outputs, True)
        ExpectedOut = rd.ReadToEnd()
        rd.Close()

        ' Splits at the first space as in RunCom, so the executable is "Cmd.exe" and everything
        ' after it is the argument string.
        If Mid(File, Len(File), 1) <> " " Then File = File & " "
        a = Mid(File, 1, InStr(File, " ") - 1)

        spi = New ProcessStartInfo(a)

        spi.UseShellExecute = False
        spi.RedirectStandardOutput = True
        spi.RedirectStandardError = True
        spi.RedirectStandardInput = True
        spi.CreateNoWindow = True
        spi.Arguments = Mid(File, InStr(File, " ") + 1)

        p.StartInfo = spi

        p.Start()
        ' Stderr is read while the program runs, so a full pipe cannot block it.
        Dim ErrRead = p.StandardError.ReadToEndAsync()

        ' The loop busy-polls until the limit passes or the process exits. Mem keeps the largest
        ' successful sample, the peak, each taken afresh. A failed read, including one past Integer
        ' range, is ignored.
        While (Now.Subtract(p.StartTime).TotalMilliseconds <= TimeLimit) And Not p.HasExited
            Try
                p.Refresh()
                Mem = Math.Max(Mem, p.WorkingSet64)
            Catch ex As Exception
            End Try
        End While

        StartTime = Now
        ts = StartTime.Subtract(p.StartTime)

        ' 50 ms is taken off the measured time and the result floored at zero, so 180 ms elapsed
        ' is reported as 130 ms and 30 ms as 0.
        UsedMS = Math.Max(Fix(ts.TotalMilliseconds) - 50, 0)

        ' A process still running here has passed the time limit. The program is killed by image
        ' name: the original file's name for an .exe input, otherwise foo.exe.
        If Not p.HasExited Then
            If hz = "exe" Then
                Shell("taskkill /f /im " & m_File & ".exe", AppWinStyle.Hide, True)
            Else
                Shell("taskkill /f /im foo.exe", AppWinStyle.Hide, True)
            End If
            Try
                p.Kill()
            Catch ex As Exception
            End Try
            w("Test #" & i & ": Time Limit Exceeded")
            zt = "Time Limit Exceeded"
            p.Close()
            Return False
        ElseIf Mem > MemoryLimit Then
            w("Test #" & i & ": Memory Limit Exceeded")
            zt = "Memory Limit Exceeded"
            p.Close()
            Return False
        Else
            Dim ErrorStr As String = ""
            Dim StdOut As String = ""
            If IO.File.Exists(tmpout) Then
                Dim rd1 = New IO.StreamReader(tmpout, True)
                If Not rd1.EndOfStream Then StdOut = Replace(rd1.ReadToEnd, "Invalid keyboard code specified" & vbCrLf, "")
                rd1.Close()
            End If
            ErrorStr = ErrRead.Result
            chk = False
            ' The comparison is an exact string match, so a difference in trailing whitespace or
            ' line endings is a wrong answer.
            If ExpectedOut = StdOut Then
                w("Test #" & i & ": Accepted(" & UsedMS.ToString & "ms, " & (Mem / 1024) & "KB)")
                RunTimeMS += UsedMS
                MemoryBytes += Mem
                chk = True
            Else
                ' Empty output is a runtime error when the exit code is nonzero, otherwise "No
                ' Output". Non-empty wrong output is classed by comparing its length with the
                ' expected output's length.
                If StdOut = "" Then
                    If p.ExitCode <> 0 Then
                        w("Test #" & i & ": Runtime Error #" & p.ExitCode.ToString)
                        zt = "Runtime Error"
                    Else
                        w("Test #" & i & ": No Output")
                        zt = "No Output"
                    End If
                ElseIf ExpectedOut.Length < StdOut.Length Then
                    w("Test #" & i & ": Output is too long.")
                    ' The preview shows at most five characters, so "12345678" prints as
                    ' "12345...".
                    w("Output: " & IIf(StdOut.Length <= 5, StdOut, Mid(StdOut, 1, 5) & "..."))
                    zt = "Wrong Answer"
                ElseIf ExpectedOut.Length > StdOut.Length Then
                    w("Test #" & i & ": Output is too short.")
                    w("Output: " & IIf(StdOut.Length <= 5, StdOut, Mid(StdOut, 1, 5) & "..."))
                    zt = "Wrong Answer"
                Else
                    w("Test #" & i & ": Wrong Anwer")
                    w("Output: " & IIf(StdOut.Length <= 5, StdOut, Mid(StdOut, 1, 5) & "..."))
                    zt = "Wrong Answer"
                End If
                chk = False
            End If

            ' Anything on stderr is printed for every case that finished in time, whether it
            ' passed or failed.
            If ErrorStr <> "" Then w("StdError: " & ErrorStr)

            p.Close()

            Return chk
        End If

    End Function

    ''' <summary>
    ''' The parameter shadows the module field zt, so callers pass the text to show explicitly.
    ''' </summary>
    Public Sub ReStatus(ByVal zt As String)
        Console.Title = "OfflineJudger - " & zt
    End Sub

    Public Sub ReStatus()
        Console.Title = "OfflineJudger"
    End Sub


    ''' <summary>
    ''' Subfolders are deleted depth first, then files, then the folder itself. Every failure is
    ''' swallowed, so a locked file leaves it and its folder in place without an error.
    ''' </summary>
    Public Sub DeleteDir(ByVal Path As String)
        Dim FullDir As String() = Directory.GetDirectories(Path)
        Dim Files As String() = Directory.GetFiles(Path)
        For i As Integer = 0 To FullDir.GetUpperBound(0)
            DeleteDir(FullDir(i))
        Next i
        For i As Integer = 0 To Files.GetUpperBound(0)
            Try
                File.Delete(Files(i))
            Catch ex As Exception
            End Try
        Next i
        Try
            Directory.Delete(Path)
        Catch ex As Exception
        End Try
    End Sub

End Module
