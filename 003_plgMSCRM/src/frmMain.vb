Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' This is the listening socket; Form_Load closes this instance and replaces it with a new one.
    ''' </summary>
    Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
    ''' <summary>
    ''' 10035 is the Winsock code returned when a call on a non-blocking socket has nothing to do
    ''' yet.
    ''' </summary>
    Const WSAEWOULDBLOCK As Integer = 10035
    ''' <summary>
    ''' Connection state: 0 means waiting to accept a client, and 1 means a client is connected and
    ''' its request is awaited.
    ''' </summary>
    Dim xStatus As Integer
    ''' <summary>
    ''' This is the current client socket; it is Nothing whenever no client is connected.
    ''' </summary>
    Dim conn As System.Net.Sockets.Socket

    ''' <summary>
    ''' The timer drives a polling state machine on the UI thread. Each tick tries one accept or one
    ''' receive, and neither call can block.
    ''' </summary>
    Private Sub tmrCheck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheck.Tick
        Try

            If xStatus = 0 Then
                If conn Is Nothing Then
                    ' On the non-blocking listener, Accept throws WSAEWOULDBLOCK when no client is
                    ' pending. The exception is swallowed below, so the tick simply does nothing.
                    conn = sock.Accept
                    lstStatus.Items.Add("Pending connection request received...")
                    ' The client socket is made non-blocking so that Receive on later ticks throws
                    ' WSAEWOULDBLOCK instead of freezing the form.
                    conn.Blocking = False
                    xStatus = 1
                    lstStatus.Items.Add("Accepted connection from " & conn.RemoteEndPoint.Serialize.ToString)
                    lstStatus.SelectedIndex = lstStatus.Items.Count - 1
                End If
            ElseIf xStatus = 1 Then
                ' The array has 2049 elements, but Receive takes at most 2048 bytes, so only the
                ' first 2048 bytes of a request are read.
                Dim xData(2048) As Byte
                Dim intRC As Integer = conn.Receive(xData, 2048, System.Net.Sockets.SocketFlags.None)

                lstStatus.Items.Add("Receiving data...")

                ' A result of 0 bytes means the peer has closed its side, so the Else branch
                ' resets to state 0.
                If conn.Connected = True And intRC > 0 Then
                    Dim xLine As String = ""
                    Dim intCount As Integer
                    ' Each byte becomes the character with the same code (0-255); the bytes are
                    ' not decoded as UTF-8.
                    For intCount = 0 To intRC - 1
                        xLine = xLine & ChrW(xData(intCount))
                    Next
                    lstStatus.Items.Add(xLine)

                    Dim xParams As String
                    ' For "GET /lead.x?{a=1} HTTP/1.1", the text is cut after the first "}" and
                    ' then taken from the first "{", giving "{a=1}". With no "}" the whole line is
                    ' kept, and with no "{" the result is empty.
                    xParams = Mid(xLine, 1, InStr(xLine & "}", "}")) 'extract command string from URL (this is the last line in the request)
                    xParams = Mid(xParams, InStr(xParams & "{", "{"))

                    Dim xCmd As String
                    ' In the same example, the text before the first "." is "GET /lead", and the
                    ' part after the first "/" is "lead". If there is no "/", the result is empty.
                    xCmd = Mid(xLine, 1, InStr(xLine & ".", ".") - 1) 'extract the recordtype
                    xCmd = Mid(xCmd, InStr(xCmd & "/", "/") + 1)

                    Dim xURL As String
                    xURL = DoSmartCmd(xCmd, xParams)
                    If Not xURL Is Nothing Then
                        ' CR and LF are stripped because either one would end the Location header
                        ' early. A Nothing result yields an empty Location.
                        xURL = xURL.Replace(vbCr, "").Replace(vbLf, "")
                    End If
                    lstStatus.SelectedIndex = lstStatus.Items.Count - 1

                    ' A 303 response makes the browser follow the Location URL with a GET request.
                    xLine = "HTTP/1.1 303 See Other" & vbCrLf & _
                        "Server: OakCRMDialPlugin/1.0" & vbCrLf & _
                        "Location: " & xURL & vbCrLf & _
                        "Date: " & Now.ToLongDateString & vbCrLf & vbCrLf

                    xData = System.Text.Encoding.UTF8.GetBytes(xLine)
                    intCount = xData.Length
                    ' Send runs in blocking mode so the whole response is written and no
                    ' WSAEWOULDBLOCK is raised on a full buffer. The socket then returns to
                    ' non-blocking mode.
                    conn.Blocking = True
                    conn.Send(xData, intCount, System.Net.Sockets.SocketFlags.None)
                    conn.Blocking = False

                    ' Only one request is served per connection, after which the state returns to
                    ' accepting.
                    conn.Close()
                    conn = Nothing
                    xStatus = 0
                    lstStatus.Items.Add("Automatically closed connection after request was received. Waiting for another connection...")
                    lstStatus.SelectedIndex = lstStatus.Items.Count - 1
                Else
                    conn.Close()
                    xStatus = 0
                    lstStatus.Items.Add("Connection closed. Waiting for another connection...")
                    conn = Nothing
                    lstStatus.SelectedIndex = lstStatus.Items.Count - 1
                End If
            End If
        Catch sx As System.Net.Sockets.SocketException
            ' WSAEWOULDBLOCK is the normal "nothing yet" outcome on most idle ticks, so only other
            ' socket errors are logged.
            If sx.ErrorCode <> WSAEWOULDBLOCK Then
                lstStatus.Items.Add("ERROR: " & sx.ToString)
                lstStatus.SelectedIndex = lstStatus.Items.Count - 1
            End If
        Catch ex As Exception
            ' Any other error is logged and the connection closed, so the client is not left waiting.
            DealError(ex.Message & " @ plgMSCRM.tmrCheck_Tick")
            Button2_Click(Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' This closes the current client, if there is one, and calls Listen again on the listener with
    ''' a backlog of 1.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error GoTo ErrorHandler
        GoTo Done

ErrorHandler:
        DealError(Err.Description & " @ plgMSCRM.Button2_Click")
        Resume Next
Done:
        If conn Is Nothing = False Then
            xStatus = 0
            conn.Close()
            conn = Nothing
            lstStatus.Items.Add("Connection closed. Waiting for another connection...")
            sock.Listen(1)
            lstStatus.SelectedIndex = lstStatus.Items.Count - 1
        Else
            lstStatus.Items.Add("Connection cannot be closed as no connection is open.")
            lstStatus.SelectedIndex = lstStatus.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' The listener is bound to the loopback address on port 81, so only local clients can connect.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim xErr As String
        ' xErr keeps the last error description. If it is still empty at the check below, nothing
        ' failed, and only then does listening and polling start.
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        xErr = Err.Description
        DealError(xErr & " @ plgMSCRM.Form_Load")
        Resume Next
Done:

        sock.Blocking = False
        Dim listenPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 81)
        ' The socket created when the field was initialised is closed here and replaced with a new
        ' one before binding.
        sock.Close()

        sock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        lstStatus.Items.Add("Binding to port 81...")
        sock.Bind(listenPoint)

        If Len(xErr) = 0 Then
            sock.Listen(1)
            lstStatus.Items.Add("Now listening on port 81.")
            sock.Blocking = False

            ' Enabling the timer starts the accept and receive polling in tmrCheck_Tick.
            tmrCheck.Enabled = True
        End If

        lstStatus.SelectedIndex = lstStatus.Items.Count - 1
    End Sub
End Class
