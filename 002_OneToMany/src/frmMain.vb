' Runs a form that acts either as a master, which broadcasts the state of eight output checkboxes
' over UDP, or as a slave, which listens for such broadcasts and applies them to the card's eight
' digital outputs. A background thread waits for one datagram, closes its socket and hands the
' text to the UI thread, which decrypts and checks it and then starts a new listener. Sending
' encrypts "SEND <computer name> <eight 0/1 digits>" with the key in inpKey, so every program must
' share that key and port. The form's input checks gate sending and enable or disable auto-send.
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Sockets
Public Class frmMain
    Public receivingUdpClient As System.Net.Sockets.UdpClient
    ''' <summary>
    ''' Receive overwrites this with the sender's address and port on each datagram.
    ''' </summary>
    Public RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
    Public ThreadReceive As Thread


    ''' <summary>
    ''' One client is kept for all sends; sendMessage connects it again each time, so a changed
    ''' address or port applies to the next send.
    ''' </summary>
    Private udpClient As New UdpClient
    Private Delegate Sub processMessageDelegate(ByVal txt As String)

    ''' <summary>
    ''' Binds a fresh listener on the port in inpPort for one datagram; receivemessages has the UI
    ''' thread call this again after each message, so the port is read anew each time.
    ''' </summary>
    Private Sub runReceiver()
        Try
            receivingUdpClient = New System.Net.Sockets.UdpClient(getPort)
        Catch ex As Exception
            MsgBox("Server cannot start: " & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        ' The thread blocks in Receive and is marked background so that it does not keep the
        ' process alive when the form closes.
        ThreadReceive = New Thread(AddressOf receivemessages)
        ThreadReceive.IsBackground = True
        ThreadReceive.Start()
    End Sub

    Private Sub restartReceiver()
        ' Aborting the thread before closing its socket ends the blocked Receive without an
        ' exception on that thread, which would end the program.
        ThreadReceive.Abort()
        receivingUdpClient.Close()
        runReceiver()
    End Sub

    Private Sub receivemessages()
        Dim data As Byte()
        ' Blocks until a datagram arrives on the port bound by runReceiver.
        data = receivingUdpClient.Receive(RemoteIpEndPoint)
        Dim text = Encoding.ASCII.GetString(data)
        ' The socket is closed before runReceiver binds the same port again, since the port cannot
        ' be bound twice.
        receivingUdpClient.Close()
        ' Invoke runs on the UI thread and waits, so the message is applied and logged before the
        ' listener is rebound.
        Me.Invoke(New processMessageDelegate(AddressOf receivedMessage), text)
        Me.Invoke(New MethodInvoker(AddressOf runReceiver))
    End Sub

    Private Sub receivedMessage(ByVal txt As String)
        Dim enc As New Encrypter(inpKey.Text)
        txt = enc.deCrypt(txt)
        ' A valid message has exactly three space-separated parts (UBound 2), so a computer name
        ' that contains a space makes the message invalid.
        Dim items() As String = txt.Split(" ")
        If (UBound(items) = 2) Then
            If items(0) = "SEND" Then
                Dim compliant As Regex = New Regex("^[0-1]{8}$")
                ' Only exactly eight 0 or 1 characters pass; for example "SEND PC1 10000001" logs
                ' and applies 10000001.
                If compliant.IsMatch(items(2)) Then
                    addLog("received from " & items(1) & ":" & items(2))
                    decodeAndSendToK8055(items(2))
                Else
                    addLog("Received invalid data")
                End If
            Else
                addLog("Received invalid data")
            End If
        Else
            addLog("Received invalid data")
        End If

    End Sub

    Private Sub decodeAndSendToK8055(ByVal channels As String)
        ' Character index 0 to 7 maps to channel 1 to 8: "10000001" sets channels 1 and 8 and
        ' clears 2 to 7.
        For index = 0 To 7
            doChannel(index + 1, channels(index))
        Next
    End Sub

    Private Sub doChannel(ByVal channel As Integer, ByVal state As String)
        ' Any other character leaves the channel unchanged, but receivedMessage only lets 0 and 1
        ' through.
        Select Case state
            Case "1"
                card.setDigitalOutput(channel)
            Case "0"
                card.clearDigitalOutput(channel)
        End Select
    End Sub

    Private Function getPort() As Integer
        Dim port As Integer
        ' When the text does not parse, the form's default port 1000 is used.
        If Integer.TryParse(inpPort.Text, port) Then
            Return port
        Else
            Return 1000
        End If
    End Function

    Private Sub sendMessage()
        Try
            ' We have to connect the socket first. This does not establish a virtual circuit but
            ' we can now send here without the need to specify a remote host and port
            udpClient.EnableBroadcast = True
            udpClient.Connect(inpBroadCastAddress.Text, getPort)

            Dim enc As New Encrypter(inpKey.Text)

            ' Send 
            Dim senddata As Byte() = Encoding.ASCII.GetBytes(enc.enCrypt("SEND " & My.Computer.Name & " " & cChannelsToString()))
            udpClient.Send(senddata, senddata.Length)
            Debug.Print("sent data")

        Catch ex As Exception
            ' Any failure in connecting, encrypting or sending ends up here with the same message.
            MsgBox("error")
        End Try
    End Sub

    Private Function cChannelsToString() As String
        Dim settings As String = ""
        ' The order of the array built in Form1_Load (OUT1 to OUT8) decides the digit positions,
        ' so OUT1 becomes the first digit and channel 1 on the receiver.
        For Each c In checkboxes
            settings &= IIf(c.Checked, "1", "0")
        Next
        Return settings
    End Function


    Private checkboxes() As CheckBox

    Private Enum userMode
        SLAVE = 0
        MASTER = 1
    End Enum

    Private Sub setUserMode(ByVal mode As userMode)
        cmdSendToSlaves.Enabled = mode = userMode.MASTER

        For Each c In checkboxes
            ' Changing Checked raises CheckStateChanged, so CheckedChanged runs for each box whose
            ' state changes; it sends only when master mode and auto-send are both checked.
            c.Checked = False
            c.Enabled = mode = userMode.MASTER
        Next

    End Sub

    Private Sub chkIamMaster_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIamMaster.CheckedChanged
        If chkIamMaster.Checked Then
            setUserMode(userMode.MASTER)
            addLog("Mastermode enabled")
            chkAutoSend.Enabled = True
        Else
            setUserMode(userMode.SLAVE)
            ' Only the local checkboxes are cleared here; nothing is sent, because chkIamMaster is
            ' already unchecked when the boxes change.
            addLog("Mastermode disabled. Setting 00000000")
            chkAutoSend.Enabled = False
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Both arrays must exist before the handlers are attached and before setUserMode walks the
        ' checkboxes.
        checkboxes = New CheckBox() {OUT1, OUT2, OUT3, OUT4, OUT5, OUT6, OUT7, OUT8}
        inputs = New TextBox() {inpBroadCastAddress, inpPort, inpKey}
        card.connect(True, True)

        If card.isConnected Then
            addLog("card is connected")
        End If
        For Each c In checkboxes
            AddHandler c.CheckStateChanged, AddressOf CheckedChanged
        Next

        For Each c In inputs
            AddHandler c.TextChanged, AddressOf textBoxChanged
        Next

        setUserMode(userMode.SLAVE)
        chkAutoSend.Enabled = False

        ' Listening starts last, once the form is set up in slave mode, because incoming messages
        ' are applied through this form.
        runReceiver()
    End Sub

    Private Sub addLog(ByVal newLine As String)
        lstLog.Items.Add(Now & "   " & newLine)
        ' Selecting the newest item scrolls the list so the latest entry stays in view.
        lstLog.SelectedIndex = lstLog.Items.Count - 1
    End Sub

    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If chkAutoSend.Checked And chkIamMaster.Checked Then
            ' Reuses the button's handler so that an automatic send goes through the same field
            ' checks as a manual one.
            cmdSendToSlaves_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub cmdSendToSlaves_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSendToSlaves.Click
        If fieldsAreValid() Then
            addLog("broadcasting ..." & cChannelsToString())
            sendMessage()
        Else
            MsgBox("One or more input fields contain an error. Correct this first!", MsgBoxStyle.Exclamation, "Data Error")
        End If
    End Sub

    Private Function fieldsAreValid() As Boolean
        Dim ok As Boolean = True
        Dim port As Integer

        ' Check broadcast address
        Dim compliant As New Regex("\b(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b")
        If (Not compliant.IsMatch(inpBroadCastAddress.Text)) Then
            ErrorProvider1.SetError(inpBroadCastAddress, "The broadcast is not valid. Select a valid one. For Example: 255.255.255.0")
            ok = False
        Else
            ErrorProvider1.SetError(inpBroadCastAddress, "")
        End If

        ' Check port
        If (Integer.TryParse(inpPort.Text, port)) Then
            ' TryParse alone accepts 0 and negative numbers, so the range is checked separately.
            If (port > 0 And port <= 65535) Then
                ErrorProvider1.SetError(inpPort, "")
            Else
                ErrorProvider1.SetError(inpPort, "Select an UDP port between 1 and 65535. Server and client must share the same ports.")
                ok = False
            End If
        Else
            ErrorProvider1.SetError(inpPort, "Select an UDP port between 1 and 65535. Server and client must share the same ports.")
            ok = False
        End If

        ' Check the secret key
        compliant = New Regex("^[a-zA-Z0-9]{8}$")
        If (Not compliant.IsMatch(inpKey.Text)) Then
            ErrorProvider1.SetError(inpKey,
                            "Type a password to encrypt your communications. Password size " &
                            vbCrLf &
                            "must be 8 characters exactly, containing letters and numbers " &
                            vbCrLf &
                            "only. You need set the same password on all programs.")
            ok = False
        Else
            ErrorProvider1.SetError(inpKey, "")
        End If

        ' Invalid fields switch auto-send off, so checkbox changes stop broadcasting; auto-send is
        ' only enabled again when the fields are valid and master mode is on.
        If (Not ok) Then
            chkAutoSend.Checked = False
            chkAutoSend.Enabled = False
        Else
            If chkIamMaster.Checked Then
                chkAutoSend.Enabled = True
            End If
        End If

        Return ok
    End Function

    Private inputs() As TextBox

    Private Sub textBoxChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Runs on every keystroke in the three inputs, keeping the error marks and the auto-send
        ' state current.
        Call fieldsAreValid()
    End Sub

    Private card As New K8055

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Rebinds the listener, which picks up a changed port without restarting the program.
        restartReceiver()
    End Sub

End Class
