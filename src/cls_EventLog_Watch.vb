' Runs event-log watching either as a Windows service or from the console, with Main choosing the
' mode from the session and the arguments. Both paths call OnStart, which loads the XML settings
' file next to the program, fixes the log file, checks the required mail settings and starts one
' worker thread per distinct event log through _create_and_start_Thread, each running a
' cls_EventLog_Instance. OnPause, OnContinue and OnStop share the parallel thread and instance
' arrays and switch off or tear down what OnStart built. A FileSystemWatcher set up on the first
' full start calls OnStop and then OnStart when the settings file changes, so OnStart runs again
' on the same object and keeps earlier field values it does not overwrite.
Imports System.ServiceProcess
Imports System.IO
Imports System.Threading

Partial Public Class cls_EventLog_Watch
    Inherits ServiceBase

    Public Sub New()
        MyBase.New()

        ' cur_service_Name is already set here because field initializers run right after
        ' MyBase.New, before the rest of this constructor.
        Me.ServiceName = cur_service_Name
        Me.CanStop = True
        Me.CanPauseAndContinue = True
        ' With AutoLog, ServiceBase itself writes start, stop, pause and continue entries to the
        ' Application event log.
        Me.AutoLog = True

    End Sub

    Public Sub New(ByVal args As String())

        ' Chains to the parameterless constructor so the service settings are applied before the
        ' switches below change the flag defaults.
        Me.New()

        ' These are exact, case-sensitive matches per argument. Main's interactive path instead
        ' searches the lowercased arguments after the program's path.
        If Array.IndexOf(args, "/nomail") > -1 Then
            ' Service mode passes Environment.GetCommandLineArgs here, so args(0) is the program
            ' path and only the later entries can match a switch.
            bol_send_Mail = False
        End If


        If Array.IndexOf(args, "/nomailinfo") > -1 Then
            bol_noMailInfo = True
        End If


        If Array.IndexOf(args, "/nocmd") > -1 Then
            bol_do_cmd = False
        End If


        If Array.IndexOf(args, "/olddetect") > -1 Then
            bol_olddetect = True
        End If

    End Sub

    ''' <summary>
    ''' Set only when _create_and_start_Thread succeeded; Main then sleeps forever instead of
    ''' killing the process.
    ''' </summary>
    Public bol_start_Thread_and_sleep As Boolean = False
    Public bol_verbose As Boolean = False
    Public bol_send_Mail As Boolean = True
    Public bol_noMailInfo As Boolean = False
    Public bol_do_cmd As Boolean = True
    Public bol_olddetect As Boolean = False

    Dim str_mainModule_FileName As String
    Dim o_ConfigFile_Watcher As FileSystemWatcher
    Dim dat_configFile_lastChanged As DateTime
    Dim bol_first_start As Boolean = True
    Dim xDoc As New Xml.XmlDocument
    Dim x_watch_Node As Xml.XmlNode
    Dim x_watch_list As Xml.XmlNodeList


    Dim evtLog_list As EventLog()
    Dim str_std_SMTP As String
    Dim str_std_Subject As String = "evt-Watch: %MACHINENAME% %ENTRYTYPE%"
    Dim str_std_User_Name As String
    Dim str_std_User_Pwd As String
    Dim str_std_Mail_from As String
    Dim str_std_Mail_to As String

    Dim str_logPath As String = ""
    Dim str_logFile As String = ""

    Dim i_Counter As Integer = 0

    Dim bol_test_Mail As Boolean = False

    Dim str_err_Message As String
    Const str_err_Info As String = "Laden Sie das Originaldokument evt-Watch.exe.xml von http://www.tools.example/freeware-tools/"


    Dim cur_EventLog_Name As String
    Dim cur_Source As String

    Dim cur_smtp_server As String
    Dim cur_email_from As String
    Dim cur_email_to As String

    ''' <summary>
    ''' Writes each entry on its own console line, then appends all entries joined by spaces as one
    ''' line to the log file. For {"a", "b"} that line is "a b ". Until OnStart has set str_logFile,
    ''' nothing goes to a file, so a first failure to load the XML shows only on the console. After
    ''' a reload the previous file name is still set and is used.
    ''' </summary>
    Private Sub write_Information_main(ByVal err_Array As String(), ByVal with_std_Error As Boolean)

        Dim str_tmp_Info As String = ""

        For i As Integer = 0 To err_Array.Length - 1
            Console.WriteLine(err_Array(i))
            str_tmp_Info &= err_Array(i) & " "
        Next

        If with_std_Error Then
            Console.WriteLine(str_err_Info)
        End If

        If str_logFile.Length > 0 Then
            ' FileMode.Append creates the file if it is missing and otherwise writes at its end.
            Dim o_file As New StreamWriter(New FileStream(str_logFile, FileMode.Append))
            o_file.WriteLine(str_tmp_Info)
            o_file.Flush()
            o_file.Close()
        End If

    End Sub


    Protected Overrides Sub OnStart(ByVal args() As String)

        ' The configuration file is the program's own file plus ".xml", for example
        ' C:\Tools\evt-Watch.exe.xml.
        str_mainModule_FileName = Reflection.Assembly.GetExecutingAssembly.Location & ".xml"
        'Xml-Configdatei auslesen
        Try
            xDoc.Load(str_mainModule_FileName)
        Catch ex As Exception
            ' Ends OnStart before any state changes, so threads and the watcher are not created;
            ' in the interactive path Main then kills the process.
            Me.write_Information_main(New String() {"Die Datei evt-Watch.exe.xml konnte nicht gelesen werden.", _
                               "Detail: " & ex.Message}, _
                              True)
            Exit Sub
        End Try

        ' The attribute is read from an absolute XPath, so the root and evt-Watch element names
        ' must match exactly.
        x_Node = xDoc.DocumentElement.SelectSingleNode("/www.sql-und-xml.de/evt-Watch/@log-path")

        If x_Node Is Nothing OrElse x_Node.InnerText.Length = 0 Then
            ' With no usable log-path, the trailing "xml" is cut and "txt" is added below.
            ' Example: C:\Tools\evt-Watch.exe.xml becomes C:\Tools\evt-Watch.exe.txt.
            str_logPath = str_mainModule_FileName.Remove(str_mainModule_FileName.Length - 3, 3)
        Else
            str_logPath = x_Node.InnerText
            If Not str_logPath.EndsWith("\") Then
                str_logPath &= "\"
            End If

            ' The folder gets a trailing backslash and expanded environment variables. Example:
            ' %TEMP% becomes C:\Temp\, so the log file is C:\Temp\evt-Watch.protocol.txt.
            str_logPath = System.Environment.ExpandEnvironmentVariables(str_logPath) & "evt-Watch.protocol."
        End If

        ' str_logPath is also handed to every instance, so it must end just before the extension.
        str_logFile = str_logPath & "txt"

        Me.write_Information_main(New String() {"evt-Watch - Log global startet: " & _
                                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}, _
                                    False)

        ' Only nocmd, nomail and nomailinfo are reported; verbose and olddetect do not appear in
        ' this summary.
        If Not bol_do_cmd OrElse Not bol_send_Mail OrElse bol_noMailInfo Then
            Me.write_Information_main(New String() {"Parameter"}, False)
            If Not bol_do_cmd Then
                Me.write_Information_main(New String() {"    nocmd"}, False)
            End If
            If Not bol_send_Mail Then
                Me.write_Information_main(New String() {"    nomail"}, False)
            End If
            If bol_noMailInfo Then
                Me.write_Information_main(New String() {"    nomailinfo"}, False)
            End If
        Else
            Me.write_Information_main(New String() {"Keine Parameter gefunden"}, False)
        End If


        ' Each check below ends OnStart with a message plus the standard hint, and no worker
        ' threads start.
        x_Params = xDoc.DocumentElement.SelectSingleNode("/www.sql-und-xml.de/evt-Watch/params")
        If x_Params Is Nothing Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml fehlt der Abschnitt", _
                                    "/www.sql-und-xml.de/evt-Watch/params"}, _
                                    True)
            Exit Sub
        End If


        ' std-SMTP, std-Mail-from and std-Mail-to are required. The subject, user and password are
        ' optional and otherwise keep their current field values, which on a reload are those from
        ' the earlier load.
        x_stdValues = x_Params.SelectSingleNode("add[@name = 'std-Values']")
        If x_stdValues Is Nothing Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml fehlt der Abschnitt", _
                                    "/www.sql-und-xml.de/evt-Watch/params/add[@name = 'std-Values']"}, _
                                    True)
            Exit Sub
        End If

        x_Node = x_stdValues.SelectSingleNode("@std-SMTP")
        If x_Node Is Nothing OrElse x_Node.InnerText.Length = 0 Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml fehlt beim Abschnitt", _
                                   " /www.sql-und-xml.de/evt-Watch/params/add[@name = 'std-Values'] ", _
                                   " das Attribut @std-SMTP"}, _
                                   True)
            Exit Sub
        Else
            str_std_SMTP = x_Node.InnerText
        End If


        x_Node = x_stdValues.SelectSingleNode("@std-Subject")
        If Not x_Node Is Nothing AndAlso x_Node.InnerText.Length > 0 Then
            str_std_Subject = x_Node.InnerText
        End If

        x_Node = x_stdValues.SelectSingleNode("@std-User")
        If Not x_Node Is Nothing AndAlso x_Node.InnerText.Length > 0 Then
            str_std_User_Name = x_Node.InnerText
        End If


        x_Node = x_stdValues.SelectSingleNode("@std-Pwd")
        If Not x_Node Is Nothing AndAlso x_Node.InnerText.Length > 0 Then
            str_std_User_Pwd = x_Node.InnerText
        End If


        x_Node = x_stdValues.SelectSingleNode("@std-Mail-from")
        If x_Node Is Nothing OrElse x_Node.InnerText.Length = 0 Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml fehlt beim Abschnitt", _
                                    " /www.sql-und-xml.de/evt-Watch/params/add[@name = 'std-Values'] ", _
                                    " das Attribut @std-Mail-from"}, _
                                    True)
            Exit Sub
        Else
            str_std_Mail_from = x_Node.InnerText
        End If


        x_Node = x_stdValues.SelectSingleNode("@std-Mail-to")
        If x_Node Is Nothing OrElse x_Node.InnerText.Length = 0 Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml fehlt beim Abschnitt", _
                                    " /www.sql-und-xml.de/evt-Watch/params/add[@name = 'std-Values'] ", _
                                    " das Attribut @std-Mail-to"}, _
                                    True)
            Exit Sub
        Else
            str_std_Mail_to = x_Node.InnerText
        End If

        ' Only entries that carry both @EventLog and @source count, so this list is never empty
        ' past this check. _create_and_start_Thread relies on that.
        x_watch_list = x_Params.SelectNodes("EventLog-List/add[@EventLog and @source]")
        If x_watch_list.Count = 0 Then
            Me.write_Information_main(New String() {"In der Datei evt-Watch.exe.xml sind keine Abschnitte", _
                              "   /www.sql-und-xml.de/evt-Watch/params/EventLog-List/add", _
                              "mit Attributen @EventLog und @source definiert"}, _
                             True)
            Exit Sub
        End If
        ' x_watch_Node is set only after every check has passed. Main's /checkmail path reads
        ' Nothing here as proof that the settings failed.
        x_watch_Node = x_Params.SelectSingleNode("EventLog-List")


        ' In /checkmail mode no threads start. The settings are already loaded at this point, and
        ' OnStart returns before the file watcher is created.
        If Not bol_test_Mail AndAlso Me._create_and_start_Thread(str_err_Message) Then
            Me.bol_start_Thread_and_sleep = True
        Else
            If Not bol_test_Mail Then
                ' A failing instance hands back its message through str_err_Message by reference.
                Me.write_Information_main(New String() {str_err_Message}, True)
            End If
            Return
        End If

        ' The watcher is built once per object. Reloads run OnStart again but must not add a
        ' second handler.
        If Me.bol_first_start Then
            Me.o_ConfigFile_Watcher = New FileSystemWatcher()
            ' The path is split at the platform's last directory separator into a directory and a
            ' file name, so only this one file is watched.
            Me.o_ConfigFile_Watcher.Path = Me.str_mainModule_FileName.Substring(0, Me.str_mainModule_FileName.LastIndexOf(Path.DirectorySeparatorChar))
            Me.o_ConfigFile_Watcher.Filter = Me.str_mainModule_FileName.Substring(Me.str_mainModule_FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            AddHandler Me.o_ConfigFile_Watcher.Changed, AddressOf Me.OnConfigFile_Changed
            Me.bol_first_start = False
            ' The baseline write time is taken before events are enabled, so the first comparison
            ' in OnConfigFile_Changed has a value.
            Me.dat_configFile_lastChanged = File.GetLastWriteTime(Me.str_mainModule_FileName)
            Me.o_ConfigFile_Watcher.EnableRaisingEvents = True

        End If

    End Sub


    Private Sub OnConfigFile_Changed(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        ' A save can raise several Changed events. A reload happens only if the file's write time
        ' is more than 5 seconds past the stored time. The stored time is then write time plus 5
        ' s. Example: stored 10:00:00, save at 10:00:03 is ignored; save at 10:00:07 reloads and
        ' stores 10:00:12, so the next reload needs a write after 10:00:12.
        If Me.dat_configFile_lastChanged.AddSeconds(5).CompareTo(File.GetLastWriteTime(Me.str_mainModule_FileName)) < 0 Then
            Me.dat_configFile_lastChanged = File.GetLastWriteTime(Me.str_mainModule_FileName).AddSeconds(5)

            ' Stop before start, so the old threads are aborted before the arrays are resized and
            ' refilled.
            Me.OnStop()
            Me.OnStart(New String() {})

        End If

    End Sub
    Dim cur_service_Name As String = "talvito_EventLog_Watch"
    ''' <summary>
    ''' Only the instances' bol_is_active flags change; the threads keep running through a pause and
    ''' continue.
    ''' </summary>
    Protected Overrides Sub OnContinue()
        For i As Integer = 0 To Me.cur_EventLog_Instance_list.Length - 1
            If Me.cur_EventLog_Instance_list(i) IsNot Nothing Then Me.cur_EventLog_Instance_list(i).bol_is_active = True
        Next

    End Sub

    Protected Overrides Sub OnPause()
        For i As Integer = 0 To Me.cur_EventLog_Instance_list.Length - 1
            If Me.cur_EventLog_Instance_list(i) IsNot Nothing Then Me.cur_EventLog_Instance_list(i).bol_is_active = False
        Next

    End Sub

    Protected Overrides Sub OnStop()
        ' Threads are aborted first, then each instance is released through remove_Me, and the
        ' slots are set to Nothing.
        For i As Integer = 0 To Me.cur_Thread_list.Length - 1
            If Not Me.cur_Thread_list(i) Is Nothing Then
                Me.cur_Thread_list(i).Abort()
                Me.cur_Thread_list(i) = Nothing
            End If
            If Not Me.cur_EventLog_Instance_list(i) Is Nothing Then
                Me.cur_EventLog_Instance_list(i).remove_Me()
                Me.cur_EventLog_Instance_list(i) = Nothing
            End If
        Next

        If Me.bol_verbose Then
            Console.WriteLine(Me.cur_Thread_list.Length.ToString & " Protokollüberwachungen gestoppt")
        End If
        Me.on_test_eventLog = False
    End Sub
    ''' <summary>
    ''' Parallel arrays: slot i holds the thread that runs instance i. Empty arrays at the start let
    ''' OnPause, OnContinue and OnStop run their loops zero times before any start.
    ''' </summary>
    Dim cur_Thread_list As Thread() = {}
    Dim cur_EventLog_Instance_list As cls_EventLog_Instance() = {}
    Dim cur_Thread As Thread
    Dim c_cls_EventLog_Instance As cls_EventLog_Instance

    Dim x_Params As Xml.XmlNode
    Dim x_Node As Xml.XmlNode
    Dim x_stdValues As Xml.XmlNode

    ''' <summary>
    ''' A class-level field is the loop counter in _create_and_start_Thread.
    ''' </summary>
    Dim i As Integer
    Dim str_evtLog_Name As String
    Dim on_test_eventLog As Boolean = True

    ''' <summary>
    ''' Starts one watcher thread for each distinct event log of x_watch_list, in the order of the
    ''' file. An instance that reports an error stops the start and hands its message back.
    ''' </summary>
    Private Function _create_and_start_Thread(ByRef str_err_Message As String) As Boolean
        ' Collects each distinct log name in file order. Example: entries for Application, System,
        ' Application give two names and so two threads.
        Dim str_evtLog_Names As New List(Of String)
        For Each x_watch_Item As Xml.XmlNode In x_watch_list
            If Not str_evtLog_Names.Contains(x_watch_Item.Attributes("EventLog").Value) Then
                str_evtLog_Names.Add(x_watch_Item.Attributes("EventLog").Value)
            End If
        Next

        ' Both arrays are resized to the number of distinct logs, dropping the references from any
        ' earlier start.
        ReDim cur_Thread_list(str_evtLog_Names.Count - 1)
        ReDim cur_EventLog_Instance_list(str_evtLog_Names.Count - 1)

        For i = 0 To str_evtLog_Names.Count - 1
            str_evtLog_Name = str_evtLog_Names(i)
            ' Each instance gets only the entries of its own log, selected by an XPath built from
            ' the log name, plus the standard mail values and the current flags.
            c_cls_EventLog_Instance = New cls_EventLog_Instance( _
                                x_Params.SelectNodes("EventLog-List/add[@EventLog = '" & str_evtLog_Name & "' and @source]"), _
                                str_evtLog_Name, _
                                str_std_SMTP, _
                                str_std_Subject, _
                                str_std_User_Name, _
                                str_std_User_Pwd, _
                                str_std_Mail_from, _
                                str_std_Mail_to, _
                                str_logPath, _
                                bol_verbose, _
                                bol_send_Mail, _
                                bol_do_cmd, _
                                bol_noMailInfo, _
                                bol_olddetect, _
                                Nothing _
                                )
            ' Slots before i are already filled and their threads are running when this returns
            ' False.
            If c_cls_EventLog_Instance.str_err_Message.Length > 0 Then
                str_err_Message = c_cls_EventLog_Instance.str_err_Message
                Return False
            End If

            ' The thread starts before it is stored, and runs the instance's working method.
            cur_Thread = New Thread(AddressOf c_cls_EventLog_Instance.talvito__evtLog_Watch_workingThread)
            cur_Thread.Start()
            cur_Thread_list(i) = cur_Thread
            cur_EventLog_Instance_list(i) = c_cls_EventLog_Instance
        Next

        Return True
    End Function

    ' Environment.UserInteractive is always False under Mono. There the process runs as a service
    ' only when mono-service started it, whose own path then stands first on the command line.
    Friend Shared ReadOnly bol_UserInteractive As Boolean = If(Type.GetType("Mono.Runtime") Is Nothing, _
        Environment.UserInteractive, _
        Path.GetFileName(Environment.GetCommandLineArgs(0)) <> "mono-service.exe")

    ''' <summary>
    ''' Prints fixed usage text; args is not read.
    ''' </summary>
    Private Shared Sub write_Helps(ByVal args As String())

        Console.WriteLine("evt-Watch.exe: Kleines Programm zum Überwachen des Ereignisprotokolls")
        Console.WriteLine("Versendet Mails und / oder führt Programme aus")
        Console.WriteLine(" ")
        Console.WriteLine("Verwendung: ")
        Console.WriteLine(" ")
        Console.WriteLine("Definieren Sie in evt-Watch.exe.xml die gewünschten Parameter.")
        Console.WriteLine("Ereignisprotokoll und Datenquelle sind notwendig.")
        Console.WriteLine("Zusätzlich kann nach dem Ereignistyp, der EventId, der Kategorie und / oder dem Nutzer gefiltert werden.")
        Console.WriteLine("Die Nachricht kann mittels RegExpand-Ausdruck nach Schlüsselwörtern durchsucht werden.")
        Console.WriteLine("Eine Instanz kann in mehreren Protokollen mehrere Ereignisse überwachen")
        Console.WriteLine("Mailadresse und SMTP-Server können global oder individuell festgelegt werden")
        Console.WriteLine("Alternativ / parallel ist die Ausführung eines Programms möglich")
        Console.WriteLine(" ")
        Console.WriteLine("Mit installUtil evt-Watch.exe wird das Programm als Dienst installiert")
        Console.WriteLine("Mit installUtil /u evt-Watch.exe wird der Dienst deinstalliert")
        Console.WriteLine(" ")
        Console.WriteLine("Oder Sie rufen das Programm interaktiv auf")
        Console.WriteLine(" ")
        Console.WriteLine("              evt-Watch /i /v /nomail /nocmd")
        Console.WriteLine("              evt-Watch /checkmail")
        Console.WriteLine("              evt-Watch /i /nomail /nomailinfo")
        Console.WriteLine(" ")
        Console.WriteLine("Max Mustermann, evt-Watch.exe, V.2.5, 2009/07/07, http://www.tools.example/")
    End Sub


    <STAThread()> _
    Shared Sub Main()
        ' args(0) is the program path, so the switch text below joins only the later arguments,
        ' lowercased. With no arguments it is an empty string.
        Dim args As String() = Environment.GetCommandLineArgs
        Dim str_test_args As String = String.Join(" ", args, 1, args.Length - 1).ToLower
        ' Without an interactive session the process was started by the service control manager
        ' (under Mono by mono-service) and runs as a service.
        If Not bol_UserInteractive Then
            ' Laden eines ServiceBase-Objekts. In diesem Fall Ihres eigenen Diensts.
            ServiceBase.Run(New cls_EventLog_Watch(args))
        Else
            ' Keine Services starten, Prozess ist gestartet worden.
            If args.Length < 2 OrElse str_test_args.IndexOf("/?") > -1 OrElse str_test_args.IndexOf("-?") > -1 Then
                ' Help wins over every other switch whenever it is present or no argument is
                ' given.
                write_Helps(args)
            ElseIf args.Length >= 2 AndAlso str_test_args.IndexOf("/i") > -1 Then
                ' Switches are found by substring search in the lowercased text, so their order
                ' and case do not matter.
                Dim o_EventLog_Watch As New cls_EventLog_Watch

                If str_test_args.IndexOf("/v") > -1 Then o_EventLog_Watch.bol_verbose = True
                If str_test_args.IndexOf("/nomailinfo") > -1 Then o_EventLog_Watch.bol_noMailInfo = True
                ' "/nomailinfo" contains "/nomail", so it is removed first. Example: "/i
                ' /nomailinfo" becomes "/i " and mail stays on.
                If str_test_args.Replace("/nomailinfo", "").IndexOf("/nomail") > -1 Then o_EventLog_Watch.bol_send_Mail = False
                If str_test_args.IndexOf("/nocmd") > -1 Then o_EventLog_Watch.bol_do_cmd = False
                If str_test_args.IndexOf("/olddetect") > -1 Then o_EventLog_Watch.bol_olddetect = True


                Console.WriteLine("Beenden Sie das Programm mit Strg + Pause")

                If Not o_EventLog_Watch Is Nothing Then
                    o_EventLog_Watch.OnStart(New String() {})
                    If o_EventLog_Watch.bol_start_Thread_and_sleep Then
                        ' The main thread only waits; ending it with Strg + Pause ends the process
                        ' with its workers.
                        Thread.Sleep(Timeout.Infinite)
                    Else
                        ' The start failed or stopped at a settings check, so the process ends
                        ' here.
                        Process.GetCurrentProcess.Kill()
                    End If
                End If
            ElseIf args.Length = 2 AndAlso args(1).ToLower = "/checkmail" Then
                Dim o_EventLog_Watch As New cls_EventLog_Watch
                o_EventLog_Watch.bol_test_Mail = True
                ' With bol_test_Mail set, OnStart loads and checks the settings but starts no
                ' threads and no watcher.
                o_EventLog_Watch.OnStart(New String() {})
                ' OnStart has named the settings mistake that left the node unset.
                If o_EventLog_Watch.x_watch_Node Is Nothing Then Return
                ' An instance is built for the Application entries only, with bol_noMailInfo
                ' forced to False.
                Dim o_EventLog_Instance As New cls_EventLog_Instance( _
                                    o_EventLog_Watch.x_watch_Node.SelectNodes("add[@EventLog = 'Application']"), _
                                    "Application", _
                                    o_EventLog_Watch.str_std_SMTP, _
                                    o_EventLog_Watch.str_std_Subject, _
                                    o_EventLog_Watch.str_std_User_Name, _
                                    o_EventLog_Watch.str_std_User_Pwd, _
                                    o_EventLog_Watch.str_std_Mail_from, _
                                    o_EventLog_Watch.str_std_Mail_to, _
                                    o_EventLog_Watch.str_logPath, _
                                    o_EventLog_Watch.bol_verbose, _
                                    o_EventLog_Watch.bol_send_Mail, _
                                    o_EventLog_Watch.bol_do_cmd, _
                                    False, _
                                    o_EventLog_Watch.bol_olddetect, _
                                    Nothing _
                                    )


                ' send_Mail is called directly with the standard mail values and Nothing for the
                ' first argument and the two later ones.
                o_EventLog_Instance.send_Mail(Nothing, _
                                              o_EventLog_Watch.str_std_SMTP, _
                                              o_EventLog_Watch.str_std_Subject, _
                                              o_EventLog_Watch.str_std_User_Name, _
                                              o_EventLog_Watch.str_std_User_Pwd, _
                                              o_EventLog_Watch.str_std_Mail_from, _
                                              o_EventLog_Watch.str_std_Mail_to, _
                                              o_EventLog_Watch.bol_send_Mail, _
                                              Nothing, _
                                              Nothing, _
                                              False _
                                              )
            Else
                ' Any other argument mix, such as an unknown switch, falls back to the help text.
                write_Helps(args)
            End If
        End If
    End Sub

End Class
