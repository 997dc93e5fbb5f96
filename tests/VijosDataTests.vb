Imports System.IO
Imports Xunit

''' <summary>
''' Judging on Vijos-format data: Config.ini with the case count, then input|output|seconds a line.
''' </summary>
Public Class VijosDataTests
    Inherits JudgeTest

    Private Sub VijosSumData()
        ' The first line is the case count. Each line after it gives input|output|seconds, and the
        ' files live under input/ and output/.
        Put("sum/Config.ini", "2" & vbLf & "a.in|a.out|0.5" & vbLf & "b.in|b.out|1" & vbLf)
        Put("sum/input/a.in", "1 2" & vbLf)
        Put("sum/output/a.out", "3" & vbLf)
        Put("sum/input/b.in", "5 7" & vbLf)
        Put("sum/output/b.out", "12" & vbLf)
    End Sub

    <Fact>
    Public Sub VijosDataSetIsJudgedCaseByCase()
        Put("sum.cpp", SumCpp)
        VijosSumData()
        Dim out As String = Run("sum.cpp", "N", "Vijos")
        Assert.Contains("Data format: Vijos", out)
        Assert.Contains("Test #1: Accepted", out)
        Assert.Contains("Test #2: Accepted", out)
        Assert.Contains("Status: Accepted", out)
    End Sub

    <Fact>
    Public Sub SecondsBecomeMillisecondsAndAMissingFileEndsTheCases()
        VijosSumData()
        ' The second case names c.in, which is never written.
        Put("sum/Config.ini", "2" & vbLf & "a.in|a.out|0.5" & vbLf & "c.in|b.out|1" & vbLf)
        Dim data As New VijosData(Path.Combine(Folder, "sum"))
        Assert.True(data.Next())
        ' 0.5 seconds becomes 500 milliseconds.
        Assert.Equal(500, data.TimeLimit)
        Assert.Equal(Path.Combine(Folder, "sum", "input", "a.in"), data.InputFile())
        Assert.Equal(Path.Combine(Folder, "sum", "output", "a.out"), data.OutputFile())
        ' The missing c.in ends the cases, even though the count says 2.
        Assert.False(data.Next())
    End Sub

    <Fact>
    Public Sub ConfigWithoutACountIsReportedWhenTheNameWasTyped()
        Put("sum.cpp", SumCpp)
        ' "x" is not a number, so reading the count fails.
        Put("sum/Config.ini", "x" & vbLf)
        Dim out As String = Run("", "sum.cpp", "N", "Vijos")
        ' The exception's type name is printed, and no score is given.
        Assert.Contains("System.FormatException", out)
        Assert.DoesNotContain("Score:", out)
    End Sub
End Class
