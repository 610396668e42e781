''' <summary>002_OneToMany: the jobs of its window (shared/jobs.md 9 to 15).</summary>
Public Class OneToManyTests

    <Fact>
    Public Sub StartConnectsTheCardInSlaveModeWithTheReceiverOnThePort()
        ' Start002 types the port before Load, so a slave with a card binds it at start. Its
        ' master controls stay disabled.
        Dim form = Start002(True, 47201)
        Try
            Assert.True(Logged(form.lstLog, "card is connected"))
            Assert.True(CardOf(form).isConnected)
            Assert.False(form.chkIamMaster.Checked Or form.cmdSendToSlaves.Enabled Or form.OUT1.Enabled Or form.chkAutoSend.Enabled)
            Assert.True(PortInUse(47201))
        Finally
            Close(form)
        End Try
    End Sub

    <Fact>
    Public Sub SendToSlavesBroadcastsTheOutputsEncrypted()
        Dim master = Start002(False, 47211)
        Using listener = Listen(47212)
            Try
                ' Master mode comes first, since the outputs are disabled until then. The port is
                ' changed afterwards, and the send uses the port typed at that moment.
                Click(master.chkIamMaster)
                master.inpPort.Text = "47212"
                Click(master.OUT2)
                Click(master.OUT8)
                master.cmdSendToSlaves.PerformClick()
                ' OUT2 and OUT8 give 01000001.
                Assert.True(Logged(master.lstLog, "broadcasting ...01000001"))
                Assert.Equal("SEND " & Environment.MachineName & " 01000001", ReceiveText(listener, "Secret12"))
                Assert.Equal(0, listener.Available)
            Finally
                Close(master)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AutoSendSendsEveryOutputChange()
        Dim master = Start002(False, 47221)
        Using listener = Listen(47222)
            Try
                Click(master.chkIamMaster)
                master.inpPort.Text = "47222"
                Click(master.chkAutoSend)
                Click(master.OUT4)
                ' With auto-send checked, the change of OUT4 alone sends 00010000.
                Assert.Equal("SEND " & Environment.MachineName & " 00010000", ReceiveText(listener, "Secret12"))
            Finally
                Close(master)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReceivesFromTheOtherProgramAndReArmsAfterEachMessage()
        ' 001 as master (no card, so no receiver of its own) sends to 002's port through its send path.
        Dim sender = Start001(False, 47231)
        ' 001 without a card binds nothing, so both forms can use port 47231: 001 sends to it and
        ' 002 receives on it.
        Dim slave = Start002(True, 47231)
        Try
            Click(sender.OUT2)
            sender.cmdSendToSlaves.PerformClick()
            Assert.True(Logged(slave.lstLog, "received from " & Environment.MachineName & ":01000000"))
            ' 01000000 sets output 2, so the inputs read 2.
            Assert.Equal(2, CardOf(slave).getAllDigitalInput())

            ' Each message closes the listener; it listens again once the message is handled.
            Assert.True(WaitFor(Function() PortInUse(47231)))
            sender.inpKey.Text = "Other123"
            sender.cmdSendToSlaves.PerformClick()
            Assert.True(Logged(slave.lstLog, "Received invalid data"))
            ' The wrong key is rejected, and the inputs keep 2.
            Assert.Equal(2, CardOf(slave).getAllDigitalInput())

            Assert.True(WaitFor(Function() PortInUse(47231)))
            SendText(47231, "Secret12", "SEND PC2 00001001")
            Assert.True(Logged(slave.lstLog, "received from PC2:00001001"))
            ' 00001001 sets outputs 5 and 8. Input 5 reads 16, and output 8 is checked on the
            ' output side.
            Assert.Equal(16, CardOf(slave).getAllDigitalInput())
            Assert.True(CardOf(slave).getDigitalOutput(8))

            ' A port typed after the listener was armed: not a number falls back to port 1000; out
            ' of range is reported, and the button listens again once the port is right.
            Assert.True(WaitFor(Function() PortInUse(47231)))
            ' The empty port is only used when the receiver binds again. The message sent here is
            ' still received on 47231, and then the receiver binds port 1000.
            slave.inpPort.Text = ""
            SendText(47231, "Secret12", "SEND PC2 00000000")
            Assert.True(WaitFor(Function() PortInUse(1000)))
            slave.inpPort.Text = "70000"
            ' 70000 is out of range. This message on 1000 is handled, then binding the new port
            ' raises a message box instead of listening again.
            SendText(1000, "Secret12", "SEND PC2 00000001")
            Assert.True(Logged(slave.lstLog, "received from PC2:00000001"))
            Assert.True(WaitFor(Function() Boxes.Count = 1))
            slave.inpPort.Text = "47232"
            ' Button1 binds the receiver again to the port that is typed, now a valid one.
            slave.Button1.PerformClick()
            SendText(47232, "Secret12", "SEND PC2 00000010")
            Assert.True(Logged(slave.lstLog, "received from PC2:00000010"))
        Finally
            Close(sender, slave)
        End Try
    End Sub

    <Fact>
    Public Sub MasterModeSwitchesTheControls()
        Dim form = Start002(False, 47241)
        Try
            Click(form.chkIamMaster)
            Assert.True(Logged(form.lstLog, "Mastermode enabled"))
            Assert.True(form.OUT1.Enabled And form.cmdSendToSlaves.Enabled And form.chkAutoSend.Enabled)
            Click(form.OUT1)
            Click(form.chkIamMaster)
            Assert.True(Logged(form.lstLog, "Mastermode disabled. Setting 00000000"))
            Assert.False(form.OUT1.Checked Or form.OUT1.Enabled Or form.cmdSendToSlaves.Enabled Or form.chkAutoSend.Enabled)
        Finally
            Close(form)
        End Try
    End Sub

    <Fact>
    Public Sub EveryEditIsValidatedAndBadFieldsStopTheSend()
        Dim form = Start002(False, 47251)
        Using listener = Listen(47252)
            Try
                Click(form.chkIamMaster)
                form.inpPort.Text = "47252"
                Click(form.chkAutoSend)
                ' This key has eight characters, yet it is rejected, so the check looks at the
                ' characters as well as the length.
                form.inpKey.Text = "bad key!"
                Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpKey))
                Assert.False(form.chkAutoSend.Checked Or form.chkAutoSend.Enabled)
                form.inpKey.Text = "Secret12"
                Assert.True(form.chkAutoSend.Enabled)

                For Each port In {"0", "65536", "port"}
                    form.inpPort.Text = port
                    Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpPort))
                Next
                form.inpPort.Text = "65535"
                Assert.Equal("", form.ErrorProvider1.GetError(form.inpPort))

                ' A host name is not accepted as the broadcast address; it must be given as a
                ' number address.
                form.inpBroadCastAddress.Text = "localhost"
                Assert.NotEqual("", form.ErrorProvider1.GetError(form.inpBroadCastAddress))
                form.cmdSendToSlaves.PerformClick()
                Assert.Equal({"Data Error"}, Boxes)
                Threading.Thread.Sleep(200)
                Assert.Equal(0, listener.Available)
            Finally
                Close(form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Button1MovesTheReceiverToTheTypedPort()
        Dim slave = Start002(True, 47261)
        Try
            slave.inpPort.Text = "47262"
            ' Button1 moves the receiver: it binds the port that is typed and frees the old one.
            slave.Button1.PerformClick()
            Assert.True(PortInUse(47262))
            Assert.False(PortInUse(47261))
            SendText(47262, "Secret12", "SEND PC3 10000000")
            Assert.True(Logged(slave.lstLog, "received from PC3:10000000"))
            ' 10000000 sets output 1, so the inputs read 1.
            Assert.Equal(1, CardOf(slave).getAllDigitalInput())
        Finally
            Close(slave)
        End Try
    End Sub
End Class
