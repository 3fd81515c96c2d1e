' Stand-in for ACT!'s program and its Act.UI namespace. ACT! itself can't be had here: this loads the
' add-ins, logs on to a database file, runs a window, and prints what its UI managers are asked to
' show. Start it as: Act.exe database.xml user password addin.dll [addin.dll ...]
Namespace Act.UI
    Public Interface IPlugin
        Sub OnLoad(ByVal App As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Class ActApplication
        Public ReadOnly ActFramework As New Act.Framework.ActFramework
        Public ReadOnly UICompanyManager As New UICompanyManager
        Public ReadOnly UIContactManager As New UIContactManager
        Public Event AfterLogon As EventHandler
        Public Event BeforeLogoff As EventHandler

        Public Sub LogOn(ByVal File As String, ByVal UserName As String, ByVal Password As String)
            ActFramework.LogOn(File, UserName, Password)
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub

        Public Sub LogOff()
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Creates each IPlugin class of the add-in assemblies and calls its OnLoad.
        ''' </summary>
        Public Function LoadAddIns(ByVal Files As IEnumerable(Of String)) As List(Of IPlugin)
            Dim plugins As New List(Of IPlugin)
            For Each file As String In Files
                For Each type As Type In Reflection.Assembly.LoadFrom(file).GetTypes()
                    If GetType(IPlugin).IsAssignableFrom(type) And Not type.IsAbstract Then plugins.Add(Activator.CreateInstance(type))
                Next
            Next
            For Each plugin As IPlugin In plugins
                plugin.OnLoad(Me)
            Next
            Return plugins
        End Function
    End Class

    Public Class UICompanyManager
        Public Sub ShowCompany(ByVal Company As Act.Framework.Companies.Company)
            Console.WriteLine("Show company: " & Company.Name)
        End Sub

        Public Sub ShowListView()
            Console.WriteLine("Show company list")
        End Sub
    End Class

    Public Class UIContactManager
        Public Sub ShowContact(ByVal Contact As Act.Framework.Contacts.Contact)
            Console.WriteLine("Show contact: " & Contact.FullName & " " & Contact.ID.ToString())
        End Sub

        Public Sub ShowListView()
            Console.WriteLine("Show contact list")
        End Sub
    End Class

    Module ActProgram
        Sub Main(ByVal args() As String)
            Dim app As New ActApplication
            Dim plugins As List(Of IPlugin) = app.LoadAddIns(args.Skip(3))
            app.LogOn(args(0), args(1), args(2))
            Application.Run(New Form With {.Text = "Act! " & IO.Path.GetFileName(args(0))})
            app.LogOff()
            plugins.ForEach(Sub(p) p.OnUnLoad())
        End Sub
    End Module
End Namespace
