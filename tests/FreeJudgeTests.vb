Imports System.IO
Imports Xunit

''' <summary>
''' Judging on Free-format data: compiling, running each case, the score, the report and the usage.
''' </summary>
Public Class FreeJudgeTests
    Inherits JudgeTest

    <Fact>
    Public Sub CppSourceIsAcceptedOnTwoCases()
        Put("sum.cpp", SumCpp)
        SumData("sum")
        Dim out As String = Run("sum.cpp", "N", "Free")
        Assert.Contains("Compile successful", out)
        Assert.Contains("Test #1: Accepted", out)
        Assert.Contains("Test #2: Accepted", out)
        Assert.Contains("Score:100", out)
        ' A nonzero figure shows that the memory of the run was actually measured.
        Assert.DoesNotContain("Memory usage: 0KB", out)
        Assert.Contains("Status: Accepted", out)
    End Sub

    <Fact>
    Public Sub WrongAnswersAreTooLongTooShortOrDifferentAndLowerTheScore()
        Put("sum.cpp", SumCpp)
        SumData("sum")
        ' Trace: case 1 now expects 1 but gets 12 and is too long. Case 2 gives 2 against 20000
        ' and is too short. Case 3 gives 4 against 5 and differs. Only case 0 passes, so the score
        ' is 100 × 1 / 4 = 25.
        Put("sum/input2.txt", "1 1" & vbLf)
        Put("sum/output2.txt", "20000" & vbLf)
        Put("sum/input3.txt", "2 2" & vbLf)
        Put("sum/output3.txt", "5" & vbLf)
        File.Delete(Path.Combine(Folder, "sum/output1.txt"))
        Put("sum/output1.txt", "1" & vbLf)
        Dim out As String = Run("sum.cpp", "N", "Free")
        Assert.Contains("Test #2: Output is too long." & Environment.NewLine & "Output: 12", out)
        Assert.Contains("Test #3: Output is too short.", out)
        ' "Anwer" is checked exactly as the program prints it.
        Assert.Contains("Test #4: Wrong Anwer" & Environment.NewLine & "Output: 4", out)
        Assert.Contains("Score:25", out)
        Assert.Contains("Status: Wrong Answer", out)
    End Sub

    <Fact>
    Public Sub CSourceIsCompiledWithGcc()
        Put("sum.c", "#include <stdio.h>" & vbLf & "int main(){long a,b;scanf(""%ld %ld"",&a,&b);printf(""%ld\n"",a+b);return 0;}")
        SumData("sum")
        Dim out As String = Run("sum.c", "N", "Free")
        Assert.Contains("File name: sum.c" & Environment.NewLine, out)
        Assert.Contains("Status: Accepted", out)
    End Sub

    <Fact>
    Public Sub ReadyExeGivenByRelativeNameRunsWithoutCompiling()
        Put("sum.cpp", SumCpp)
        ' The data folder is named after the file name without its extension, so ready.exe is
        ' judged against ready/.
        Build("sum.cpp", "ready.exe")
        SumData("ready")
        Dim out As String = Run("ready.exe", "N", "Free")
        Assert.DoesNotContain("Compile", out)
        Assert.Contains("Score:100", out)
        ' A ready executable the user supplied is left in place after judging.
        Assert.True(File.Exists(Path.Combine(Folder, "ready.exe")))
    End Sub

    <Fact>
    Public Sub CompileErrorShowsTheCompilersMessage()
        ' Over a megabyte of messages, far more than a pipe holds.
        Put("bad.cpp", String.Join(vbLf, Enumerable.Range(0, 10000).Select(Function(i) "int a" & i & " = ;")))
        SumData("bad")
        Dim out As String = Run("bad.cpp", "N", "Free")
        Assert.Contains("Compile fail", out)
        Assert.Contains("error:", out)
        ' The last of the 10000 errors is present, so all of the compiler's output is read and not
        ' cut short.
        Assert.Contains("int a9999 = ;", out)
        ' When compiling fails, no case is run.
        Assert.DoesNotContain("Test #1", out)
        Assert.Contains("Status: Compile Error", out)
    End Sub

    <Fact>
    Public Sub UnsupportedExtensionIsACompileError()
        Put("sum.py", "print(3)")
        SumData("sum")
        Dim out As String = Run("sum.py", "N", "Free")
        ' The .py extension has no compiler, and the program reports this as a compile error, not
        ' as an internal error.
        Assert.Contains("The language is not supported.", out)
        Assert.Contains("Status: Compile Error", out)
    End Sub

    <Fact>
    Public Sub TextReportHoldsTheSameLines()
        Put("sum.cpp", SumCpp)
        SumData("sum")
        ' Answering "Y" at the report prompt writes name-Report.txt. Its content is one header
        ' line followed by everything printed from "File name:" on.
        Dim out As String = Run("sum.cpp", "Y", "Free")
        Dim report As String = File.ReadAllText(Path.Combine(Folder, "sum-Report.txt"))
        Assert.Equal("sum - TextReport Powered by OfflineJudger" & Environment.NewLine & out.Substring(out.IndexOf("File name:")), report)
    End Sub

    <Fact>
    Public Sub MissingDataFolderIsAnInternalErrorWithTheUsage()
        Put("sum.cpp", SumCpp)
        ' The sum/ folder is never made here, so the data set cannot be found.
        Dim out As String = Run("sum.cpp", "N", "Free")
        Assert.Contains("Data set not found.", out)
        Assert.Contains("Usage:", out)
        Assert.Contains("Status: Internal Error", out)
    End Sub

    <Fact>
    Public Sub FileNameIsAskedForWithoutAnArgument()
        Put("sum.cpp", SumCpp)
        SumData("sum")
        ' With an empty argument the program asks for the file name first. That is why "sum.cpp"
        ' is the first answer, ahead of the report and format answers.
        Dim out As String = Run("", "sum.cpp", "N", "Free")
        Assert.StartsWith("Please input filename what you want to judge: ", out)
        Assert.Contains("Status: Accepted", out)
    End Sub

    <Fact>
    Public Sub FreeDataReadsConfigAndStopsAtTheFirstMissingPair()
        SumData("sum")
        ' Pair 1 now lacks its output, so pair 2 is never reached even though both of its files
        ' exist.
        File.Delete(Path.Combine(Folder, "sum/output1.txt"))
        Put("sum/input2.txt", "")
        Put("sum/output2.txt", "")
        ' Only the time limit is given here, so the memory limit keeps its default.
        Put("sum/Config", "TimeLimit=300" & vbLf)
        Dim data As New FreeData(Path.Combine(Folder, "sum"))
        Assert.Equal(300, data.TimeLimit)
        Assert.Equal(134217728, data.MemoryLimit)
        Assert.True(data.Next())
        Assert.Equal(Path.Combine(Folder, "sum", "input0.txt"), data.InputFile())
        Assert.Equal(Path.Combine(Folder, "sum", "output0.txt"), data.OutputFile())
        Assert.False(data.Next())
        ' The keys come in reverse order and without a trailing newline, and both are still read.
        Put("sum/Config", "MemoryLimit=1000;TimeLimit=2000")
        data = New FreeData(Path.Combine(Folder, "sum"))
        Assert.Equal(2000, data.TimeLimit)
        Assert.Equal(1000, data.MemoryLimit)
        ' Folder has no Config, so the default time limit applies.
        Assert.Equal(1000, New FreeData(Folder).TimeLimit)
    End Sub
End Class
