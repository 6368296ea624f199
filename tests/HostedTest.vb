Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports Xunit

''' <summary>
''' Runs a test in a process of its own, started as "mono Tests.exe Class.Method", so that
''' Application.StartupPath is the test assembly's folder, where the program's files lie, and not
''' the runner's. A test begins with "If RunInOwnProcess(Me) Then Return": under the runner that
''' starts the process and checks that the test passed there; in that process it returns False and
''' the test goes on.
''' </summary>
Friend Module HostedTest

    Private Const TestVariable As String = "HOSTED_TEST"

    Friend Function RunInOwnProcess(ByVal test As Object, <CallerMemberName> Optional ByVal method As String = "") As Boolean
        Dim name As String = test.GetType().FullName & "." & method
        If Environment.GetEnvironmentVariable(TestVariable) = name Then Return False
        Dim output As String = Nothing
        Assert.True(RunThisAssembly({name}, TestVariable, name, output) = 0, name & " failed" & vbLf & output)
        Return True
    End Function

    ''' <summary>
    ''' Starts this test assembly under Mono with the arguments and one environment variable set,
    ''' and returns its exit code and what it printed; a run longer than two minutes is killed.
    ''' </summary>
    Friend Function RunThisAssembly(ByVal arguments As IEnumerable(Of String), ByVal variable As String, ByVal value As String, ByRef output As String) As Integer
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {Assembly.GetExecutingAssembly().Location}.Concat(arguments).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables(variable) = value
        Using p As Process = Process.Start(info)
            Dim reading As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(120000) Then p.Kill()
            p.WaitForExit()
            output = reading.Result
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Runs the program as its application framework (app, My.Application) does and, once its main
    ''' form is shown, runs action on that form, then closes it if action has not.
    ''' </summary>
    Friend Sub RunProgram(Of TForm As Form)(ByVal app As WindowsFormsApplicationBase, ByVal form As TForm, ByVal action As Action(Of TForm))
        Dim failure As Exception = Nothing
        Dim script As New Timer With {.Interval = 300}
        AddHandler form.Shown, Sub() script.Start()
        AddHandler script.Tick, Sub()
                                    script.Stop()
                                    Try
                                        action(form)
                                    Catch ex As Exception
                                        failure = ex
                                    End Try
                                    If Not form.IsDisposed Then form.Close()
                                End Sub
        app.Run(New String() {})
        If failure IsNot Nothing Then Throw New Exception("The test failed inside the program", failure)
    End Sub

    Friend Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do Until condition()
            Assert.True(Date.Now < deadline, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The test process: runs the test that the argument names and prints how it failed.
    ''' </summary>
    Friend Function Main(ByVal args As String()) As Integer
        Dim i As Integer = args(0).LastIndexOf("."c)
        Dim type As Type = Assembly.GetExecutingAssembly().GetType(args(0).Substring(0, i))
        Try
            type.GetMethod(args(0).Substring(i + 1)).Invoke(Activator.CreateInstance(type), Nothing)
            Return 0
        Catch ex As TargetInvocationException
            Console.WriteLine(ex.InnerException.ToString())
            Return 1
        End Try
    End Function
End Module
