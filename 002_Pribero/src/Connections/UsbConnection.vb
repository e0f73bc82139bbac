Imports System.IO.Ports
Namespace Connections
    ''' <summary>
    ''' USB serial link over a SerialPort. IsConnected reads IsOpen directly, so it always reflects
    ''' the port state.
    ''' </summary>
    Public Class UsbConnection
        Implements IConnection, IConnectionIO

        'Constants
        Friend Const VID_Pribero_S As String = "VID_0683"

        Protected Friend WithEvents _SerialPort As SerialPort
        Private _Manufacturer As String
        Private _Model As String
        Private _ModelType As Type
        Private _Series As String

        ''' <summary>
        ''' This constructor should never be used, only used by generic constraint new()
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Constructs a UsbConnection for the specified device model.
        ''' </summary>
        ''' <param name="model">Specifies the model of device.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal model As System.Type)
            _ModelType = model
            _Manufacturer = "Pribero Instruments, Inc"
            ' 115200 baud unless the model sets its own rate below; SerialPort defaults apply to
            ' any other setting not made below, including the DI-145, DI-149 and DI-155 cases.
            _SerialPort = New SerialPort With {.BaudRate = 115200}

            ' Any model type not listed throws NotSupportedException before the port settings are
            ' finished.
            Select Case _ModelType
                Case GetType(Devices.DI145)
                    _Model = "DI-145"
                    _Series = "DI-145"
                Case GetType(Devices.DI149)
                    _Model = "DI-149"
                    _Series = "DI-149"
                Case GetType(Devices.DI155)
                    _Model = "DI-155"
                    _Series = "DI-155"
                Case GetType(Devices.DI710)
                    _Model = "DI-710"
                    _Series = "DI-710"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Handshake.RequestToSend 'USB-STG
                Case GetType(Devices.DI718)
                    _Model = "DI-718"
                    _Series = "DI-718"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Handshake.RequestToSend 'USB-STG or K-TC
                Case GetType(Devices.DI718Bx)
                    _Model = "DI-718Bx"
                    _Series = "DI-718Bx"
                    _SerialPort.BaudRate = 38400
                    _SerialPort.Handshake = Handshake.RequestToSend 'USB-STB
                Case GetType(Devices.DI245)
                    _Model = "DI-245"
                    _Series = "DI-245"
                    _SerialPort.BaudRate = 115200
                    _SerialPort.Handshake = Handshake.RequestToSend
                Case GetType(Devices.DI808)
                    _Model = "DI-808"
                    _Series = "DI-808"
                    _SerialPort.BaudRate = 115200
                    _SerialPort.Handshake = Handshake.RequestToSend
                Case GetType(Devices.DI2008)
                    _Model = "DI-2008"
                    _Series = "DI-2008"
                    _SerialPort.BaudRate = 115200
                    _SerialPort.Handshake = Handshake.RequestToSend
                Case Else
                    Throw New NotSupportedException()
            End Select
            ' DataReceived fires as soon as one byte arrives, so NewData may be raised for partial
            ' messages.
            _SerialPort.ReceivedBytesThreshold = 1
            ' These 500 ms defaults match the interface remarks.
            _SerialPort.ReadTimeout = 500
            _SerialPort.WriteTimeout = 500
            ' NewLine applies only to ReadLine and WriteLine. Read and Write here ignore it.
            _SerialPort.NewLine = ControlChars.Cr
        End Sub


        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a read from this device may take before timing out.
        ''' </summary>
        ''' <value>The Read Timeout value, in milliseconds.</value>
        ''' <returns>The Read Timeout value, in milliseconds. A value of 0 means an infinite timeout.</returns>
        ''' <remarks>The default value is 500 ms.</remarks>
        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                ' SerialPort.InfiniteTimeout (-1) is reported as 0 to match the interface
                ' contract.
                If _SerialPort.ReadTimeout = SerialPort.InfiniteTimeout Then
                    Return 0
                Else
                    Return _SerialPort.ReadTimeout
                End If
            End Get
            Set(ByVal value As Integer)
                ' 0 means infinite. Negative values are ignored and the previous timeout is kept.
                If value = 0 Then
                    _SerialPort.ReadTimeout = SerialPort.InfiniteTimeout
                ElseIf value > 0 Then
                    _SerialPort.ReadTimeout = value
                End If

            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a write to this device may take before timing out.
        ''' </summary>
        ''' <value>The Write Timeout value, in milliseconds.</value>
        ''' <returns>The Write Timeout value, in milliseconds. A value of 0 means an infinite timeout.</returns>
        ''' <remarks>The default value is 500 ms.</remarks>
        Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
            Get
                If _SerialPort.WriteTimeout = SerialPort.InfiniteTimeout Then
                    Return 0
                Else
                    Return _SerialPort.WriteTimeout
                End If
            End Get
            Set(ByVal value As Integer)
                If value = 0 Then
                    _SerialPort.WriteTimeout = SerialPort.InfiniteTimeout
                ElseIf value > 0 Then
                    _SerialPort.WriteTimeout = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Opens a connection to this device.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Connect() Implements IConnection.Connect
            ' Open throws if the port is already open or PortName is invalid. That happens before
            ' AddHandler, so a repeated Connect never attaches a second handler.
            _SerialPort.Open()
            ' SerialPort raises DataReceived on a secondary thread, so NewData handlers run there.
            AddHandler _SerialPort.DataReceived, AddressOf OnNewData
        End Sub
        ''' <summary>
        ''' Closes the connection
        ''' </summary>
        ''' <remarks>When a connection is closed, the device will receive a loss-of-data-stream error, causing any output synchronization strategies to be reset.</remarks>
        Public Sub Disconnect() Implements IConnection.Disconnect
            Try
                ' The handler is removed first so no NewData fires during the close. Removing it
                ' when it was never added does nothing.
                RemoveHandler _SerialPort.DataReceived, AddressOf OnNewData
                ' DiscardInBuffer throws on a closed port. The exception is swallowed, so
                ' Disconnect on a closed port has no effect.
                _SerialPort.DiscardInBuffer()
                _SerialPort.Close()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Gets whether or not the device is connected.
        ''' </summary>
        ''' <value></value>
        ''' <returns>True if the device is connected, false otherwise</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
            Get
                Return _SerialPort.IsOpen
            End Get
        End Property
        ''' <summary>
        ''' Return the manufacturer name of this device
        ''' </summary>
        ''' <value></value>
        ''' <returns>Returns the string value "Pribero Instruments, Inc"</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Manufacturer() As String Implements IConnection.Manufacturer
            Get
                Return _Manufacturer
            End Get
        End Property
        ''' <summary>
        ''' Returns the model of this device as a string
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device model.</returns>
        ''' <remarks></remarks>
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
        ''' Gets the series of this device
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device series.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Series() As String Implements IConnection.Series
            Get
                Return _Series
            End Get
        End Property
        'USB Serial Port Reading and Writing
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            ' Blocks until at least one byte arrives or ReadTimeout throws TimeoutException, which
            ' is not caught here. The return value is the count of bytes read, at most size.
            Return _SerialPort.Read(buffer, offset, size)
        End Function
        ''' <summary>
        ''' Transmits the contents of a byte array to the device.
        ''' </summary>
        ''' <param name="buffer">Byte array containing the data that is to be written. The buffer parameter must be big enough to hold as many elements as specified by size.</param>
        ''' <param name="offset">The zero-based byte offset in the buffer parameter at which to begin copying bytes to the device.</param>
        ''' <param name="size">The number of bytes to write. The return value is the actual number of bytes that were transmitted. An exception is thrown if the Write operation cannot transmit size bytes.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            ' Blocks until all bytes are queued or WriteTimeout throws TimeoutException.
            ' Exceptions propagate, unlike TCPConnection.Write.
            _SerialPort.Write(buffer, offset, size)
            Return size
        End Function
        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                Return _SerialPort.BytesToRead
            End Get
        End Property
#Region "Events"
        ''' <summary>
        ''' Occurs when new data is available.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Event NewData As NewDataEventHandler Implements IConnectionIO.NewData
        Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent NewData(Me, e)
        End Sub
#End Region

        ''' <summary>
        ''' When connection is UsbConnection, Gets or sets the COM port that this device uses.
        ''' </summary>
        ''' <value></value>
        ''' <returns>The COM Port of the device specified as a String value.</returns>
        ''' <remarks></remarks>
        Public Property Port As String
            Get
                Return _SerialPort.PortName
            End Get
            Set(ByVal value As String)
                ' SerialPort rejects a PortName change while open, so set Port before Connect.
                _SerialPort.PortName = value
            End Set
        End Property

    End Class
End Namespace
