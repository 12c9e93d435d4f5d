' Prints a greeting with the running assembly's version, its file path, and whether it was loaded
' from the global assembly cache.
Imports System.Reflection

Public Class Demo
    Public Sub Hello()
        Console.WriteLine("Hello World from the .NET component! Version:" & getvers())
        Dim assem As Assembly = Assembly.GetExecutingAssembly()
        Console.WriteLine("Assembly Location:" & assem.Location)
        Console.WriteLine("Loaded from GAC? " & assem.GlobalAssemblyCache)
    End Sub

Public Function getvers()
        Dim assem As Assembly = Assembly.GetExecutingAssembly()
        ' Assigning to the function name sets its return value, a dotted version string.
        getvers = assem.GetName().Version.ToString()
End Function

End Class
