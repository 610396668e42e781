''' <summary>001_K8055BroadCaster: the jobs of its window (shared/jobs.md 1 to 8).</summary>
Public Class BroadCasterTests

    ''' <summary>
    ''' Each test binds its own port, so a receiver left over from another test cannot take the
    ''' datagrams. Start001(True, …) makes a card at address 0 present, so the window starts in
    ''' client mode and binds its receiver. Start001(False, …) finds no card, so it starts in master
    ''' mode with no receiver.
    ''' </summary>
    <Fact>
    Public Sub StartWithCardIsClientModeAndWithoutIsUsableMasterMode()
        Dim client = Start001(True, 47101)
        Try
            Assert.True(Logged(client.lstLog, "card is connected: Client Mode"))
            Assert.Equal("K8055 Detected. The program starts in client mode", client.status.Text)
            Assert.False(client.chkIamMaster.Checked)
            Assert.False(client.OUT1.Enabled)
            ' A client listens on the port from its settings as soon as it starts.
            Assert.True(PortInUse(47101))
        Finally
            Close(client)
        End Try
        Dim master = Start001(False, 47102)
        Try
            Assert.True(Logged(master.lstLog, "card is not connected: Master Mode"))
            Assert.StartsWith("No K8055 Detected.", master.status.Text)
            Assert.True(master.chkIamMaster.Checked)
            Assert.True(master.OUT1.Enabled And master.OUT8.Enabled And master.cmdSendToSlaves.Enabled)
            Assert.True(master.chkAutoSend.Enabled And master.chkMasterSupportsReceive.Enabled)
            ' A master sends but does not receive unless chkMasterSupportsReceive is checked, so
            ' nothing is bound to the port.
            Assert.False(PortInUse(47102))
        Finally
            Close(master)
        End Try
    End Sub

    <Fact>
    Public Sub SendToSlavesBroadcastsTheOutputsEncrypted()
        Dim master = Start001(False, 47111)
        Using listener = Listen(47111)
            Try
                Click(master.OUT1)
                Click(master.OUT3)
                master.cmdSendToSlaves.PerformClick()
                ' The bit string gives OUT1 first and OUT8 last, so OUT1 and OUT3 give 10100000.
                Assert.True(Logged(master.lstLog, "broadcasting ...10100000"))
                Assert.Equal("SEND " & Environment.MachineName & " 10100000", ReceiveText(listener, "Secret12"))
                ' No second datagram is waiting, so one click sends exactly one message.
                Assert.Equal(0, listener.Available)
            Finally
                Close(master)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AutoSendSendsEveryOutputChange()
        Dim master = Start001(False, 47121)
        Using listener = Listen(47121)
            Try
                Click(master.chkAutoSend)
                Click(master.OUT2)
                ' With auto-send checked, the change of OUT2 alone sends 01000000, with no click
                ' on cmdSendToSlaves.
                Assert.Equal("SEND " & Environment.MachineName & " 01000000", ReceiveText(listener, "Secret12"))
            Finally
                Close(master)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReceivedMessagesDriveTheCardAndInvalidOnesAreRejected()
        Dim client = Start001(True, 47131)
        Dim sender = Start002(False, 47132)
        Try
            ' 002 as master sends to 001's port through its own send path.
            Click(sender.chkIamMaster)
            sender.inpPort.Text = "47131"
            Click(sender.OUT1)
            Click(sender.OUT3)
            Click(sender.OUT8)
            sender.cmdSendToSlaves.PerformClick()
            Assert.True(Logged(client.lstLog, "received from " & Environment.MachineName & ":10100001"))
            Dim card = CardOf(client)
            ' OUT1, OUT3 and OUT8 arrive as 10100001. The card's five digital inputs follow
            ' outputs 1 to 5, so they read 1 + 4 = 5, and output 8 is checked on its own.
            Assert.Equal(5, card.getAllDigitalInput())
            Assert.True(card.getDigitalOutput(8))

            sender.inpKey.Text = "Other123"
            ' OUT1 is now off. If this message were accepted, the inputs would change from 5 to 4,
            ' so an unchanged 5 shows that it was rejected.
            Click(sender.OUT1)
            sender.cmdSendToSlaves.PerformClick()
            ' The right key, but only four bits. This is rejected like the wrong key, so the log
            ' ends with two invalid lines.
            SendText(47131, "Secret12", "SEND PC1 1010")
            Assert.True(WaitFor(Function() client.lstLog.Items.Cast(Of String)().Count(Function(l) l.EndsWith("Received invalid data (check password)")) = 2))
            Assert.Equal(5, card.getAllDigitalInput())
        Finally
            Close(client, sender)
        End Try
    End Sub

    <Fact>
    Public Sub MasterModeAndMasterReceiveSwitchTheControlsAndTheReceiver()
        Dim form = Start001(False, 47141)
        Try
            ' In master mode this checkbox alone binds and frees the receiver.
            Click(form.chkMasterSupportsReceive)
            Assert.True(PortInUse(47141))
            Click(form.chkMasterSupportsReceive)
            Assert.False(PortInUse(47141))

            Click(form.OUT1)
            Click(form.chkIamMaster)
            Assert.True(Logged(form.lstLog, "Mastermode disabled. Setting 00000000"))
            ' Leaving master mode clears every output and disables the master controls. The window
            ' then acts as a client and binds its receiver.
            Assert.False(form.OUT1.Checked Or form.OUT1.Enabled)
            Assert.False(form.cmdSendToSlaves.Enabled Or form.chkAutoSend.Enabled Or form.chkMasterSupportsReceive.Enabled)
            Assert.True(PortInUse(47141))
        Finally
            Close(form)
        End Try
    End Sub

    <Fact>
    Public Sub BadFieldsAreMarkedLockAutoSendAndStopTheSend()
        Dim form = Start001(False, 47151)
        Using listener = Listen(47151)
            Try
                Click(form.chkAutoSend)
                ' A five-character key is marked as wrong. A bad key also unchecks auto-send and
                ' disables it until the key is valid again.
                form.inpKey.Text = "short"
                Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpKey))
                Assert.False(form.chkAutoSend.Checked Or form.chkAutoSend.Enabled)
                form.inpKey.Text = "Secret12"
                Assert.True(form.chkAutoSend.Enabled)

                ' 0 and 65536 lie outside the accepted range, and abc is no number. 65535 is the
                ' highest port that is accepted.
                For Each port In {"0", "65536", "abc"}
                    form.inpPort.Text = port
                    Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpPort))
                Next
                form.inpPort.Text = "65535"
                Assert.Equal("", form.ErrorProvider1.GetError(form.inpPort))

                ' An octet of 256 makes the address invalid.
                form.inpBroadCastAddress.Text = "127.0.0.256"
                Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpBroadCastAddress))
                form.cmdSendToSlaves.PerformClick()
                ' The Show timer closed the message box and kept its caption, so the click
                ' reported a Data Error instead of sending.
                Assert.Equal({"Data Error"}, Boxes)
                ' Nothing can be awaited for a datagram that must not come, so the test sleeps
                ' before it checks that nothing came.
                Threading.Thread.Sleep(200)
                Assert.Equal(0, listener.Available)
            Finally
                Close(form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ValidSettingsAreSavedAndComeBackAtTheNextStart()
        Dim form = Start001(False, 47161)
        form.inpPort.Text = "47162"
        form.inpKey.Text = "Saved123"
        ' Closing the form writes the valid settings to the registry.
        Close(form)
        Assert.Equal("47162", Microsoft.Win32.Registry.GetValue(KEY_001, "inpPort", ""))

        ' Show is used instead of Start001, so the new form loads the values that the close saved,
        ' not values the test wrote.
        form = Show(New K8055BroadCaster.frmMain)
        Try
            Assert.Equal("47162", form.inpPort.Text)
            Assert.Equal("Saved123", form.inpKey.Text)
            Assert.Equal(BROADCAST, form.inpBroadCastAddress.Text)
        Finally
            Close(form)
        End Try

        ' A first start, with no settings saved yet, keeps the form's defaults.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Milabex\K8055 BroadCaster", False)
        form = Show(New K8055BroadCaster.frmMain)
        Try
            Assert.Equal({"192.168.2.255", "1000", "PASSWORD"}, {form.inpBroadCastAddress.Text, form.inpPort.Text, form.inpKey.Text})
        Finally
            Close(form)
        End Try
    End Sub

    <Fact>
    Public Sub EditingThePortMovesTheReceiver()
        Dim client = Start001(True, 47171)
        Try
            ' In 001, an edit of the port moves the receiver at once: the new port is bound and
            ' the old one is freed.
            client.inpPort.Text = "47172"
            Assert.True(PortInUse(47172))
            Assert.False(PortInUse(47171))
            SendText(47172, "Secret12", "SEND PC1 01000000")
            Assert.True(Logged(client.lstLog, "received from PC1:01000000"))
        Finally
            Close(client)
        End Try
    End Sub
End Class
