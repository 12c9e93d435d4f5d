Imports System.Xml
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Resources
Imports System.CodeDom
Imports System.Globalization
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.Threading
Imports System.Data.OleDb
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels

''' <summary>
''' Module-level fields hold the state that parseargs fills from the command line and that Main,
''' DSHMain and FatalError read afterwards, so parseargs must run before any of them is used.
''' </summary>
Module Main
    ''' <summary>
    ''' Positional arguments not starting with "//"; after parsing, the document path is inserted at
    ''' index 0, and the whole list is copied into every script.
    ''' </summary>
    Dim scriptargs As New ArrayList
    ''' <summary>
    ''' Path of the XML script document: the first argument that does not start with "/".
    ''' </summary>
    Dim datei As String
    Dim scriptdebug As Boolean
    ''' <summary>
    ''' One shared log instance: parseoptions configures it from the document, then DSHMain hands
    ''' the same object to each script.
    ''' </summary>
    Dim log As New log
    Dim ErrorGUI As Boolean
    Dim SuccessGUI As Boolean
    Dim GUI As Boolean
    Dim HTTP As Boolean

    ''' <summary>
    ''' Assembly names collected from the document; the same list object is assigned to every script
    ''' rather than a copy.
    ''' </summary>
    Dim references As New ArrayList
    Dim currentScript As Script
    Public verbose As Boolean
    Public silent As Boolean
    ''' <summary>
    ''' A value above zero selects server mode and also makes FatalError throw instead of ending the
    ''' process.
    ''' </summary>
    Public ServerPort As Integer
    Dim ClientPort As Integer
    Dim ClientComputer As String

    Dim savedir As String
    ''' <summary>
    ''' Must be loaded before parseargs runs, because parseargs looks up error strings through it.
    ''' </summary>
    Public res As ResourceManager

    Dim Help As Boolean
    Dim AboutFlag As Boolean

    ''' <summary>
    ''' Order matters: load resources, parse arguments, print the header, then act on errors, help
    ''' and about (each of which ends the process), then either serve, call a remote server or run
    ''' the scripts locally.
    ''' </summary>
    <STAThread()> _
    Sub Main()
        res = New ResourceManager("DotNetScriptingHost.dsh", Assembly.GetExecutingAssembly)

        Dim err As String

        'parse parameters
        err = parseargs(Environment.GetCommandLineArgs)
        ' silent is only known after parseargs, so the header is printed here rather than first;
        ' it appears before any parse error message.
        If silent = False Then outheader()

        'check if parsing was successful
        If err <> "" Then FatalError(err)

        'show usage
        If Help = True Then outusage() : End

        'show about
        If AboutFlag = True Then about() : End

        'silent mode implies also turning off verbose mode
        If silent = True Then verbose = False

        'start COM+ server daemon
        If ServerPort > 0 Then
            ' Server mode never loads a document; the process ends as soon as this call returns.
            DSHServerListener.WAIT(ServerPort, HTTP)
            End
        End If

        If verbose = True Then
            out(res.GetString("DocLoad") & "..." & datei)
        End If

        Dim errorstr As String
        'load document that contains the scripts on disk
        Dim d As New XmlDocument
        ' FatalError ends the process here, because ServerPort is always 0 once the server branch
        ' has been passed.
        Try
            d.Load(datei)
        Catch e As Exception
            FatalError(res.GetString("ErrorNotLoaded") & ": " & e.Message)
        End Try

        Dim strReturn As String
        Dim Client As DSHServer

        ' Remote execution needs both //PORT and //COMPUTER; for example //COMPUTER:host without
        ' //PORT falls through to local execution.
        If ClientPort > 0 And ClientComputer <> "" Then
            'start COM+ client and marchal script tree to server for execution

            If verbose = True Then _
                out(res.GetString("Connecting") & " " & _
                    ClientComputer & ":" & ClientPort & " " & _
                    res.GetString("uUsing") & " " & _
                    IIf(HTTP = True, "HTTP", "TCP") & "...")

            'connect to server
            Try
                If HTTP = True Then
                    ChannelServices.RegisterChannel(New Runtime.Remoting.Channels.Http.HttpChannel)
                Else
                    ChannelServices.RegisterChannel(New Runtime.Remoting.Channels.Tcp.TcpChannel)
                End If

                RemotingConfiguration.RegisterActivatedClientType( _
                    GetType(DSHServer), _
                    IIf(HTTP = True, "http://", "tcp://") & ClientComputer & ":" & ClientPort)
                Client = New DSHServer()
            Catch ex As Exception
                FatalError(ex.Message)
            End Try
            If Client Is Nothing Then FatalError(res.GetString("ErrorNoServer"))

            'run
            If verbose = True Then out(res.GetString("Calling") & "...")
            Try
                ' The server receives the whole document as an XML string together with the
                ' argument list; a non-empty return value is treated as an error.
                strReturn = Client.run(d.OuterXml, scriptargs)
            Catch ex As Exception
                FatalError(ex.Message)
            End Try
            ' Semicolon-separated error text is shown one part per line; for example "a;b" becomes
            ' two lines.
            If strReturn <> "" Then FatalError(Replace(strReturn, ";", vbCr))
            If verbose = True Then out(res.GetString("FinishedRemoting") & "!")
        Else
            'do it locally
            DSHMain(d, scriptargs)
        End If

        'finish
        errorstr = res.GetString("ScriptDocument") & " " & datei & " " & _
            res.GetString("Success") & "!"
        If verbose = True Then out(errorstr)
        ' The success message box is shown even in silent mode, because it does not go through
        ' out.
        If SuccessGUI = True Then MsgBox(errorstr)
        res.ReleaseAllResources()
    End Sub

    ''' <summary>
    ''' Runs every script in the document in document order, compiling each one just before it runs;
    ''' the return value is always an empty string.
    ''' </summary>
    Function DSHMain(ByVal doc As XmlDocument, ByVal scriptargs As ArrayList)
        Dim elem As XmlElement
        Dim li As ArrayList
        doc.PreserveWhitespace = False
        ' Options are read first so that the log is configured before it is handed to the scripts.
        parseoptions(doc)

        'read and compile scripts
        If verbose = True Then out(res.GetString("Parsing") & "...")

        'search for references
        For Each elem In doc.SelectNodes("*/references/assembly")
            If verbose = True Then out(res.GetString("AddingReferences") & ": " & normal(elem.InnerText))
            references.Add(normal(elem.InnerText))
        Next

        li = ReadScripts(doc)

        'compile and run all scripts
        For Each currentScript In li
            'copy parameters from below into script
            ReDim currentScript.scriptargs(scriptargs.Count - 1)
            scriptargs.CopyTo(currentScript.scriptargs)
            currentScript.references = references
            currentScript.verbose = verbose
            currentScript.log = log
            currentScript.Filename = datei
            currentScript.SaveDir = savedir

            'compile and run
            If verbose = True Then out(res.GetString("CompilingScript") & " " & currentScript.Name & "...")
            ' Scripts run strictly one after another; a later script is compiled only after the
            ' previous one has finished running.
            currentScript.compile()
            currentScript.run()
        Next
        Return ""
    End Function

    Function ReadScripts(ByVal doc As XmlDocument) As ArrayList
        Dim el As XmlElement
        Dim li As ArrayList = New ArrayList
        Dim s As Script

        If verbose = True Then out(res.GetString("Parsingscriptdocument") & "...")
        Dim scriptelements As XmlNodeList = _
            doc.SelectNodes("*//script")
        If scriptelements.Count = 0 Then FatalError(res.GetString("ErrorNoScripts") & " " & datei)

        If scriptelements.Count > 0 And verbose Then _
            out(res.GetString("NumberScripts") & ": " & scriptelements.Count)

        'find scripts
        For Each el In scriptelements
            'add script element to list of scripts
            s = New Script

            'set script properties
            s.SourceCode = el.FirstChild.Value
            s.Language = UCase(el.GetAttribute("language"))
            ' SetIfAtt changes the value only when the attribute is present, so the defaults below
            ' fill any gaps.
            SetIfAtt(s.Name, el, "name")
            SetIfAtt(s.startType, el, "startClass")

            If s.Name = "" Then s.Name = "(UNTITLED)"
            ' startMethod is not read from an attribute here, so it falls back to "Main" whenever
            ' the Script leaves it empty.
            If s.startMethod = "" Then s.startMethod = "Main"
            If s.startType = "" Then s.startType = "Main"

            li.Add(s)
        Next
        Return li
    End Function

    ''' <summary>
    ''' Only the first matching log, eventlog and logfile elements are read; each flag becomes true
    ''' only when its attribute is "yes".
    ''' </summary>
    Sub parseoptions(ByVal doc As Xml.XmlDocument)
        'read options from document
        log.onerror = AttYesNo(doc, "*/log", "error")
        log.onsuccess = AttYesNo(doc, "*/log", "success")
        log.onstart = AttYesNo(doc, "*/log", "start")
        SetIfAtt(log.LOGNAME, doc, "*/log/eventlog", "name")
        SetIfAtt(log.Filename, doc, "*/log/logfile", "name")
    End Sub

    ''' <summary>
    ''' Returns the last error found, because a later error overwrites an earlier one; the first
    ''' array element (the program path) is skipped.
    ''' </summary>
    Function parseargs(ByVal args As String()) As Object
        Dim anzahl As Integer
        Dim errorstr As String
        ' With no arguments beyond the program path, usage is printed and the process ends.
        If UBound(args) = 0 Then outusage() : End
        For Each i As String In args
            anzahl += 1
            If anzahl = 1 Then

            Else
                Dim s As String
                Dim arg As String
                ' Splits at the first colon only, for example "//OUT:C:\temp" gives switch "//OUT"
                ' and value "C:\temp"; without a colon arg stays Nothing.
                If i.IndexOf(":") > -1 Then
                    s = i.Substring(0, i.IndexOf(":"))
                    arg = i.Substring(i.IndexOf(":") + 1, Len(i) - i.IndexOf(":") - 1)
                Else
                    s = i
                End If

                ' Switches are matched case-insensitively.
                Select Case UCase(s)
                    Case "//EN"
                        ' The culture change affects only resource strings looked up after this
                        ' point; strings already looked up stay in the old language.
                        Dim ci As New CultureInfo("en-US")
                        Thread.CurrentThread.CurrentUICulture = ci

                    Case "//DE"
                        Dim ci As New CultureInfo("de-de")
                        Thread.CurrentThread.CurrentUICulture = ci

                    Case "//ABOUT"
                        AboutFlag = True

                    Case "//V", "//VERBOSE"
                        verbose = True

                    Case "//S", "//SILENT"
                        silent = True

                    Case "//GUI"
                        GUI = True

                    Case "//HTTP"
                        HTTP = True

                    Case "//H", "//HELP"
                        Help = True


                    Case "//ERRORGUI"
                        ErrorGUI = True

                    Case "//SUCCESSGUI"
                        SuccessGUI = True

                    Case "//SERVER"
                        ' A missing or non-numeric value leaves the port at 0, which is reported
                        ' as an error.
                        Integer.TryParse(arg, ServerPort)
                        If ServerPort = 0 Then errorstr = res.GetString("ErrorServerPort")

                    Case "//OUT"
                        savedir = arg
                        If arg = "" Then errorstr = res.GetString("ErrorOutput")

                    Case "//COMPUTER"
                        ClientComputer = arg
                        If arg = "" Then errorstr = res.GetString("ErrorComputer")
                    Case "//PORT"
                        Integer.TryParse(arg, ClientPort)
                        If ClientPort = 0 Then errorstr = res.GetString("ErrorClientPort")
                    Case Else
                        ' Example: "a.xml x /y //z" sets datei to a.xml, adds x and /y to
                        ' scriptargs, and reports //z as unknown.
                        If datei = "" And Not i.StartsWith("/") Then
                            datei = i
                        Else
                            If Not i.StartsWith("//") Then
                                scriptargs.Add(i)
                            Else
                                out(res.GetString("ErrorUnknownParameter") & " " & i & " " & _
                                    res.GetString("ignored") & "!")
                            End If
                        End If
                End Select

            End If
        Next
        ' The scripts therefore receive the document path as their first argument.
        scriptargs.Insert(0, datei)
        Return errorstr
    End Function


    ''' <summary>
    ''' Prints the message and optionally shows a message box; it ends the process in local and
    ''' client mode, but throws in server mode so the caller can handle the error.
    ''' </summary>
    Sub FatalError(ByVal s As String)
        out("ERROR: " & s)
        If ErrorGUI = True Then MsgBox(res.GetString("ErrorHeader") & " " & vbCr & s, MsgBoxStyle.Critical, "DOTNET Scripting Host (DSH)")
        If ServerPort = 0 Then
            End
        Else
            Throw New Exception(s)
        End If

    End Sub

    Sub outusage()
        outheader()
        out("//ABOUT")
        out(res.GetString("Help_ABOUT"))
        out("//HELP")
        out(res.GetString("Help_HELP"))
        out("//EN")
        out(res.GetString("Help_EN"))
        out("//DE")
        out(res.GetString("Help_DE"))
        out("//S")
        out(res.GetString("Help_S"))
        out("//V")
        out(res.GetString("Help_V"))
        out("//ERRORGUI")
        out(res.GetString("Help_ERRORGUI"))
        out("//SUCCESSGUI")
        out(res.GetString("Help_SUCCESSGUI"))
        out("//OUT:Verzeichnis")
        out(res.GetString("Help_OUT"))
        out("//SERVER:Portnummer")
        out(res.GetString("Help_SERVER"))
        out("//COMPUTER:Name")
        out(res.GetString("Help_COMPUTER"))
        out("//PORT:Portnummer")
        out(res.GetString("Help_PORT"))
        out("//HTTP")
        out(res.GetString("Help_HTTP"))
    End Sub

    ''' <summary>
    ''' All console output goes through this method, so silent mode suppresses it; calls made before
    ''' silent is set still print.
    ''' </summary>
    Sub out(ByVal s As String)
        If silent = False Then Console.WriteLine(s)
    End Sub

    Sub outheader()
        out("DOTNET Scripting Host (DSH) " & Assembly.GetExecutingAssembly.GetName.Version.ToString)
    End Sub

    Sub about()
        out(res.GetString("About"))
    End Sub

    ''' <summary>
    ''' Removes CR, LF and tab characters anywhere in the string, then trims surrounding spaces; for
    ''' example a line break, two spaces, "System.Xml.dll" and a line break gives "System.Xml.dll".
    ''' </summary>
    Function normal(ByVal s As String) As String
        Return Trim(Replace(Replace(Replace(s, vbCr, ""), vbLf, ""), vbTab, ""))
    End Function

    ''' <summary>
    ''' Leaves var unchanged when the attribute is missing, so callers can set a default first.
    ''' </summary>
    Sub SetIfAtt(ByRef var As String, ByVal el As XmlElement, ByVal att As String)
        If el.HasAttribute(att) Then var = el.GetAttribute(att)
    End Sub

    Sub SetIfAtt(ByRef var As String, ByVal doc As XmlDocument, ByVal xpath As String, ByVal att As String)
        Dim el As XmlElement = doc.SelectSingleNode(xpath)
        ' A missing node is not an error; the value simply keeps its default.
        If Not el Is Nothing Then SetIfAtt(var, el, att)
    End Sub

    Function AttYesNo(ByVal doc As XmlDocument, ByVal xpath As String, ByVal att As String) As Boolean
        Dim s As String = ""
        SetIfAtt(s, doc, xpath, att)
        ' Any value other than "yes" (in any letter case), including a missing element or
        ' attribute, yields False.
        Return LCase(s) = "yes"
    End Function

End Module
