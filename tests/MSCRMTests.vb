Imports plgMSCRM

''' <summary>
''' The Microsoft CRM plug-in as the host calls it, over the stand-in's example data.
''' </summary>
Public Class MSCRMTests
    Public Class DialRecorder
        Public Dialled As New List(Of String)
        Public Sub dial(ByVal Number As String)
            Dialled.Add(Number)
        End Sub
    End Class

    Private Shared ReadOnly DataFile As String = RepoFile("stubs", "Microsoft.Crm.Platform.Proxy", "crm-data.xml")
    Private Const JohnId As String = "{C0000000-0000-0000-0000-000000000001}"

    Private Function Started(Optional ByVal settings As String = "{Server=localhost}", Optional ByVal host As Object = Nothing, Optional ByVal load As String = "{Client=0}") As Session
        Environment.SetEnvironmentVariable("CRM_DATA", DataFile)
        Return OnUi(Function()
                        Dim s As New Session
                        s.Initialize(settings, "", host)
                        Assert.Equal("{Result=Success}", s.Load(load))
                        Return s
                    End Function)
    End Function

    <Fact>
    Public Sub Capabilities_names_the_plugin()
        Dim caps As String = New Session().Capabilities()
        Assert.StartsWith("{Version=", caps)
        Assert.Contains("{Name=MSCRM}{Description=Microsoft CRM}", caps)
        Assert.Contains("{NeedContact=Show Contact}", caps)
    End Sub

    <Fact>
    Public Sub Configure_action_page_returns_the_chosen_action()
        Dim s As Session = OnUi(Function() New Session)
        Dim result As String = OnUi(Function()
                                        AnswerDialog("frmAction", "OK", Sub(f) CType(f.Controls("Action"), ComboBox).SelectedItem = "New Lead")
                                        Return s.Configure("{Action=Show Contact}", "Action")
                                    End Function)
        Assert.Equal("{Action(S8)=New Lead}", result)
    End Sub

    <Fact>
    Public Sub Configure_settings_page_returns_the_edits_on_OK_and_nothing_new_on_Cancel()
        Dim s As Session = OnUi(Function() New Session)
        Dim edited As String = OnUi(Function()
                                        AnswerDialog("frmConfig", "OK", Sub(f)
                                                                            f.Controls("Server").Text = "crm.example"
                                                                            CType(f.Controls("oLeads"), CheckBox).Checked = False
                                                                        End Sub)
                                        Return s.Configure("{Server=old}{UseLeads=1}", "Settings")
                                    End Function)
        Assert.Contains("{UseLeads(S1)=0}", edited)
        Assert.Contains("{UseContacts(S2)=-1}", edited)
        Assert.Contains("{Server(S11)=crm.example}", edited)
        Dim kept As String = OnUi(Function()
                                      AnswerDialog("frmConfig", "Cancel", Sub(f) f.Controls("Server").Text = "other")
                                      Return s.Configure("{Server=old}", "Settings")
                                  End Function)
        Assert.Equal("{Server=old}{Page(S8)=SETTINGS}", kept)
    End Sub

    <Fact>
    Public Sub Load_succeeds_hidden_with_Client_0_and_fails_with_the_reason_without_data()
        Dim s As Session = Started()
        Assert.False(s.fMain.Visible)
        s.Unload()
        Assert.Equal("{Result=Success}", s.Load("{Client=0}"))
        Environment.SetEnvironmentVariable("CRM_DATA", IO.Path.Combine(IO.Path.GetTempPath(), "no-such-crm.xml"))
        Dim failed As String = OnUi(Function()
                                        Dim other As New Session
                                        other.Initialize("{Server=localhost}", "", Nothing)
                                        Return other.Load("{Client=0}")
                                    End Function)
        Assert.StartsWith("{Result=Fail}{Reason=", failed)
        Assert.Contains("no-such-crm.xml", failed)
    End Sub

    <Fact>
    Public Sub FindContact_finds_by_phone_text_begin_and_id()
        Dim s As Session = Started()
        Dim byPhone As String = s.FindContact("{Tel=(01632) 960-101}")
        Assert.Contains("{Id(S39)=C" & JohnId & "}", byPhone)
        Assert.Contains("{Company(S10)=Acme Tools}", byPhone)
        Assert.Contains("{Matches(S1)=1}{Result(S7)=Success}", byPhone)
        Assert.Contains("{Name(S10)=John Smith}", s.FindContact("{Text=john}"))
        Dim byBegin As String = s.FindContact("{Begin=jane}")
        Assert.Contains("{Name(S10)=John Smith}", byBegin)
        Assert.Contains("{Matches(S1)=2}", byBegin)
        Assert.Contains("{Name(S13)=Jane Smithers}", s.FindContact("{Id(S39)=C{C0000000-0000-0000-0000-000000000002}}"))
        Assert.Contains("{Subject(S9)=Forklifts}", s.FindContact("{Id=L{B0000000-0000-0000-0000-000000000001}"))
    End Sub

    <Fact>
    Public Sub FindContact_by_phone_needs_the_digits_in_one_run()
        ' The server's pattern also takes these digits spread over 01632 960101.
        Assert.Contains("{Result(S4)=Fail}{Reason(S6)=NoFind}", Started().FindContact("{Tel=0163296011}"))
    End Sub

    <Fact>
    Public Sub FindContact_leaves_out_entities_switched_off()
        Dim s As Session = Started("{Server=localhost}{UseContacts=0}")
        Assert.Contains("{Reason(S6)=NoFind}", s.FindContact("{Text=john}"))
        Assert.Contains("{Id(S39)=L", s.FindContact("{Tel=07700900003}"))
    End Sub

    <Fact>
    Public Sub FindList_numbers_the_matches_up_to_MaxFind()
        Dim list As String = Started().FindList("{Number=01632}{MaxFind=3}")
        Assert.Contains("{List1(S101)={Id(S39)=A{A0000000-0000-0000-0000-000000000001}}{Company(S10)=Acme Tools}{Phone 1(S12)=01632 960001}}", list)
        Assert.Contains("{List3(S151)={Id(S39)=L", list)
        Assert.DoesNotContain("List4", list)
        Assert.Contains("{HasName(S1)=1}{HasCompany(S1)=1}{ListCount(S1)=3}", list)
        Assert.Contains("{Matches(S1)=3}{Result(S7)=Success}", list)
    End Sub

    <Fact>
    Public Sub DoAction_opens_the_CRM_page_for_each_action()
        Dim s As Session = Started("{Server=crm.example}")
        Dim shown As New IO.StringWriter
        Dim before As IO.TextWriter = Console.Out
        Console.SetOut(shown)
        Try
            s.DoAction("{Action=Show Contact}{Id(S39)=A{A0000000-0000-0000-0000-000000000001}}")
            s.DoAction("{Action=Show Contact}{Id(S39)=L{B0000000-0000-0000-0000-000000000001}}")
            s.DoAction("{Action=Show Contact}{Id(S39)=C" & JohnId & "}")
            s.DoAction("{Action=New Contact}")
            s.DoAction("{Action=New Account}")
            s.DoAction("{Action=New Lead}")
        Finally
            Console.SetOut(before)
        End Try
        Assert.Equal({"Navigate: http://crm.example/SFA/accts/edit.aspx?id={A0000000-0000-0000-0000-000000000001}",
                      "Navigate: http://crm.example/SFA/leads/edit.aspx?id={B0000000-0000-0000-0000-000000000001}",
                      "Navigate: http://crm.example/SFA/conts/edit.aspx?id=" & JohnId,
                      "Navigate: http://crm.example/SFA/conts/edit.aspx",
                      "Navigate: http://crm.example/SFA/accts/edit.aspx",
                      "Navigate: http://crm.example/SFA/leads/edit.aspx"},
                     shown.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub Cache_hands_out_accounts_then_leads_then_contacts_until_Eof()
        Dim s As Session = Started()
        Assert.Null(s.CacheStart())
        Dim seen As New List(Of String)
        For i As Integer = 1 To 8
            Dim record As String = s.CacheRecord()
            seen.Add(If(record.Contains("Success"), Mid(record, InStr(record, "{Id(S39)=") + 9, 2), record))
        Next
        Assert.Equal({"A{", "A{", "{Result(S6)=Ignore}", "L{", "{Result(S6)=Ignore}", "C{", "C{", "{Result(S3)=Eof}"}, seen)
        Assert.Equal("{Result(S3)=Eof}", s.CacheEnd())
    End Sub

    <Fact>
    Public Sub Cache_skips_leads_switched_off()
        Dim s As Session = Started("{Server=localhost}{UseLeads=0}")
        s.CacheStart()
        Dim records As String = ""
        For i As Integer = 1 To 7
            records &= s.CacheRecord()
        Next
        Assert.DoesNotContain("=L{", records)
        Assert.EndsWith("{Result(S3)=Eof}", records)
    End Sub

    <Fact>
    Public Sub Dial_request_on_port_81_dials_the_record_and_redirects_to_the_phone_activity()
        Dim host As New DialRecorder
        Dim s As Session = Started("{Server=crm.example}", host, "")
        Assert.True(OnUi(Function() s.fMain.Visible))
        Dim answer As String
        Using client As New Net.Sockets.TcpClient("127.0.0.1", 81)
            Dim request As Byte() = Text.Encoding.ASCII.GetBytes("GET /DIAL-C-PHONE1.htm?" & JohnId & " HTTP/1.1" & vbCrLf & vbCrLf)
            client.GetStream().Write(request, 0, request.Length)
            answer = New IO.StreamReader(client.GetStream()).ReadToEnd()
        End Using
        Assert.Equal({"(01632) 960-101"}, host.Dialled)
        Assert.StartsWith("HTTP/1.1 303 See Other", answer)
        Dim escapedId As String = "%7BC0000000-0000-0000-0000-000000000001%7D"
        Assert.Contains("Location: http://crm.example/Activities/Phone/edit.aspx?&pId=" & escapedId & "&pType=2&pName=John%20Smith&partyid=" & escapedId & "&partytype=2&partyname=John%20Smith&", answer)
        Assert.Contains("&contactInfo=01632960101" & vbCrLf, answer)

        Using idle As New Net.Sockets.TcpClient("127.0.0.1", 81)
            Dim status As ListBox = s.fMain.Controls("lstStatus")
            Dim waited As Integer
            Do Until OnUi(Function() status.Items.Count > 0 AndAlso CStr(status.Items(status.Items.Count - 1)).StartsWith("Accepted")) Or waited > 100
                Threading.Thread.Sleep(50) : waited += 1
            Loop
            OnUi(Sub() CType(s.fMain.Controls("Button2"), Button).PerformClick())
            Assert.Equal(0, idle.GetStream().Read(New Byte(10) {}, 0, 10))
        End Using
    End Sub
End Class
