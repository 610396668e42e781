<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the forms started as the programs start them, with the card's stand-in
''' (K8055_CARDS) and, for 001, its settings in the registry under the tests' own HOME
''' (tests.runsettings); UDP only on loopback.
''' </summary>
Module Helpers
    Public Const KEY_001 As String = "HKEY_CURRENT_USER\Software\Milabex\K8055 BroadCaster"
    Public Const BROADCAST As String = "127.255.255.255"

    Sub SetCard(ByVal present As Boolean)
        Environment.SetEnvironmentVariable("K8055_CARDS", If(present, "0", Nothing))
    End Sub

    ''' <summary>001 as it starts: settings from the registry, then the window shown.</summary>
    Function Start001(ByVal card As Boolean, ByVal port As Integer) As K8055BroadCaster.frmMain
        SetCard(card)
        Microsoft.Win32.Registry.SetValue(KEY_001, "inpBroadCastAddress", BROADCAST)
        Microsoft.Win32.Registry.SetValue(KEY_001, "inpPort", port.ToString())
        Microsoft.Win32.Registry.SetValue(KEY_001, "inpKey", "Secret12")
        Return Show(New K8055BroadCaster.frmMain)
    End Function

    ''' <summary>002 as it starts, its port typed in before its Load binds it.</summary>
    Function Start002(ByVal card As Boolean, ByVal port As Integer) As OneToMany.frmMain
        SetCard(card)
        Dim form As New OneToMany.frmMain
        form.inpPort.Text = port.ToString()
        form.inpKey.Text = "Secret12"
        form.inpBroadCastAddress.Text = BROADCAST
        Return Show(form)
    End Function

    ''' <summary>
    ''' Shows the form with a timer that closes every message box it opens, so that no box waits
    ''' for a click; Boxes keeps their captions.
    ''' </summary>
    Function Show(Of T As Form)(ByVal form As T) As T
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                        Boxes.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        AddHandler form.FormClosed, Sub() closer.Dispose()
        closer.Start()
        Boxes.Clear()
        form.Show()
        WaitFor(Function() form.Visible)
        Return form
    End Function

    Public ReadOnly Boxes As New List(Of String)

    ''' <summary>The form's card (private to it), to read the stand-in and to let it go.</summary>
    Function CardOf(ByVal form As Form) As Object
        Return form.GetType().GetField("card", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)
    End Function

    Sub Close(ByVal ParamArray forms() As Form)
        For Each form In forms
            CardOf(form).disconnect()
            form.Close()
        Next
    End Sub

    ''' <summary>Pumps this thread's messages until the condition holds or three seconds pass.</summary>
    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim limit = Now.AddSeconds(3)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Now < limit
        Return False
    End Function

    Function Logged(ByVal log As ListBox, ByVal line As String) As Boolean
        Return WaitFor(Function() log.Items.Cast(Of String)().Any(Function(item) item.EndsWith("   " & line)))
    End Function

    ''' <summary>
    ''' Whether a socket is bound to the UDP port. Mono binds with SO_REUSEADDR, so a second bind
    ''' would not tell: the kernel's table does.
    ''' </summary>
    Function PortInUse(ByVal port As Integer) As Boolean
        Return IO.File.ReadAllLines("/proc/net/udp").Skip(1).Any(Function(row) row.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)(1).EndsWith(":" & port.ToString("X4")))
    End Function

    ''' <summary>A mouse click on an enabled box: under Mono only a click raises CheckStateChanged.</summary>
    Sub Click(ByVal box As CheckBox)
        Assert.True(box.Enabled, box.Name & " is disabled")
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box, {EventArgs.Empty})
    End Sub

    Function Listen(ByVal port As Integer) As UdpClient
        Dim listener As New UdpClient(port)
        listener.Client.ReceiveTimeout = 3000
        Return listener
    End Function

    ''' <summary>The next datagram, decrypted with the key; Nothing when none came.</summary>
    Function ReceiveText(ByVal listener As UdpClient, ByVal key As String) As String
        Dim from As New IPEndPoint(IPAddress.Any, 0)
        Try
            Dim data = listener.Receive(from)
            Return New K8055BroadCaster.Encrypter(key).deCrypt(Encoding.ASCII.GetString(data))
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function

    ''' <summary>Sends text as another program would: encrypted with the key, to loopback.</summary>
    Sub SendText(ByVal port As Integer, ByVal key As String, ByVal text As String)
        Dim data = Encoding.ASCII.GetBytes(New OneToMany.Encrypter(key).enCrypt(text))
        Using sender As New UdpClient
            sender.Send(data, data.Length, "127.0.0.1", port)
        End Using
    End Sub
End Module
