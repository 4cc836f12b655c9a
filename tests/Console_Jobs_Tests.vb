Imports System.IO
Imports Xunit

''' <summary>
''' Runs evt-Watch.exe from the console in its own temporary Watch_Folder and checks each switch by
''' what it leaves behind: help text without arguments, mails on /i, a started command, the log file
''' on /nomail, a printed command on /nocmd, named settings mistakes and the /checkmail test mail.
''' Each test writes entries with Write_Entry, then polls with Wait_For on mails, files or captured
''' output. The "evt-Watch" collection lets all test classes share one Mail_Server, and Mails tells
''' this folder's mails apart by its recipient.
''' </summary>
<Collection("evt-Watch")>
Public Class Console_Jobs_Tests

    ''' <summary>
    ''' A minimal rule that matches every entry of source "app" in the Application log; the
    ''' Watch_Folder constructor registers that source.
    ''' </summary>
    Const str_app_Rule As String = "<add EventLog=""Application"" source=""app"" />"

    <Fact>
    Public Sub Help_is_shown_without_arguments()
        Using o_Folder As New Watch_Folder(str_app_Rule)
            ' Without arguments the program prints its usage, which names the installUtil command;
            ' Run waits up to 30 seconds and returns all the captured output.
            Assert.Contains("installUtil evt-Watch.exe", o_Folder.Run("mono", "evt-Watch.exe"))
        End Using
    End Sub

    <Fact>
    Public Sub Watch_with_nomailinfo_mails_a_matching_entry_and_a_child_rule_blocks_one()
        ' The child add with EventId 7 blocks the "blocked" entry, so only "disk full" with the
        ' default id 100 may be mailed; the subject placeholders then expand to "Application app
        ' 100 Error".
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""app"" User=""smtp-user"" Subject=""%EVENTLOG% %SOURCE% %EVENTID% %ENTRYTYPE%"">" &
                                           "<add EventId=""7"" /></add>")
            o_Folder.Start_Watch("/i /nomailinfo")
            o_Folder.Write_Entry("app", "blocked", i_EventId:=7)
            o_Folder.Write_Entry("app", "disk full")

            Watch_Folder.Wait_For(Function() o_Folder.Mails.Length > 0)
            ' After the first mail, one more second lets a wrongly sent second mail arrive, so
            ' that Assert.Single can catch it.
            Threading.Thread.Sleep(1000)
            Dim str_Mail As String = Assert.Single(o_Folder.Mails)
            Assert.Contains("Subject: Application app 100 Error", str_Mail)
            Assert.Contains("Message: disk full", str_Mail)
        End Using
    End Sub

    <Fact>
    Public Sub Watch_runs_the_command_with_the_entry_values()
        ' send-Mail="no" leaves only the command; each placeholder in cmd-param is quoted, so a
        ' message with quotes, spaces and a trailing backslash must still reach the script as one
        ' argument.
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""app"" send-Mail=""no"" cmd=""/bin/sh"" cmd-param='""args.sh"" ""%SOURCE%"" ""%EVENTID%"" ""%DATE%"" ""%MESSAGE%""' />")
            ' The script writes each argument on its own line to args.txt in the folder, which is
            ' the working directory that Start sets.
            File.WriteAllText(Path.Combine(o_Folder.str_Dir, "args.sh"), "printf '%s\n' ""$@"" > args.txt")
            o_Folder.Start_Watch("/i")
            o_Folder.Write_Entry("app", "say ""hi"" to C:\dir\")

            Watch_Folder.Wait_For(Function() o_Folder.Log("args.txt").Length > 0)
            Threading.Thread.Sleep(500)
            ' %DATE% is expected as the short date of fr-BE, the culture that Start sets through
            ' LC_ALL; printf ends every argument, the last one too, with vbLf.
            Assert.Equal("app" & vbLf & "100" & vbLf & DateTime.Now.ToString("d", New Globalization.CultureInfo("fr-BE")) & vbLf & "say ""hi"" to C:\dir\" & vbLf, o_Folder.Log("args.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Nomail_writes_the_entry_to_the_log_file_and_nocmd_shows_the_command()
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""app"" cmd=""/bin/touch"" cmd-param=""ran.txt"" />")
            ' /nomail is expected to write the entry to the Application log file instead of
            ' mailing it, and /nocmd to print the command instead of running it.
            o_Folder.Start_Watch("/i /nomail /nocmd")
            o_Folder.Write_Entry("app", "disk full")

            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("Message        : disk full"))
            Watch_Folder.Wait_For(Function() o_Folder.Output.Contains("Programm  : /bin/touch"))
            ' A missing ran.txt shows that /bin/touch was never run.
            Assert.False(File.Exists(Path.Combine(o_Folder.str_Dir, "ran.txt")))
            Assert.Empty(o_Folder.Mails)
        End Using
    End Sub

    ''' <summary>
    ''' Each case holds one mistake: an empty SMTP server, a regex that does not parse, a non-number
    ''' in the EventId list, or a CategoryId too large for a category number; Run returning within
    ''' 30 seconds shows the program ended after naming it.
    ''' </summary>
    <Theory>
    <InlineData("std-SMTP=""""", str_app_Rule, "das Attribut @std-SMTP")>
    <InlineData("std-SMTP=""localhost""", "<add EventLog=""Application"" source=""app"" RegEx=""("" />", "Ausdruck '(' ist")>
    <InlineData("std-SMTP=""localhost""", "<add EventLog=""Application"" source=""app"" EventId=""1, x"" />", "in eine Liste von EventId-Nummern")>
    <InlineData("std-SMTP=""localhost""", "<add EventLog=""Application"" source=""app"" CategoryId=""99999999999"" />", "in eine Liste von Category-Nummern")>
    Public Sub A_settings_mistake_is_named_and_the_watch_ends(str_SMTP As String, str_Rules As String, str_Message As String)
        Using o_Folder As New Watch_Folder(str_Rules, str_SMTP)
            Assert.Contains(str_Message, o_Folder.Run("mono", "evt-Watch.exe /i"))
        End Using
    End Sub

    <Fact>
    Public Sub Checkmail_names_a_settings_mistake_then_sends_the_test_mail()
        Using o_Folder As New Watch_Folder(str_app_Rule, "std-SMTP=""""")
            Dim o_Check As Process = o_Folder.Start("mono", "evt-Watch.exe /checkmail")
            Assert.True(o_Check.WaitForExit(30000))
            ' The wait without a timeout also lets the redirected output be read to its end, so
            ' Output holds every line before it is checked.
            o_Check.WaitForExit()
            Assert.Equal(0, o_Check.ExitCode)
            Assert.Contains("das Attribut @std-SMTP", o_Folder.Output)

            ' With the default std-SMTP of localhost, the next /checkmail is expected to reach the
            ' shared server and this folder's recipient.
            o_Folder.Write_Settings(str_app_Rule)
            o_Folder.Run("mono", "evt-Watch.exe /checkmail")
            Watch_Folder.Wait_For(Function() o_Folder.Mails.Length > 0)
            Assert.Contains("Subject: evt-Watch - Testmail", Assert.Single(o_Folder.Mails))
        End Using
    End Sub

End Class
