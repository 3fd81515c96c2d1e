Imports plgActPro

''' <summary>
''' The ACT! plug-in as the host calls it, over the stand-in's example database.
''' </summary>
Public Class ActProTests
    Private Shared ReadOnly DataFile As String = RepoFile("stubs", "Act", "act-data.xml")
    Private Const JohnId As String = "CT22222222-0000-0000-0000-000000000001"

    Private Function Started(Optional ByVal password As String = "secret") As Session
        Return OnUi(Function()
                        Dim s As New Session
                        s.Initialize("{DBFile=" & DataFile & "}{UserName=Chris}", "{Password=" & password & "}", Nothing)
                        Return s
                    End Function)
    End Function

    <Fact>
    Public Sub Capabilities_names_the_plugin()
        Dim caps As String = New Session().Capabilities()
        Assert.StartsWith("{Version=", caps)
        Assert.Contains("{Name=ActPro}{Description=Act Professional}", caps)
        Assert.Contains("{NeedContact=Show Contact}", caps)
    End Sub

    <Fact>
    Public Sub Configure_action_page_offers_the_ACT_actions()
        Dim s As Session = OnUi(Function() New Session)
        Dim offered As New List(Of String)
        Dim result As String = OnUi(Function()
                                        AnswerDialog("frmAction", "OK", Sub(f)
                                                                            Dim box As ComboBox = f.Controls("Action")
                                                                            offered.AddRange(box.Items.Cast(Of String))
                                                                            Assert.Equal("Show Contact in List", box.Text)
                                                                            box.SelectedItem = "Add Contact History Item"
                                                                        End Sub)
                                        Return s.Configure("{Action=show contact in list}", "ACTION")
                                    End Function)
        Assert.Equal({"Show Contact", "Show Contact in List", "Add Contact History Item", "New Contact"}, offered)
        Assert.Equal("{Action(S24)=Add Contact History Item}", result)
    End Sub

    <Fact>
    Public Sub Configure_settings_page_edits_the_logon_on_OK_and_keeps_it_on_Cancel()
        Dim s As Session = OnUi(Function() New Session)
        Dim edited As String = OnUi(Function()
                                        AnswerDialog("frmConfig", "OK", Sub(f)
                                                                            Assert.Equal("old.xml", f.Controls("DBFile").Text)
                                                                            f.Controls("UserName").Text = "Chris"
                                                                            f.Controls("Password").Text = "secret"
                                                                        End Sub)
                                        Return s.Configure("{DBFile=old.xml}", "Settings")
                                    End Function)
        Assert.Equal("{DBFile(S7)=old.xml}{UserName(S5)=Chris}{Password(S6)=secret}", edited)
        Dim kept As String = OnUi(Function()
                                      AnswerDialog("frmConfig", "Cancel", Sub(f) f.Controls("DBFile").Text = "new.xml")
                                      Return s.Configure("{DBFile=old.xml}", "Settings")
                                  End Function)
        Assert.Equal("{DBFile=old.xml}{Page(S8)=SETTINGS}", kept)
    End Sub

    <Fact>
    Public Sub Load_logs_on_and_fails_with_the_reason_on_a_bad_logon()
        Assert.Equal("{Result=Success}", Started().Load(""))
        Assert.Equal("{Result=Fail}{Reason=Invalid user name or password}", Started("wrong").Load(""))
        Dim missing As New Session
        missing.Initialize("{DBFile=/nowhere/act.xml}", "", Nothing)
        Assert.StartsWith("{Result=Fail}{Reason=", missing.Load(""))
    End Sub

    <Fact>
    Public Sub Load_falls_back_to_the_last_database_and_user_in_the_registry()
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Act")
        key.SetValue("LastDBFileUsed", DataFile)
        key.SetValue("LastUser", "Chris")
        Try
            Dim s As New Session
            s.Initialize("{DBFile=(Default)}", "{Password=secret}", Nothing)
            Assert.Equal("{Result=Success}", s.Load(""))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Act")
        End Try
    End Sub

    <Fact>
    Public Sub FindContact_finds_by_phone_text_begin_and_id()
        Dim s As Session = Started()
        s.Load("")
        Dim byPhone As String = s.FindContact("{Tel=(01632) 960-101}")
        Assert.Contains("{Id(S38)=" & JohnId & "}{Name(S10)=John Smith}{Company(S10)=Acme Tools}", byPhone)
        Assert.Contains("{Tel(S11)=01632960101}", byPhone)
        Assert.Contains("{Matches(S1)=1}{Result(S7)=Success}", byPhone)
        Dim byText As String = s.FindContact("{Text=smithers brook}")
        Assert.Contains("{Name(S13)=Jane Smithers}", byText)
        Assert.Contains("{Matches(S1)=1}", byText)
        Dim byBegin As String = s.FindContact("{Begin=jane}")
        Assert.Contains("{Name(S10)=John Smith}", byBegin)
        Assert.Contains("{Matches(S1)=2}", byBegin)
        Assert.Contains("{Company(S11)=Brook Foods}", s.FindContact("{Id=CP11111111-0000-0000-0000-000000000002}"))
        Assert.Contains("{Name(S13)=Jane Smithers}", s.FindContact("{Id=CT22222222-0000-0000-0000-000000000002}"))
        Assert.Contains("{Result(S4)=Fail}{Reason(S6)=NoFind}", s.FindContact("{Text=nobody}"))
    End Sub

    <Fact>
    Public Sub FindContact_by_phone_matches_only_the_record_with_that_number()
        Dim s As Session = Started()
        s.Load("")
        Dim home As String = s.FindContact("{Tel=0113 496 0101}")
        Assert.Contains("{Id(S38)=" & JohnId & "}", home)
        Assert.Contains("{Matches(S1)=1}", home)
        Assert.Contains("{Name(S13)=Jane Smithers}", s.FindContact("{Tel=01632960202}"))
        Assert.Contains("{Reason(S6)=NoFind}", s.FindContact("{Tel=0163296011}"))
    End Sub

    <Fact>
    Public Sub FindList_numbers_the_matches_up_to_MaxFind_and_their_ids_find_the_record()
        Dim s As Session = Started()
        s.Load("")
        Dim list As String = s.FindList("{Number=01632}{MaxFind=3}")
        Assert.Contains("{List1(S100)={Id(S38)=CP11111111-0000-0000-0000-000000000001}{Company(S10)=Acme Tools}{Phone 1(S12)=01632 960001}}", list)
        Assert.Contains("{List3(S179)={Id(S38)=" & JohnId & "}{Name(S10)=John Smith}{Company(S10)=Acme Tools}{Phone 1(S15)=(01632) 960-101}{Phone 3(S13)=0113 496 0101}{Mobile(S12)=07700 900101}}", list)
        Assert.DoesNotContain("List4", list)
        Assert.Contains("{HasName(S1)=1}{HasCompany(S1)=1}{ListCount(S1)=3}{Speed", list)
        Assert.Contains("{Matches(S1)=3}{Result(S7)=Success}", list)
        Assert.Contains("{NiceName(S22)=John Smith, Acme Tools}", s.FindContact("{Id=" & JohnId & "}"))
    End Sub

    <Fact>
    Public Sub Cache_hands_out_companies_then_contacts_until_Eof()
        Dim s As Session = Started()
        s.Load("")
        Assert.Equal("{Result(S6)=Ignore}", s.CacheStart())
        Dim seen As New List(Of String)
        For i As Integer = 1 To 7
            Dim record As String = s.CacheRecord()
            seen.Add(If(record.Contains("Success"), Mid(record, InStr(record, "{Id(S38)=") + 9, 2), record))
        Next
        Assert.Equal({"CP", "CP", "{Result(S6)=Ignore}", "{Result(S6)=Ignore}", "CT", "CT", "{Result(S3)=Eof}"}, seen)
    End Sub
End Class
