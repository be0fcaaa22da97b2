Imports System.Diagnostics

''' <summary>A stand-in server started for one test from the program's folder with mono, as
''' "EXE PORT FOLDER ARGS...", with a data folder of its own; Listening is the first line it prints.</summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lanlanix-" & Guid.NewGuid().ToString("N"))).FullName
    Public ReadOnly Listening As String
    Private ReadOnly mProcess As Process

    Public Sub New(ByVal exe As String, ByVal port As String, ByVal ParamArray args() As String)
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {exe, port, Folder}.Concat(args).Select(Function(a) """" & a & """")))
        info.WorkingDirectory = ProgramFolder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        mProcess = Process.Start(info)
        Listening = mProcess.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mProcess.Kill()
        mProcess.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
