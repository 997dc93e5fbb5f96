Imports Xunit

''' <summary>
''' The verdicts that come from what the submission does under the data set's limits.
''' </summary>
Public Class VerdictTests
    Inherits JudgeTest

    Private Function Left(name As String) As Boolean
        ' pgrep -x matches the exact process name and exits with 0 only when such a process is
        ' running. True therefore means the process outlived its judging.
        Using p As Process = Process.Start("pgrep", "-x " & name)
            p.WaitForExit()
            Return p.ExitCode = 0
        End Using
    End Function

    <Fact>
    Public Sub EndlessLoopIsStoppedAtTheTimeLimit()
        Put("loop.cpp", "int main(){for(;;);}")
        SumData("loop")
        Put("loop/Config", "TimeLimit=300")
        Dim out As String = Run("loop.cpp", "N", "Free")
        Assert.Contains("Test #1: Time Limit Exceeded", out)
        Assert.Contains("Status: Time Limit Exceeded", out)
        ' A compiled submission runs as foo.exe, and it must be killed once the limit is reached.
        Assert.False(Left("foo.exe"))
        Build("loop.cpp", "spin.exe")
        SumData("spin")
        Put("spin/Config", "TimeLimit=300")
        ' Both cases loop forever, so the second case also times out.
        Assert.Contains("Test #2: Time Limit Exceeded", Run("spin.exe", "N", "Free"))
        Assert.False(Left("spin.exe"))
    End Sub

    <Fact>
    Public Sub MemoryOverTheLimitIsMemoryLimitExceeded()
        ' 1100 << 20 is 1153433600 bytes, and memset touches every page so the memory is really in
        ' use. The usleep keeps it alive long enough to be measured. Since p[9] is 1, the printed
        ' value a + b + 1 − 1 is the right answer whenever memory is allowed.
        Put("big.cpp", "#include <iostream>" & vbLf & "#include <cstring>" & vbLf & "#include <unistd.h>" & vbLf &
            "int main(){long a,b;std::cin>>a>>b;char*p=new char[1100<<20];memset(p,1,1100<<20);usleep(100000);std::cout<<a+b+p[9]-1<<std::endl;}")
        SumData("big")
        ' 16777216 bytes is 16 MiB, far below the 1100 MiB that is allocated.
        Put("big/Config", "TimeLimit=5000;MemoryLimit=16777216")
        Dim out As String = Run("big.cpp", "N", "Free")
        Assert.Contains("Test #1: Memory Limit Exceeded", out)
        Assert.Contains("Status: Memory Limit Exceeded", out)
        ' Under the limit, the two cases' memory adds up past Integer's range.
        Put("big/Config", "TimeLimit=5000;MemoryLimit=2000000000")
        ' Each case's 1153433600 bytes fits under 2000000000, but the two together come to
        ' 2306867200, which is above 2147483647.
        Assert.Contains("Status: Accepted", Run("big.cpp", "N", "Free"))
    End Sub

    <Fact>
    Public Sub NonZeroExitWithoutOutputIsRuntimeError()
        ' 20000 writes of "oops" make 80000 bytes, more than a 64 KiB pipe buffer. Exit code 3
        ' shows up in the verdict as "#3".
        Put("fail.c", "#include <stdio.h>" & vbLf & "int main(){for(int i=0;i<20000;i++)fprintf(stderr,""oops"");return 3;}")
        SumData("fail")
        Dim out As String = Run("fail.c", "N", "Free")
        Assert.Contains("Test #1: Runtime Error #3" & Environment.NewLine & "StdError: oops", out)
        Assert.Contains("Status: Runtime Error", out)
    End Sub

    <Fact>
    Public Sub ExitWithoutOutputIsNoOutput()
        ' Exit code 0 with an empty stdout is reported as No Output rather than as Wrong Answer.
        Put("quiet.c", "int main(){return 0;}")
        SumData("quiet")
        Dim out As String = Run("quiet.c", "N", "Free")
        Assert.Contains("Test #1: No Output", out)
        Assert.Contains("Status: No Output", out)
    End Sub
End Class
