' Watches one Windows event log and reacts to each newly written entry by running a configured
' command, sending a mail, or both. The constructor parses a list of XML rule nodes into parallel
' arrays that share one index per rule. For each rule with "add" child nodes it builds a nested
' instance whose rules act only as blockers. The loop method opens the log, attaches
' MyOnEntryWritten to EntryWritten and then waits on an AutoResetEvent until remove_Me clears
' on_test_eventLog and sets that event. For each entry MyOnEntryWritten tests the rules in order
' with is_valide_Entry, checks the child blockers and hands the first unblocked match to
' send_Mail, which fills placeholders into the command arguments and the mail subject.
Imports System.Xml
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Threading
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Public Class cls_EventLog_Instance

    ''' <summary>
    ''' Becomes True only at the end of a constructor that parsed at least one node without error.
    ''' The wait loop runs while it is True, and remove_Me clears it. It stays False for an empty
    ''' node list or when parsing stops early with str_err_Message set.
    ''' </summary>
    Public on_test_eventLog As Boolean

    ''' <summary>
    ''' When True, the constructor logs a start line, and MyOnEntryWritten prints every incoming
    ''' entry and each rule or child that matches it.
    ''' </summary>
    Public bol_verbose As Boolean = False
    ''' <summary>
    ''' Set only after the log has been opened and the handler attached. It stays False when the log
    ''' is missing or cannot be accessed.
    ''' </summary>
    Public bol_thread_initialized As Boolean = False
    ''' <summary>
    ''' Global mail switch. send_Mail sends only when this flag and the rule's own flag are both
    ''' True. Otherwise it only reports what would have been sent.
    ''' </summary>
    Public bol_send_Mail As Boolean = True
    ''' <summary>
    ''' When True, the "would be mailed" report that send_Mail prints for suppressed mails is
    ''' skipped.
    ''' </summary>
    Public bol_noMailInfo As Boolean = False
    ''' <summary>
    ''' Global command switch. A command starts only when this flag and the rule's do-cmd flag are
    ''' both True. Otherwise the command line is only printed in interactive mode.
    ''' </summary>
    Public bol_do_cmd As Boolean = True
    ''' <summary>
    ''' Selects how MyOnEntryWritten gets the entry: True rereads the newest record from the log,
    ''' False uses the entry carried by the event arguments.
    ''' </summary>
    Public bol_olddetect As Boolean = False

    ''' <summary>
    ''' Checked at the top of MyOnEntryWritten. When it is False, the handler signals the loop and
    ''' returns without evaluating any rule.
    ''' </summary>
    Public bol_is_active As Boolean = True

    ''' <summary>
    ''' Set by the constructor when a RegEx, EventId or CategoryId attribute cannot be parsed. The
    ''' constructor then returns at once, so the array slots of that rule and of all later rules
    ''' keep their defaults.
    ''' </summary>
    Public str_err_Message As String = ""

    ''' <summary>
    ''' True once the constructor has at least one node to parse.
    ''' </summary>
    Public bol_has_Add_Entries As Boolean

    ''' <summary>
    ''' Created by the loop method. It stays Nothing if the log does not exist or cannot be opened,
    ''' and remove_Me checks this.
    ''' </summary>
    Public myNewLog As EventLog

    ''' <summary>
    ''' Created at the start of the loop method. Each handler call and remove_Me set it, and each
    ''' set releases one WaitOne in the loop.
    ''' </summary>
    Private signal As AutoResetEvent

    Private i_Counter As Integer = 0

    ''' <summary>
    ''' Keeps the node list passed in. Its Count fixes the size of every per-rule array.
    ''' </summary>
    Private x_watch_List As XmlNodeList        'Konfigurationsdaten
    ''' <summary>
    ''' Reassigned for every rule node, so after the constructor it holds only the "add" nodes of
    ''' the last rule.
    ''' </summary>
    Private x_children_list As XmlNodeList 'Optionale Kindelementdaten

    ''' <summary>
    ''' Also forms the protocol file name and fills the %EVENTLOG% placeholder.
    ''' </summary>
    Private str_EventLog_Name As String      'Der Name des Logs

    Private str_source_list() As String      'Die Quelle
    ''' <summary>
    ''' Each slot holds a Long(,) of from/to rows, or Nothing when the rule has no EventId
    ''' attribute. Nothing means no EventId filter is applied.
    ''' </summary>
    Private l_EventId_list() As Array        'Event-Id von..bis, leer - 1..2147483647
    ''' <summary>
    ''' Same layout as the EventId list but built from Integer values, and matched against the
    ''' entry's CategoryNumber.
    ''' </summary>
    Private i_CategoryId_list() As Array     'Category-Id von..bis, leer - 1..2147483647
    Private regEx_list() As Regex            'Muss der RegEX zutreffen? (oder leer)

    ''' <summary>
    ''' Every cell starts as "" and receives the lowercased attribute text. An empty cell means no
    ''' filter. Matching searches for the entry value wrapped in single quotes, so the attribute
    ''' must quote each value, e.g. EntryType="'error','warning'".
    ''' </summary>
    Private str_values_list(,) As String     'Die Pfade
    ''' <summary>
    ''' This and the following string lists hold the node's attribute value for each rule, or the
    ''' matching default passed to the constructor when the attribute is absent.
    ''' </summary>
    Private str_SMTP_list() As String        'Der SMTP-Server
    Private str_Subject_list() As String     'Der Subject-Text
    Private str_User_Name_list() As String   'Die User-Daten
    Private str_User_Pwd_list() As String    'Das Einwahlkennwort
    Private str_mail_from_list() As String   'Absender
    Private str_mail_to_list() As String     'Empfänger
    ''' <summary>
    ''' Defaults to True. Only an attribute value of "no", in any letter case, turns it off.
    ''' </summary>
    Private bol_send_Mail_list() As Boolean  'Bei Ausnahme: Mail versenden?
    Private bol_do_cmd_list() As Boolean     'Bei Ausnahme: Kommando absetzen?
    ''' <summary>
    ''' Column 0 holds the program and column 1 its parameter template. Both stay Nothing when the
    ''' attributes are absent.
    ''' </summary>
    Private str_cmd_command_list(,) As String       'Das auszuführende Kommando. Achtung: Eine Instanz kann mehr als ein cmd-Kommando kennen

    ''' <summary>
    ''' Built in the constructor from the log path and log name. write_Information appends to this
    ''' file only while it is non-empty.
    ''' </summary>
    Private str_FileName As String = ""             'Der Protokolldateiname

    'Im Falle eines "<add>-Knotens lege ich auch die Add-Daten im Backend ab
    Private cEI_children_list() As cls_EventLog_Instance

    Public Sub New(_x_watch_list As XmlNodeList, _
                   _str_EventLog_Name As String, _
                   str_std_SMTP As String, _
                   str_std_Subject As String, _
                   str_std_User_Name As String, _
                   str_std_User_Pwd As String, _
                   str_std_Mail_from As String, _
                   str_std_Mail_to As String, _
                   _str_logPath As String, _
                   _bol_verbose As Boolean, _
                   _bol_send_Mail As Boolean, _
                   _bol_do_cmd As Boolean, _
                   _bol_noMailInfo As Boolean, _
                   _bol_olddetect As Boolean, _
                   str_blocking_source As String _
                   )


        ' Stored before the node count is read. With zero nodes nothing else is allocated.
        x_watch_List = _x_watch_list            'Die Deskriptoden
        str_EventLog_Name = _str_EventLog_Name  'Der Name des Eventlogs

        'Dateiname setzen
        ' The path is concatenated as is, so it needs a trailing separator. "C:\logs\" with log
        ' Application gives C:\logs\Application.txt.
        str_FileName = _str_logPath & str_EventLog_Name & ".txt"

        ' The flags are copied before the nodes are parsed because child instances are built from
        ' these fields rather than from the arguments.
        bol_verbose = _bol_verbose                                  'verbose
        bol_send_Mail = _bol_send_Mail                              'Mail versenden
        bol_do_cmd = _bol_do_cmd                                    'do-cmd
        bol_noMailInfo = _bol_noMailInfo                            'Mailinfor
        bol_olddetect = _bol_olddetect                              'Alte Erkennungs-Routine

        'Merken der Deskriptoden an diese Klasse übergeben

        'Deskriptoden durchlaufen und abhandeln
        Dim i_max As Integer = x_watch_List.Count - 1
        ' i_max is -1 for an empty list. The whole parse is then skipped: the arrays stay Nothing,
        ' and bol_has_Add_Entries and on_test_eventLog stay False.
        If i_max >= 0 Then

            'Den boolschen Wert auf True setzen
            bol_has_Add_Entries = True

            ' Row 0 holds EntryType, row 1 Category and row 2 UserName. Each is lowercased and matched
            ' as a quoted substring.
            ReDim str_values_list(2, i_max)
            ' Every per-rule array gets i_max + 1 slots, so the index i_ij refers to the same rule
            ' in all of them.
            ReDim l_EventId_list(i_max)
            ReDim i_CategoryId_list(i_max)
            ReDim regEx_list(i_max)
            ReDim str_source_list(i_max)
            ReDim str_SMTP_list(i_max)
            ReDim str_Subject_list(i_max)
            ReDim str_User_Name_list(i_max)
            ReDim str_User_Pwd_list(i_max)
            ReDim str_mail_from_list(i_max)
            ReDim str_mail_to_list(i_max)
            ReDim bol_send_Mail_list(i_max)
            ReDim bol_do_cmd_list(i_max)
            ' The second dimension runs 0..1, for the program and its parameters.
            ReDim str_cmd_command_list(i_max, 1)

            ' Slots stay Nothing for rules without "add" children, and MyOnEntryWritten tests for
            ' exactly that.
            ReDim cEI_children_list(i_max)

            ' Filling every cell with "" lets the &= below append to an empty string. It also
            ' keeps the .Length tests in is_valide_Entry from meeting Nothing.
            For i As Integer = 0 To x_watch_List.Count - 1
                For k As Integer = 0 To 2
                    str_values_list(k, i) = ""
                Next
            Next

            ' Counts nodes in enumeration order, so it matches the For index used later in
            ' MyOnEntryWritten.
            Dim i_ij As Integer = 0
            For Each x_nodeItem As XmlNode In x_watch_List

                'SMTP ermitteln
                Dim xmlNode_att As XmlNode = x_nodeItem.SelectSingleNode("@SMTP")
                ' SelectSingleNode returns the attribute node or Nothing. XML attribute names are
                ' case-sensitive, so "smtp" would not be found.
                If xmlNode_att IsNot Nothing Then
                    str_SMTP_list(i_ij) = xmlNode_att.Value
                Else
                    str_SMTP_list(i_ij) = str_std_SMTP
                End If

                'Subject ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@Subject")
                If xmlNode_att IsNot Nothing Then
                    str_Subject_list(i_ij) = xmlNode_att.Value
                Else
                    str_Subject_list(i_ij) = str_std_Subject
                End If

                'User-Name ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@User")
                If xmlNode_att IsNot Nothing Then
                    str_User_Name_list(i_ij) = xmlNode_att.Value
                Else
                    str_User_Name_list(i_ij) = str_std_User_Name
                End If

                'User-Einwahlkennwort ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@Pwd")
                If xmlNode_att IsNot Nothing Then
                    str_User_Pwd_list(i_ij) = xmlNode_att.Value
                Else
                    str_User_Pwd_list(i_ij) = str_std_User_Pwd
                End If

                'Absender der Mail ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@Mail-from")
                If xmlNode_att IsNot Nothing Then
                    str_mail_from_list(i_ij) = xmlNode_att.Value
                Else
                    str_mail_from_list(i_ij) = str_std_Mail_from
                End If

                'Empfänger der Mail ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@Mail-to")
                If xmlNode_att IsNot Nothing Then
                    str_mail_to_list(i_ij) = xmlNode_att.Value
                Else
                    str_mail_to_list(i_ij) = str_std_Mail_to
                End If

                'Quelle ermitteln
                str_source_list(i_ij) = str_blocking_source
                ' The default is written first so that a missing attribute leaves it in place. A
                ' present attribute replaces it with its lowercased value.
                xmlNode_att = x_nodeItem.SelectSingleNode("@source")
                If xmlNode_att IsNot Nothing Then
                    str_source_list(i_ij) = xmlNode_att.Value.ToLower
                End If

                'Eintragstypermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@EntryType")
                If xmlNode_att IsNot Nothing Then
                    ' Appending to "" acts as an assignment, and lowercasing matches the
                    ' lowercased entry type used in is_valide_Entry.
                    str_values_list(0, i_ij) &= xmlNode_att.Value.ToLower
                End If

                'Kategorie ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@Category")
                If xmlNode_att IsNot Nothing Then
                    str_values_list(1, i_ij) &= xmlNode_att.Value.ToLower
                End If

                'Nutzer ermitteln
                xmlNode_att = x_nodeItem.SelectSingleNode("@UserName")
                If xmlNode_att IsNot Nothing Then
                    str_values_list(2, i_ij) &= xmlNode_att.Value.ToLower
                End If

                xmlNode_att = x_nodeItem.SelectSingleNode("@RegEx")
                ' An empty RegEx attribute leaves the slot Nothing, so there is no message test.
                ' The pattern is built with default options, so matching is case-sensitive.
                If xmlNode_att IsNot Nothing AndAlso xmlNode_att.Value.Length > 0 Then
                    Try
                        regEx_list(i_ij) = New Regex(xmlNode_att.Value)
                    Catch ex As Exception
                        str_err_Message = "Der reguläre Ausdruck '" & xmlNode_att.Value & "' ist ungültig"
                        ' Returning here leaves this rule and all later rules only partly filled,
                        ' and on_test_eventLog stays False.
                        Exit Sub
                    End Try

                End If

                'Mail versenden?
                bol_send_Mail_list(i_ij) = True
                xmlNode_att = x_nodeItem.SelectSingleNode("@send-Mail")
                ' Values such as "false" or "0" keep the flag True, because only "no" is
                ' recognised.
                If xmlNode_att IsNot Nothing AndAlso xmlNode_att.Value.ToLower = "no" Then
                    bol_send_Mail_list(i_ij) = False
                End If

                'Kommando absetzen?
                bol_do_cmd_list(i_ij) = True
                xmlNode_att = x_nodeItem.SelectSingleNode("@do-cmd")
                If xmlNode_att IsNot Nothing AndAlso xmlNode_att.Value.ToLower = "no" Then
                    bol_do_cmd_list(i_ij) = False
                End If

                'Kommando ermitteln
                'Achtung: Diese Anweisung kann mehr als ein Kommando haben. Nur das erste ausführen
                xmlNode_att = x_nodeItem.SelectSingleNode("@cmd")
                If xmlNode_att IsNot Nothing Then
                    ' Left Nothing when absent. send_Mail skips the command part for Nothing or
                    ' "".
                    str_cmd_command_list(i_ij, 0) = xmlNode_att.Value
                End If

                'CMD-Paramter ermitteln
                'Achtung: Diese Anweisung kann mehr als ein Kommando haben. Nur das erste ausführen
                xmlNode_att = x_nodeItem.SelectSingleNode("@cmd-param")
                If xmlNode_att IsNot Nothing Then
                    str_cmd_command_list(i_ij, 1) = xmlNode_att.Value
                End If

                'Event-ID ermitteln und in Array speichern. Struktur: (n,0) = von, (n, 1) = bis, bei (n,0)==(n,1) keine Bereichsfreigabe, sondern genau der Wert ist gemeint 
                xmlNode_att = x_nodeItem.SelectSingleNode("@EventId")
                If xmlNode_att IsNot Nothing AndAlso xmlNode_att.Value.Length > 0 Then
                    ' Worked example: EventId="100, 200 300" splits at the comma into "100" and "
                    ' 200 300". After trimming, the second part splits at the space into 200 and
                    ' 300. This gives the rows (100,100) and (200,300).
                    Dim temp_array() As String = xmlNode_att.Value.Split(",")
                    Dim temp_EventId_Ranges(temp_array.Length - 1, 1) As Long

                    For i As Integer = 0 To temp_array.Length - 1
                        Dim tempVal As String = temp_array(i).Trim
                        Dim temp_from_to() As String = tempVal.Split(" ")
                        Try
                            ' A part that is not a number, including the empty part left by a
                            ' trailing comma such as "100,", makes Convert throw. The Catch then
                            ' records the message and stops the constructor.
                            temp_EventId_Ranges(i, 0) = Convert.ToInt64(temp_from_to(0))
                            ' Only exactly two parts form a range. "200  300" with two spaces
                            ' splits into three parts, so only 200 is used, as both bounds.
                            If temp_from_to.Length = 2 Then
                                temp_EventId_Ranges(i, 1) = Convert.ToInt64(temp_from_to(1))
                            Else
                                temp_EventId_Ranges(i, 1) = Convert.ToInt64(temp_from_to(0))
                            End If
                        Catch ex As Exception
                            str_err_Message = "Fehler beim Versuch, den Ausdruck '" & xmlNode_att.OuterXml & "' in eine Liste von EventId-Nummern zu transformieren"
                            Exit Sub
                        End Try
                    Next
                    ' Stored as Long(,) in an Array-typed slot and cast back in is_valide_Entry. A
                    ' row whose from value is above its to value can never match.
                    l_EventId_list(i_ij) = temp_EventId_Ranges
                End If

                'CategoryId ermitteln und in Array speichern. Struktur: (n,0) = von, (n, 1) = bis, bei (n,0)==(n,1) keine Bereichsfreigabe, sondern genau der Wert ist gemeint 
                xmlNode_att = x_nodeItem.SelectSingleNode("@CategoryId")
                If xmlNode_att IsNot Nothing AndAlso xmlNode_att.Value.Length > 0 Then
                    Dim temp_array() As String = xmlNode_att.Value.Split(",")
                    ' Same parsing as for EventId, but Convert.ToInt32 also throws for values
                    ' beyond the Integer range, which ends the parse the same way.
                    Dim temp_CategoryId_Ranges(temp_array.Length - 1, 1) As Integer

                    For i As Integer = 0 To temp_array.Length - 1
                        Dim tempVal As String = temp_array(i).Trim
                        Dim temp_from_to() As String = tempVal.Split(" ")
                        Try
                            temp_CategoryId_Ranges(i, 0) = Convert.ToInt32(temp_from_to(0))
                            If temp_from_to.Length = 2 Then
                                temp_CategoryId_Ranges(i, 1) = Convert.ToInt32(temp_from_to(1))
                            Else
                                temp_CategoryId_Ranges(i, 1) = Convert.ToInt32(temp_from_to(0))
                            End If
                        Catch ex As Exception
                            str_err_Message = "Fehler beim Versuch, den Ausdruck '" & xmlNode_att.OuterXml & "' in eine Liste von Category-Nummern zu transformieren"
                            Exit Sub
                        End Try

                    Next
                    i_CategoryId_list(i_ij) = temp_CategoryId_Ranges
                End If

                'Kindelemente ablegen
                x_children_list = x_nodeItem.SelectNodes("./add")

                ' SelectNodes returns an empty list rather than Nothing when there are no matches,
                ' so Count is safe to read. The child parses its nodes with this same constructor,
                ' so "add" nodes nested further down become children of the child, and a parse
                ' error there is recorded only on the child.
                If x_children_list.Count > 0 Then
                    cEI_children_list(i_ij) = New cls_EventLog_Instance(x_children_list, str_EventLog_Name, _
                                                                              str_std_SMTP, str_std_Subject, _
                                                                              str_std_User_Name, str_std_User_Pwd, _
                                                                              str_std_Mail_from, str_std_Mail_to, _
                                                                              _str_logPath, bol_verbose, False, bol_do_cmd, _
                                                                              bol_noMailInfo, bol_olddetect, str_source_list(i_ij))

                End If

                ' Advanced at the end of every node so that the next node writes into the next
                ' slot.
                i_ij += 1
            Next

            ' The start line goes to the protocol file and, in interactive mode, to the console.
            If bol_verbose = True Then
                write_Information(str_EventLog_Name & "-Instanz gestartet, " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            End If

            'Die Test-Variable steht auf "On"
            on_test_eventLog = True
        End If


    End Sub

    ''' <summary>
    ''' Opens the file in Append mode on every call, which creates it if it is missing, then writes
    ''' one line and closes it. An exception from opening the file, such as a missing directory, is
    ''' not caught here and reaches the caller.
    ''' </summary>
    Private Sub write_Information(str_internal_err As String)
        'Protokolldateiname gesetzt?
        If str_FileName.Length > 0 Then
            Dim objWriter As System.IO.StreamWriter
            objWriter = New System.IO.StreamWriter(New System.IO.FileStream(str_FileName, IO.FileMode.Append))
            objWriter.WriteLine(str_internal_err)
            objWriter.Flush()
            objWriter.Close()
        End If

        'Console bzw. Maschine
        If cls_EventLog_Watch.bol_UserInteractive Then
            ' Console output only happens when the program runs interactively.
            Console.WriteLine(str_internal_err)
        End If
    End Sub

    ''' <summary>
    ''' Performs both reactions to a matched entry: first the optional command, then the mail or its
    ''' dry-run report. The mail part treats a Nothing entry as a request for a fixed test mail. The
    ''' per-rule flags arrive as arguments and are combined here with the instance-wide flags.
    ''' </summary>
    Public Sub send_Mail(myEventLogEntry As EventLogEntry, _
                         str_SMTP As String, _
                         str_Subject As String, _
                         str_User_Name As String, _
                         str_User_Pwd As String, _
                         str_Mail_from As String, _
                         str_Mail_to As String, _
                         _bol_send_Mail As Boolean, _
                         cmd_command As String, _
                         cmd_commandParameters As String, _
                         bol_do_cmd_local As Boolean)

        ' Start as "", so the user placeholders become empty when the entry carries no user name.
        Dim str_user As String = String.Empty
        Dim str_dom As String = String.Empty
        Dim str_n As String = String.Empty

        'Ausnahme: Kommando abarbeiten, falls konfiguriert
        If cmd_command IsNot Nothing AndAlso cmd_command.Length > 0 Then
            'Kommando initialisieren und deklarieren
            If cmd_commandParameters Is Nothing Then cmd_commandParameters = String.Empty

            ' Created before it is known whether it will start, and disposed at the end of the
            ' command block in both branches.
            Dim ProgramAufrufen As New System.Diagnostics.Process()

            Dim ProzessInfo As New System.Diagnostics.ProcessStartInfo()
            ' The whole configured command is the program path. Any arguments come only from the
            ' parameter template.
            ProzessInfo.FileName = cmd_command
            write_Information("Befehl: " & cmd_command)

            'Falls der Prozess vom Service aus gestartet werden soll, bitte diese Zeile auskommentieren
            If cls_EventLog_Watch.bol_UserInteractive = False Then
                ' UseShellExecute defaults to True in the .NET Framework, which lets the shell
                ' open documents by file association. With False, FileName must name an executable
                ' directly.
                ProzessInfo.UseShellExecute = False
            End If

            Try
                str_user = myEventLogEntry.UserName
                If str_user IsNot Nothing Then
                    Dim i_backSlash As Integer = str_user.IndexOf("\")
                    If str_user.Length > 0 AndAlso i_backSlash > 0 Then
                        str_dom = str_user.Substring(0, i_backSlash)
                        str_n = str_user.Substring(i_backSlash + 1)
                    End If
                End If
            Catch ex As Exception
                write_Information("Error creating User: " & ex.Message)
            End Try

            'Jetzt die Zuweisung des Kommandos an den User
            Try
                ' Die Argumente dem Kommando passend an den Prozess weitergeben
                If str_user Is Nothing Then
                    ' UserName is Nothing for entries written without a user account. All three
                    ' parts then become "".
                    str_user = String.Empty
                    str_dom = String.Empty
                    str_n = String.Empty
                End If

                'Falls der zu startende Prozess über cmd-params Platzhalter definiert hat, hier diese ersetzen
                If cmd_commandParameters IsNot Nothing AndAlso cmd_commandParameters.Length > 0 Then
                    ' Text values go through escape_Argument. %EVENTID%, %ENTRYTYPE% and
                    ' %CATEGORYID% are numbers or enum names and need no escaping. %DATE% is the
                    ' current culture's short date, such as "31.12.1999".
                    cmd_commandParameters = cmd_commandParameters.Replace("%MACHINENAME%", escape_Argument(myEventLogEntry.MachineName)) _
                                                                 .Replace("%DATE%", escape_Argument(myEventLogEntry.TimeGenerated.ToShortDateString)) _
                                                                 .Replace("%TIME%", escape_Argument(myEventLogEntry.TimeGenerated.TimeOfDay.ToString)) _
                                                                 .Replace("%EVENTLOG%", escape_Argument(str_EventLog_Name)) _
                                                                 .Replace("%SOURCE%", escape_Argument(myEventLogEntry.Source)) _
                                                                 .Replace("%EVENTID%", myEventLogEntry.InstanceId.ToString) _
                                                                 .Replace("%ENTRYTYPE%", myEventLogEntry.EntryType.ToString) _
                                                                 .Replace("%USER%", escape_Argument(str_user)) _
                                                                 .Replace("%USERD%", escape_Argument(str_dom)) _
                                                                 .Replace("%USERN%", escape_Argument(str_n)) _
                                                                 .Replace("%CATEGORY%", escape_Argument(myEventLogEntry.Category)) _
                                                                 .Replace("%CATEGORYID%", myEventLogEntry.CategoryNumber.ToString)

                    ' When the message is Nothing, %MESSAGE% stays in the arguments literally. CR
                    ' LF is replaced before the single CR and LF, so each line break becomes one
                    ' two-character "\n". escape_Argument leaves "\n" unchanged because the
                    ' backslash is not followed by a quote.
                    If myEventLogEntry.Message IsNot Nothing Then
                        cmd_commandParameters = cmd_commandParameters.Replace("%MESSAGE%", escape_Argument(myEventLogEntry.Message.Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")))
                    End If

                    ' escape_Argument adds no surrounding quotes. Its doubling of trailing
                    ' backslashes assumes the template wraps each text placeholder in double
                    ' quotes.
                    ProzessInfo.Arguments = cmd_commandParameters
                    write_Information("Belegung: " & cmd_commandParameters)
                Else
                    write_Information("Keine Parameter übergeben")
                End If
            Catch ex As Exception
                ' If a Replace throws here, Arguments is never set and the process can still start
                ' below without any arguments.
                write_Information("Fehler beim Auswerten der Argumente: " & ex.Message)
            End Try

            write_Information("Argumente: " & cmd_commandParameters)

            'Prozess starten
            If bol_do_cmd_local = False Or bol_do_cmd = False Then
                If cls_EventLog_Watch.bol_UserInteractive Then
                    Console.WriteLine("Nun würde der folgende Befehl ausgeführt:")
                    Console.WriteLine("Programm  : " & cmd_command)
                    Console.WriteLine("Parameter : " & cmd_commandParameters)
                End If
            Else
                write_Information("Versuch, den Prozess zu starten")

                ProgramAufrufen.StartInfo = ProzessInfo

                Try
                    ' Start does not wait for the process to finish, and its exit code is not
                    ' read.
                    ProgramAufrufen.Start()
                    Console.WriteLine("Nun ist der Prozeß gestartet worden")
                Catch ex As Exception
                    write_Information("Der Versuch, '" & cmd_command & "' zu starten, mißlang. " & ex.Message)
                    ' Type 0 only prints the entry to the console. It does not write to the
                    ' protocol file.
                    show_Information("Fehler: " & ex.Message, myEventLogEntry, 0, False)
                End Try
            End If
            ProgramAufrufen.Dispose()
        End If

        'Hinweis: Achtung, dieses IF-Statement muss genau so hier bleiben, um auch später die Mail optional abzusetzen! Wenn Sie die Mailerstellung-Anteil hier ins IF-Konstrukt packen, klappt das alles nicht.
        If bol_send_Mail = False Or _bol_send_Mail = False Then
            ' The report is type 1, so show_Information also writes it to the protocol file
            ' whenever a mail switch is off.
            If bol_noMailInfo = False Then
                'Ergebnis ausgeben
                show_Information("Die folgenden Daten würden nun per Mail versandt werden", myEventLogEntry, 1, _bol_send_Mail)
            End If
        Else
            ' Created only on the sending branch and disposed at the end of that branch.
            Dim myMail As New System.Net.Mail.MailMessage()
            With myMail
                ' A malformed sender address makes MailAddress throw here, outside any Try, so the
                ' exception reaches the caller.
                .From = New MailAddress(str_Mail_from)
                ' To.Add accepts a comma-separated list, so one attribute can name several
                ' recipients.
                .To.Add(str_Mail_to)
                .IsBodyHtml = False

                If myEventLogEntry IsNot Nothing Then
                    Try
                        ' Uses the same placeholder names as the command template but without
                        ' escaping, since the subject is not a command line. If the subject is
                        ' Nothing, for example when neither the rule nor the default supplies one,
                        ' the Catch below sets a generic subject.
                        .Subject = str_Subject.Replace("%MACHINENAME%", myEventLogEntry.MachineName) _
                                               .Replace("%DATE%", myEventLogEntry.TimeGenerated.ToShortDateString) _
                                               .Replace("%TIME%", myEventLogEntry.TimeGenerated.TimeOfDay.ToString) _
                                               .Replace("%EVENTLOG%", str_EventLog_Name) _
                                               .Replace("%SOURCE%", myEventLogEntry.Source) _
                                               .Replace("%EVENTID%", myEventLogEntry.InstanceId.ToString) _
                                               .Replace("%ENTRYTYPE%", myEventLogEntry.EntryType.ToString) _
                                               .Replace("%USER%", str_user) _
                                               .Replace("%USERD%", str_dom) _
                                               .Replace("%USERN%", str_n) _
                                               .Replace("%CATEGORY%", myEventLogEntry.Category) _
                                               .Replace("%CATEGORYID%", myEventLogEntry.CategoryNumber.ToString)

                    Catch ex As Exception
                        ' Built from the local machine name and the entry type, which are
                        ' available even when the template fails.
                        .Subject = "evt-Watch: " & Environment.MachineName & " : " & myEventLogEntry.EntryType.ToString
                    End Try
                    ''Quelle Messadge  TYp Timestampo CatNumber Cating EventId
                    .Body = "Machine: " & Environment.MachineName & vbCrLf & _
                            "EventLog: " & str_EventLog_Name & vbCrLf & _
                            "Source: " & myEventLogEntry.Source & vbCrLf & vbCrLf & _
                            "Message: " & myEventLogEntry.Message & vbCrLf & vbCrLf & _
                            "Type: " & myEventLogEntry.EntryType.ToString & vbCrLf & _
                            "TimeGenerated: " & myEventLogEntry.TimeGenerated.ToString & vbCrLf & _
                            "CategoryNumber: " & myEventLogEntry.CategoryNumber.ToString & vbCrLf & _
                            "Category: " & myEventLogEntry.Category & vbCrLf & _
                            "EventId: " & myEventLogEntry.InstanceId & vbCrLf & _
                            "User   : " & myEventLogEntry.UserName
                Else
                    ' A Nothing entry selects the fixed test subject and test body, and the
                    ' console confirmation after sending.
                    .Subject = "evt-Watch - Testmail"

                    .Body = "Wenn Sie diese Mail mit '" & str_Mail_from & "' als Absender sowie '" & str_Mail_to & "' als Empfänger erhalten, funktioniert das Versenden von Mails aus evt-Watch.exe"

                End If
            End With

            Try
                'zum Schluß die Mail versenden...
                Dim mySmtpClient As New SmtpClient(str_SMTP)

                'Benutzer innerhalb des SMTP-Servers existent?
                If str_User_Name IsNot Nothing AndAlso str_User_Pwd IsNot Nothing Then
                    ' Credentials are set only when both values are non-Nothing, so empty strings
                    ' still count as credentials.
                    mySmtpClient.Credentials = New System.Net.NetworkCredential(str_User_Name, str_User_Pwd)
                End If

                ' Send is synchronous. A server or network failure lands in the Catch below, which
                ' logs the body and the reason.
                mySmtpClient.Send(myMail)
                mySmtpClient.Dispose()
                If myEventLogEntry Is Nothing Then
                    Console.WriteLine("Die Testmail konnte erfolgreich an den SMTP-Server weitergeleitet worden." & vbCrLf & _
                                      "Innerhalb der evt-Watch-Konfiguration funktioniert das Versenden von Mails vollständig." & vbCrLf & vbCrLf & _
                                      "Prüfen Sie Ihr Postfach '" & str_Mail_to & "'. Sollten Sie keine Mail erhalten " & vbCrLf & _
                                      "haben, so konnte der SMTP-Server die Mail nicht korrekt verarbeiten.")
                End If
            Catch ex As Exception
                write_Information("Die folgende Mail konnte nicht versandt werden: " & vbCrLf & myMail.Body & vbCrLf & "Grund: " & ex.Message & vbCrLf & "Prüfen Sie die IP-Adresse des SMTP-Servers und kontrollieren Sie, ob der SMTP-Server läuft")


            End Try
            ' Reached after both success and failure of the send.
            myMail.Dispose()
        End If


    End Sub

    ''' <summary>
    ''' Escapes one value for a double-quoted Windows command-line argument. Backslashes are only
    ''' counted until the next character shows whether they precede a quote. Worked examples: a"b
    ''' becomes a\"b; x\"y (one backslash, then a quote) becomes x\\\"y, because 1 * 2 + 1 = 3
    ''' backslashes come before the quote; C:\dir\ becomes C:\dir\\, because the trailing run is
    ''' doubled. Nothing and "" are returned unchanged.
    ''' </summary>
    Private Function escape_Argument(str_value As String) As String
        If String.IsNullOrEmpty(str_value) Then Return str_value
        Dim sb As New System.Text.StringBuilder()
        Dim i_backslashes As Integer = 0
        For Each c As Char In str_value
            If c = "\"c Then
                i_backslashes += 1
            ElseIf c = """"c Then
                ' Doubling the pending backslashes keeps them literal, and the extra backslash
                ' escapes the quote itself.
                sb.Append("\"c, i_backslashes * 2 + 1)
                sb.Append(c)
                i_backslashes = 0
            Else
                ' Backslashes that are not followed by a quote are literal and are copied
                ' unchanged.
                sb.Append("\"c, i_backslashes)
                sb.Append(c)
                i_backslashes = 0
            End If
        Next
        ' A trailing run is doubled so that it cannot escape the closing quote the template places
        ' after the value.
        sb.Append("\"c, i_backslashes * 2)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Formats the key fields of an entry. It prints them in interactive mode, and for i_type 1
    ''' also writes them to the protocol file when either the instance or the rule has mail switched
    ''' off. The parameter bol_send_Mail hides the field, which is why the field is read as
    ''' Me.bol_send_Mail.
    ''' </summary>
    Private Sub show_Information(str_Description As String, myEventLogEntry As EventLogEntry, i_type As Integer, bol_send_Mail As Boolean)

        Dim str_info As String = String.Empty

        ' Reads the entry's properties directly, so a Nothing entry raises NullReferenceException
        ' here.
        str_info = "EventLog       : " & str_EventLog_Name & vbCrLf & _
                     "Source         : " & myEventLogEntry.Source & vbCrLf & _
                     "Date written   : " & myEventLogEntry.TimeWritten.ToString & vbCrLf & _
                     "EntryType      : " & myEventLogEntry.EntryType.ToString & vbCrLf & _
                     "Category       : " & myEventLogEntry.Category.ToString & vbCrLf & _
                     "CategoryId     : " & myEventLogEntry.CategoryNumber.ToString & vbCrLf & _
                     "User           : " & myEventLogEntry.UserName & vbCrLf & _
                     "EventId        : " & myEventLogEntry.InstanceId.ToString & vbCrLf & _
                     "Message        : " & myEventLogEntry.Message & vbCrLf

        If cls_EventLog_Watch.bol_UserInteractive = True Then
            Console.WriteLine(str_Description)
            Console.WriteLine(str_info)
        End If

        If i_type = 1 AndAlso (Me.bol_send_Mail = False Or bol_send_Mail = False) Then
            write_Information(str_info)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when entry and rule ij pass every filter in turn: source, entry type,
    ''' category, user, EventId ranges, CategoryId ranges, then the regular expression. An empty
    ''' filter passes. A Nothing category passes the category filter, while a Nothing user fails a
    ''' non-empty user filter.
    ''' </summary>
    Private Function is_valide_Entry(myEventLogEntry As EventLogEntry, ij As Integer) As Boolean

        'Source
        If str_source_list(ij) = myEventLogEntry.Source.ToLower Or str_source_list(ij) = "*" Then

            'Eventtype
            If str_values_list(0, ij).Length = 0 OrElse str_values_list(0, ij).IndexOf("'" & myEventLogEntry.EntryType.ToString.ToLower & "'") > -1 Then

                'Category
                If str_values_list(1, ij).Length = 0 OrElse myEventLogEntry.Category Is Nothing OrElse str_values_list(1, ij).IndexOf("'" & myEventLogEntry.Category.ToLower & "'") > -1 Then

                    'User
                    If str_values_list(2, ij).Length = 0 OrElse (myEventLogEntry.UserName IsNot Nothing AndAlso str_values_list(2, ij).IndexOf("'" & myEventLogEntry.UserName.ToLower & "'") > -1) Then
                        ' Starts True so that a rule without EventId ranges passes this stage.
                        Dim bol_valide As Boolean = True

                        'EventId
                        If l_EventId_list(ij) IsNot Nothing Then
                            Dim temp_EventId As Long
                            Dim temp_EventIds(,) As Long = CType(l_EventId_list(ij), Long(,))
                            ' InstanceId is compared, which for some sources includes high-order
                            ' bits beyond the event number that Event Viewer shows, so the ranges
                            ' must be written in InstanceId terms.
                            temp_EventId = myEventLogEntry.InstanceId

                            bol_valide = False
                            ' Worked example: with rows (100,100) and (200,300), InstanceId 250
                            ' matches the second row, while 150 matches neither and the rule
                            ' fails.
                            For m As Integer = 0 To temp_EventIds.GetLength(0) - 1
                                If temp_EventIds(m, 0) <= temp_EventId AndAlso temp_EventId <= temp_EventIds(m, 1) Then
                                    bol_valide = True
                                    Exit For
                                End If
                            Next

                        End If

                        'außerdem muss auch mit der EventId noch passen. Wenn wir (den boolschen wert kameraden) zustimmen, ab ans Werk...
                        If bol_valide Then

                            'CategoryId
                            If i_CategoryId_list(ij) IsNot Nothing Then
                                Dim temp_CategoryId As Integer
                                Dim temp_CategoryIds(,) As Integer = CType(i_CategoryId_list(ij), Integer(,))
                                ' CategoryNumber is a Short and is widened to Integer for the
                                ' range test.
                                temp_CategoryId = myEventLogEntry.CategoryNumber

                                bol_valide = False
                                For m As Integer = 0 To temp_CategoryIds.GetLength(0) - 1
                                    If temp_CategoryIds(m, 0) <= temp_CategoryId AndAlso temp_CategoryId <= temp_CategoryIds(m, 1) Then
                                        bol_valide = True
                                        Exit For
                                    End If
                                Next

                            End If

                            'außerdem muss auch mit der CategoryId noch passen. Wenn wir (den boolschen wert kameraden) zustimmen, ab ans Werk...
                            If bol_valide Then

                                'und als letztes noch überprüfen, ob der reguläre Ausdruck zutrifft...
                                If regEx_list(ij) Is Nothing OrElse regEx_list(ij).IsMatch(myEventLogEntry.Message) Then
                                    ' This is the only place that returns True. Every other path
                                    ' falls through to False.
                                    Return True
                                End If
                            End If

                        End If
                    End If

                End If

            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' EntryWritten handler. With no SynchronizingObject it runs on a thread-pool thread, so
    ''' several calls can overlap. It evaluates the rules for one entry and calls send_Mail for the
    ''' first rule that matches and is not blocked.
    ''' </summary>
    Public Sub MyOnEntryWritten(mySource As Object, e As EntryWrittenEventArgs)

        'Und erstelle die Hauptschleife, die das weitere macht
        Dim myEventLog As EventLog
        Dim myCurrentEvent As EventLogEntry = Nothing

        'Die Blockierung durch ein Kindelement initialisieren
        Dim bol_blocked_by_Child As Boolean = False

        'Zunächst: Eintritt in diese Routine? Dann Go for next entry!
        signal.Set()                            'Signal an den nächsten Eintrag

        'Kann bis dato in dieser Routine rein, oder wurden wir von aus OnStop runtergefahren?
        If bol_is_active = False Then
            ' The signal has already been set, so the loop still wakes even though the entry is
            ' ignored.
            Exit Sub
        End If

        'Nur Ereignisse eines EventLog-Objekts verarbeiten
        If mySource.ToString <> "System.Diagnostics.EventLog" Then
            ' With no site, Component.ToString returns the full type name, so this passes only for
            ' an EventLog sender.
            Exit Sub
        End If

        'okay, erst mal versuchsweise cast
        myEventLog = CType(mySource, EventLog)

        'Eventlog vorhanden? Test minimal abheben..
        If e IsNot Nothing Then
            'Eventlogeintrag wurde hinzugefügt
            If bol_olddetect = True Then
                'Lies das letzte Archiveintrag aus
                Try
                    ' Worked example: if the collection holds 500 records, index 499 is read,
                    ' which is the newest record at that moment. That may be newer than e.Entry.
                    ' For an empty log e.Entry is kept.
                    myCurrentEvent = e.Entry
                    Dim mytempEventLogEntries As EventLogEntryCollection = myEventLog.Entries
                    If mytempEventLogEntries.Count > 0 Then
                        myCurrentEvent = mytempEventLogEntries(mytempEventLogEntries.Count - 1)
                    End If
                    mytempEventLogEntries = Nothing

                Catch ex As Exception
                    write_Information("Eintrag nicht analysierbar")
                End Try
            Else
                'Und weiter geht's
                Try
                    myCurrentEvent = e.Entry
                Catch ex As Exception
                    write_Information("Eintrag nicht analysierbar")
                End Try
            End If

            'true/ false
            If myCurrentEvent IsNot Nothing Then

                ' Prints the entry before any rule is applied, so unmatched entries show up as
                ' well.
                If bol_verbose = True Then
                    'Informationen sammeln und ausgeben
                    show_Information("Analyse der folgenden Ereignisdaten", myCurrentEvent, 0, True)
                End If

                ' Rules are tried in configuration order. The first rule that matches and is not
                ' blocked by a child handles the entry and ends the loop. A blocked rule lets later
                ' rules still be tried.
                For i As Integer = 0 To str_source_list.Length - 1

                    ' Reset for each rule so that a block from an earlier rule does not carry
                    ' over.
                    bol_blocked_by_Child = False

                    'Abgleich, ob wir das Ereignis behandeln sollen
                    If is_valide_Entry(myCurrentEvent, i) = True Then
                        If bol_verbose = True Then
                            Console.WriteLine(str_EventLog_Name & ", Position " & (i + 1).ToString & " erlaubt die Verarbeitung.")
                        End If
                        'Lediglich, wenn die Verarbeitung der Kindexpression zulässt, unterbinden
                        Try
                            'Wenn kein Kind existiert, wird die Variable auf Nothing gesetzt. Ansonstn ist sie initialisiert
                            If cEI_children_list(i) IsNot Nothing Then

                                'Durchliefen der Kindelement durchgehen
                                For j As Integer = 0 To cEI_children_list(i).str_source_list.Length - 1
                                    ' The child applies its own arrays, and any one matching child
                                    ' rule blocks the parent rule.
                                    If cEI_children_list(i).is_valide_Entry(myCurrentEvent, j) = True Then
                                        If bol_verbose = True Then
                                            Console.WriteLine("Blockieren der Verarbeitung durch Childposition " & (j + 1).ToString)
                                        End If
                                        'Blockierindikator auf true setzen
                                        bol_blocked_by_Child = True
                                        Exit For
                                    End If
                                Next

                            End If
                        Catch ex As Exception
                        End Try

                        'Im Bedarfsfall abhandeln
                        If bol_blocked_by_Child = False Then
                            ' All settings come from slot i, the rule that matched.
                            send_Mail(myCurrentEvent, _
                                      str_SMTP_list(i), _
                                      str_Subject_list(i), _
                                      str_User_Name_list(i), _
                                      str_User_Pwd_list(i), _
                                      str_mail_from_list(i), _
                                      str_mail_to_list(i), _
                                      bol_send_Mail_list(i), _
                                      str_cmd_command_list(i, 0), _
                                      str_cmd_command_list(i, 1), _
                                      bol_do_cmd_list(i))

                            'Keine weitere Abhandlung durchführen für dieses Ereignisprotokoll!
                            Exit For
                        End If

                    End If
                Next

            End If
            ' Clearing locals and ByVal parameters affects only this call's copies.
            myCurrentEvent = Nothing

            'To make things clear:
            mySource = Nothing
            e = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Runs until stopped. It opens the log on the local machine, attaches the handler, then blocks
    ''' in a wait loop that only remove_Me ends. If the log is missing or cannot be opened, it
    ''' returns before that and leaves bol_thread_initialized False.
    ''' </summary>
    Public Sub talvito__evtLog_Watch_workingThread()
        'AutoResetEvent starten
        signal = New AutoResetEvent(False)

        'Instanz definieren'
        Try
            ' If the log is missing or cannot be opened, the thread returns at once and myNewLog
            ' stays Nothing.
            If EventLog.Exists(str_EventLog_Name) Then
                ' MachineName keeps its default ".", the local computer, which is the same machine
                ' that EventLog.Exists checked.
                myNewLog = New EventLog()
                myNewLog.Log = str_EventLog_Name
                ' Without EnableRaisingEvents the EntryWritten event is never raised.
                myNewLog.EnableRaisingEvents = True

                ' The signal exists before the handler is attached. bol_thread_initialized becomes
                ' True only after both are set up.
                AddHandler myNewLog.EntryWritten, AddressOf MyOnEntryWritten
            Else
                ' The protocol file records the missing log, since no handler will ever run for
                ' it.
                write_Information("Das Ereignisprotokoll '" & str_EventLog_Name & "' wurde auf dem lokalen Computer nicht gefunden.")
                'Shut down
                Exit Sub

            End If
        Catch ex As Exception
            write_Information("Auf das Ereignisprotokoll '" & str_EventLog_Name & "' konnte nicht zugegriffen werden." & vbCrLf & "Grund: " & ex.Message)

            'Shut down
            Exit Sub
        End Try

        ' Reached only after the handler is attached.
        bol_thread_initialized = True

        ' Each WaitOne returns when a handler call or remove_Me sets the signal. The condition is
        ' then checked again. An AutoResetEvent resets after releasing one waiter, so several sets
        ' before a wait count as one.
        While (on_test_eventLog = True)
            'Auf jeden Fall nach jeder Ausführung auf Freigabe warten
            signal.WaitOne()
        End While

    End Sub

    ''' <summary>
    ''' Clears the run flag, detaches the handler, closes the log and releases the waiting thread.
    ''' bol_is_active is not changed here. A thread that found no log has nothing to release.
    ''' </summary>
    Public Sub remove_Me()
        ' Cleared first so that the loop, once released by the Set below, sees False and returns.
        on_test_eventLog = False
        If myNewLog Is Nothing Then Exit Sub
        ' AddressOf the same method on the same instance matches the delegate attached earlier, so
        ' the handler is detached.
        RemoveHandler myNewLog.EntryWritten, AddressOf MyOnEntryWritten
        ' Disposing the log ends its notifications, so no further handler calls start.
        myNewLog.Dispose()
        ' Releases the pending WaitOne, and the loop then returns.
        signal.Set()

    End Sub

End Class
