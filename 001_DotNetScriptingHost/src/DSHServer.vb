Imports System.Xml
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels

Public Class DSHServer
    Inherits MarshalByRefObject

    Public Function run(ByVal xml As String, ByVal scriptargs As ArrayList) As String
        Dim d As New XmlDocument
        Try
            d.LoadXml(xml)
            DSHMain(d, scriptargs)
        Catch e As Exception
            Return Replace(Replace(e.Message, vbCr, ";"), vbLf, "")
        End Try
        Return ""
    End Function
End Class

Public Class DSHServerListener
    Public Shared Sub WAIT(ByVal port As Integer, ByVal http As Boolean)
        If http Then
            ChannelServices.RegisterChannel(New Http.HttpChannel(port))
        Else
            ChannelServices.RegisterChannel(New Tcp.TcpChannel(port))
        End If
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DSHServer))
        out(res.GetString("Listening") & " " & port & " " & res.GetString("uUsing") & " " & IIf(http, "HTTP", "TCP") & "...")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class
