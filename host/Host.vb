' The example host. The call-handling host that loads these plug-ins can't be had, so this does its
' part and no more: it loads the plug-in assembly named on the command line, creates its Session,
' and for each line of standard input, such as "FindContact {Tel=5551234}" or
' "Initialize {Server=localhost}|{}", calls the method the line names with the arguments after the
' name (separated by "|") and prints what it returns. Initialize is handed a callback whose
' dial(Number) prints the number. Every call is made on the thread of a Windows Forms message loop,
' so the plug-ins' dialogs and windows work; the loop ends with the input.
Module Host
    Public Class Callback
        Public Sub dial(ByVal Number As String)
            Console.WriteLine("dial: " & Number)
        End Sub
    End Class

    Private Session As Object
    Private Pump As New Form

    Sub Main(ByVal args() As String)
        Dim plugin As Reflection.Assembly = Reflection.Assembly.LoadFrom(args(0))
        ' What the plug-in needs is looked for beside it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(sender, e) LoadBeside(plugin, e.Name)
        Session = Activator.CreateInstance(plugin.GetTypes().First(Function(t) t.Name = "Session"))
        Dim handle As IntPtr = Pump.Handle
        Dim reader As New Threading.Thread(AddressOf ReadCommands)
        reader.IsBackground = True
        reader.Start()
        Application.Run()
    End Sub

    Private Function LoadBeside(ByVal plugin As Reflection.Assembly, ByVal name As String) As Reflection.Assembly
        Dim file As String = IO.Path.Combine(IO.Path.GetDirectoryName(plugin.Location), New Reflection.AssemblyName(name).Name & ".dll")
        Return If(IO.File.Exists(file), Reflection.Assembly.LoadFrom(file), Nothing)
    End Function

    Private Sub ReadCommands()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            If line.Trim() <> "" Then Pump.Invoke(New Action(Of String)(AddressOf RunCommand), line.Trim())
            line = Console.ReadLine()
        Loop
        Pump.Invoke(New MethodInvoker(AddressOf Application.ExitThread))
    End Sub

    Private Sub RunCommand(ByVal line As String)
        Try
            Dim name As String = Split(line, " ")(0)
            Dim given() As String = Split(Mid(line, Len(name) + 2), "|")
            Dim method As Reflection.MethodInfo = Session.GetType().GetMethod(name, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            Dim params() As Reflection.ParameterInfo = method.GetParameters()
            Dim values(params.Length - 1) As Object
            For i As Integer = 0 To params.Length - 1
                If params(i).Name = "objCallback" Then
                    values(i) = New Callback
                Else
                    values(i) = If(i < given.Length, given(i), "")
                End If
            Next
            Console.WriteLine(method.Name & ": " & CStr(method.Invoke(Session, values)))
        Catch ex As Exception
            Console.WriteLine("error: " & If(ex.InnerException, ex).ToString())
        End Try
    End Sub
End Module
