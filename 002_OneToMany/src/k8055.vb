Option Explicit On
Imports System.Threading
''' <summary>
''' This Class represents a K8055 Output card.
''' </summary>
Public Class K8055

   ' The K8055 has an interface for reading and writing from/to 8/5 input/output-channels
   Private Const MAX_ANALOG_OUTPUTS As Integer = 2
   Private Const MAX_ANALOG_INPUTS As Integer = 2
   Private Const MAX_DIGITAL_OUTPUTS As Integer = 8
   Private Const MAX_DIGITAL_INPUTS As Integer = 5

   ' Delegates and events for notifying connecting class about availability of new data
    Event AnalogInputChanged(ByVal channel As Integer, ByVal Value As Integer)
   ' Indicates that a digital input channel has changed
    Event digitalInputChanged(ByVal channel As Integer, ByVal Value As Boolean)
    ''' <summary>
    ''' Raised once per polling tick, after every change event of that tick.
    ''' </summary>
    Event readCycleCompleted()

   ' Internal variables for storing updated IO information
   Dim digitalOutputChannels(MAX_DIGITAL_OUTPUTS) As Boolean
   ''' <summary>
   ''' Arrays are sized with upper bounds, so index 0 is unused and channels are numbered from 1.
   ''' </summary>
   Dim digitalInputChannels(MAX_DIGITAL_INPUTS) As Boolean
   Dim analogOutputChannels(MAX_ANALOG_OUTPUTS) As Integer
   Dim analogInputChannels(MAX_ANALOG_INPUTS) As Integer

    ' A timer object and varibales to control it
    Private WithEvents readTimer As New System.Windows.Forms.Timer
    Dim _timerEnabled As Boolean = False
    ''' <summary>
    ''' Default polling period in milliseconds.
    ''' </summary>
    Dim _timerInterval As Integer = 1000

   ' Flag to control usage of internal variables as input data cache
    Dim _cacheEnabled As Boolean = True
   ' Indicate wheter or not connection to card are established
    Dim _connected As Boolean = False

    ''' <summary>
    ''' True from connect until the first polling tick, so reads in that window go straight to the
    ''' card.
    ''' </summary>
    Dim _initState As Boolean = False


    Public Sub New()
        _timerEnabled = False
        initializeTimer()
    End Sub
    ''' <param name="enableEvents">Set this to true to enable events to be fired continously</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal enableEvents As Boolean)
        _timerEnabled = enableEvents
        initializeTimer()
    End Sub

    ''' <param name="interval">Specify Interval in milliSeconds between read cycles. default is 1000 milisec</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal enableEvents As Boolean, ByVal interval As Integer)
        _timerEnabled = enableEvents
        ' The interval is stored before initializeTimer so the timer starts with it.
        _timerInterval = interval
        initializeTimer()
    End Sub

    Property timerEnabled() As Boolean
        Get
            Return _timerEnabled
        End Get
        Set(ByVal Value As Boolean)
            _timerEnabled = Value
            ' Turning polling off also turns caching off. Turning polling back on does not restore
            ' it, so cacheEnabled must be set again.
            If Not _timerEnabled Then
                ' Disable caching of local variables if now writing is active
                _cacheEnabled = False
            End If
        End Set
    End Property

    Property timerInterval() As Integer
        Get
            Return _timerInterval
        End Get
        Set(ByVal Value As Integer)
            _timerInterval = Value
            ' This applies to a running timer at once. A Windows Forms timer rejects intervals
            ' below 1.
            readTimer.Interval = _timerInterval
        End Set
    End Property

    ''' <summary>Represents connection  status of K8055 card , true if connected, false if disconnected</summary>
    ''' <value>true or false to represent connection status</value>
    ''' <remarks>Connection state is controlled internally</remarks>
    ReadOnly Property isConnected() As Boolean
        Get
            Return _connected
        End Get
    End Property

    ''' <summary>Controls usage of internal variables as input data cache</summary>
    Property cacheEnabled() As Integer
        Get
            ' The field is Boolean but the property is Integer, so enabled reads back as -1 and
            ' any nonzero value enables.
            Return _cacheEnabled
        End Get
        Set(ByVal Value As Integer)
            _cacheEnabled = Value
        End Set
    End Property


    ' ****************************************************************************************
    '     Excepionally simple access to input/output data using internol variables
    ' ****************************************************************************************

    'digitalImplicit
    ''' <summary>Turn on digital output channel</summary>
    ''' <param name="channel">Number of output channel to turn on.</param>
    Sub setDigitalOutput(ByVal channel As Integer)
        SetDigitalChannel(channel)
        ' The cache is updated only after the DLL call returns. A channel above 8 throws
        ' IndexOutOfRangeException after the card has already been switched.
        digitalOutputChannels(channel) = True
    End Sub
    'digitalImplicit
    '
    ''' <summary>Turn off digital output channel</summary>
    ''' <param name="channel">Number of output channel to turn off.</param>
    Sub clearDigitalOutput(ByVal channel As Integer)
        ClearDigitalChannel(channel)
        digitalOutputChannels(channel) = False
    End Sub

    'digitalImplicit
    ''' <summary>Return programme`s value for digital output channel  not the actual card output state</summary>
    ''' <param name="channel">Channel to get data on.</param>
    ''' <remarks>Actual value may differ from returned value because of power fluxuations, battery drains etc.
    ''' Always return chached programmes output state. It does not read from K8055 card</remarks>
    Function getDigitalOutput(ByVal channel As Integer)
        ' Returns the last value this object wrote, not a reading from the card.
        Return digitalOutputChannels(channel)
    End Function

    'digitalImplicit
    ''' <summary>Set all digital output channel on</summary>
    ''' <remarks></remarks>
    Sub setAllDigitalOutputs()
        SetAllDigital()

        Dim cnt As Integer
        ' Only indexes 1..8 are touched, matching the 1-based channel numbers.
        For cnt = 1 To MAX_DIGITAL_OUTPUTS
            digitalOutputChannels(cnt) = True
        Next
    End Sub

    'digitalImplicit
    ''' <summary>Clear all digital output channels</summary>
    ''' <remarks></remarks>
    Sub clearAllDigtalOutputs()
        ClearAllDigital()
        Dim cnt As Integer
        For cnt = 1 To MAX_DIGITAL_OUTPUTS
            digitalOutputChannels(cnt) = False
        Next
    End Sub

    'digitalImplicit
    ''' <summary>Return the input state on the digital input channels</summary>
    ''' <param name="channel">channel number (1-5), to get value on</param>
    ''' <remarks>Return the data from the cahce variable or actually read from the 
    ''' card according to the timer setting</remarks>
    Function getDigitalInput(ByVal channel As Integer) As Boolean
        ' The cache is used only when polling and caching are both on and at least one tick has
        ' refreshed it since connect.
        If _timerEnabled And _cacheEnabled And Not _initState Then
            Return digitalInputChannels(channel)
        Else
            Return ReadDigitalChannel(channel)
        End If
    End Function

    'digitalImplicit
    ''' <summary>Returns all digital input channels in one byte value</summary>
    ''' <remarks>Return the data from the cahce variable or actually read from the 
    ''' card according to the timer setting</remarks>
    Function getAllDigitalInput() As Integer
        If _timerEnabled And _cacheEnabled And Not _initState Then
            Dim allData As Integer
            allData = 0
            Dim cnt As Integer
            For cnt = 1 To MAX_DIGITAL_INPUTS
                ' Channel cnt sets bit cnt-1. For example, channels 1 and 3 on give 1 + 4 = 5.
                If digitalInputChannels(cnt) Then allData = allData + 2 ^ (cnt - 1)
            Next
            Return allData
        Else
            Return ReadAllDigital()
        End If
    End Function

    'digitalImplicit
    ''' <summary>Return the value of a counter</summary>
    ''' <param name="CounterNr">Counter to read. Possible values = 1,2</param>
    ''' <returns>Counter value</returns>
    ''' <remarks></remarks>
    Function readCounter_(ByVal CounterNr As Integer) As Integer
        ' The trailing underscore keeps the public name apart from the DLL declaration of the same
        ' name.
        Return ReadCounter(CounterNr)
    End Function

    ' digitalImplicit
    ''' <summary>Reset a specific counter value</summary>
    ''' <remarks></remarks>
    Sub resetCounter_(ByVal CounterNr As Integer)
        ResetCounter(CounterNr)
    End Sub

    'digitalImplicit
    ''' <summary>Set the debounce delay for setting counter values</summary>
    ''' <param name="CounterNr">Counter number. Possible values = 1,2</param>
    ''' <param name="debounceTime">Time delay in milliseconds. Possible values = 0..10000 </param>
    ''' <remarks> Debounce delay (Default 2 milliseconds). How long must input be
    ''' in the same state before the "activated" state is registered.</remarks>
    Sub setCounterDebounceTime_(ByVal CounterNr As Integer, ByVal debounceTime As Integer)
        SetCounterDebounceTime(CounterNr, debounceTime)
    End Sub
    '*************************************************************************************
    '         Connectivity and state purposing functions
    '*************************************************************************************

    'connectionState
    ''' <summary>Try to initialize output and input cahces to reflect actual state</summary>
    ''' <remarks></remarks>
    Private Sub initializeConnection()
        ' Driving every output to zero makes the output cache match the card, since the cache
        ' cannot be read back from it.
        clearAllAnalogOutputs()
        clearAllDigtalOutputs()
        _initState = True

    End Sub
    'connectionState
    ''' <summary>Connect to K8055 card at given address </summary>
    ''' <param name="cardAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function connect(ByVal cardAddress As Integer) As Boolean
        Return connectDevice(cardAddress)
    End Function
    ''' <summary>Connect to K8055 card at a specific address{0,1,2,3}</summary>
    ''' <param name="SK5"></param>
    ''' <param name="SK6"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function connect(ByVal SK5 As Boolean, ByVal SK6 As Boolean) As Boolean

        ' Convert hardware address setting to integer value
        Dim addr As Integer
        ' Maps the two jumpers to an address: both set gives 0, SK6 only gives 1, SK5 only gives
        ' 2, neither gives 3.
        addr = 3
        If SK5 Then addr -= 1
        If SK6 Then addr -= 2

        Return connectDevice(addr)
    End Function
    Private Function connectDevice(ByVal CardAddress As Integer) As Boolean

        ' instanceCount is shared by every K8055 object, so only one object per process can hold
        ' the card open at a time.
        If instanceCount = 0 Then
            Dim result As Integer = OpenDevice(CardAddress)
            ' This runs before the open result is checked, so outputs are cleared and _initState
            ' is set even when opening fails.
            initializeConnection()
            Select Case result
                Case 0, 1, 2, 3
                    _connected = True
                    readTimer.Start()
                    instanceCount += 1
                    Return True

                Case -1
                    _connected = False
                    Return False
                ' A result outside 0..3 and -1 falls through, and the function returns False, the
                ' Boolean default.
                Case Else
            End Select
        Else
            ' Err.Raise throws here, so a second object never reaches OpenDevice.
            Err.Raise(&H80040201, , "Only one Object of the K8055 class can be connected to the card at a time! Second connection refused!")
        End If

    End Function
    'connectionState
    ''' <summary>Tries to close connection to Device</summary>
    ''' <remarks>Tries to close device connection and then retuns after setting _connected flag to false</remarks>
    Public Sub disconnect()
        ' Decrementing only when connected keeps a repeated disconnect from pushing the shared
        ' count below zero. CloseDevice is called either way.
        If _connected Then instanceCount -= 1
        CloseDevice()
        Me._connected = False
        readTimer.Stop()
    End Sub

    'connectionState
    ''' <summary>
    ''' Returns K8055 card version
    ''' </summary>
    ''' <returns>Version of K8055 card 1 | 2</returns>
    ''' <remarks></remarks>
    Public Function getVersion() As Integer
        Return Version()
    End Function

    '*************************************************************************************
    '                   Implementation of the interface to IO-channels
    '*************************************************************************************

    ' ****************************************************************************************
    '     Interface to the Analog output channels
    ' ****************************************************************************************

    '  analog output
    ''' <summary>Set all Analog output channels to MAX (255)</summary>
    ''' <remarks></remarks>
    Sub setAllAnalogOutputsToMax()
        SetAllAnalog()

        Dim cnt As Integer
        For cnt = 1 To MAX_ANALOG_OUTPUTS

            ' 255 is the top of the 0..255 output range.
            analogOutputChannels(cnt) = 255

        Next
    End Sub


    '  analog output
    ''' <summary>Clear all Analog output channels to 0</summary>
    ''' <remarks></remarks>
    Sub clearAllAnalogOutputs()
        ClearAllAnalog()
        Dim cnt As Integer
        For cnt = 1 To MAX_ANALOG_OUTPUTS

            analogOutputChannels(cnt) = 0

        Next
    End Sub

    '  analog output
    ''' <summary>Set and Analog output to Max (Value=255)</summary>
    ''' <param name="channel">Channel number to set max</param>
    ''' <remarks></remarks>
    Sub setAnalogOutputToMax(ByVal channel As Integer)
        SetAnalogChannel(channel)
        analogOutputChannels(channel) = 255
    End Sub

    '  analog output
    ''' <summary>Clear Analog output channel to 0</summary>
    ''' <param name="channel">Channel number to clear this channel</param>
    ''' <remarks></remarks>
    Sub cleartAnalogOutput(ByVal channel As Integer)
        ClearAnalogChannel(channel)
        analogOutputChannels(channel) = 0
    End Sub

    '  analog output
    ''' <summary>Set an Analog output to the given value</summary>
    ''' <param name="channel">Channel to set</param>
    ''' <param name="value">Value to set channel to Possible values = [0..255]</param>
    ''' <remarks></remarks>
    Sub setAnalogOutputToValue(ByVal channel As Integer, ByVal value As Integer)
        OutputAnalogChannel(channel, value)
        analogOutputChannels(channel) = value
    End Sub

    '  analog output
    ''' <summary>Set both Analog output to two SEPARATE given values</summary>
    ''' <param name="value1">Value to set channel 1 to Possible values = [0..255]</param>
    ''' <param name="value2">Value to set channel 2 to Possible values = [0..255]</param>
    ''' <remarks>Nice function to set Both analog output channels at the same time</remarks>
    Sub setAllAnalogOutputsToValue(ByVal value1 As Integer, ByVal value2 As Integer)
        OutputAllAnalog(value1, value2)
        ' Value1 is cached as channel 1 and value2 as channel 2, the same order passed to the DLL.
        analogOutputChannels(1) = value1
        analogOutputChannels(2) = value2
    End Sub

    '  analog output
    Function getAnalogOutput(ByVal channel As Integer) As Integer
        Return analogOutputChannels(channel)
    End Function

    ' ****************************************************************************************
    '     Interface to the Analog input channels
    ' ****************************************************************************************

    '  analog input
    Function ReadAnalogInput(ByVal channel As Integer)
        If _timerEnabled And _cacheEnabled And Not _initState Then
            Return analogInputChannels(channel)
        Else
            Return ReadAnalogChannel(channel)
        End If
    End Function

    '  analog input
    Sub readAllAnalogInputs(ByRef data1 As Integer, ByRef data2 As Integer)
        If _timerEnabled And _cacheEnabled And Not _initState Then
            data1 = analogInputChannels(1)
            data2 = analogInputChannels(2)
        Else
            ReadAllAnalog(data1, data2)
        End If
    End Sub

    '*************************************************************************************
    '                  Connectivity and access to the k8055d.dll
    '*************************************************************************************

    ' This variable controls that only ONE Object can be connected to the card in one 
    ' application (Necessary for the correct function of the caching mechanism!)

    Private Shared instanceCount As Integer = 0

    ' Declaration for using the k8055d.dll library
    Private Declare Function OpenDevice Lib "k8055d.dll" ( _
        ByVal CardAddress As Integer) As Integer
    Private Declare Sub CloseDevice Lib "k8055d.dll" ()
    Private Declare Function Version Lib "k8055d.dll" () As Integer
    Private Declare Function SearchDevices Lib "k8055d.dll" () As Integer
    Private Declare Function SetCurrentDevice Lib "k8055d.dll" ( _
        ByVal CardAddress As Integer) As Integer

    ' **** DANGER!

    ' These methods return the analog/digital values read via the k8055d.dll. For caching purposes,
    ' handel these functions with extreme caution!

    Private Declare Function ReadAnalogChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer) As Integer
    Private Declare Sub ReadAllAnalog Lib "k8055d.dll" ( _
        ByRef Data1 As Integer, ByRef Data2 As Integer)

    ' Use this methods to access the digital and analog output channels
    Private Declare Sub OutputAnalogChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer, ByVal Data As Integer)
    Private Declare Sub OutputAllAnalog Lib "k8055d.dll" ( _
        ByVal Data1 As Integer, ByVal Data2 As Integer)

    ' ** Methods to write variables to the analog and digital output channels
    Private Declare Sub ClearAnalogChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer)
    Private Declare Sub SetAllAnalog Lib "k8055d.dll" ()
    Private Declare Sub ClearAllAnalog Lib "k8055d.dll" ()
    Private Declare Sub SetAnalogChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer)
    Private Declare Sub WriteAllDigital Lib "k8055d.dll" ( _
        ByVal Data As Integer)
    Private Declare Sub ClearDigitalChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer)
    Private Declare Sub ClearAllDigital Lib "k8055d.dll" ()
    Private Declare Sub SetDigitalChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer)
    Private Declare Sub SetAllDigital Lib "k8055d.dll" ()

    ' * Methods to read variables from the analog and digital input channels
    Private Declare Function ReadDigitalChannel Lib "k8055d.dll" ( _
        ByVal Channel As Integer) As Boolean
    Private Declare Function ReadAllDigital Lib "k8055d.dll" () As Integer

    '  ** These methods can be used to access the counters

    Private Declare Function ReadCounter Lib "k8055d.dll" ( _
        ByVal CounterNr As Integer) As Integer
    Private Declare Sub ResetCounter Lib "k8055d.dll" ( _
        ByVal CounterNr As Integer)
    Private Declare Sub SetCounterDebounceTime Lib "k8055d.dll" ( _
        ByVal CounterNr As Integer, ByVal DebounceTime As Integer)

    ' ***********************************************************************************

    '*************************************************************************************
    '                          Timer code for cahcing purposes
    '*************************************************************************************

    Private Sub initializeTimer()

        ' Instantiate a new timer object and set initial intervals and start
        ' state
        Me.readTimer = New System.Windows.Forms.Timer()
        ' The timer runs until disconnect, whatever _timerEnabled says; connect starts it again.
        ' Each tick does nothing until polling is enabled and a card is connected.
        readTimer.Enabled = True
        readTimer.Interval = _timerInterval

    End Sub

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the thread that owns the message loop, so the events
    ''' below reach handlers on that thread.
    ''' </summary>
    Private Sub readTimer_Cacher(ByVal sender As Object, ByVal e As System.EventArgs) Handles readTimer.Tick
        ' Read digital input state!
        If _timerEnabled And _connected Then
            ' Clearing this on the first tick lets the input getters answer from the cache. Until
            ' then they read the card directly.
            _initState = False
            Dim tmpDigitalInput As Integer = ReadAllDigital()
            Dim digitalChangedFlags(MAX_DIGITAL_INPUTS) As Integer

            Dim cnt As Integer
            For cnt = 1 To MAX_DIGITAL_INPUTS
                Dim digVal As Integer
                ' In VB a true comparison gives -1, so digVal is -1 when the bit for channel cnt
                ' is set and 0 otherwise.
                digVal = ((tmpDigitalInput And 2 ^ (cnt - 1)) > 0)

                ' Change flags are taken before the cache is overwritten, so each flag compares
                ' this tick's reading with the previous tick's.
                digitalChangedFlags(cnt) = (digitalInputChannels(cnt) <> digVal)
                digitalInputChannels(cnt) = (digVal <> 0)
            Next

            ' Read analog input
            Dim analogChangedFlags(MAX_ANALOG_INPUTS) As Integer
            Dim tmp As Integer
            For cnt = 1 To MAX_ANALOG_INPUTS

                tmp = ReadAnalogChannel(cnt)
                analogChangedFlags(cnt) = (tmp <> analogInputChannels(cnt))
                analogInputChannels(cnt) = tmp

            Next
            ' Raise the digital input events
            ' Events are raised only after all inputs are read, so a handler sees a fully
            ' refreshed cache for this tick.
            For cnt = 1 To MAX_DIGITAL_INPUTS

                If digitalChangedFlags(cnt) = True Then
                    ' Fire Event
                    RaiseEvent digitalInputChanged(cnt, digitalInputChannels(cnt))

                End If

            Next

            ' Raise analog input events
            For cnt = 1 To MAX_ANALOG_INPUTS

                If analogChangedFlags(cnt) = True Then
                    ' Fire Event
                    RaiseEvent AnalogInputChanged(cnt, analogInputChannels(cnt))

                End If

            Next

            ' Read cycle ended
            RaiseEvent readCycleCompleted()

        End If

    End Sub

End Class
