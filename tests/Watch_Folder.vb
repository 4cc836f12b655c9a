Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' The Mailbox mail server of python3-aiosmtpd on 127.0.0.1:25, which keeps each mail as a file in
''' str_Mail_Dir/new. One server serves all tests, and each test tells its mails by their recipient.
''' </summary>
Public Class Mail_Server
    Implements IDisposable

    Public Shared ReadOnly str_Mail_Dir As String = Path.Combine(Path.GetTempPath(), "evt-Watch-mail-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly o_Process As Process

    Public Sub New()
        o_Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & str_Mail_Dir) With {.UseShellExecute = False})
        Watch_Folder.Wait_For(Function()
                                  Try
                                      Using o_Client As New TcpClient("127.0.0.1", 25)
                                          Return True
                                      End Using
                                  Catch ex As SocketException
                                      Return False
                                  End Try
                              End Function)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        o_Process.Kill()
    End Sub
End Class

<CollectionDefinition("evt-Watch")>
Public Class evt_Watch_Collection
    Implements ICollectionFixture(Of Mail_Server)
End Class

''' <summary>
''' A temporary folder with evt-Watch.exe, its settings file and its own event log folder, as a user
''' sets it up. The programs started here are ended with the folder.
''' </summary>
Public Class Watch_Folder
    Implements IDisposable

    ''' <summary>Its name starts with "i", so its path holds "/i" as a switch does.</summary>
    Public ReadOnly str_Dir As String = Path.Combine(Path.GetTempPath(), "install-evt-Watch-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly str_Mail_to As String = Path.GetFileName(str_Dir) & "@localhost"
    Private ReadOnly sb_Output As New StringBuilder
    Private ReadOnly o_Process_list As New List(Of Process)

    Public Sub New(str_Rules As String, Optional str_SMTP As String = "std-SMTP=""localhost""")
        Directory.CreateDirectory(str_Dir)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "evt-Watch.exe"), Path.Combine(str_Dir, "evt-Watch.exe"))
        Write_Settings(str_Rules, str_SMTP)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(str_Dir, "evt"))
        EventLog.CreateEventSource("app", "Application")
    End Sub

    ''' <summary>Writes the file in place, as an editor saves it.</summary>
    Public Sub Write_Settings(str_Rules As String, Optional str_SMTP As String = "std-SMTP=""localhost""")
        File.WriteAllText(Path.Combine(str_Dir, "evt-Watch.exe.xml"),
                          "<www.sql-und-xml.de><evt-Watch><params>" &
                          "<add name=""std-Values"" " & str_SMTP & " std-Mail-from=""evt-watch@localhost"" std-Mail-to=""" & str_Mail_to & """ />" &
                          "<EventLog-List>" & str_Rules & "</EventLog-List></params></evt-Watch></www.sql-und-xml.de>")
    End Sub

    Public Function Start(str_FileName As String, str_Args As String) As Process
        Dim o_Info As New ProcessStartInfo(str_FileName, str_Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = str_Dir}
        o_Info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A culture whose short date is not ten characters long: 15-12-26.
        o_Info.EnvironmentVariables("LC_ALL") = "fr_BE.UTF-8"
        Dim o_Process As Process = Process.Start(o_Info)
        AddHandler o_Process.OutputDataReceived, Sub(sender, e)
                                                     SyncLock sb_Output
                                                         sb_Output.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        o_Process.BeginOutputReadLine()
        o_Process_list.Add(o_Process)
        Return o_Process
    End Function

    ''' <summary>Runs a program to its end and returns all that it printed.</summary>
    Public Function Run(str_FileName As String, str_Args As String) As String
        Dim o_Process As Process = Start(str_FileName, str_Args)
        Assert.True(o_Process.WaitForExit(30000), str_FileName & " " & str_Args & " did not end")
        o_Process.WaitForExit()
        Return Output()
    End Function

    ''' <summary>Starts evt-Watch.exe and waits until its watchers have started.</summary>
    Public Function Start_Watch(str_Args As String) As Process
        Dim o_Process As Process = Start("mono", "evt-Watch.exe " & str_Args)
        Wait_For(Function() Log("evt-Watch.exe.txt").Contains("startet"))
        Thread.Sleep(1000)
        Return o_Process
    End Function

    ''' <summary>Starts evt-Watch.exe as a service by mono-service and waits until its watchers have started.</summary>
    Public Function Start_Service(str_Args As String) As Process
        Run("mono-service", "-l:" & Path.Combine(str_Dir, "lock") & " -d:" & str_Dir & " evt-Watch.exe " & str_Args)
        Wait_For(Function() Log("lock").Length > 0 AndAlso Log("evt-Watch.exe.txt").Contains("startet"))
        Thread.Sleep(1000)
        Dim o_Service As Process = Process.GetProcessById(CInt(Log("lock").Trim))
        o_Process_list.Add(o_Service)
        Return o_Service
    End Function

    ''' <summary>
    ''' Whether the process is gone. A service's parent is gone, so nothing may reap it: a zombie
    ''' counts too.
    ''' </summary>
    Public Shared Function Has_Ended(o_Process As Process) As Boolean
        Try
            Return File.ReadAllText("/proc/" & o_Process.Id & "/stat").Split(" "c)(2) = "Z"
        Catch ex As IOException
            Return True
        End Try
    End Function

    Public Function Output() As String
        SyncLock sb_Output
            Return sb_Output.ToString
        End SyncLock
    End Function

    Public Sub Write_Entry(str_Source As String, str_Message As String, Optional i_Type As EventLogEntryType = EventLogEntryType.Error, Optional i_EventId As Integer = 100, Optional i_Category As Short = 0)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(str_Dir, "evt"))
        EventLog.WriteEntry(str_Source, str_Message, i_Type, i_EventId, i_Category)
    End Sub

    ''' <summary>A file of the folder as it is now, or "" while it is missing.</summary>
    Public Function Log(str_Name As String) As String
        If Not File.Exists(Path.Combine(str_Dir, str_Name)) Then Return ""
        Using o_Reader As New StreamReader(New FileStream(Path.Combine(str_Dir, str_Name), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return o_Reader.ReadToEnd
        End Using
    End Function

    ''' <summary>The mails sent to this folder's recipient.</summary>
    Public Function Mails() As String()
        If Not Directory.Exists(Path.Combine(Mail_Server.str_Mail_Dir, "new")) Then Return New String() {}
        Return Directory.GetFiles(Path.Combine(Mail_Server.str_Mail_Dir, "new")).Select(Function(f) File.ReadAllText(f)) _
                        .Where(Function(m) m.Contains("To: " & str_Mail_to)).ToArray
    End Function

    Public Shared Sub Wait_For(f_Condition As Func(Of Boolean), Optional i_Seconds As Integer = 15)
        Dim dat_End As DateTime = DateTime.Now.AddSeconds(i_Seconds)
        While Not f_Condition()
            Assert.True(DateTime.Now < dat_End, "timed out")
            Thread.Sleep(100)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each o_Process As Process In o_Process_list
            Try
                o_Process.Kill()
            Catch ex As Exception
                ' It has ended already.
            End Try
        Next
        Directory.Delete(str_Dir, True)
    End Sub
End Class
