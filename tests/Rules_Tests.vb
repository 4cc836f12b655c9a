Imports Xunit

''' <summary>
''' Checks that each list attribute of a rule selects entries: EventId and CategoryId lists split by
''' commas or spaces, a RegEx on the message, and a list of quoted EntryType names. Each rule has
''' its own source, so the four filters never meet, and /nomail makes every handled entry show up in
''' the Application log file, which is then searched for the handled messages and the passed ones.
''' </summary>
<Collection("evt-Watch")>
Public Class Rules_Tests

    <Fact>
    Public Sub EventId_CategoryId_RegEx_and_EntryType_lists_pick_the_entries()
        Using o_Folder As New Watch_Folder("<add EventLog=""Application"" source=""ids"" EventId=""100, 200 300"" />" &
                                           "<add EventLog=""Application"" source=""cats"" CategoryId=""5, 7 9"" />" &
                                           "<add EventLog=""Application"" source=""rx"" RegEx=""^disk \d+ full$"" />" &
                                           "<add EventLog=""Application"" source=""types"" EntryType=""'error','warning'"" />")
            o_Folder.Start_Watch("/i /nomail")
            o_Folder.Write_Entry("ids", "id-100", i_EventId:=100)
            o_Folder.Write_Entry("ids", "id-150", i_EventId:=150)
            o_Folder.Write_Entry("ids", "id-250", i_EventId:=250)
            o_Folder.Write_Entry("cats", "cat-5", i_Category:=5)
            o_Folder.Write_Entry("cats", "cat-6", i_Category:=6)
            o_Folder.Write_Entry("cats", "cat-8", i_Category:=8)
            o_Folder.Write_Entry("rx", "disk full")
            o_Folder.Write_Entry("rx", "disk 3 full")
            o_Folder.Write_Entry("types", "type-information", EventLogEntryType.Information)
            o_Folder.Write_Entry("types", "type-error", EventLogEntryType.Error)
            o_Folder.Write_Entry("types", "type-warning", EventLogEntryType.Warning)

            ' The entry written last serves as the sign that the ones before it have been handled.
            Watch_Folder.Wait_For(Function() o_Folder.Log("evt-Watch.exe.Application.txt").Contains("type-warning"))
            Dim str_Log As String = o_Folder.Log("evt-Watch.exe.Application.txt")
            For Each str_Handled As String In {"id-100", "id-250", "cat-5", "cat-8", "disk 3 full", "type-error"}
                ' The vbCr ends the match at the line end, so a message is only found whole and
                ' not as the start of a longer one.
                Assert.Contains("Message        : " & str_Handled & vbCr, str_Log)
            Next
            For Each str_Passed As String In {"id-150", "cat-6", "disk full", "type-information"}
                Assert.DoesNotContain("Message        : " & str_Passed & vbCr, str_Log)
            Next
        End Using
    End Sub

End Class
