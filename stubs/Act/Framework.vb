' Stand-in for ACT!'s SDK (Act.Framework, Act.Shared), which can't be had here. It keeps the
' database in a plain XML file: <user name= password=/>, <company id= name=>, <contact id= fullname=
' company=>, each record holding <field name="TBL_...">value</field>, and the <history> items stored
' on contacts. Only the members that the parts call are here.
Namespace Act.Shared
    ''' <summary>
    ''' The open database file; each change is written back to it at once.
    ''' </summary>
    Public Class ActDatabase
        Public ReadOnly File As String
        Public ReadOnly Xml As New XmlDocument

        Public Sub New(ByVal File As String)
            If Not IO.File.Exists(File) Then Throw New IO.FileNotFoundException("Database not found: " & File)
            Me.File = File
            Xml.Load(File)
        End Sub

        Public Function Records(ByVal kind As String) As List(Of XmlElement)
            Return Xml.DocumentElement.SelectNodes(kind).Cast(Of XmlElement)().ToList()
        End Function

        Public Sub Store(ByVal record As XmlElement)
            If record.ParentNode Is Nothing Then Xml.DocumentElement.AppendChild(record)
            Xml.Save(File)
        End Sub
    End Class
End Namespace

Namespace Act.Shared.Collections
    Public Class EntityList(Of T)
        Protected ReadOnly Items As List(Of T)

        Public Sub New(ByVal Items As IEnumerable(Of T))
            Me.Items = Items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Items(index)
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework
    Public Class ActFramework
        Private Db As Act.Shared.ActDatabase
        Private LoggedOn As Boolean

        ''' <summary>
        ''' Opens the database file without a user name, which only a database with no users allows.
        ''' </summary>
        Public Sub LogOn(ByVal File As String)
            Db = New Act.Shared.ActDatabase(File)
            LoggedOn = (Db.Records("user").Count = 0)
            If Not LoggedOn Then Throw New UnauthorizedAccessException("This database needs a user name and password")
        End Sub

        Public Sub LogOff()
            LoggedOn = False
            Db = Nothing
        End Sub

        Public Sub LogOn(ByVal File As String, ByVal UserName As String, ByVal Password As String)
            LoggedOn = False
            Db = New Act.Shared.ActDatabase(File)
            For Each user As XmlElement In Db.Records("user")
                If String.Equals(user.GetAttribute("name"), UserName, StringComparison.OrdinalIgnoreCase) And user.GetAttribute("password") = Password Then LoggedOn = True
            Next
            If Not LoggedOn Then Throw New UnauthorizedAccessException("Invalid user name or password")
        End Sub

        Private Function Database() As Act.Shared.ActDatabase
            If Not LoggedOn Then Throw New InvalidOperationException("Not logged on")
            Return Db
        End Function

        Public ReadOnly Property Companies As Companies.CompanyManager
            Get
                Return New Companies.CompanyManager(Database())
            End Get
        End Property

        Public ReadOnly Property Contacts As Contacts.ContactManager
            Get
                Return New Contacts.ContactManager(Database())
            End Get
        End Property

        Public ReadOnly Property Histories As Histories.HistoryManager
            Get
                Return New Histories.HistoryManager(Database())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A company or contact record and its TBL_... fields.
    ''' </summary>
    Public MustInherit Class Entity
        Protected ReadOnly Db As Act.Shared.ActDatabase
        Protected ReadOnly Record As XmlElement

        Protected Sub New(ByVal Db As Act.Shared.ActDatabase, ByVal Record As XmlElement)
            Me.Db = Db
            Me.Record = Record
        End Sub

        Public ReadOnly Property ID As Guid
            Get
                Return New Guid(Record.GetAttribute("id"))
            End Get
        End Property

        Public Property Fields(ByVal Name As String, ByVal RealName As Boolean) As Object
            Get
                Dim field As XmlElement = Record.SelectSingleNode("field[@name='" & Name & "']")
                Return If(field Is Nothing, "", field.InnerText)
            End Get
            Set(ByVal value As Object)
                Dim field As XmlElement = Record.SelectSingleNode("field[@name='" & Name & "']")
                If field Is Nothing Then
                    field = Record.AppendChild(Record.OwnerDocument.CreateElement("field"))
                    field.SetAttribute("name", Name)
                End If
                field.InnerText = CStr(value)
            End Set
        End Property

        Friend Shared Function ById(ByVal records As List(Of XmlElement), ByVal ids() As Guid) As IEnumerable(Of XmlElement)
            Return records.Where(Function(r) ids.Contains(New Guid(r.GetAttribute("id"))))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class CompanyManager
        Private ReadOnly Db As Act.Shared.ActDatabase

        Friend Sub New(ByVal Db As Act.Shared.ActDatabase)
            Me.Db = Db
        End Sub

        Public Function GetCompanies(ByVal Sort As Object, ByVal Filter As Object) As CompanyList
            Return New CompanyList(Db.Records("company").Select(Function(r) New Company(Db, r)))
        End Function

        Public Function GetCompaniesByID(ByVal Sort As Object, ByVal IDs() As Guid) As CompanyList
            Return New CompanyList(Entity.ById(Db.Records("company"), IDs).Select(Function(r) New Company(Db, r)))
        End Function
    End Class

    Public Class CompanyList
        Inherits Act.Shared.Collections.EntityList(Of Company)

        Friend Sub New(ByVal Items As IEnumerable(Of Company))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class Company
        Inherits Entity

        Friend Sub New(ByVal Db As Act.Shared.ActDatabase, ByVal Record As XmlElement)
            MyBase.New(Db, Record)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Record.GetAttribute("name")
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactManager
        Private ReadOnly Db As Act.Shared.ActDatabase

        Friend Sub New(ByVal Db As Act.Shared.ActDatabase)
            Me.Db = Db
        End Sub

        Public Function GetContacts(ByVal Sort As Object) As ContactList
            Return New ContactList(Db.Records("contact").Select(Function(r) New Contact(Db, r)))
        End Function

        Public Function GetContactsByID(ByVal Sort As Object, ByVal IDs() As Guid) As ContactList
            Return New ContactList(Entity.ById(Db.Records("contact"), IDs).Select(Function(r) New Contact(Db, r)))
        End Function

        ''' <summary>
        ''' A new contact with a new ID; Update stores it.
        ''' </summary>
        Public Function CreateContact() As Contact
            Dim record As XmlElement = Db.Xml.CreateElement("contact")
            record.SetAttribute("id", Guid.NewGuid().ToString())
            Return New Contact(Db, record)
        End Function
    End Class

    Public Class ContactList
        Inherits Act.Shared.Collections.EntityList(Of Contact)

        Friend Sub New(ByVal Items As IEnumerable(Of Contact))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class Contact
        Inherits Entity

        Friend Sub New(ByVal Db As Act.Shared.ActDatabase, ByVal Record As XmlElement)
            MyBase.New(Db, Record)
        End Sub

        Public Property FullName As String
            Get
                Return Record.GetAttribute("fullname")
            End Get
            Set(ByVal value As String)
                Record.SetAttribute("fullname", value)
            End Set
        End Property

        Public Property Company As String
            Get
                Return Record.GetAttribute("company")
            End Get
            Set(ByVal value As String)
                Record.SetAttribute("company", value)
            End Set
        End Property

        Public Sub Update()
            Db.Store(Record)
        End Sub

        Friend Sub Add(ByVal item As XmlElement)
            Record.AppendChild(item)
            Db.Store(Record)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class HistoryManager
        Private ReadOnly Db As Act.Shared.ActDatabase

        Friend Sub New(ByVal Db As Act.Shared.ActDatabase)
            Me.Db = Db
        End Sub

        Public Function GetHistoryType(ByVal Name As String) As HistoryType
            Return New HistoryType With {.Name = Name}
        End Function

        ''' <summary>
        ''' Builds a history item on the contact; Update stores it.
        ''' </summary>
        Public Function CreateHistory(ByVal Contact As Contacts.Contact, ByVal Group As Object, ByVal Type As HistoryType, ByVal IsPrivate As Boolean, ByVal StartTime As Date, ByVal EndTime As Date, ByVal Regarding As String, ByVal Details As String) As History
            Dim item As XmlElement = Db.Xml.CreateElement("history")
            item.SetAttribute("type", Type.Name)
            item.SetAttribute("start", StartTime.ToString("s"))
            item.SetAttribute("end", EndTime.ToString("s"))
            item.SetAttribute("regarding", Regarding)
            item.InnerText = Details
            Return New History(Contact, item)
        End Function
    End Class

    Public Class HistoryType
        Public Name As String
    End Class

    Public Class History
        Private ReadOnly Contact As Contacts.Contact
        Private ReadOnly Item As XmlElement

        Friend Sub New(ByVal Contact As Contacts.Contact, ByVal Item As XmlElement)
            Me.Contact = Contact
            Me.Item = Item
        End Sub

        Public Sub Update()
            Contact.Add(Item)
        End Sub
    End Class
End Namespace
