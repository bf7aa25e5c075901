Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' HP3000 run as its users run it, under Mono and the test command's X display, against the
''' hand-reader stand-in from stubs/.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new temp folder, used as HP3000's working directory, so one
    ''' test's log.txt and errlog.txt never reach another test.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The port is chosen once per instance and shared by the reader process, Ask and the HP3000
    ''' arguments.
    ''' </summary>
    Private ReadOnly mPort As Integer = FreePort()
    Private mReader As Process

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free loopback port, and the listener stops at once so
    ''' the reader process can bind that number.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim vListener As New TcpListener(Net.IPAddress.Loopback, 0)
        vListener.Start()
        FreePort = CType(vListener.LocalEndpoint, Net.IPEndPoint).Port
        vListener.Stop()
    End Function

    ''' <summary>
    ''' Starts the stand-in, built beside this project in the same configuration.
    ''' </summary>
    Private Sub StartReader()
        Dim vOutput As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim vTop As DirectoryInfo = vOutput
        While Not Directory.Exists(Path.Combine(vTop.FullName, "stubs"))
            vTop = vTop.Parent
        End While
        ' vOutput.Parent.Name is the configuration folder above the framework folder, so the
        ' reader is taken from the same configuration as these tests.
        Dim vStandIn As String = Path.Combine(vTop.FullName, "stubs", "HandReaderStandIn", "bin", vOutput.Parent.Name, "net10.0", "HandReaderStandIn.dll")
        Dim vInfo As New ProcessStartInfo("dotnet", """" & vStandIn & """ " & mPort & " 0")
        vInfo.UseShellExecute = False
        vInfo.RedirectStandardInput = True
        vInfo.RedirectStandardOutput = True
        mReader = Process.Start(vInfo)
        ' Blocks until the reader's first output line, which must contain "listening", so no Ask
        ' is sent before it accepts connections.
        Assert.Contains("listening", mReader.StandardOutput.ReadLine())
    End Sub

    Private Sub Hand(ByVal pId As String)
        mReader.StandardInput.WriteLine("hand " & pId)
        mReader.StandardInput.Flush()
        ' The reader answers each hand command with a line starting "hand ", which confirms it was
        ' taken before the next command.
        Assert.StartsWith("hand ", mReader.StandardOutput.ReadLine())
    End Sub

    ''' <summary>
    ''' Opens a new connection for each request, sends it with a "0 " prefix and an LF ending, and
    ''' returns the single reply line.
    ''' </summary>
    Private Function Ask(ByVal pRequest As String) As String
        Using vClient As New TcpClient("127.0.0.1", mPort)
            Dim vWriter As New StreamWriter(vClient.GetStream())
            vWriter.Write("0 " & pRequest & vbLf)
            vWriter.Flush()
            Return New StreamReader(vClient.GetStream()).ReadLine()
        End Using
    End Function

    ''' <summary>
    ''' Runs HP3000 in the test's folder; when pCloseMessage is set, presses Enter on its message
    ''' box as a user would. Returns once the program has closed by itself.
    ''' </summary>
    Private Sub RunHP3000(ByVal pArgs As String, ByVal pCloseMessage As Boolean)
        Dim vInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HP3000.exe") & """ " & pArgs)
        vInfo.UseShellExecute = False
        vInfo.WorkingDirectory = mFolder
        Dim vProgram As Process = Process.Start(vInfo)
        If pCloseMessage Then
            ' xdotool waits for a window titled exactly HP3000, pauses half a second and then
            ' sends Return to it.
            Dim vKey As Process = Process.Start("xdotool", "search --sync --name ^HP3000$ sleep 0.5 key --window %@ Return")
            Assert.True(vKey.WaitForExit(20000), "No message box")
        End If
        ' Both waits stop after 20 seconds, so a stuck program fails the test instead of hanging
        ' it.
        Assert.True(vProgram.WaitForExit(20000), "HP3000 did not close")
    End Sub

    Private Function ReadFile(ByVal pName As String) As String
        Dim vFile As String = Path.Combine(mFolder, pName)
        If File.Exists(vFile) Then
            Return File.ReadAllText(vFile)
        End If
        Return Nothing
    End Function

    <Fact>
    Public Sub EveryDatalogIsAppendedToTheLog()
        StartReader()
        Ask("PUTUSER 0000001234 1 2 3 4 5 6 7 8 9 3 50 0")
        Ask("PUTUSER 0000004250 1 2 3 4 5 6 7 8 9 0 50 61")
        Ask("PUTTIME 15 3 4 5 6 7")
        Hand("1234")
        Hand("4250")
        ' The third hand, 77, has no PUTUSER before it.
        Hand("77")

        RunHP3000("127.0.0.1 0 " & mPort, True)

        ' Each hand must give one CRLF-ended line, with its id padded to ten digits, so 77 becomes
        ' 0000000077.
        Dim vLines() As String = ReadFile("log.txt").Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, vLines.Length)
        ' The leading fields are the PUTTIME values in reverse order (5 6 _ 4 3 15), and any two
        ' digits may fill the third field.
        Assert.Matches("^05 06 [0-9]{2} 04 03 15 0000000000 0000001234 0$", vLines(0))
        Assert.EndsWith(" 0000000000 0000004250 0", vLines(1))
        Assert.EndsWith(" 0000000000 0000000077 0", vLines(2))
        Assert.Null(ReadFile("errlog.txt"))
        Assert.Equal("OK 0", Ask("STATUS"))
        Assert.Equal("OK 2", Ask("GETSETUP"))
    End Sub

    <Theory>
    <InlineData(True, "No Logs.")>
    <InlineData(False, "Unable to Connect.")>
    Public Sub WithoutADatalogTheStatusGoesToTheErrorLog(ByVal pReaderThere As Boolean, ByVal pStatus As String)
        ' With the reader running but no hands, HP3000 reports "No Logs."; with nothing listening
        ' on the port it reports "Unable to Connect."
        If pReaderThere Then
            StartReader()
        End If

        RunHP3000("127.0.0.1 0 " & mPort, True)

        Assert.Matches("^\S+ \S+ " & Regex.Escape(pStatus) & "\s*$", ReadFile("errlog.txt"))
        Assert.Null(ReadFile("log.txt"))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsItClosesByItself()
        ' No message box is answered here, so HP3000 must exit by itself and create neither log.
        RunHP3000("", False)

        Assert.Null(ReadFile("errlog.txt"))
        Assert.Null(ReadFile("log.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' mReader is set only when StartReader ran, and the temp folder is left in place.
        If mReader IsNot Nothing Then
            mReader.Kill()
        End If
    End Sub
End Class
