Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Dsh
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly Work As String = Directory.CreateTempSubdirectory("dsh").FullName

    Public Function Doc(ByVal name As String, ByVal x As XElement) As String
        x.Save(Path.Combine(Work, name))
        Return name
    End Function

    Public ReadOnly Good As String = Doc("good.xml",
        <dsh>
            <references><assembly>System.Windows.Forms.dll</assembly></references>
            <script language="VB" name="vb"><![CDATA[
Module Main
    Sub Main(args() As String)
        System.Console.WriteLine("VB " & String.Join(",", args) & " " & System.Windows.Forms.Keys.Enter.ToString())
    End Sub
End Module]]></script>
            <script language="CS" name="cs" startClass="P"><![CDATA[
class P { static void Main(string[] a) { System.Console.WriteLine("CS " + string.Join(",", a)); } }]]></script>
        </dsh>)

    Public ReadOnly Failing As String = Doc("failing.xml",
        <dsh>
            <log error="yes" success="yes" start="yes"><logfile name="dsh.log"/><eventlog name="DSH"/></log>
            <script language="VB" name="ok">Module Main
    Sub Main()
    End Sub
End Module</script>
            <script language="CS" name="boom" startClass="P">class P { static void Main() { throw new System.Exception("kaputt"); } }</script>
        </dsh>)

    Public Function Start(ByVal args As String, Optional ByVal env As String = "", Optional ByVal dir As String = Nothing) As Process
        Dim i As New ProcessStartInfo("mono", Root & "/001_DotNetScriptingHost/src/bin/Debug/net48/DotNetScriptingHost.exe " & args) _
            With {.RedirectStandardOutput = True, .WorkingDirectory = If(dir, Work)}
        i.Environment("PATH") = Root & "/stubs:" & i.Environment("PATH")
        If env <> "" Then i.Environment(Split(env, "=")(0)) = Split(env, "=")(1)
        Return Process.Start(i)
    End Function

    Public Function Run(ByVal args As String, Optional ByVal env As String = "", Optional ByVal dir As String = Nothing) As String
        Using p = Start(args, env, dir)
            Run = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function
End Module
