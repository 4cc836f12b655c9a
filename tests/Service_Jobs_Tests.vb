Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Runs evt-Watch.exe as a service under mono-service, which pauses it on SIGUSR1, continues it on
''' SIGUSR2 and stops it on SIGTERM. The tests check that entries written while paused are skipped,
''' that a settings mistake is logged while the service keeps living through pause and continue,
''' that rewriting the settings file restarts the watch with the new rules, and that installutil
''' installs and removes the service. Start_Service records the daemon's process id so that Dispose
''' kills it even when a test fails.
''' </summary>
<Collection("evt-Watch")>
Public Class Service_Jobs_Tests

    <Fact>
    Public Sub Service_with_nomail_handles_entries_pauses_continues_and_stops()
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""app"" />")
            Dim o_Service As Process = o_Folder.Start_Service("/nomail")
            o_Folder.Write_Entry("app", "one")
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("Message        : one"))

            ' "two" is written while paused, and the sleeps give the service time to act on each
            ' signal, so "two" must never reach the log.
            o_Folder.Run("kill", "-USR1 " & o_Service.Id)
            Thread.Sleep(1000)
            o_Folder.Write_Entry("app", "two")
            Thread.Sleep(1000)
            o_Folder.Run("kill", "-USR2 " & o_Service.Id)
            Thread.Sleep(1000)
            o_Folder.Write_Entry("app", "three")
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("Message        : three"))
            Assert.DoesNotContain("Message        : two", o_Folder.Log("evt-Watch.exe.Application.txt"))
            Assert.Empty(o_Folder.Mails)

            ' kill without a signal sends SIGTERM, which stops the service; Has_Ended counts the
            ' unreaped zombie as ended.
            o_Folder.Run("kill", o_Service.Id.ToString)
            Watch_Folder.Wait_For(Function() Watch_Folder.Has_Ended(o_Service))
        End Using
    End Sub

    <Fact>
    Public Sub Service_with_a_settings_mistake_pauses_continues_and_stops()
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""app"" />", "std-SMTP=""""")
            Dim o_Service As Process = o_Folder.Start_Service("")
            ' The mistake goes to the program's own log file, and the service is still expected to
            ' start.
            Assert.Contains("das Attribut @std-SMTP", o_Folder.Log("evt-Watch.exe.txt"))

            o_Folder.Run("kill", "-USR1 " & o_Service.Id)
            o_Folder.Run("kill", "-USR2 " & o_Service.Id)
            Thread.Sleep(1000)
            ' Pause and continue must not end a service whose settings are wrong.
            Assert.False(Watch_Folder.Has_Ended(o_Service))
            o_Folder.Run("kill", o_Service.Id.ToString)
            Watch_Folder.Wait_For(Function() Watch_Folder.Has_Ended(o_Service))
        End Using
    End Sub

    <Fact>
    Public Sub A_changed_settings_file_restarts_the_watch_with_the_new_rules_past_a_missing_log()
        ' NoSuchLog names a log that does not exist, and the watch must still start for
        ' Application and later restart past it.
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""old"" /><add EventLog=""NoSuchLog"" source=""old"" />")
            ' The file is dated a minute back, so the rewrite below gives a clearly newer write
            ' time.
            File.SetLastWriteTime(Path.Combine(o_Folder.str_Dir, "evt-Watch.exe.xml"), DateTime.Now.AddMinutes(-1))
            o_Folder.Start_Watch("/i /nomail")
            o_Folder.Write_Entry("old", "old-1")
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("old-1"))

            o_Folder.Write_Settings("<add EventLog=""Application"" source=""new"" />")
            ' Splitting on "startet" gives three parts once the word appears twice: the first
            ' start and the restart after the file change.
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.txt").Split({"startet"}, StringSplitOptions.None).Length = 3)
            Thread.Sleep(1000)
            o_Folder.Write_Entry("old", "old-2")
            o_Folder.Write_Entry("new", "new-1")
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("new-1"))
            ' "old-2" being absent shows the old rules were dropped with the restart.
            Assert.DoesNotContain("old-2", o_Folder.Log("evt-Watch.exe.Application.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtil_runs_the_installer_to_install_and_to_remove()
        ' The test expects installutil's output to name OnCommitted after installing and
        ' OnAfterUninstall after removing the service.
        Using o_Folder As New Watch_Folder("")
            Assert.Contains("OnCommitted", o_Folder.Run("mono", "/usr/lib/mono/4.5/installutil.exe evt-Watch.exe"))
            Assert.Contains("OnAfterUninstall", o_Folder.Run("mono", "/usr/lib/mono/4.5/installutil.exe /u evt-Watch.exe"))
        End Using
    End Sub

End Class
