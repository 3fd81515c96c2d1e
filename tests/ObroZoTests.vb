Imports Act.UI

''' <summary>
''' The ObroZo add-in as the stand-in ACT! loads it, taking commands in its window.
''' </summary>
Public Class ObroZoTests
    Implements IDisposable

    Private Const AcmeId As String = "11111111-0000-0000-0000-000000000001"
    Private Const JohnId As String = "22222222-0000-0000-0000-000000000001"
    Private ReadOnly Database As String = IO.Path.GetTempFileName()
    Private ReadOnly App As New ActApplication

    Public Sub New()
        IO.File.Copy(RepoFile("stubs", "Act", "act-data.xml"), Database, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If CommandWindow() IsNot Nothing Then OnUi(Sub() App.LogOff())
        IO.File.Delete(Database)
    End Sub

    Private Sub LoggedOn()
        OnUi(Sub()
                 App.LoadAddIns({RepoFile("tests", "bin", "Debug", "net48", "ObroZo.dll")})
                 App.LogOn(Database, "Chris", "secret")
             End Sub)
    End Sub

    Private Function CommandWindow() As Form
        Return OnUi(Function() Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "ObroZoAct2005"))
    End Function

    ''' <summary>
    ''' Sets the command as the text of the window's command box, as WM_SETTEXT from 001 does, and
    ''' gives back what ACT! was asked to show.
    ''' </summary>
    Private Function Command(ByVal text As String) As String
        Dim shown As New IO.StringWriter
        Dim before As IO.TextWriter = Console.Out
        Console.SetOut(shown)
        Try
            OnUi(Sub() CommandWindow().Controls("txtID").Text = text)
        Finally
            Console.SetOut(before)
        End Try
        Assert.Equal("SmartCmdAct2005", OnUi(Function() CommandWindow().Controls("txtID").Text))
        Return shown.ToString()
    End Function

    Private Function Stored(ByVal xpath As String) As Xml.XmlNodeList
        Dim saved As New Xml.XmlDocument
        saved.Load(Database)
        Return saved.SelectNodes(xpath)
    End Function

    <Fact>
    Public Sub Command_window_appears_on_logon_and_goes_at_logoff()
        LoggedOn()
        Dim window As Form = CommandWindow()
        Assert.True(OnUi(Function() window.Visible))
        Assert.Equal(0, OnUi(Function() CType(window.Controls("List"), ListBox).Items.Count))
        OnUi(Sub() App.LogOff())
        Assert.Null(CommandWindow())
        Assert.True(window.IsDisposed)
    End Sub

    <Fact>
    Public Sub Command_window_lists_each_command_when_ActDebug_is_set()
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\BelraRia Ltd\Plugins").SetValue("ActDebug", "1")
        Try
            LoggedOn()
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("software\BelraRia Ltd")
        End Try
        Command("{Cmd=ShowCompany}{Id=" & AcmeId & "}")
        Assert.Equal({"{Cmd=ShowCompany}{Id=" & AcmeId & "}"}, OnUi(Function() CType(CommandWindow().Controls("List"), ListBox).Items.Cast(Of String).ToArray()))
    End Sub

    <Fact>
    Public Sub ShowCompany_shows_the_company_and_the_list_view_when_asked()
        LoggedOn()
        Assert.Equal("Show company: Acme Tools" & Environment.NewLine, Command("{Cmd=ShowCompany}{Id=" & AcmeId & "}"))
        Assert.Equal("Show company: Acme Tools" & Environment.NewLine & "Show company list" & Environment.NewLine,
                     Command("{Cmd=ShowCompany}{Id=" & AcmeId & "}{Action=Show contact in list}"))
    End Sub

    <Fact>
    Public Sub ShowContact_shows_the_contact_and_acts_on_it()
        LoggedOn()
        Dim shown As String = "Show contact: John Smith " & JohnId & Environment.NewLine
        Assert.Equal(shown & "Show contact list" & Environment.NewLine, Command("{Cmd=ShowContact}{Id=" & JohnId & "}{Action=Show contact in list}"))
        Assert.Equal(shown, Command("{Cmd=ShowContact}{Id=" & JohnId & "}{Action=Add contact history item}"))
        Dim history As Xml.XmlElement = Stored("/actdb/contact[@id='" & JohnId & "']/history").Cast(Of Xml.XmlElement).Single()
        Assert.Equal("Access", history.GetAttribute("type"))
    End Sub

    <Fact>
    Public Sub NewContact_stores_a_contact_with_the_phone_and_shows_it()
        LoggedOn()
        Dim shown As String = Command("{Cmd=NewContact}{NiceTel=01632 960999}")
        Dim added As Xml.XmlElement = Stored("/actdb/contact[field='01632 960999']").Cast(Of Xml.XmlElement).Single()
        Assert.Equal("TBL_CONTACT.BUSINESS_PHONE", added("field").GetAttribute("name"))
        Assert.Equal("Show contact:  " & added.GetAttribute("id") & Environment.NewLine, shown)
    End Sub

    <Fact>
    Public Sub A_bad_Id_is_reported_and_the_window_goes_on_taking_commands()
        LoggedOn()
        Assert.Contains("@  ShowCompany", Command("{Cmd=ShowCompany}{Id=}"))
        Assert.Contains("@  ShowContact", Command("{Cmd=ShowContact}{Id=not-a-guid}"))
        Assert.StartsWith("Show contact: John Smith", Command("{Cmd=ShowContact}{Id=" & JohnId & "}"))
    End Sub
End Class
