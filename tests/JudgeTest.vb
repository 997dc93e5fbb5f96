Imports System.IO
Imports Xunit

' The runs share foo.exe and TMP beside the program, so they go one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program as a user does: under mono, with stubs/ first on PATH, in a temporary folder of
''' the test's own, with answers typed at its prompts.
''' </summary>
Public MustInherit Class JudgeTest
    Implements IDisposable

    Protected Const SumCpp As String = "#include <iostream>" & vbLf & "int main(){long a,b;std::cin>>a>>b;std::cout<<a+b<<std::endl;}"
    Protected ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' Writes a file under the test's folder, making its folders.
    ''' </summary>
    Protected Sub Put(name As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Folder, name)))
        File.WriteAllText(Path.Combine(Folder, name), text)
    End Sub

    ''' <summary>
    ''' A Free data set of two sums: "1 2" gives 3 and "5 7" gives 12.
    ''' </summary>
    Protected Sub SumData(name As String)
        Put(name & "/input0.txt", "1 2" & vbLf)
        Put(name & "/output0.txt", "3" & vbLf)
        Put(name & "/input1.txt", "5 7" & vbLf)
        Put(name & "/output1.txt", "12" & vbLf)
    End Sub

    ''' <summary>
    ''' Compiles a C++ file of the test's folder into a ready executable there.
    ''' </summary>
    Protected Sub Build(source As String, exe As String)
        Using p As Process = Process.Start("g++", """" & Path.Combine(Folder, source) & """ -o """ & Path.Combine(Folder, exe) & """")
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Starts the program with the argument (none when empty), answers its prompts and returns what it
    ''' prints.
    ''' </summary>
    Protected Function Run(arg As String, ParamArray answers() As String) As String
        Dim root As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(root.FullName, "stubs"))
            root = root.Parent
        Loop
        Dim spi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OfflineJudge.exe") & """ " & arg)
        spi.UseShellExecute = False
        spi.WorkingDirectory = Folder
        spi.RedirectStandardInput = True
        spi.RedirectStandardOutput = True
        spi.EnvironmentVariables("PATH") = Path.Combine(root.FullName, "stubs") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        Using p As Process = Process.Start(spi)
            ' The last line is the key press that the program waits for before it ends.
            p.StandardInput.Write(String.Join(vbLf, answers) & vbLf & vbLf)
            p.StandardInput.Close()
            Run = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
