Imports System.IO
Imports System.Threading
Imports Xunit

Public Class CommandLine
    <Fact> Sub UsageWithoutArgumentsAndForHelp()
        For Each a In {"", "//H", "//HELP"}
            Assert.Contains("//COMPUTER:Name" & vbLf & "    Runs the document on the server", Run(a))
        Next
    End Sub

    <Fact> Sub AboutText()
        Dim o = Run("//ABOUT")
        Assert.Contains("locally or on a remote server", o)
        Assert.DoesNotContain("//HELP", o)
    End Sub

    <Fact> Sub MissingOrNonXmlDocumentIsNotLoadedInEnglishOrGerman()
        File.WriteAllText(Path.Combine(Work, "text.xml"), "no xml")
        Assert.Contains("ERROR: The document could not be loaded: Data at the root level", Run("//EN text.xml"))
        Assert.Contains("ERROR: Das Dokument konnte nicht geladen werden: Could not find", Run("//DE missing.xml"))
    End Sub

    <Fact> Sub UnknownOptionIsIgnored()
        Assert.Matches("Unknown parameter //FOO ignored!(.|\n)*CS good.xml,x", Run("//FOO good.xml x"))
    End Sub

    <Theory>
    <InlineData("//SERVER:0", "//SERVER needs a port")>
    <InlineData("//OUT: good.xml", "//OUT needs a directory")>
    <InlineData("//COMPUTER: good.xml", "//COMPUTER needs the name")>
    <InlineData("//COMPUTER:localhost //PORT:0 good.xml", "//PORT needs a port")>
    Sub OptionErrors(ByVal args As String, ByVal message As String)
        Assert.Contains("ERROR: " & message, Run(args))
    End Sub
End Class

Public Class Scripts
    <Fact> Sub ScriptsRunInOrderWithArgumentsAndReferences()
        Assert.Matches("VB good.xml,a,b c Enter\nCS good.xml,a,b c\n", Run("good.xml a ""b c"""))
    End Sub

    <Fact> Sub CompileErrorEndsInError()
        Doc("broken.xml", <dsh><script language="VB" name="bad">Module Main
    Sub Main()
        Foo()
    End Sub
End Module</script></dsh>)
        Assert.Matches("ERROR: bad\r?\n\(3\): .*Foo", Run("broken.xml"))
        Doc("nolanguage.xml", <dsh><script name="nolang">Module Main
End Module</script></dsh>)
        Assert.Contains("ERROR: nolang: There is no CodeDom provider", Run("nolanguage.xml"))
    End Sub

    <Fact> Sub ScriptExceptionEndsInError()
        Assert.Contains("ERROR: boom: kaputt", Run("failing.xml"))
    End Sub

    <Fact> Sub DocumentWithoutScripts()
        Doc("empty.xml", <dsh/>)
        Assert.Contains("ERROR: No script found in document empty.xml", Run("empty.xml"))
    End Sub

    <Fact> Sub LogFileGetsInfoSuccessAndErrorLines()
        File.Delete(Path.Combine(Work, "dsh.log"))
        Run("failing.xml")
        Assert.Equal({"INFO;Calling ok (failing.xml)", "SUCCESS;ok executed successfully", "INFO;Calling boom (failing.xml)", "ERROR;boom: kaputt"},
                     File.ReadAllLines(Path.Combine(Work, "dsh.log")))
    End Sub

    <Fact> Sub EventLogGetsTheEntries()
        Run("failing.xml", "MONO_EVENTLOG_TYPE=local:" & Work & "/events")
        Dim entries = Directory.GetFiles(Path.Combine(Work, "events/DSH"), "*.log").Select(Function(f) File.ReadAllText(f))
        Assert.Equal(4, entries.Count)
        Assert.Contains(entries, Function(e) e.Contains("boom: kaputt"))
    End Sub

    <Fact> Sub OutKeepsTheCompiledAssemblies()
        Directory.CreateDirectory(Path.Combine(Work, "out"))
        Run("//OUT:out good.xml")
        Assert.True(File.Exists(Path.Combine(Work, "out/vb.dll")) And File.Exists(Path.Combine(Work, "out/cs.dll")))
    End Sub

    <Fact> Sub VerboseTellsEachStepAndSilentNothing()
        Assert.Matches("Adding reference: System.Windows.Forms.dll\n(.|\n)*Compiling script vb...\nCalling Main.Main...\n(.|\n)*Script document good.xml executed successfully!", Run("//V good.xml"))
        Assert.Equal("VB good.xml Enter" & vbLf & "CS good.xml" & vbLf, Run("//S good.xml"))
    End Sub
End Class

Public Class Remote
    <Theory>
    <InlineData("")>
    <InlineData(" //HTTP")>
    Sub ServerRunsTheClientsDocument(ByVal http As String)
        Dim port = FreePort()
        Using server = Start("//SERVER:" & port & http)
            Try
                Assert.Contains("Listening on port " & port, server.StandardOutput.ReadLine() & server.StandardOutput.ReadLine())
                Dim client = "//COMPUTER:localhost //PORT:" & port & http
                Assert.Contains("Remote execution finished!", Run("//V " & client & " good.xml x"))
                Assert.Equal("VB good.xml,x Enter", server.StandardOutput.ReadLine())
                Assert.Contains("ERROR: boom: kaputt", Run(client & " failing.xml"))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact> Sub ClientWithoutServer()
        Assert.Contains("ERROR: ", Run("//COMPUTER:localhost //PORT:" & FreePort() & " good.xml"))
    End Sub
End Class

Public Class DEZentaVia
    <Fact> Sub ExamplePrintsGreetingAndVersion()
        Dim o = Run("002_DEZentaVia/example.xml", "MONO_PATH=002_DEZentaVia/src/bin/Debug/net48", Root)
        Assert.Contains("Hello World from the .NET component! Version:1.0.0.0", o)
        Assert.Contains("getvers: 1.0.0.0", o)
    End Sub
End Class

Public Class MessageBoxes
    <Theory>
    <InlineData("//ERRORGUI failing.xml", """DOTNET Scripting Host (DSH)"":")>
    <InlineData("//SUCCESSGUI good.xml", """DotNetScriptingHost"":")>
    Sub BoxOpensWhileTheProgramWaits(ByVal args As String, ByVal window As String)
        Using p = Start(args)
            Try
                For i = 1 To 60
                    Dim x = Process.Start(New ProcessStartInfo("xwininfo", "-root -children") With {.RedirectStandardOutput = True})
                    If x.StandardOutput.ReadToEnd().Contains(window) Then Return
                    Thread.Sleep(500)
                Next
                Assert.Fail("no message box")
            Finally
                p.Kill()
            End Try
        End Using
    End Sub
End Class
