Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports TORTERIO.TORTERIOTools
Imports Xunit

' The collected messages and the UI language are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Base of the tests: a fresh temporary folder for drawings in the stand-in's text format
''' (";" stands for a tab), English UI and no collected messages.</summary>
Public MustInherit Class TestDrawings
    Implements IDisposable
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cbox-tests-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        TORTERIOMessaging.Messages.Clear()
    End Sub

    Protected Function Write(ByVal name As String, ByVal ParamArray records As String()) As String
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllLines(file, records.Select(Function(r) r.Replace(";", vbTab)))
        Return file
    End Function

    Protected Function Records(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, name)).Select(Function(r) r.Replace(vbTab, ";")).ToArray()
    End Function

    Protected Shared Function Messages() As String
        Return String.Join(vbLf, TORTERIOMessaging.Messages.Select(Function(m) m.ToString()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
