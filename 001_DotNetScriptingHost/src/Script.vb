Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection

Public Class Script
    Public Name As String
    Public SourceCode As String
    Public Language As String
    Public startType As String
    Public startMethod As String
    Public scriptargs() As String
    Public references As ArrayList
    Public verbose As Boolean
    Public log As log
    Public Filename As String
    Public SaveDir As String

    Dim compiled As Assembly

    Public Sub compile()
        Dim p As New CompilerParameters(references.ToArray(GetType(String)))
        p.GenerateInMemory = (SaveDir = "")
        If SaveDir <> "" Then p.OutputAssembly = Path.Combine(SaveDir, Name & ".dll")

        Dim provider As CodeDomProvider
        Try
            provider = CodeDomProvider.CreateProvider(Language)
        Catch e As Exception
            FatalError(Name & ": " & e.Message)
        End Try
        Dim r As CompilerResults = provider.CompileAssemblyFromSource(p, SourceCode)
        If r.Errors.HasErrors Then
            Dim s As String = Name
            For Each e As CompilerError In r.Errors
                If Not e.IsWarning Then s &= vbCrLf & "(" & e.Line & "): " & e.ErrorText
            Next
            If log.onerror Then log.WriteError(s)
            FatalError(s)
        End If
        compiled = r.CompiledAssembly
    End Sub

    Public Sub run()
        If verbose Then out(res.GetString("Calling") & " " & startType & "." & startMethod & "...")
        If log.onstart Then log.WriteInfo(res.GetString("Calling") & " " & Name & " (" & Filename & ")")
        Try
            Dim m As MethodInfo = compiled.GetType(startType, True).GetMethod(startMethod, _
                BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            If m.GetParameters.Length = 0 Then
                m.Invoke(Nothing, Nothing)
            Else
                m.Invoke(Nothing, New Object() {scriptargs})
            End If
        Catch e As Exception
            If TypeOf e Is TargetInvocationException Then e = e.InnerException
            If log.onerror Then log.WriteError(Name & ": " & e.Message)
            FatalError(Name & ": " & e.Message)
        End Try
        If log.onsuccess Then log.WriteSuccess(Name & " " & res.GetString("Success"))
    End Sub
End Class
