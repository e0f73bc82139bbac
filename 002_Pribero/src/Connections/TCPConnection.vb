Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Connections
    ''' <summary>
    ''' Ethernet link over a TcpClient. IsConnected returns _IsConnected, which only Connect and
    ''' Disconnect refresh, so it can stay True after the peer drops.
    ''' </summary>
    Public Class TCPConnection
        Implements IConnection, IConnectionIO

        'IConnection
        Private _IPAddress As String = ""
        Private _MACAddress As String = ""
        Private _Port As Integer
        Private _IsConnected As Boolean
        Private _availableData As Integer
        Protected Friend WithEvents _TCPSocket As System.Net.Sockets.TcpClient
        Private networkStream As NetworkStream
        Private _ReadTimeout As Integer
        Private _WriteTimeout As Integer
        Private _ConnectTimeList As New List(Of Long)

        'IDevice
        Private _Manufacturer As String
        Private _Model As String
        Private _ModelType As Type
        Private _Series As String
        ''' <summary>
        ''' Unit Serial Number, Set via UDP Broadcast which is then read by Public Property
        ''' </summary>
        ''' <remarks></remarks>
        Friend _SerialNumber As String
        ''' <summary>
        ''' Runs the polling loop that raises NewData. Connect starts it and Disconnect cancels it.
        ''' </summary>
        Private WithEvents _backgroundWorker As New System.ComponentModel.BackgroundWorker
        ''' <summary>
        ''' The last socket byte count seen. The worker compares against it, and Read updates it.
        ''' </summary>
        Private _previousAvailable As Integer = 0

        ''' <summary>
        ''' This constructor should never be used, only used by the base device class
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Constructs an Ethernet connection for the specified device model.
        ''' </summary>
        ''' <param name="model">Specifies the model of the device.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal model As System.Type)
            _TCPSocket = New TcpClient
            ' Default 10000 ms socket timeouts. The ReadTimeout and WriteTimeout setters replace
            ' them with twice the given value.
            _TCPSocket.SendTimeout = 10000
            _TCPSocket.ReceiveTimeout = 10000
            _IsConnected = False
            _availableData = 0
            _ModelType = model

            _Manufacturer = "Pribero Instruments, Inc"
            _backgroundWorker.WorkerSupportsCancellation = True
            'default values
            Select Case _ModelType
                Case GetType(Devices.DI710)
                    _Model = "DI-710"
                    _Series = "DI-710"
                Case GetType(Devices.DI718)
                    _Model = "DI-718"
                    _Series = "DI-718"
                Case GetType(Devices.DI718Bx)
                    _Model = "DI-718Bx"
                    _Series = "DI-718Bx"
                Case GetType(Devices.DI161)
                    _Model = "DI-161"
                    _Series = "DI-161"
                Case GetType(Devices.DI808)
                    _Model = "DI-808"
                    _Series = "DI-808"
                Case Else
                    Throw New NotSupportedException()
            End Select
        End Sub

#Region "IConnection"
        ''' <summary>
        ''' Gets or sets the IP Address of a DI-71B series device
        ''' </summary>
        ''' <value>String value IP Address</value>
        ''' <returns>A string of the IP Address of the device</returns>
        ''' <remarks></remarks>
        Public Property IPAddress() As String
            Get
                Return _IPAddress
            End Get
            Set(ByVal value As String)
                _IPAddress = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the MAC Address of a DI-71B series device
        ''' </summary>
        ''' <value>String value of MAC Address</value>
        ''' <returns>String value of MAC Address</returns>
        ''' <remarks></remarks>
        Public Property MACAddress() As String
            Get
                Return _MACAddress
            End Get
            Set(ByVal value As String)
                _MACAddress = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the Port of a DI-71B series device
        ''' </summary>
        ''' <value>Integer value of the Port</value>
        ''' <returns>Integer value of the Port</returns>
        ''' <remarks></remarks>
        Public Property Port() As Integer
            Get
                Return _Port
            End Get
            Set(ByVal value As Integer)
                _Port = value
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a write to this device may take before timing out.
        ''' </summary>
        ''' <value>The Write Timeout value, in milliseconds.</value>
        ''' <returns>The Write Timeout value, in milliseconds.</returns>
        ''' <remarks></remarks>
        Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
            Get
                Return _TCPSocket.SendTimeout
            End Get
            Set(ByVal value As Integer)
                _WriteTimeout = value
                ' The getter returns the socket value, so setting 500 reads back as 1000.
                _TCPSocket.SendTimeout = value * 2
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a read from this device may take before timing out.
        ''' </summary>
        ''' <value>The Read Timeout value, in milliseconds.</value>
        ''' <returns>The Read Timeout value, in milliseconds.</returns>
        ''' <remarks></remarks>
        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                Return _TCPSocket.ReceiveTimeout
            End Get
            Set(ByVal value As Integer)
                _ReadTimeout = value
                ' The getter returns the socket value, so setting 500 reads back as 1000.
                _TCPSocket.ReceiveTimeout = value * 2
            End Set
        End Property
        ''' <summary>
        ''' Makes a connection to a Gigabit Ethernet connected DI-71-S series device having the specified IP/MAC address and PORT.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Connect() Implements IConnection.Connect

            'Reset the connect state
            Dim ConnectLoopCounter As Integer = 0
            Dim connected As Boolean = False
            ConnectLoopCounter = 0
            Dim ConnectStopWatch As New Stopwatch

            ConnectStopWatch.Restart()

            While Not connected And ConnectLoopCounter < 5
                Try

                    Dim elapsedMs As Long

                    ConnectLoopCounter = ConnectLoopCounter + 1
                    ' The log files use relative paths, so they land in the current working
                    ' directory. If a log cannot be opened, the outer Catch takes it and the
                    ' attempt still counts.
                    Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                        SW.WriteLine(Now.ToString & "  Connect")
                    End Using

                    ' BeginConnect is skipped when an earlier attempt already left the socket
                    ' connected.
                    If Not _TCPSocket.Connected Then
                        'Added AsyncConnect Timeout routine 20130313
                        Dim IAsync As IAsyncResult = _TCPSocket.BeginConnect(_IPAddress, _Port, Nothing, Nothing)
                        Dim IAsyncWaitHandle As WaitHandle = IAsync.AsyncWaitHandle
                        Try
                            ' The wait is the socket's read timeout, 10000 ms unless ReadTimeout
                            ' was set.
                            If Not IAsyncWaitHandle.WaitOne(ReadTimeout, False) Then
                                ' Closing the socket abandons the pending connect; a new socket
                                ' with the same timeouts takes the next attempt.
                                Dim sendTimeout As Integer = _TCPSocket.SendTimeout, receiveTimeout As Integer = _TCPSocket.ReceiveTimeout
                                _TCPSocket.Close()
                                _TCPSocket = New TcpClient With {.SendTimeout = sendTimeout, .ReceiveTimeout = receiveTimeout}
                                elapsedMs = ConnectStopWatch.ElapsedMilliseconds
                                Using SW As New IO.StreamWriter("Connect.txt", True)
                                    SW.WriteLine(Now.ToString & "  connect timeout: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                                End Using
                                Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                                    SW.WriteLine(Now.ToString & "  connect timeout: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                                End Using
                                ' Continue While starts the next attempt and skips GetStream.
                                Continue While
                            End If
                        Catch ex As Exception
                            _TCPSocket.EndConnect(IAsync)
                            elapsedMs = ConnectStopWatch.ElapsedMilliseconds
                            Using SW As New IO.StreamWriter("Connect.txt", True)
                                SW.WriteLine(Now.ToString & "  connect error: " & ex.Message & "  time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                            End Using
                            Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                                SW.WriteLine(Now.ToString & "  connect error: " & ex.Message & "  time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                            End Using
                            Continue While
                        Finally
                        End Try
                    End If
                    ' GetStream throws when the socket is not connected. The outer Catch logs it
                    ' and the loop retries.
                    networkStream = _TCPSocket.GetStream()
                    _IsConnected = _TCPSocket.Connected
                    If _IsConnected Then

                        connected = True
                    Else
                        elapsedMs = ConnectStopWatch.ElapsedMilliseconds
                        Using SW As New IO.StreamWriter("Connect.txt", True)
                            SW.WriteLine(Now.ToString & "  connect time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                        End Using
                        Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                            SW.WriteLine(Now.ToString & "  connect time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                        End Using
                    End If
                Catch ex As Exception
                    _IsConnected = _TCPSocket.Connected

                    Dim elapsedMs As Long = ConnectStopWatch.ElapsedMilliseconds
                    Using SW As New IO.StreamWriter("Connect.txt", True)
                        SW.WriteLine(ex.Message & "  " & Now.ToString & "  connect time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                    End Using
                    Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                        SW.WriteLine(ex.Message & "  " & Now.ToString & "  connect time: " & elapsedMs & "   counter: " & ConnectLoopCounter.ToString)
                    End Using
                End Try
            End While

            ' Reached after a success or after five failures. This method does not throw for a
            ' failed connect, so callers must check IsConnected.
            ConnectStopWatch.Stop()
            Dim totalElapsedMs As Long = ConnectStopWatch.ElapsedMilliseconds
            Using SW As New IO.StreamWriter("Connect.txt", True)
                SW.WriteLine(Now.ToString & "  connect time: " & totalElapsedMs & "   counter: " & ConnectLoopCounter.ToString)
            End Using
            Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                SW.WriteLine(Now.ToString & "  connect time: " & totalElapsedMs & "   counter: " & ConnectLoopCounter.ToString)
            End Using

            ' The worker starts only for a connection, and only once: a second Connect with no
            ' Disconnect between finds it running.
            If _IsConnected AndAlso Not _backgroundWorker.IsBusy Then _backgroundWorker.RunWorkerAsync()

        End Sub
        ''' <summary>
        ''' Disconnects device
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Disconnect() Implements IConnection.Disconnect
            Try
                Using SW As New IO.StreamWriter("ConnectTimes.txt", True)
                    SW.WriteLine(Now.ToString & "  Disconnect")
                End Using

                ' networkStream is Nothing if Connect never reached GetStream. That exception
                ' lands in the Catch, and Finally still cancels the worker.
                Dim sendTimeout As Integer = _TCPSocket.SendTimeout, receiveTimeout As Integer = _TCPSocket.ReceiveTimeout
                networkStream.Close()
                ' Close disposes the TcpClient, so a new one with the same timeouts takes its
                ' place for the next Connect.
                _TCPSocket.Close()
                _TCPSocket = New TcpClient With {.SendTimeout = sendTimeout, .ReceiveTimeout = receiveTimeout}

                _IsConnected = _TCPSocket.Connected
            Catch ex As Exception
                If (_TCPSocket.Client Is Nothing) Then
                    _IsConnected = False
                Else
                    _IsConnected = _TCPSocket.Connected
                End If
            Finally
                ' CancelAsync only sets a flag. The worker loop exits on its next check, so a new
                ' worker takes its place for a Connect that comes before then.
                _backgroundWorker.CancelAsync()
                _backgroundWorker = New System.ComponentModel.BackgroundWorker With {.WorkerSupportsCancellation = True}
            End Try
        End Sub
        ''' <summary>
        ''' Gets whether or not the device is currently connected
        ''' </summary>
        ''' <value></value>
        ''' <returns>True if the device is connected, false otherwise</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
            Get
                Return _IsConnected
            End Get
        End Property
        ''' <summary>
        ''' Returns the device manufacturer name
        ''' </summary>
        ''' <value></value>
        ''' <returns>Returns the string name "Pribero Instruments, Inc"</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Manufacturer() As String Implements IConnection.Manufacturer
            Get
                Return _Manufacturer
            End Get
        End Property
        ''' <summary>
        ''' Returns the device model as a string
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device model.</returns>
        ''' <remarks>e.g. "DI-718", "DI-71-S"</remarks>
        Public ReadOnly Property Model() As String Implements IConnection.Model
            Get
                Return _Model
            End Get
        End Property
        ''' <summary>
        ''' Returns the device model as a type
        ''' </summary>
        ''' <value></value>
        ''' <returns>A type indicating the device model.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ModelType() As System.Type Implements IConnection.ModelType
            Get
                Return _ModelType
            End Get
        End Property
        ''' <summary>
        ''' Returns the device series as a string
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device series.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Series() As String Implements IConnection.Series
            Get
                Return _Series
            End Get
        End Property

#End Region


        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                ' The count of bytes waiting in the socket buffer. It is also cached in
                ' _availableData.
                _availableData = _TCPSocket.Available
                Return _availableData
            End Get
        End Property
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            Try
                ' Blocks until data arrives or ReceiveTimeout elapses. Returns 0 when the remote
                ' side closed. Any exception, including a timeout, becomes -1.
                Dim retSize As Integer = networkStream.Read(buffer, offset, size)
                ' Storing the remaining count keeps the worker from treating the drop caused by
                ' this read as new data.
                _previousAvailable = _TCPSocket.Available
                Return retSize
            Catch ex As Exception
                Return -1
            End Try

        End Function
        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            Try
                ' Returns 0 on success and -1 on any failure. UsbConnection.Write returns size
                ' instead.
                networkStream.Write(buffer, offset, size)
                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function
#Region "Events"
        ''' <summary>
        ''' Occurs when new data is available.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Event NewData As NewDataEventHandler Implements IConnectionIO.NewData
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            ' The sender argument is ignored; Me is always passed.
            RaiseEvent NewData(Me, e)
        End Sub
        Private Sub _BackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _backgroundWorker.DoWork
            ' Runs on a thread-pool thread, so NewData handlers run there and must marshal to any
            ' UI thread themselves.
            While Not CType(sender, System.ComponentModel.BackgroundWorker).CancellationPending
                ' Exceptions, such as from a closed socket, are swallowed, so the loop ends only
                ' through cancellation.
                Try
                    ' Fires on any change in the count, up or down. The 50 ms sleep only follows a
                    ' raised event.
                    If _TCPSocket.Available <> _previousAvailable Then
                        _previousAvailable = _TCPSocket.Available
                        RaiseEvent NewData(Me, e)
                        Thread.Sleep(50)
                    End If
                Catch ex As Exception

                End Try
            End While
        End Sub
#End Region
    End Class
End Namespace
