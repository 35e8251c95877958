' Stand-in for the AutoCAD host program: AutoCAD.exe <plug-in dll> <COMMAND> [drawing]
' Opens the drawing (or a new default drawing) as the active document, loads the plug-in, creates
' the class whose method carries <CommandMethod(COMMAND)>, runs that method and exits.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Module Host
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: AutoCAD.exe <plug-in dll> <COMMAND> [drawing]")
            Return 2
        End If
        If args.Length > 2 Then
            Application.DocumentManager.Open(args(2))
        Else
            Application.DocumentManager.MdiActiveDocument = New Document(New Database(True, False))
        End If
        Dim plugIn As Assembly = Assembly.LoadFrom(Path.GetFullPath(args(0)))
        For Each t As Type In plugIn.GetTypes()
            For Each m As MethodInfo In t.GetMethods()
                Dim cmd As CommandMethodAttribute = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If cmd IsNot Nothing AndAlso String.Equals(cmd.GlobalName, args(1), StringComparison.OrdinalIgnoreCase) Then
                    m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(t)), Nothing)
                    Return 0
                End If
            Next
        Next
        Console.Error.WriteLine("Unknown command: " & args(1))
        Return 1
    End Function
End Module
