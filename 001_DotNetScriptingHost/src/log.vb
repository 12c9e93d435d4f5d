Imports Microsoft.Win32
Imports System.IO
''' <summary>
''' Event log output happens only when LOGNAME is set, and file output only when Filename is set;
''' the two are independent.
''' </summary>
Public Class log
    ''' <summary>
    ''' "." addresses the local computer.
    ''' </summary>
    Private Const COMPUTER As String = "."
    Private Const SOURCE As String = "DOTNET SCRIPTING HOST"

    Public Filename As String
    Public onerror As Boolean
    Public onsuccess As Boolean
    Public onstart As Boolean

    Public LOGNAME As String = ""

    ''' <summary>
    ''' If the source is registered under a different log, it is deleted so it can be recreated
    ''' under LOGNAME; if LOGNAME already exists, nothing is created.
    ''' </summary>
    Public Shared Sub eventlog_newlog(ByVal LOGNAME As String)
        'check if event log exists
        If System.Diagnostics.EventLog.SourceExists(SOURCE, COMPUTER) And _
            System.Diagnostics.EventLog.LogNameFromSourceName(SOURCE, COMPUTER) <> LOGNAME Then
            'source exists and its not our log
            System.Diagnostics.EventLog.DeleteEventSource(SOURCE, COMPUTER)
        End If
        If System.Diagnostics.EventLog.Exists(LOGNAME) Then
            Return
        End If
        ' create a log and source for SOURCE
        System.Diagnostics.EventLog.CreateEventSource(SOURCE, LOGNAME, COMPUTER)


        ' Log the event that the new event log has been created.
        out("Event-Log " & LOGNAME & " wurde angelegt!")
    End Sub

    Public Sub WriteInfo(ByVal Message As String)
        WriteEntry(Message, EventLogEntryType.Information)
        ' CR becomes ";" and LF is dropped, so each message stays on one line; for example "a" CR
        ' LF "b" is written as "INFO;a;b".
        WriteLogFile("INFO;" & Replace(Replace(Message, vbCr, ";"), vbLf, ""))
    End Sub

    Public Sub WriteError(ByVal Message As String)
        WriteEntry(Message, EventLogEntryType.Error)
        WriteLogFile("ERROR;" & Replace(Replace(Message, vbCr, ";"), vbLf, ""))
    End Sub

    Public Sub WriteSuccess(ByVal Message As String)
        WriteEntry(Message, EventLogEntryType.SuccessAudit)
        WriteLogFile("SUCCESS;" & Replace(Replace(Message, vbCr, ";"), vbLf, ""))
    End Sub

    ''' <summary>
    ''' Runs the log and source checks before every entry; every entry is written with event ID 100.
    ''' </summary>
    Public Sub WriteEntry(ByVal Message As String, ByVal t As EventLogEntryType)
        If LOGNAME = "" Then Return
        eventlog_newlog(LOGNAME)

        ' Covers the case where the log already existed but eventlog_newlog deleted the source.
        If Not System.Diagnostics.EventLog.SourceExists(SOURCE) Then
            System.Diagnostics.EventLog.CreateEventSource(SOURCE, LOGNAME)
        End If

        System.Diagnostics.EventLog.WriteEntry(SOURCE, Message, t, 100)
    End Sub

    Public Sub WriteLogFile(ByVal s As String)
        If Filename = "" Then Return
        ' OpenOrCreate together with the seek to the end appends to the file; the file is opened
        ' and closed again for each line.
        Dim f As New FileStream(Filename, FileMode.OpenOrCreate, FileAccess.Write)

        Dim sw As StreamWriter = New StreamWriter(f)
        sw.BaseStream.Seek(0, SeekOrigin.End)
        sw.WriteLine(s)
        sw.Close()
        f.Close()
    End Sub
End Class
