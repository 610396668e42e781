' Sends and receives the on/off states of eight output channels over UDP between copies of this
' program. At load the program picks its mode from the card: with a card it starts as a receiving
' slave, and without one it starts as a master that sends. A master builds the text "SEND
' <computer name> <bits>" from the checkboxes, encrypts it with the key and broadcasts it as
' ASCII. A background thread blocks on the receiving socket and hands each datagram to the UI
' thread, where it is decrypted, checked and written to the card. The receiver state is shared by
' runReceiver, stopReceiver and that thread: the _receiverEnabled flag and receivingUdpClient.
' Settings text boxes are checked on every edit and saved to the registry only when valid.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class frmMain
    ''' <summary>
    ''' One sending socket is reused for every broadcast, and each send connects it again to the
    ''' current address and port.
    ''' </summary>
    Dim udpClient As New UdpClient
    Dim receivingUdpClient As UdpClient
    ''' <summary>
    ''' Accepts any sender; Receive overwrites it with the sender's endpoint on each datagram.
    ''' </summary>
    Dim RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
    Dim ThreadReceive As Thread
    ''' <summary>
    ''' Guards runReceiver against binding a second socket while one is already listening.
    ''' </summary>
    Dim _receiverEnabled As Boolean

    Dim checkboxes As CheckBox()
    Dim inputs As TextBox()
    Dim card As New K8055

    Dim BASE_REGISTRY_KEY As String = "HKEY_CURRENT_USER\Software\Milabex\K8055 BroadCaster"

    Private Sub Form1_Load(ByVal sender As System.Object, _
           ByVal e As System.EventArgs) Handles MyBase.Load
        ' Array order fixes the bit order of messages: OUT1 is the first character, OUT8 the last.
        checkboxes = New CheckBox() {OUT1, OUT2, OUT3, OUT4, OUT5, OUT6, OUT7, OUT8}
        ' Each control's Name doubles as its registry value name.
        inputs = New TextBox() {Me.inpBroadCastAddress, Me.inpPort, Me.inpKey}

        card.connect(True, True) 'enable scanning for card at startup and F2 events

        If card.isConnected Then
            addLog("card is connected: Client Mode")
            status.Text = "K8055 Detected. The program starts in client mode"
            chkIamMaster.Checked = False
        Else
            addLog("card is not connected: Master Mode")
            status.Text = "No K8055 Detected. The program starts in master mode"
            chkIamMaster.Checked = True
        End If

        ' Saved settings are restored before the TextChanged handlers below are attached, so
        ' restoring does not re-save them, and before runReceiver, so the saved port is the one
        ' bound.
        readFromRegistry()
        For Each checkbox In checkboxes
            AddHandler checkbox.CheckStateChanged, AddressOf CheckedChanged
        Next
        For Each _input In inputs
            AddHandler _input.TextChanged, AddressOf textBoxChanged
        Next
        If Not chkIamMaster.Checked Then
            setUserMode(userMode.SLAVE)
            chkAutoSend.Enabled = False
            chkMasterSupportsReceive.Enabled = False
            runReceiver()
        End If
    End Sub

    Private Sub chkIamMaster_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIamMaster.CheckedChanged
        If chkIamMaster.Checked Then
            setUserMode(userMode.MASTER)
            addLog("Mastermode enabled")
            chkAutoSend.Enabled = True
            chkMasterSupportsReceive.Enabled = True
            If chkMasterSupportsReceive.Checked Then
                runReceiver()
            Else
                stopReceiver()
            End If

        Else
            setUserMode(userMode.SLAVE)
            addLog("Mastermode disabled. Setting 00000000")
            chkAutoSend.Enabled = False
            chkMasterSupportsReceive.Enabled = False
            ' A slave always listens, whatever the receive checkbox says.
            runReceiver()
        End If
    End Sub

    Private Sub chkMasterSupportsReceive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMasterSupportsReceive.CheckedChanged
        If chkIamMaster.Checked Then
            If chkMasterSupportsReceive.Checked Then
                runReceiver()
            Else
                stopReceiver()
            End If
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


    Enum userMode
        SLAVE = 0
        MASTER = 1
    End Enum

    ''' <summary>
    ''' Clearing the checkboxes can fire CheckedChanged, so in master mode with auto-send on,
    ''' switching modes broadcasts all zeros.
    ''' </summary>
    Private Sub setUserMode(ByVal mode As userMode)
        Me.cmdSendToSlaves.Enabled = (mode = userMode.MASTER)
        For Each checkbox As CheckBox In checkboxes
            checkbox.Checked = False
            checkbox.Enabled = (mode = userMode.MASTER)
        Next
    End Sub

    Private Sub addLog(ByVal newLine As String)
        ' Selecting the newest entry keeps the list scrolled to it.
        Me.lstLog.Items.Add(Format(Now, "dd/MM HH:mm") & "   " & newLine)
        Me.lstLog.SelectedIndex = Me.lstLog.Items.Count - 1
    End Sub

    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' With auto-send on, each single checkbox toggle broadcasts the full eight-channel state,
        ' after the same validation as the button.
        If chkAutoSend.Checked And chkIamMaster.Checked Then
            cmdSendToSlaves_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub stopReceiver()
        addLog("UDP Receiver Stopped")
        Try
            ' The flag is cleared first so a later runReceiver can bind again; closing the socket
            ' makes the blocked Receive throw, which ends the thread's loop.
            _receiverEnabled = False
            receivingUdpClient.Close()
            ThreadReceive.Abort()
        Catch ex As Exception
            Debug.Print("Error: " & ex.StackTrace)
        End Try
    End Sub

    Private Sub runReceiver()
        addLog("UDP Receiver Enabled")
        ' A second call while already listening only writes the log line.
        If Not _receiverEnabled Then
            Try
                _receiverEnabled = True
                Try
                    ' Binding fails if the port is in use; the flag is reset so a later call can
                    ' try again.
                    receivingUdpClient = New UdpClient(getPort)
                Catch ex As Exception
                    MsgBox("Server cannot start: " & ex.Message, MsgBoxStyle.Critical)
                    _receiverEnabled = False
                    Exit Sub
                End Try
                ThreadReceive = New Thread(AddressOf receiveMessages)
                ' A background thread does not keep the process alive after the form closes.
                ThreadReceive.IsBackground = True
                ThreadReceive.Start()
            Catch ex As Exception
                Debug.Print("Error: " & ex.StackTrace)
            End Try
        End If
    End Sub

    Private Sub receiveMessages()
        Dim data As [Byte]()
        Dim strData As String
        Try
            While True
                data = receivingUdpClient.Receive(RemoteIpEndPoint)
                strData = System.Text.Encoding.ASCII.GetString(data)
                ' Invoke runs receivedMessage on the UI thread because it touches controls; the
                ' worker waits until it returns.
                Invoke(New processMessageDelegate(AddressOf receivedMessage), strData)
            End While
        Catch ex As Exception
            Debug.Print("Error: " & ex.StackTrace)
        End Try
    End Sub
    Private Delegate Sub processMessageDelegate(ByVal txt As String)
    Private Sub receivedMessage(ByVal txt As String)
        ' The key is read from the text box when each message arrives, so it must match the
        ' sender's key at that moment.
        Dim crypter As New Encrypter(inpKey.Text)
        Try
            txt = crypter.deCrypt(txt)
        Catch ex As Exception
            ' A failed decrypt leaves an empty string, whose split gives one part, so it falls
            ' into the invalid-data branch.
            txt = ""
        Finally
            Dim parts = txt.Split(" ")
            ' UBound 2 means exactly three space-separated parts; "SEND PC1 10100000" gives parts
            ' "SEND", "PC1" and "10100000".
            If UBound(parts) = 2 Then
                If parts(0) = "SEND" Then
                    ' Accepts exactly eight characters, each 0 or 1.
                    Dim reg As New System.Text.RegularExpressions.Regex("^[0-1]{8}$")
                    If reg.IsMatch(parts(2)) Then
                        addLog("received from " & parts(1) & ":" & parts(2))
                        decodeAndSendToK8055(parts(2))
                    Else
                        addLog("Received invalid data (check password)")
                    End If
                Else
                    addLog("Received invalid data (check password)")
                End If
            Else
                addLog("Received invalid data (check password)")
            End If
        End Try
    End Sub

    Private Sub decodeAndSendToK8055(ByVal channels As String)
        ' Character c drives output c+1: "10000001" sets outputs 1 and 8 and clears 2 through 7.
        For c As Integer = 0 To 7
            Dim value As String = channels.Chars(c)
            Select Case value
                Case "1" : card.setDigitalOutput(c + 1)
                Case "0" : card.clearDigitalOutput(c + 1)
            End Select
        Next
    End Sub

    Private Function getPort() As Integer
        Dim port As Integer
        ' If the text is not an integer, the form's default port 1000 is used.
        If Integer.TryParse(inpPort.Text, port) Then
            getPort = port
        Else
            getPort = 1000
        End If
    End Function
    ''' <summary>
    ''' Example: OUT1 and OUT3 checked gives "10100000".
    ''' </summary>
    Private Function cChannelsToString() As String
        Dim strList As String = ""
        For Each checkbox As CheckBox In checkboxes
            strList = strList + IIf(checkbox.Checked, "1", "0")
        Next
        Return strList
    End Function

    Private Sub sendMessage()
        Try
            udpClient.EnableBroadcast = True
            ' Connect fixes the default target, so Send needs no endpoint; EnableBroadcast permits
            ' sending to a broadcast address.
            udpClient.Connect(Me.inpBroadCastAddress.Text, getPort)
            Dim encrypter As New Encrypter(inpKey.Text)
            ' The "SEND name bits" layout must match the parsing in receivedMessage.
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(encrypter.enCrypt("SEND " & My.Computer.Name & " " & cChannelsToString()))
            udpClient.Send(bytes, bytes.Length)
        Catch ex As Exception
            MsgBox("error")
        End Try
    End Sub


    Private Function fieldsAreValid() As Boolean
        Dim Fieldsareok As Boolean = True

        'reset all errors
        Dim RE As New System.Text.RegularExpressions.Regex("^\b(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b$")

        If Not RE.IsMatch(Me.inpBroadCastAddress.Text) Then
            ErrorProvider1.SetError(Me.inpBroadCastAddress, "The broadcast is not valid. Select a valid one. For Example: 255.255.255.0")
            Fieldsareok = False
        Else
            ErrorProvider1.SetError(Me.inpBroadCastAddress, "")
        End If

        Dim port As Integer
        If Integer.TryParse(Me.inpPort.Text, port) Then
            ' Valid UDP ports are 1 to 65535; zero and negatives fail.
            If port > 0 And port <= 65535 Then
                ErrorProvider1.SetError(Me.inpPort, "")
            Else
                ErrorProvider1.SetError(Me.inpPort, "Select an UDP port between 1 and 65535. Server and client must share the same ports.")
                Fieldsareok = False
            End If
        Else
            ErrorProvider1.SetError(Me.inpPort, "Select an UDP port between 1 and 65535. Server and client must share the same ports.")
            Fieldsareok = False
        End If

        ' The key must be exactly eight letters or digits.
        RE = New System.Text.RegularExpressions.Regex("^[a-zA-Z0-9]{8}$")
        If Not RE.IsMatch(Me.inpKey.Text) Then
            ErrorProvider1.SetError(Me.inpKey, _
             "Type a password to encrypt your communications. Password size " & vbNewLine & _
             "must be 8 characters exactly, containing letters and numbers " & vbNewLine & _
             "only. You need set the same password on all programs.")
            Fieldsareok = False
        Else
            ErrorProvider1.SetError(Me.inpKey, "")
        End If

        ' Invalid settings turn auto-send off and lock it, so checkbox toggles cannot broadcast
        ' them. It is unlocked again only in master mode.
        If Not Fieldsareok Then
            Me.chkAutoSend.Checked = False
            Me.chkAutoSend.Enabled = False
        ElseIf Me.chkIamMaster.Checked Then
            Me.chkAutoSend.Enabled = True
        End If
        Return Fieldsareok
    End Function

    Private Sub textBoxChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Only a complete valid set of fields is saved, so the registry never gets a partly
        ' invalid one.
        If fieldsAreValid() Then
            saveSettingsToRegistry()
        End If
    End Sub

    Private Sub inpPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles inpPort.TextChanged
        ' Restoring the port during Load fires this before the form is shown; exiting here leaves
        ' starting the receiver to Form1_Load.
        If Not Visible Then
            Exit Sub
        End If
        If fieldsAreValid() Then
            ' The receiver is rebound to the new port only where one should run: always for a
            ' slave, and for a master only with receiving checked.
            If Not chkIamMaster.Checked Or chkMasterSupportsReceive.Checked Then
                stopReceiver()
                runReceiver()
            End If
        End If
    End Sub

    Private Sub saveSettingsToRegistry()
        For Each _input In inputs
            My.Computer.Registry.SetValue(BASE_REGISTRY_KEY, _input.Name, _input.Text)
        Next
    End Sub

    Private Sub readFromRegistry()
        For Each _input In inputs
            ' Without a saved value (first start) the text box keeps the form's default.
            _input.Text = If(My.Computer.Registry.GetValue(BASE_REGISTRY_KEY, _input.Name, Nothing), _input.Text)
        Next
    End Sub
End Class
