' Runs a network check against one IPv4 address typed by the user: TCP connect probes on a fixed
' port set, a UDP request-and-reply exchange on port 4800, and ICMP pings. Each outcome is logged
' to a timestamped console list and to a bound result table. Each click handler validates the
' address, clears both views and disables the controls. It then schedules its steps as a chain of
' one-shot timers through ExecuteAfter, each step scheduling the next 1000 ms after it finishes.
' Timer callbacks run off the UI thread, so every UI write from a step goes through helpers that
' re-post themselves to the Dispatcher, and the controls come back only in the last step of a
' chain.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Net
Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports System.Diagnostics
Partial Public Class MainWindow 

    ''' <summary>
    ''' Port chosen for a single-port test. Button_Click sets it from the combo index, and the
    ''' scheduled step reads this field when the timer fires, not when it was scheduled. It keeps
    ''' its last value across clicks.
    ''' </summary>
    Dim port As Integer = 0
    ''' <summary>
    ''' Probe order for the full sequence, addressed by index in Button_Click. 4800 goes over UDP
    ''' because IsPortOpen compares the port value itself to 4800, so moving it to another index
    ''' keeps the UDP path.
    ''' </summary>
    Private ReadOnly ports() As Integer = {80, 950, 966, 4800, 4900}

    ''' <summary>
    ''' Accepts four dot-separated octets, each 0 to 255, such as 192.168.1.10. The whole text must
    ''' match, so an extra dotted part before or after the address is refused.
    ''' </summary>
    Private ReadOnly ipaddressRegex As Regex = New Regex("^\b((25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)(\.|$)){4}\b$")
    ''' <summary>
    ''' Rows shown by TestResults once it is set as its DataContext. Because the collection is
    ''' observable, rows added later by the timer steps appear without rebinding. Timer steps add
    ''' rows only through AddToList or AddStatusToList, which move onto the UI thread first.
    ''' </summary>
    Private ReadOnly list As New ObservableCollection(Of Results)
    ''' <summary>
    ''' One Ping instance reused by every ping step. Steps in a chain never overlap, because each is
    ''' scheduled only after the previous one ends.
    ''' </summary>
    Private ReadOnly ping As Ping = New Ping
    ''' <summary>
    ''' Latest ping reply, overwritten by each ping step and read right after that step's own Send.
    ''' </summary>
    Dim rep As PingReply

    ''' <summary>
    ''' Runs either the full sequence (combo index 0) or one port test (any other index). Empty or
    ''' malformed input is rejected before the views are touched, so nothing is cleared or disabled
    ''' on bad input.
    ''' </summary>
    Private Sub Button_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If IpToCheck.Text.Length > 0 Then
            If ipaddressRegex.IsMatch(IpToCheck.Text) = False Then
                Windows.Forms.MessageBox.Show("Invalid IP Address entered...please check IP and try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            Windows.Forms.MessageBox.Show("There was no IP Address entered...please try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Full sequence: TCP 80, 950 and 966, the UDP 4800 exchange, TCP 4900, then four pings.
        ' That is nine chained 1000 ms timers, so a run takes at least about nine seconds plus the
        ' time each probe blocks.
        If ComboBox1.SelectedIndex = 0 Then
            list.Clear()
            output.Items.Clear()

            ' Disabled before the first timer is scheduled, so the run and clear buttons cannot be
            ' used while the chain is in progress.
            ButtonEnabled(False)

            ConsoleHeaderMessage(String.Format("IP Address - {0}", IpToCheck.Text))
            ' Copied here so every later step tests the address that was validated at click time.
            Dim currIP As String = IpToCheck.Text

            ' Each step logs, probes and records its row, and only then schedules the next. The
            ' probes therefore run one at a time in this order, and their rows land in the same
            ' order. A TCP probe blocks this timer thread for up to 100 ms.
            ExecuteAfter(Sub()
                             OutputAdd(String.Format("Connect: TCP Port {0}", ports(0)))
                             Dim Result As Boolean = IsPortOpen(currIP, ports(0))
                             AddToList(ports(0).ToString, Result)

                             ExecuteAfter(Sub()
                                              OutputAdd(String.Format("Connect: TCP Port {0}", ports(1)))
                                              Result = IsPortOpen(currIP, ports(1))
                                              AddToList(ports(1).ToString, Result)

                                              ExecuteAfter(Sub()
                                                               OutputAdd(String.Format("Connect: TCP Port {0}", ports(2)))
                                                               Result = IsPortOpen(currIP, ports(2))
                                                               AddToList(ports(2).ToString, Result)

                                                               ExecuteAfter(Sub()
                                                                                ' No AddToList in this step. IsPortOpen posts its
                                                                                ' own RECEIVED or NO REPLY row 250 ms after the
                                                                                ' exchange, which lands before the next step fires
                                                                                ' 1000 ms later, so the table reads SENT and then
                                                                                ' the outcome.
                                                                                OutputAdd("Sending Bytes: UDP Port 4800")
                                                                                AddStatusToList("4800", "SENT")
                                                                                Result = IsPortOpen(currIP, ports(3))

                                                                                ExecuteAfter(Sub()
                                                                                                 OutputAdd(String.Format("Connect: TCP Port {0}", ports(4)))
                                                                                                 Result = IsPortOpen(currIP, ports(4))
                                                                                                 AddToList(ports(4).ToString, Result)

                                                                                                 ' Declared in this step so the four nested ping
                                                                                                 ' steps share one pattern and one result string.
                                                                                                 Dim stripped As String
                                                                                                 Dim matchPattern As Regex = New Regex("([A-Z])([a-z]*)")

                                                                                                 OutputAdd(String.Format("Pinging - {0}", currIP))
                                                                                                 AddStatusToList("PING", "SENT")

                                                                                                 ExecuteAfter(Sub()
                                                                                                                  ' Send blocks this timer thread until a reply
                                                                                                                  ' arrives or the request times out.
                                                                                                                  rep = ping.Send(currIP)
                                                                                                                  If rep.Status = IPStatus.Success Then
                                                                                                                      ' bytes is the length of the echoed buffer, time the
                                                                                                                      ' round trip in milliseconds, and TTL the value
                                                                                                                      ' carried in the reply options.
                                                                                                                      OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                                                                      AddToList("PING", True)
                                                                                                                  Else
                                                                                                                      stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                                                                      OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                                                                      AddToList("PING", False)
                                                                                                                  End If

                                                                                                                  ExecuteAfter(Sub()
                                                                                                                                   rep = ping.Send(currIP)
                                                                                                                                   If rep.Status = IPStatus.Success Then
                                                                                                                                       OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                                                                                       AddToList("PING", True)
                                                                                                                                   Else
                                                                                                                                       stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                                                                                       OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                                                                                       AddToList("PING", False)
                                                                                                                                   End If

                                                                                                                                   ExecuteAfter(Sub()
                                                                                                                                                    rep = ping.Send(currIP)
                                                                                                                                                    If rep.Status = IPStatus.Success Then
                                                                                                                                                        OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                                                                                                        AddToList("PING", True)
                                                                                                                                                    Else
                                                                                                                                                        stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                                                                                                        OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                                                                                                        AddToList("PING", False)
                                                                                                                                                    End If

                                                                                                                                                    ExecuteAfter(Sub()
                                                                                                                                                                     rep = ping.Send(currIP)
                                                                                                                                                                     If rep.Status = IPStatus.Success Then
                                                                                                                                                                         OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                                                                                                                         AddToList("PING", True)
                                                                                                                                                                     Else
                                                                                                                                                                         stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                                                                                                                         OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                                                                                                                         AddToList("PING", False)
                                                                                                                                                                     End If

                                                                                                                                                                     ' Only this last step re-enables the controls, so
                                                                                                                                                                     ' they stay disabled for the whole chain.
                                                                                                                                                                     ButtonEnabled(True)
                                                                                                                                                                 End Sub, 1000)

                                                                                                                                                End Sub, 1000)

                                                                                                                               End Sub, 1000)

                                                                                                              End Sub, 1000)

                                                                                             End Sub, 1000)

                                                                            End Sub, 1000)

                                                           End Sub, 1000)

                                          End Sub, 1000)

                         End Sub, 1000)

            ' Runs right after the first timer is scheduled and before any step fires. The table
            ' is bound to a list that is still empty, and rows appear later through the
            ' collection's change notifications.
            TestResults.DataContext = list
            ResultHeader.Header = "Results for - " & currIP
            Exit Sub
        End If

        ' Single-port path, reached for any combo index other than 0.
        list.Clear()
        output.Items.Clear()
        ButtonEnabled(False)

        ' Captured so the delayed step tests the address validated at click time.
        Dim curr As String = IpToCheck.Text


            ConsoleHeaderMessage(String.Format("IP Address - {0}", IpToCheck.Text))

            ' Indexes 1 to 5 select the ports in the same order as the ports array. Any other
            ' index, such as -1 with nothing selected, leaves port at its previous value, which is
            ' 0 before the first single-port run.
            Select Case ComboBox1.SelectedIndex
                Case 1
                    port = 80
                Case 2
                    port = 950
                Case 3
                    port = 966
                Case 4
                    port = 4800
                Case 5
                    port = 4900
            End Select

            ExecuteAfter(Sub()
                             ' 4800 is logged as a UDP send with a SENT row; its outcome row is
                             ' posted by IsPortOpen itself.
                             If port = 4800 Then
                                 OutputAdd("Sending Bytes: UDP Port 4800")
                                 AddStatusToList("4800", "SENT")
                             Else
                                 OutputAdd(String.Format("Connect: TCP Port {0}", port))

                             End If

                             Dim Result As Boolean = IsPortOpen(curr, port)
                             ' Skipped for 4800 because IsPortOpen already posts that port's
                             ' outcome row.
                             If port <> 4800 Then
                                 AddToList(port.ToString, Result)
                             End If

                             ButtonEnabled(True)
                         End Sub, 1000)

            TestResults.DataContext = list
            ResultHeader.Header = String.Format("Results for - {0}", curr)
  


    End Sub

    ''' <summary>
    ''' Empties both views. Reassigning the same collection as DataContext keeps the table bound to
    ''' list.
    ''' </summary>
    Private Sub ClearAll_Click(sender As Object, e As RoutedEventArgs) Handles ClearAll.Click
        output.Items.Clear()
        list.Clear()
        TestResults.DataContext = list
    End Sub

    Private Sub WebConsole_Click(sender As Object, e As RoutedEventArgs) Handles WebConsole.Click
        If IpToCheck.Text.Length > 0 Then
            If ipaddressRegex.IsMatch(IpToCheck.Text) = False Then
                Windows.Forms.MessageBox.Show("Invalid IP Address entered...please check IP and try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            Windows.Forms.MessageBox.Show("There was no IP Address entered...please try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If

        Process.Start("http://" & IpToCheck.Text)
    End Sub

    ''' <summary>
    ''' Runs only the four-ping part of the full sequence. It adds one SENT row now, then sends four
    ''' pings 1000 ms apart, each adding a RECEIVED or NO REPLY row, and re-enables the controls
    ''' after the fourth.
    ''' </summary>
    Private Sub NetworkConnection_Click(sender As Object, e As RoutedEventArgs) Handles NetworkConnection.Click
        Dim currIP As String = IpToCheck.Text
        Dim stripped As String
        Dim matchPattern As Regex = New Regex("([A-Z])([a-z]*)")

        If IpToCheck.Text.Length > 0 Then
            If ipaddressRegex.IsMatch(IpToCheck.Text) = False Then
                Windows.Forms.MessageBox.Show("Invalid IP Address entered...please check IP and try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Exit Sub
            End If
        Else
            Windows.Forms.MessageBox.Show("There was no IP Address entered...please try again...", "Error", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            Exit Sub
        End If

        list.Clear()
        output.Items.Clear()

        ConsoleHeaderMessage(String.Format("IP Address - {0}", IpToCheck.Text))

        OutputAdd(String.Format("Pinging - {0}", currIP))
        AddStatusToList("PING", "SENT")

        Try
            ButtonEnabled(False)

            ' The first ping fires 1000 ms after the click. Until then the header, the pinging
            ' line and the SENT row are the only output.
            ExecuteAfter(Sub()
                             rep = ping.Send(currIP)
                             If rep.Status = IPStatus.Success Then
                                 OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                 AddToList("PING", True)
                             Else
                                 stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                 OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                 AddToList("PING", False)
                             End If

                             ExecuteAfter(Sub()
                                              rep = ping.Send(currIP)
                                              If rep.Status = IPStatus.Success Then
                                                  OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                  AddToList("PING", True)
                                              Else
                                                  stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                  OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                  AddToList("PING", False)
                                              End If

                                              ExecuteAfter(Sub()
                                                               rep = ping.Send(currIP)
                                                               If rep.Status = IPStatus.Success Then
                                                                   OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                   AddToList("PING", True)
                                                               Else
                                                                   stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                   OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                   AddToList("PING", False)
                                                               End If

                                                               ExecuteAfter(Sub()
                                                                                rep = ping.Send(currIP)
                                                                                If rep.Status = IPStatus.Success Then
                                                                                    OutputAdd(String.Format("Reply From {0}: bytes={1} time={2}ms TTL={3}", currIP, rep.Buffer.Length, rep.RoundtripTime, rep.Options.Ttl))
                                                                                    AddToList("PING", True)
                                                                                Else
                                                                                    stripped = matchPattern.Replace(rep.Status.ToString, " $1$2")
                                                                                    OutputAdd(String.Format("{0} -{1}", currIP, stripped))
                                                                                    AddToList("PING", False)
                                                                                End If

                                                                                ButtonEnabled(True)
                                                                            End Sub, 1000)

                                                           End Sub, 1000)

                                          End Sub, 1000)

                         End Sub, 1000)


        Catch ex As Exception
        End Try

        ' Set immediately, as in Button_Click; the ping rows fill in as the timers fire.
        TestResults.DataContext = list
        ResultHeader.Header = "Results for - " & currIP
    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs) Handles About.Click
        ' Allows to locate the dialog in center of parent
        Dim dialog As New About
        dialog.Owner = Me
        dialog.ShowDialog()
    End Sub


    ''' <summary>
    ''' For any port but 4800, returns True when a TCP connect succeeds within 100 ms. For 4800 it
    ''' sends a fixed 8-byte datagram over UDP and waits up to 100 ms for a reply. That outcome is
    ''' reported through delayed console and table entries, which both callers rely on instead of
    ''' the return value.
    ''' </summary>
    Private Function IsPortOpen(Host As String, PortNumber As Integer) As Boolean
        Dim result As Boolean = True

        If PortNumber = 4800 Then
            Dim udpclient As UdpClient = Nothing
            Try
                ' Binds the local side to port 4800 as well. If that local port is already in use,
                ' the constructor throws and the catch reports NO REPLY.
                udpclient = New UdpClient(4800, AddressFamily.InterNetwork)
                Dim data As Byte() = {1, 0, 0, 8, 0, 0, 0, 0}
                Dim iep As IPEndPoint = New IPEndPoint(IPAddress.Parse(Host), 4800)
                Dim slicedstring As String()
                Dim encodedstring As String

                udpclient.Send(data, data.Length, iep)

                ' Set before Receive so that a silent device makes Receive throw after 100 ms,
                ' which lands in the catch below.
                udpclient.Client.ReceiveTimeout = 100

                ' Receive replaces iep with the sender's endpoint. BitConverter.ToString renders
                ' the reply as dash-joined hex pairs such as "01-00-...", so splitting on the dash
                ' gives one two-digit string per byte, indexed by byte position.
                encodedstring = BitConverter.ToString(udpclient.Receive(iep))
                slicedstring = Split(encodedstring, "-")

                ExecuteAfter(Sub()
                                 Try
                                     ' Bytes 14 to 19 are printed as a colon-separated MAC
                                     ' address. A reply shorter than 20 bytes makes this indexing
                                     ' throw inside the delayed action, which then logs and posts
                                     ' NO REPLY.
                                     OutputAdd(String.Format("Received Bytes: MOXA MAC Address - {0}:{1}:{2}:{3}:{4}:{5}", slicedstring(14), slicedstring(15), slicedstring(16), slicedstring(17), slicedstring(18), slicedstring(19)))
                                     AddStatusToList("4800", "RECEIVED")
                                 Catch ex As Exception
                                     OutputAdd("Received Bytes: ERROR! No packets received.")
                                     AddStatusToList("4800", "NO REPLY")
                                 End Try
                             End Sub, 250)

                result = True

                udpclient.Close()
            Catch ex As Exception
                ' Any failure while creating, sending or receiving ends here, including the
                ' receive timeout. The client is closed only if it was created, and NO REPLY is
                ' posted on the same 250 ms delay as the success path.
                If udpclient IsNot Nothing Then
                    udpclient.Close()
                End If
                ExecuteAfter(Sub()
                                 OutputAdd("Received Bytes: ERROR! No packets received.")
                                 AddStatusToList("4800", "NO REPLY")
                             End Sub, 250)
                result = False
            End Try
        Else

            Dim sock As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            'Initiates a connection to specified remote host.
            sock.BeginConnect(Host, PortNumber, Nothing, Nothing).AsyncWaitHandle.WaitOne(100, True)

            If sock.Connected Then
                sock.Close()
                result = True
            Else
                sock.Close()
                result = False
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs action once after the given delay on a thread pool thread, not the UI thread, which is
    ''' why the UI helpers below marshal themselves. The callback disposes its own timer after the
    ''' action returns, so each call yields a single run.
    ''' </summary>
    Public Shared Sub ExecuteAfter(ByVal action As System.Action, ByVal milliseconds As Integer)
        Dim tmr As Timer = Nothing

        tmr = New Timer(Sub(s)
                            action.Invoke()
                            tmr.Dispose()
                        End Sub, Nothing, milliseconds, 4294967285)
    End Sub

    ''' <summary>
    ''' Records a probe outcome as a table row. For PING, True and False become RECEIVED and NO
    ''' REPLY; any other test name gets OPEN or CLOSED. Called off the UI thread, it re-posts itself
    ''' with BeginInvoke and returns at once, so the row appears a little later. Posts of the same
    ''' priority run in the order they were queued.
    ''' </summary>
    Private Sub AddToList(ByVal test As String, ByVal result As Boolean)
        ' Make sure this is running on UI thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New System.Action(Of String, Boolean)(AddressOf AddToList), test, result)
            Exit Sub
        End If

        If test = "PING" Then
            list.Add(New Results(test, If(result = True, "RECEIVED", "NO REPLY")))
        Else
            list.Add(New Results(test, If(result = True, "OPEN", "CLOSED")))
        End If

    End Sub

    ''' <summary>
    ''' Adds a row with a caller-supplied status such as SENT or RECEIVED, using the same re-post
    ''' pattern as AddToList.
    ''' </summary>
    Private Sub AddStatusToList(ByVal test As String, ByVal status As String)
        ' Make sure this is running on UI thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New System.Action(Of String, String)(AddressOf AddStatusToList), test, status)
            Exit Sub
        End If

        list.Add(New Results(test, status))

    End Sub

    ''' <summary>
    ''' Sets the console header text, marshalled to the UI thread when called from a timer step.
    ''' </summary>
    Private Sub ConsoleHeaderMessage(ByVal message As String)
        ' Make sure this is running on UI thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New System.Action(Of String)(AddressOf ConsoleHeaderMessage), message)
            Exit Sub
        End If

        ConsoleHeader.Header = message
    End Sub

    Private Sub OutputAdd(ByVal message As String)
        ' Make sure this is running on UI thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New System.Action(Of String)(AddressOf OutputAdd), message)
            Exit Sub
        End If

        ' Uses a 12-hour clock without AM or PM, so a message logged at 14:05:09 shows as
        ' "[02:05:09] message".
        output.Items.Add(String.Format("[{0}] {1}", Date.Now.ToString("hh:mm:ss"), message))
    End Sub

    ''' <summary>
    ''' Enables or disables the address box and the run, clear and network connection buttons
    ''' together, and swaps the network connection icon to match.
    ''' </summary>
    Private Sub ButtonEnabled(ByVal state As Boolean)
        ' Load original button source images if control are enabled
        Dim networkConnectionImage As New Uri("Images/Network connection.png", UriKind.Relative)
        Dim networkConnectionDisable As New Uri("Images/NetworkConnectDisable.png", UriKind.Relative)

        ' Make sure this is running on UI thread
        If Not Dispatcher.CheckAccess Then
            Dispatcher.BeginInvoke(New System.Action(Of Boolean)(AddressOf ButtonEnabled), state)
            Exit Sub
        End If

        RunTest.IsEnabled = state
        IpToCheck.IsEnabled = state
        ClearAll.IsEnabled = state

        ' Update 5/12/14 - Disable or Enable Network Connection button
        If state = False Then
            NetworkConnection.IsEnabled = False
            NetworkSource.Source = New BitmapImage(networkConnectionDisable)
        ElseIf state = True Then
            NetworkConnection.IsEnabled = True
            NetworkSource.Source = New BitmapImage(networkConnectionImage)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first element whose runtime type is
    ''' exactly type, or Nothing if none is found. An element of a derived type does not match.
    ''' </summary>
    Function GetDescendantByType(element As Visual, type As Type) As Visual
        If element Is Nothing Then
            Return Nothing
        End If
        If element.GetType() Is type Then
            Return element
        End If
        Dim foundElement As Visual = Nothing
        ' Applying the template first creates the template's children, such as the ScrollViewer
        ' inside a list control, before the control has been rendered, so the child count below
        ' includes them.
        TryCast(element, FrameworkElement)?.ApplyTemplate()
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(element) - 1
            Dim visual As Visual = TryCast(VisualTreeHelper.GetChild(element, i), Visual)
            foundElement = GetDescendantByType(visual, type)
            If foundElement IsNot Nothing Then
                Exit For
            End If
        Next
        Return foundElement
    End Function

    ''' <summary>
    ''' Keeps the result table scrolled level with the console. Whichever control raised the event,
    ''' the console's vertical offset is copied to TestResults. Both ScrollViewers are looked up
    ''' again on each event.
    ''' </summary>
    Private Sub listview_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        Dim scroll = TryCast(GetDescendantByType(output, GetType(ScrollViewer)), ScrollViewer)
        Dim scroll2 = TryCast(GetDescendantByType(TestResults, GetType(ScrollViewer)), ScrollViewer)
        scroll2.ScrollToVerticalOffset(scroll.VerticalOffset)
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Index 0 is the default, so a click runs the full sequence unless the user picks a single
        ' port.
        ComboBox1.SelectedIndex = 0
        PortInfo.ToolTip = My.Resources.PortTooltip

        Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version

        Me.Title = "MOXA Port Test v" & assemblyVersion.ToString.Substring(0, 5)
    End Sub


End Class
