Imports System.IO
Imports Xunit

''' <summary>
''' Runs a built program as its users do: copied into a folder of its own, started under Mono from
''' that folder, with the virtual cable and the device stand-in (stubs/cable.sh) on a port there.
''' </summary>
Public Class Rig
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Private Shared ReadOnly Cp1251 As System.Text.Encoding = RegisterCp1251()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rig-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Ports As New List(Of String)

    Public Sub New(ByVal Output As String)
        Directory.CreateDirectory(Folder)
        For Each f As String In Directory.GetFiles(Path.Combine(Root, Output))
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
    End Sub

    Private Shared Function RegisterCp1251() As System.Text.Encoding
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Return System.Text.Encoding.GetEncoding(1251)
    End Function

    Private Shared Function FindRoot() As String
        Dim d As String = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    Public Sub StartDevice(ByVal Port As String, ByVal Protocol As String, Optional ByVal Condition As String = "")
        Ports.Add(Port)
        Exec("bash", {Path.Combine(Root, "stubs", "cable.sh"), "start", Port, Protocol, "tape.txt", Condition})
    End Sub

    ''' <summary>Runs Mono with the arguments, as the README's start command does, and returns its console output.</summary>
    Public Function Mono(ParamArray Args() As String) As String
        Return Exec("mono", Args)
    End Function

    Public Function Exec(ByVal Program As String, ByVal Args() As String) As String
        Dim info As New ProcessStartInfo(Program) With {.WorkingDirectory = Folder, .RedirectStandardOutput = True}
        For Each a As String In Args
            info.ArgumentList.Add(a)
        Next
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("LANG") = "mk_MK.UTF-8"
        info.Environment("LD_PRELOAD") = Path.Combine(Root, "stubs", "bin", "libptyioctl.so")
        Using p As Process = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(30000) Then p.Kill(True)
            Assert.True(p.HasExited AndAlso output.Wait(5000), Program & " did not finish")
            Return output.Result
        End Using
    End Function

    ''' <summary>A file of the folder read as UTF-8 (the logs, the tape), or Nothing where there is none.</summary>
    Public Function Read(ByVal Name As String) As String
        Dim f As String = Path.Combine(Folder, Name)
        Return If(File.Exists(f), File.ReadAllText(f), Nothing)
    End Function

    ''' <summary>Writes an input file in code page 1251, as the programs read them.</summary>
    Public Sub Write(ByVal Name As String, ByVal Content As String)
        File.WriteAllText(Path.Combine(Folder, Name), Content, Cp1251)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Port As String In Ports
            Exec("bash", {Path.Combine(Root, "stubs", "cable.sh"), "stop", Port})
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
