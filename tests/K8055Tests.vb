''' <summary>Class K8055 (002_OneToMany/src/k8055.vb) on the card's stand-in (shared/jobs.md 16 to 21).</summary>
Public Class K8055Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh K8055. Dispose
    ''' disconnects it, because a card held by one object refuses any other object.
    ''' </summary>
    Private ReadOnly card As New OneToMany.K8055

    Public Sub New()
        SetCard(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        card.disconnect()
    End Sub

    <Fact>
    Public Sub ConnectsByAddressOrJumpersAndRefusesASecondObject()
        ' Only the card at address 1 is present now, so connecting to address 0 fails and leaves
        ' the object disconnected.
        Environment.SetEnvironmentVariable("K8055_CARDS", "1")
        Assert.False(card.connect(0))
        Assert.False(card.isConnected)
        Assert.True(card.connect(False, True))
        Assert.True(card.isConnected)
        Assert.Equal(1, card.getVersion())
        Dim second As New OneToMany.K8055
        ' A second object cannot connect while the first one holds the card. After the disconnect
        ' it can.
        Assert.ThrowsAny(Of Exception)(Function() second.connect(1))
        card.disconnect()
        Assert.False(card.isConnected)
        Assert.True(second.connect(1))
        second.disconnect()
    End Sub

    <Fact>
    Public Sub DigitalOutputsSwitchOneOrAll()
        card.connect(0)
        card.setDigitalOutput(1)
        card.setDigitalOutput(3)
        card.clearDigitalOutput(1)
        ' After outputs 1 and 3 are set and output 1 is cleared, only input 3 is on, which reads
        ' 4.
        Assert.Equal(4, card.getAllDigitalInput())
        Assert.True(card.getDigitalOutput(3))
        Assert.False(card.getDigitalOutput(1))
        card.setAllDigitalOutputs()
        ' All outputs on give 31, since only five inputs follow the outputs. Output 8 is read from
        ' the output side instead.
        Assert.Equal(31, card.getAllDigitalInput())
        Assert.True(card.getDigitalOutput(8))
        card.clearAllDigtalOutputs()
        Assert.Equal(0, card.getAllDigitalInput())
        Assert.False(card.getDigitalOutput(8))
    End Sub

    <Fact>
    Public Sub AnalogOutputsGoToAValueMaxOrZero()
        card.connect(0)
        card.setAnalogOutputToValue(1, 100)
        Assert.Equal(100, card.getAnalogOutput(1))
        ' An analog output is read back on the input of the same channel.
        Assert.Equal(100, card.ReadAnalogInput(1))
        card.setAllAnalogOutputsToValue(10, 20)
        Assert.Equal(20, card.getAnalogOutput(2))
        Assert.Equal(20, card.ReadAnalogInput(2))
        card.setAnalogOutputToMax(2)
        ' Max is 255 and clearing gives 0.
        Assert.Equal(255, card.ReadAnalogInput(2))
        card.cleartAnalogOutput(2)
        Assert.Equal(0, card.ReadAnalogInput(2))
        card.setAllAnalogOutputsToMax()
        Assert.Equal(255, card.getAnalogOutput(1))
        Assert.Equal(255, card.ReadAnalogInput(2))
        card.clearAllAnalogOutputs()
        Assert.Equal(0, card.getAnalogOutput(2))
        Assert.Equal(0, card.ReadAnalogInput(1))
    End Sub

    <Fact>
    Public Sub InputsAreReadFromTheCard()
        card.connect(0)
        card.setDigitalOutput(2)
        card.setDigitalOutput(5)
        card.setAllAnalogOutputsToValue(7, 9)
        Assert.True(card.getDigitalInput(2))
        Assert.False(card.getDigitalInput(1))
        ' Outputs 2 and 5 give inputs 2 + 16 = 18.
        Assert.Equal(18, card.getAllDigitalInput())
        Dim data1, data2 As Integer
        card.readAllAnalogInputs(data1, data2)
        Assert.Equal({7, 9}, {data1, data2})
    End Sub

    <Fact>
    Public Sub CountersCountRisingEdgesUntilReset()
        card.connect(0)
        card.resetCounter_(1)
        card.setCounterDebounceTime_(1, 5)
        ' Each set and clear of output 1 is one rising edge, so two pulses count 2 after the
        ' reset.
        For pulse = 1 To 2
            card.setDigitalOutput(1)
            card.clearDigitalOutput(1)
        Next
        Assert.Equal(2, card.readCounter_(1))
        card.resetCounter_(1)
        Assert.Equal(0, card.readCounter_(1))
    End Sub

    <Fact>
    Public Sub PollingCachesTheInputsAndRaisesWhatChanged()
        ' This object polls the card on a 20 ms timer. It caches the inputs and raises events for
        ' the ones that changed.
        Dim polled As New OneToMany.K8055(True, 20)
        Dim changes As New List(Of String)
        Dim cycles = 0
        AddHandler polled.digitalInputChanged, Sub(channel, value) changes.Add("D" & channel & "=" & value.ToString())
        AddHandler polled.AnalogInputChanged, Sub(channel, value) changes.Add("A" & channel & "=" & value)
        AddHandler polled.readCycleCompleted, Sub() cycles += 1
        Try
            polled.connect(0)
            ' Before the first tick the inputs are read from the card.
            polled.setAnalogOutputToValue(1, 30)
            Assert.Equal(30, polled.ReadAnalogInput(1))
            Assert.True(WaitFor(Function() cycles > 0))
            polled.setDigitalOutput(1)
            polled.setAnalogOutputToValue(2, 50)
            Dim seen = cycles
            Assert.True(WaitFor(Function() cycles > seen + 3))
            ' A1=30 comes from an earlier tick. D1 and A2 come from the ticks after outputs 1 and
            ' 2 were set.
            Assert.Equal({"A1=30", "D1=True", "A2=50"}, changes)
            Assert.True(polled.getDigitalInput(1))
            Assert.Equal(1, polled.getAllDigitalInput())

            ' Cached: output 3 is on, but no tick has read it yet.
            polled.timerInterval = 60000
            polled.setDigitalOutput(3)
            Assert.False(polled.getDigitalInput(3))
            polled.timerEnabled = False
            ' Turning the timer off makes reads go to the card, which shows input 3 on.
            ' cacheEnabled now reads 0.
            Assert.True(polled.getDigitalInput(3))
            Assert.Equal(0, polled.cacheEnabled)

            changes.Clear()
            polled.timerEnabled = True
            polled.cacheEnabled = True
            polled.timerInterval = 20
            polled.clearDigitalOutput(1)
            seen = cycles
            Assert.True(WaitFor(Function() cycles > seen + 3))
            ' After polling resumes, one pass reports both input 1, cleared just now, and input 3,
            ' which was set while no tick ran.
            Assert.Equal({"D1=False", "D3=True"}, changes)
        Finally
            polled.disconnect()
        End Try
    End Sub
End Class
