' Drives a DI-710 over an IConnection that must also implement IConnectionIO. Start resets the
' ring state, derives clock dividers for the requested rate, reads calibration factors, sends the
' scan list and dividers, then writes "S1" and waits for it to come back. Once _acquiring is set,
' each NewData event from the connection runs ProcessBinaryData. It reads whole scans, checks a
' sync bit in each sample and converts it, and writes the value both to the shared interleaved
' ring _DataBuffer and to the owning channel's own ring. Heads, tails and wrap counts live in
' fields that the channel classes also read and set; CalculateAvailableScans compares them under
' SyncLock Me, and NewData is raised when the count reaches NewDataMinimum. Setup commands are
' followed by waits of up to 10 seconds, after which the replies are mostly read and dropped.
Imports System.Threading
Imports System.Text
Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices
    ''' <summary>
    ''' The device state that the DI-710 channel classes read and set. The DI-710 and the DI-161,
    ''' whose channels are DI-710 channels, both derive from it.
    ''' </summary>
    Public MustInherit Class DI710Family
        ''' <summary>
        ''' The scan rate the next Start derives the dividers from; Start replaces it with the rate
        ''' they give.
        ''' </summary>
        Friend _SampleRate As Double
        ''' <summary>
        ''' Clock that both dividers divide. New sets 14400, and the rate formulas in
        ''' DeriveClockDividers and DeriveSampleRate divide it by the divider products.
        ''' </summary>
        Friend _BaseClockFrequency As Double
        ''' <summary>
        ''' Two entries: index 0 is the sample divider (0..255) and index 1 the burst divider
        ''' (0..32767), both written by DeriveClockDividers. They hold whole numbers as Double and
        ''' are converted with CType to Int32 before hex formatting.
        ''' </summary>
        Friend _ClockDivider As List(Of Double)
        ' _tailIndex provide the index to where data should come when it is requested
        Friend _interleavedTailIndex As Integer = 0
        ' _channelsEnabled count of all channels enabled and sampling
        Friend _channelsEnabled As Integer = 0
        ' The ring wrap count of the interleaved tail, set with it by a channel's GetData.
        Friend _previousWrapCount As Integer = 0
        ''' <summary>
        ''' Added to the enabled-channel count wherever the dividers or the derived rate are
        ''' computed, so it enters each rate formula as extra channels would.
        ''' </summary>
        Friend _StorageEnabled As Integer = 0
        ''' <summary>
        ''' When True, the divider search starts at 0 instead of 13.
        ''' </summary>
        Friend _PGHFlag As Boolean = False

        ''' <summary>
        ''' DI710 recounts its channels here and stores the result in _channelsEnabled as a side
        ''' effect.
        ''' </summary>
        Public MustOverride ReadOnly Property ChannelsEnabled As Integer
    End Class

    ''' <summary>
    ''' Owns the 17 channels, the connection, the interleaved ring buffer and the command sequences
    ''' for setup, start and stop; ProcessBinaryData fills the channels' own buffers.
    ''' </summary>
    Public Class DI710
        Inherits DI710Family
        Implements IDevice

#Region "Class Member Declarations"
        Friend Const ModelName As String = "DI-710"
        ''' <summary>
        ''' Seventeen channels built in New, each at a list index equal to its channel number: 0 to
        ''' 15 analog, 16 digital. ProcessBinaryData and ChannelsEnabled index this list by number,
        ''' so that order must hold.
        ''' </summary>
        Private _Channels As List(Of IChannel)
        Private _Description As String
        ''' <summary>
        ''' Public and WithEvents, but no Handles clause uses it; the NewData handler is attached
        ''' only in the Connection setter, so assigning this field directly leaves incoming data
        ''' unprocessed.
        ''' </summary>
        Public WithEvents _Connection As Pribero.Connections.IConnection = Nothing
        ''' <summary>
        ''' Enabled channels in _Channels order, rebuilt by SetUpScanList. Position p in the
        ''' interleaved ring belongs to _scanList(p Mod _channelsEnabled), which is how
        ''' ProcessBinaryData routes each sample.
        ''' </summary>
        Private _scanList As List(Of IChannel)
        ''' <summary>
        ''' Set by Start on success and cleared by Stop; reported by IsRunning.
        ''' </summary>
        Private _Running As Boolean
        ' _acquiring indicates that acquisition has been requested. It only takes effect when base disovers it.
        Private _acquiring As Boolean
        ''' <summary>
        ''' NewData is raised only when at least this many scans are available; with 0 it is raised
        ''' after every batch.
        ''' </summary>
        Private _newDataMinimum As Integer

        ' _headIndex provides the index to new data entering the ring buffer
        Friend _headIndex As Integer = 0
        ' _dataBuffer is the common ring buffer for all the channels. 
        Private _DataBuffer As Short()
        ' The ring wrap count of the head; _previousWrapCount is the tail's.
        Friend _currentWrapCount As Integer = 0
        Private _asciData As String = ""
        ' _availableScans is a count of interleaved non-overridden scans in the ring buffer
        Private _availableScans As Integer = 0
        ''' <summary>
        ''' Four scale factors indexed by a channel's _GainIndex. New sets 32768.0. GetCalConstants
        ''' replaces each with a four-hex-digit value read from the device divided by 32768, so a
        ''' read value of 32768 gives 1.0.
        ''' </summary>
        Private _CalConstant(3) As Double
        ''' <summary>
        ''' Typed references to the same objects held in _Channels, used to copy the head's wrap
        ''' count into every channel when the ring wraps.
        ''' </summary>
        Private ch0 As DI710AnalogVoltageIn
        Private ch1 As DI710AnalogVoltageIn
        Private ch2 As DI710AnalogVoltageIn
        Private ch3 As DI710AnalogVoltageIn
        Private ch4 As DI710AnalogVoltageIn
        Private ch5 As DI710AnalogVoltageIn
        Private ch6 As DI710AnalogVoltageIn
        Private ch7 As DI710AnalogVoltageIn
        Private ch8 As DI710AnalogVoltageIn
        Private ch9 As DI710AnalogVoltageIn
        Private ch10 As DI710AnalogVoltageIn
        Private ch11 As DI710AnalogVoltageIn
        Private ch12 As DI710AnalogVoltageIn
        Private ch13 As DI710AnalogVoltageIn
        Private ch14 As DI710AnalogVoltageIn
        Private ch15 As DI710AnalogVoltageIn
        Private ch16 As DI710Digital

#End Region


        ''' <summary>
        ''' The locks in this class take SyncLock Me rather than this object.
        ''' </summary>
        Friend Lockobject As New Object
        Private _serialNumber As String

        ''' <summary>
        ''' Raised from ProcessBinaryData after its lock is released, on the thread that raised the
        ''' connection's NewData.
        ''' </summary>
        Public Event NewData As NewDataEventHandler Implements IDevice.NewData
        ''' <summary>
        ''' Raised from ProcessBinaryData while SyncLock Me is held, so a handler must not wait on
        ''' another thread that needs this lock.
        ''' </summary>
        Public Event Gap As GapEventHandler Implements IDevice.Gap

        ''' <summary>
        ''' Several fields are assigned twice, and the second block sets the state after
        ''' construction: a requested rate of 100, dividers {144, 0} in a new list, and calibration
        ''' factors of 32768.0 until Start reads them.
        ''' </summary>
        Sub New()
            _scanList = New List(Of IChannel)
            _BaseClockFrequency = 14400
            _acquiring = False
            _Running = False
            _newDataMinimum = 0
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(0)
            _ClockDivider.Add(0)
            _Channels = New List(Of IChannel)
            ' Each channel gets this device as its owner and its number, analog 0..15 then digital
            ' 16, added in order so that the list index equals the number.
            ch0 = New DI710AnalogVoltageIn(Me)
            ch0._ChannelNumber = 0
            _Channels.Add(ch0)
            ch1 = New DI710AnalogVoltageIn(Me)
            ch1._ChannelNumber = 1
            _Channels.Add(ch1)
            ch2 = New DI710AnalogVoltageIn(Me)
            ch2._ChannelNumber = 2
            _Channels.Add(ch2)
            ch3 = New DI710AnalogVoltageIn(Me)
            ch3._ChannelNumber = 3
            _Channels.Add(ch3)
            ch4 = New DI710AnalogVoltageIn(Me)
            ch4._ChannelNumber = 4
            _Channels.Add(ch4)
            ch5 = New DI710AnalogVoltageIn(Me)
            ch5._ChannelNumber = 5
            _Channels.Add(ch5)
            ch6 = New DI710AnalogVoltageIn(Me)
            ch6._ChannelNumber = 6
            _Channels.Add(ch6)
            ch7 = New DI710AnalogVoltageIn(Me)
            ch7._ChannelNumber = 7
            _Channels.Add(ch7)
            ch8 = New DI710AnalogVoltageIn(Me)
            ch8._ChannelNumber = 8
            _Channels.Add(ch8)
            ch9 = New DI710AnalogVoltageIn(Me)
            ch9._ChannelNumber = 9
            _Channels.Add(ch9)
            ch10 = New DI710AnalogVoltageIn(Me)
            ch10._ChannelNumber = 10
            _Channels.Add(ch10)
            ch11 = New DI710AnalogVoltageIn(Me)
            ch11._ChannelNumber = 11
            _Channels.Add(ch11)
            ch12 = New DI710AnalogVoltageIn(Me)
            ch12._ChannelNumber = 12
            _Channels.Add(ch12)
            ch13 = New DI710AnalogVoltageIn(Me)
            ch13._ChannelNumber = 13
            _Channels.Add(ch13)
            ch14 = New DI710AnalogVoltageIn(Me)
            ch14._ChannelNumber = 14
            _Channels.Add(ch14)
            ch15 = New DI710AnalogVoltageIn(Me)
            ch15._ChannelNumber = 15
            _Channels.Add(ch15)
            ch16 = New DI710Digital(Me)
            ch16._ChannelNumber = 16
            _Channels.Add(ch16)

            _CalConstant(0) = 32768.0
            _CalConstant(1) = 32768.0
            _CalConstant(2) = 32768.0
            _CalConstant(3) = 32768.0

            _SampleRate = 100
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0
            _BaseClockFrequency = 14400
            ' Replaces the list made above; BurstRateDivider reports {144, 0} until a Start
            ' derives new dividers.
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(144)
            _ClockDivider.Add(0)
            _serialNumber = ""
        End Sub

        ''' <summary>
        ''' Scans ready in the interleaved ring, computed on demand under the same lock
        ''' ProcessBinaryData writes under, so the indices and wrap counts are read together.
        ''' </summary>
        Public ReadOnly Property NumberOfScansAvailable As Integer

            Get
                SyncLock Me
                    Return CalculateAvailableScans
                End SyncLock
            End Get

        End Property

        Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Returns a new list on every call, so adding or removing entries does not change the
        ''' device's channels, although the channel objects themselves are shared.
        ''' </summary>
        Public ReadOnly Property Channels() As System.Collections.Generic.List(Of IChannel) Implements IDevice.Channels
            Get
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        ''' <summary>
        ''' Queries the device on the first read while the cache is empty and keeps the reply;
        ''' Connect also fills the cache. Exceptions from GetSerialNumber pass through to the
        ''' caller.
        ''' </summary>
        ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
            Get
                Try
                    If _serialNumber = "" Then
                        _serialNumber = GetSerialNumber()
                    End If
                    Return _serialNumber
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
        End Property


        ''' <summary>
        ''' The connection must implement IConnectionIO, or the cast throws after the field has
        ''' already been set. Each set adds an OnNewData handler and none is removed here, so
        ''' assigning the same connection twice runs OnNewData twice per event.
        ''' </summary>
        Public Property Connection() As Pribero.Connections.IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As Pribero.Connections.IConnection)
                _Connection = value
                AddHandler CType(_Connection, IConnectionIO).NewData, AddressOf OnNewData
            End Set
        End Property

        ''' <summary>
        ''' Pulls scans from every enabled channel and interleaves them into buffer from offset.
        ''' Each channel's samples go into a queue first; then, for each scan, one value per channel
        ''' is written in _Channels order. Example: channels A and B with scans = 3 write A0 B0 A1
        ''' B1 A2 B2 at offset..offset+5. Returns scans, which is the loop counter after the last
        ''' pass (0 when scans is 0), or -1 if anything throws.
        ''' </summary>
        Public Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
            Dim i As Integer   ' scan
            Dim j As Integer
            Dim ch As IIn
            Dim currentSample As Integer = 0
            Dim available As Integer = 0
            Dim tempScans As Integer
            Dim totalAvailable As Integer = 0
            Dim tempBuffer As Short()
            Try


                tempScans = scans
                currentSample = 0
                available = 0
                Dim qList As System.Collections.Generic.List(Of Queue(Of Short)) = New List(Of Queue(Of Short))
                Dim q As Queue(Of Short)
                ' The loop variable is IIn, so a channel that does not implement it fails the cast
                ' and the method returns -1.
                For Each ch In Channels
                    If ch.Enabled Then
                        ' Spins without sleeping until Available reaches scans. available is not
                        ' reset between channels, so it carries its last value into the next
                        ' enabled channel.
                        Do While available < scans
                            available = ch.Available
                        Loop
                        ' Holds scans + 1 elements; the interleaving loop dequeues only scans of
                        ' them.
                        tempBuffer = New Short(scans) {}
                        ch.GetData(tempBuffer, 0, scans)
                        q = New Queue(Of Short)(tempBuffer)
                        qList.Add(q)
                    End If
                Next
                For i = 0 To scans - 1
                    ' Relies on _channelsEnabled matching the number of queues built above. That
                    ' field holds the count from Start or from the last read of ChannelsEnabled.
                    For j = 0 To _channelsEnabled - 1
                        ' SetValue stores each Short into the T array, so a T that cannot take a
                        ' Short throws and the method returns -1.
                        buffer.SetValue(qList.Item(j).Dequeue, offset)
                        offset += 1
                    Next
                Next
                Return i
            Catch ex As Exception
                Return -1
            End Try
        End Function

        Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
                Return _Running
            End Get
        End Property

        Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
            Get
                Return _BaseClockFrequency
            End Get
        End Property

        ''' <summary>
        ''' A copy of both dividers: index 0 is the sample divider, index 1 the burst divider.
        ''' </summary>
        Public ReadOnly Property BurstRateDivider As System.Collections.Generic.List(Of Double) Implements IDevice.BurstRateDivider
            Get
                Return New List(Of Double)(_ClockDivider)
            End Get
        End Property

        Public Property NewDataMinimum As Integer Implements Pribero.Devices.IDevice.NewDataMinimum
            Get
                Return _newDataMinimum
            End Get
            Set(ByVal value As Integer)
                _newDataMinimum = value
            End Set
        End Property

        ''' <summary>
        ''' Counts enabled channels 0 through 16 and writes the total to _channelsEnabled.
        ''' ProcessBinaryData divides by that field, so reading this property during acquisition
        ''' after changing Enabled flags changes how incoming samples are routed.
        ''' </summary>
        Public Overrides ReadOnly Property ChannelsEnabled As Integer
            Get
                Dim ch As Integer
                _channelsEnabled = 0
                For ch = 0 To 16
                    If Channels(ch).Enabled Then
                        _channelsEnabled += 1
                    End If
                Next
                Return _channelsEnabled
            End Get
        End Property

#Region "Public Methods"
        ''' <summary>
        ''' Success requires IsConnected after Connect and a reply to the serial number query, which
        ''' the device is given 10 seconds to send.
        ''' </summary>
        Public Function Connect() As StartResultCode
            Try
                _Connection.Connect()
                If _Connection.IsConnected Then
                    ' GetSerialNumber throws if no usable reply follows the query, and the Catch
                    ' turns that into GeneralFailure even though the link is open.
                    _serialNumber = GetSerialNumber()
                    Return StartResultCode.Success
                End If
                Return StartResultCode.GeneralFailure
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function
        ''' <summary>
        ''' Success means IsConnected reads False after Disconnect. Any exception, including one
        ''' from a connection that was never set, gives GeneralFailure.
        ''' </summary>
        Public Function DisConnect() As StartResultCode
            Try
                _Connection.Disconnect()
                If Not _Connection.IsConnected Then
                    Return StartResultCode.Success
                End If
                Return StartResultCode.GeneralFailure
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function
        ''' <summary>
        ''' The steps must stay in this order. The enabled channels are counted before the rate is
        ''' derived and the "C" count is sent. The scan list must be in place before the ring
        ''' buffer is sized from _channelsEnabled. _acquiring is set last, so OnNewData ignores
        ''' every byte that arrives during setup.
        ''' </summary>
        Public Function Start() As StartResultCode Implements IDevice.Start
            Dim SetupResults As Integer
            Dim messageString As String
            Dim foundStatusMessage As Boolean
            Dim buffer As Byte()
            Dim responseString As String
            Dim sw As Stopwatch
            Dim numberOfBytes As Integer
            Dim derivedSampleRate As Double
            Dim outBufferSize As Integer
            Dim outBuffer As Byte()
            Dim outBufferString As String
            Dim bytesRead As Integer
            Dim i As Integer
            Dim bytesAvailable As Integer
            Try

                ' setup class members as globals
                foundStatusMessage = False
                ' Rewinds the interleaved ring indices and wrap counts so that
                ' CalculateAvailableScans starts from zero.
                _headIndex = 0
                _interleavedTailIndex = 0
                _availableScans = 0
                _currentWrapCount = 0
                _previousWrapCount = 0
                _asciData = ""
                ' setup channel members
                ResetChannels()

                ' set the sample rate for the scan list
                _channelsEnabled = ChannelsEnabled
                ' The return value is not checked. With no enabled channel or a negative rate,
                ' DeriveClockDividers leaves the previous dividers in place, and the rate is
                ' recomputed from them.
                derivedSampleRate = DeriveSampleRate(_SampleRate)  ' passes in _channelsEnabled and _StorageEnabled

                ' open the device
                If Not _Connection.IsConnected Then
                    _Connection.Connect()
                End If
                ' Drains whatever the device sent before setup; the bytes are read and dropped.
                If CType(_Connection, IConnectionIO).Available > 0 Then

                    outBufferSize = CType(_Connection, IConnectionIO).Available

                    outBuffer = New Byte(outBufferSize - 1) {}
                    bytesRead = CType(_Connection, IConnectionIO).Read(outBuffer, 0, outBufferSize)
                    outBufferString = Encoding.ASCII.GetString(outBuffer)
                End If

                ' get calibration constants

                SetupResults = GetCalConstants()
                ' A missing or short calibration reply ends Start here, before the scan list is
                ' sent.
                If SetupResults < 0 Then
                    Return StartResultCode.GeneralFailure
                End If
                'end of getcalconstants

                ' setup the scan list
                SetupResults = SetUpScanList()
                ' SetUpScanList returns the scan-list count, which here equals the enabled count
                ' found above.
                If SetupResults >= 0 Then
                    _channelsEnabled = SetupResults
                Else
                    Return StartResultCode.GeneralFailure
                End If
                ' end of setup scan list
                SetupResults = SendClockDividers(_SampleRate)
                If SetupResults >= 0 Then
                Else
                    Return StartResultCode.GeneralFailure
                End If


                ' Set up ring buffer sizes and intialize variables
                SetupResults = _channelsEnabled * 1000000
                _DataBuffer = New Short(SetupResults - 1) {}
                ' Pauses 100 ms, then rewinds the indices again before the "S1" exchange.
                Thread.Sleep(100)
                _headIndex = 0
                _interleavedTailIndex = 0
                _currentWrapCount = 0
                _availableScans = 0
                ' Sends a NUL and "S1", then waits below for the same two characters to come back.
                messageString = ChrW(0) & "S1"

                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(messageString), 0, Len(messageString))
                messageString = "S1"
                ' Reads one byte at a time so that bytes after the echo stay in the connection's
                ' input. _acquiring is still False, so ProcessBinaryData takes them on the next
                ' NewData event.
                buffer = New Byte(0) {}
                responseString = ""
                sw = New Stopwatch
                sw.Start()
                ' Without the echo within 10 seconds, Start fails.
                Do While Not foundStatusMessage And sw.ElapsedMilliseconds < 10000

                    Thread.Sleep(5)
                    If CType(_Connection, IConnectionIO).Available > 0 Then
                        bytesRead = CType(_Connection, IConnectionIO).Read(buffer, 0, 1)
                        responseString = responseString & Encoding.ASCII.GetString(buffer)
                        If responseString = messageString Then
                            foundStatusMessage = True

                        End If
                        For i = 0 To Len(responseString) - 1
                            ' responseString loses its first byte whenever it stops being a prefix
                            ' of "S1". Example: "x" is dropped, then "S" and "S1" are kept; of "SS",
                            ' the second "S" is kept.
                            If (responseString.Substring(0) <> messageString.Substring(0, Len(responseString))) Then responseString = responseString.Substring(1)
                        Next
                    End If

                Loop
                ' On timeout Start fails with the scan list and dividers already sent and _Running
                ' unchanged.
                If Not foundStatusMessage Then
                    Return StartResultCode.GeneralFailure
                End If
                _acquiring = True
                _Running = True
                Return StartResultCode.Success
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function

        ''' <summary>
        ''' Sends a NUL and "T0", waits 100 ms and drains whatever has arrived. Bytes arriving later
        ''' stay in the connection and are ignored because _acquiring is False, and the next Start
        ''' drains them before setup. A connection without IConnectionIO throws here and leaves both
        ''' flags as they were.
        ''' </summary>
        Public Sub [Stop]() Implements IDevice.Stop
            Dim outBufferString As String
            Dim outBufferSize As Integer
            Dim outBuffer As Byte()
            outBufferString = ChrW(0) & "T0"
            If GetType(IConnectionIO).IsAssignableFrom(_Connection.GetType) Then
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(outBufferString), 0, Len(outBufferString))
                Thread.Sleep(100)
                If CType(_Connection, IConnectionIO).Available > 0 Then
                    outBufferSize = CType(_Connection, IConnectionIO).Available
                    ' The array has one spare byte; only the available count is read.
                    outBuffer = New Byte(outBufferSize) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, outBufferSize)
                End If
            Else
                Throw New NotImplementedException
            End If
            _acquiring = False
            _Running = False

        End Sub

#End Region

        ''' <summary>
        ''' Handles the connection's NewData. Between Start's echo and Stop, each event decodes
        ''' every whole scan that is waiting; at other times the bytes are left unread. The count
        ''' that ProcessBinaryData returns, including -1 on error, is dropped here.
        ''' </summary>
        Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)
            Dim res As Integer
            If _acquiring Then
                res = ProcessBinaryData()

            Else

            End If
        End Sub

        ''' <summary>
        ''' Passes the given args on as this device's Gap event.
        ''' </summary>
        Protected Overridable Sub OnGap(sender As Object, e As EventArgs)
            RaiseEvent Gap(Me, e)
        End Sub

#Region "Client Methods"


#End Region


#Region "Private Methods"
        ''' <summary>
        ''' Clears _scanList and zeroes the ring state of each analog and digital channel, so
        ''' channel reads after Start see an empty buffer. Channels of any other type are left as
        ''' they are. Returns 0, or -1 if an assignment throws.
        ''' </summary>
        Private Function ResetChannels() As Integer
            Try
                _scanList.Clear()
                For Each chan In _Channels
                    If TypeOf chan Is DI710AnalogVoltageIn Then
                        CType(chan, DI710AnalogVoltageIn)._HeadIndex = 0
                        CType(chan, DI710AnalogVoltageIn)._TailIndex = 0
                        CType(chan, DI710AnalogVoltageIn)._CurrentWrapCount = 0
                        CType(chan, DI710AnalogVoltageIn)._PreviousWrapCount = 0
                        CType(chan, DI710AnalogVoltageIn)._Available = 0
                    ElseIf TypeOf chan Is DI710Digital Then
                        CType(chan, DI710Digital)._HeadIndex = 0
                        CType(chan, DI710Digital)._TailIndex = 0
                        CType(chan, DI710Digital)._CurrentWrapCount = 0
                        CType(chan, DI710Digital)._PreviousWrapCount = 0
                        CType(chan, DI710Digital)._Available = 0

                    Else
                    End If
                Next
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Works only when the connection is a UsbConnection and uses its serial port directly; the
        ''' wait for 6 bytes has no time limit. From a reply of at least 12 characters it returns
        ''' the 8 characters after "N0" and sets _PGHFlag unless the next 2 characters are "00". A
        ''' shorter reply or a parse error gives an empty string.
        ''' </summary>
        Private Function GetSerialNumberOld() As String
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "N0")
            Dim sw As New Stopwatch
            sw.Start()
            Do While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 6
                Thread.Sleep(10)
            Loop
            sw.Stop()
            Dim returnString As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
            If Len(returnString) >= 12 Then
                Try
                    Dim idx As Integer = returnString.IndexOf("N0")
                    ' Example: "N0", eight serial characters and then "00" leave _PGHFlag False,
                    ' so DeriveClockDividers starts its search at 13 whenever its first estimate
                    ' is 13 or more.
                    Dim PGHString As String = returnString.Substring(idx + 10, 2)
                    If PGHString = "00" Then
                        _PGHFlag = False
                    Else
                        _PGHFlag = True
                    End If
                    returnString = returnString.Substring(idx + 2, 8)
                Catch ex As Exception
                    returnString = ""
                End Try
            Else
                returnString = ""
            End If
            Return returnString
        End Function

        ''' <summary>
        ''' Drains stale input, sends the serial-number query and returns the 8 bytes that follow
        ''' "N0" in the reply. The wait for at least 12 bytes gives up after 10 seconds. If the
        ''' reply is too short after the signature, or none came, GetString receives Nothing and
        ''' throws, and the exception propagates to the caller.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim bufferSize As Integer
            Dim buffer As Byte()
            Dim outBuffer As Byte()
            Dim outbufferstring As String
            Dim sw As Stopwatch
            Dim localBuffer() As Byte
            Try
                ' flish an leftover input before sending command

                bufferSize = CType(_Connection, IConnectionIO).Available
                If bufferSize > 0 Then
                    localBuffer = New Byte(bufferSize - 1) {}
                    CType(_Connection, IConnectionIO).Read(localBuffer, 0, bufferSize)

                End If
                ' send the N0 command

                outbufferstring = ChrW(0) & "N0"
                outBuffer = Encoding.ASCII.GetBytes(outbufferstring)
                CType(_Connection, IConnectionIO).Write(outBuffer, 0, Len(outbufferstring))
                sw = New Stopwatch
                sw.Start()
                Do While CType(_Connection, IConnectionIO).Available < 12 And sw.ElapsedMilliseconds < 10000
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                bufferSize = CType(_Connection, IConnectionIO).Available
                buffer = New Byte(bufferSize - 1) {}
                CType(_Connection, IConnectionIO).Read(buffer, 0, bufferSize)
                Dim serialBytes() As Byte
                ' Offset 0 takes the 8 bytes right after "N0"; unlike GetSerialNumberOld, this
                ' path leaves _PGHFlag untouched.
                serialBytes = GetBytesAfterSignature(buffer, Encoding.ASCII.GetBytes("N0"), 0, 8)
                outbufferstring = Encoding.ASCII.GetString(serialBytes)

                Return outbufferstring
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Finds the first occurrence of signature in inBuffer and returns the length bytes that
        ''' start offset bytes past its last byte. It returns Nothing when fewer bytes remain or on
        ''' any exception. Example: bytes NUL, 'N', '0', '1'...'8' with signature "N0", offset 0 and
        ''' length 8: the match ends at index 2, the copy starts at 3, and the buffer needs at least
        ''' 11 bytes.
        ''' </summary>
        Private Shared Function GetBytesAfterSignature(inBuffer() As Byte, signature() As Byte, offset As Integer, length As Integer) As Byte()
            Try
                Dim i As Integer = 0
                Dim compareByte As Byte = signature(0)
                Dim signatureFound As Boolean = False
                Dim outBuffer() As Byte
                Dim k As Integer
                outBuffer = New Byte(length - 1) {}
                For k = 0 To inBuffer.Count - 1

                    ' i counts the signature bytes matched so far, and compareByte is the next
                    ' byte expected.
                    If compareByte = inBuffer(k) Then
                        signatureFound = True
                        i += 1
                        If i = signature.Length Then
                            ' On a full match, i is reused to hold the index of the signature's
                            ' last byte.
                            i = k
                            Exit For
                        End If
                        compareByte = signature(i)
                    Else
                        If signatureFound Then
                            ' A mismatch restarts the match, and this byte may begin it.
                            signatureFound = False
                            compareByte = signature(0)
                            i = 0
                            ' After Next adds 1, the For examines this same byte again as a
                            ' possible first byte.
                            k -= 1
                        End If
                    End If
                Next
                ' The copy starts one past the signature's last byte, plus offset.
                i += offset + 1
                If inBuffer.Count >= (i) + length Then
                    System.Buffer.BlockCopy(inBuffer, i, outBuffer, 0, length)
                Else
                    outBuffer = Nothing
                End If
                Return outBuffer
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Returns the derived rate, or -1 when it is not positive or anything throws. The
        ''' DeriveClockDividers result is not checked, so after a failure there the rate comes from
        ''' the previous dividers.
        ''' </summary>
        Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double
            Try
                DeriveClockDividers(_DesiredSampleRate)
                ' The result is the scan rate the dividers give, and it replaces _SampleRate, the
                ' rate the next Start asks for. Example: dividers 15 and 8 with 1 channel give
                ' 14400 / (16 * 9) = 100.
                _SampleRate = _BaseClockFrequency / ((_ClockDivider(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider(1)))

                If _SampleRate > 0 Then
                    Return _SampleRate
                Else
                    Return -1
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Drains old input, sends "E06A4" and drops its reply, then sends "Y0008" and parses four
        ''' calibration factors from the reply. Returns 0, or -1 when the reply has fewer than 29
        ''' characters or cannot be parsed. On -1, any factors parsed before the failure keep their
        ''' new values.
        ''' </summary>
        Private Function GetCalConstants() As Integer
            Dim numberOfBytes As Integer
            Dim sw As Stopwatch
            Dim buffer() As Byte
            Dim bufferString As String
            Dim start As Integer
            Dim outStrings() As String
            Dim calString As String

            numberOfBytes = CType(_Connection, IConnectionIO).Available
            If numberOfBytes > 0 Then
                buffer = New Byte(numberOfBytes - 1) {}
                CType(_Connection, IConnectionIO).Read(buffer, 0, numberOfBytes)
            End If

            bufferString = ChrW(0) & "E06A4"
            CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(bufferString), 0, Len(bufferString))
            sw = New Stopwatch
            sw.Start()

            ' Waits up to 10 seconds for 5 bytes; whatever has come by then is read and dropped.
            Do While (CType(_Connection, IConnectionIO).Available < 5) And (sw.ElapsedMilliseconds < 10000)
                Thread.Sleep(10)
            Loop
            sw.Stop()
            numberOfBytes = CType(_Connection, IConnectionIO).Available
            If numberOfBytes >= 0 Then
                buffer = New Byte(numberOfBytes - 1) {}
                CType(_Connection, IConnectionIO).Read(buffer, 0, numberOfBytes)
            End If

            bufferString = ChrW(0) & "Y0008"
            CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(bufferString), 0, Len(bufferString))
            ' Start resumes the stopwatch without resetting it, so this wait and the one before
            ' share one 10-second budget.
            sw.Start()
            Do While (CType(_Connection, IConnectionIO).Available < 29) And (sw.ElapsedMilliseconds < 10000)
                Thread.Sleep(10)
            Loop
            sw.Stop()
            numberOfBytes = CType(_Connection, IConnectionIO).Available
            If numberOfBytes >= 0 Then
                buffer = New Byte(numberOfBytes - 1) {}
                CType(_Connection, IConnectionIO).Read(buffer, 0, numberOfBytes)
                bufferString = Encoding.ASCII.GetString(buffer)
            Else
                bufferString = ""
            End If
            If Len(bufferString) >= 29 Then
                Try
                    start = bufferString.IndexOf("Y0008")
                    ' The 23 characters after "Y0008" and the character that follows it are read
                    ' as eight two-digit hex tokens separated by single spaces.
                    calString = bufferString.Substring(start + 6, 23)
                    outStrings = Split(calString, " ")
                    ' Each factor joins two tokens, second before first, into a hex literal and
                    ' divides it by 32768. Example: tokens "00" and "80" give "&H8000" = 32768, so
                    ' the factor is 1.0.
                    bufferString = "&H" & outStrings(1) & outStrings(0)
                    _CalConstant(0) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(3) & outStrings(2)
                    _CalConstant(1) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(5) & outStrings(4)
                    _CalConstant(2) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(7) & outStrings(6)
                    _CalConstant(3) = CType(bufferString, Int32) / 32768.0

                Catch ex As Exception
                    Return -1
                End Try
            Else
                Return -1
            End If
            Return 0
        End Function
        ''' <summary>
        ''' Sends the same two commands through a UsbConnection's serial port, discarding input
        ''' instead of draining it. The two waits share one stopwatch budget as in GetCalConstants,
        ''' and the reply is located and split the same way.
        ''' </summary>
        Private Function GetCalConstantsOld() As Integer
            Dim bufferString As String
            Dim start As Integer
            Dim outStrings() As String
            Dim calString As String

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E06A4")
            Dim sw As New Stopwatch
            sw.Start()

            Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                Thread.Sleep(10)
            Loop
            sw.Stop()
            bufferString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

            CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "Y0008")
            sw.Start()
            Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 29) And (sw.ElapsedMilliseconds < 10000)
                Thread.Sleep(10)
            Loop
            sw.Stop()
            bufferString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
            If Len(bufferString) >= 29 Then
                Try
                    start = bufferString.IndexOf("Y0008")
                    calString = bufferString.Substring(start + 6, 23)
                    outStrings = Split(calString, " ")
                    bufferString = "&H" & outStrings(1) & outStrings(0)
                    _CalConstant(0) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(3) & outStrings(2)
                    _CalConstant(1) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(5) & outStrings(4)
                    _CalConstant(2) = CType(bufferString, Int32) / 32768.0
                    bufferString = "&H" & outStrings(7) & outStrings(6)
                    _CalConstant(2) = CType(bufferString, Int32) / 32768.0

                Catch ex As Exception
                    Return -1
                End Try
            Else
                Return -1
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Sends the list of enabled channels and then their count, dropping each reply after
        ''' waiting up to 10 seconds. Returns the number of channels in _scanList, or -1 on an
        ''' error. Example: single-ended channels 0 and 3 at gain index 0 give the message NUL
        ''' "L00E000E003" NUL.
        ''' </summary>
        Private Function SetUpScanList() As Integer
            Try
                Dim messageString As String
                Dim availableBytes As Integer
                Dim scanListString As String
                Dim ret As String
                Dim sw As Stopwatch
                Dim outBuffer() As Byte
                availableBytes = 0
                ret = ""
                scanListString = ""
                _scanList.Clear()
                messageString = ChrW(0) & "L00"

                ' _Channels is in channel-number order, so the scan list runs from the lowest
                ' enabled number up with the digital channel last, and ProcessBinaryData assumes
                ' each scan's samples arrive in this order.
                For Each chan As IChannel In _Channels
                    If chan.Enabled Then
                        _scanList.Add(chan)
                        scanListString = GetScanlistElement(chan)
                        If scanListString.Length > 0 Then
                            If scanListString = "-1" Then
                                Return -1
                            Else
                                messageString = messageString & scanListString
                            End If
                        End If

                    End If
                Next

                messageString = messageString & ChrW(0)
                ' first flush incoming buffer from stale data
                availableBytes = CType(_Connection, IConnectionIO).Available

                If availableBytes > 0 Then
                    outBuffer = New Byte(availableBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, availableBytes)
                End If
                ' then issue command to zero out stale scanlist
                ret = ChrW(0) & messageString
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(ret), 0, Len(ret))
                sw = New Stopwatch
                sw.Start()
                ' Waits for two fewer bytes than the message holds; in the example above, 13
                ' characters mean waiting for 11 bytes.
                Do While (CType(_Connection, IConnectionIO).Available < messageString.Count() - 2 And sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()

                availableBytes = CType(_Connection, IConnectionIO).Available()


                If availableBytes >= 0 Then
                    outBuffer = New Byte(availableBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, availableBytes)
                End If
                ' next command sets the number of channels in the scan list to the number enabled

                ret = ChrW(0) & "C" & _channelsEnabled.ToString("X2")
                ' Start has counted the enabled channels into _channelsEnabled. Example: 3 gives
                ' "C03".
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(ret), 0, Len(ret))
                sw.Restart()
                Do While (CType(_Connection, IConnectionIO).Available < 3) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                availableBytes = CType(_Connection, IConnectionIO).Available
                If availableBytes >= 0 Then
                    outBuffer = New Byte(availableBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, availableBytes)
                End If

                Return _scanList.Count
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Builds the same message as SetUpScanList but writes it through a UsbConnection's serial
        ''' port, discarding input instead of draining it. Returns the scan-list count or -1.
        ''' </summary>
        Private Function SetUpScanListOld() As Integer
            Try
                Dim numberOfBytesRead As Integer
                Dim messageString As String
                Dim i As Integer
                Dim scanListString As String
                Dim ret As String
                Dim sw As Stopwatch

                i = 0
                ret = ""
                scanListString = ""
                _scanList.Clear()
                messageString = ChrW(0) & "L00"
                For Each chan As IChannel In _Channels
                    If chan.Enabled Then
                        _scanList.Add(chan)
                        scanListString = GetScanlistElement(chan)
                        If scanListString.Length > 0 Then
                            If scanListString = "-1" Then
                                Return -1
                            Else
                                messageString = messageString & scanListString
                            End If
                        End If

                    End If
                Next
                messageString = messageString & ChrW(0)
                ' first flush incoming buffer from stale data

                CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()


                ' then issue command to zero out stale scanlist
                CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & messageString)
                sw = New Stopwatch
                sw.Start()
                Do While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < messageString.Count() - 2 And sw.ElapsedMilliseconds < 10000
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                ret = CType(_Connection, UsbConnection)._SerialPort.ReadExisting


                ' next command sets the number of channels in the scan list to the  number enabled

                ret = ChrW(0) & "C" & _channelsEnabled.ToString("X2")
                sw.Restart()
                CType(_Connection, UsbConnection)._SerialPort.Write(ret)
                sw.Start()
                Do While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 3 And sw.ElapsedMilliseconds < 10000
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                ret = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
                Return _scanList.Count
            Catch ex As Exception
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Writes through a UsbConnection's serial port: "E05F2", the burst divider, the sample
        ''' divider, then "E0600" and the burst divider again. Each divider is sent as "W" and four
        ''' hex digits, and each write waits for 5 bytes before its reply is dropped. The argument
        ''' is not used. Returns 0, or -1 on an exception.
        ''' </summary>
        Private Function SendClockDividersOld(ByVal requestedRate As Double) As Integer
            Try
                Dim returnString As String
                Dim sw As Stopwatch

                ' first do the counter setup on the device

                CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()

                CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E05F2")
                sw = New Stopwatch
                sw.Start()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
                CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                returnString = ChrW(0) & "W" & CType(_ClockDivider(1), Int32).ToString("X4")
                CType(_Connection, UsbConnection)._SerialPort.Write(returnString)
                sw.Start()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
                returnString = ChrW(0) & "W" & CType(_ClockDivider(0), Int32).ToString("X4")
                CType(_Connection, UsbConnection)._SerialPort.Write(returnString)
                sw.Start()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting

                CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                CType(_Connection, UsbConnection)._SerialPort.Write(ChrW(0) & "E0600")
                sw.Restart()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
                CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
                returnString = ChrW(0) & "W" & CType(_ClockDivider(1), Int32).ToString("X4")
                CType(_Connection, UsbConnection)._SerialPort.Write(returnString)
                sw.Start()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting

                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Drains stale input, then sends the sample divider as two hex digits and the burst
        ''' divider as four, discarding each reply. Example: dividers 15 and 8 give "X0F" and then
        ''' "M0008". Returns 0 even if a wait times out.
        ''' </summary>
        Private Function SendClockDividers(ByVal requestedRate As Double) As Integer
            Try
                Dim returnString As String
                Dim sw As Stopwatch
                Dim numberOfBytes As Integer
                Dim outBuffer() As Byte
                numberOfBytes = CType(_Connection, IConnectionIO).Available
                If numberOfBytes > 0 Then
                    outBuffer = New Byte(numberOfBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, numberOfBytes)

                End If

                ' first do the counter setup on the device
                sw = New Stopwatch
                ' The sample divider is at most 255, so two hex digits hold it.
                returnString = ChrW(0) & "X" & CType(_ClockDivider(0), Int32).ToString("X2")
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))
                sw.Start()
                Do While (CType(_Connection, IConnectionIO).Available < 3) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                numberOfBytes = CType(_Connection, IConnectionIO).Available
                If numberOfBytes >= 0 Then
                    outBuffer = New Byte(numberOfBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, numberOfBytes)
                End If
                ' The burst divider is at most 32767, so four hex digits hold it.
                returnString = ChrW(0) & "M" & CType(_ClockDivider(1), Int32).ToString("X4")
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))
                ' Start resumes the stopwatch without a reset, so both waits share one 10-second
                ' budget.
                sw.Start()
                Do While (CType(_Connection, IConnectionIO).Available < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                numberOfBytes = CType(_Connection, IConnectionIO).Available
                If numberOfBytes >= 0 Then
                    outBuffer = New Byte(numberOfBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, numberOfBytes)
                End If
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Sends "X" with the burst divider as at least two hex digits over IConnectionIO, then "M"
        ''' with the burst divider as four digits through a UsbConnection's serial port. A
        ''' connection of any other type fails the second cast, and the method returns -1. The
        ''' argument is not used.
        ''' </summary>
        Private Function SetCounterOnDevice(ByVal requestedRate As Double) As Integer
            Try
                Dim returnString As String
                Dim sw As Stopwatch
                Dim numberOfBytes As Integer
                Dim outBuffer() As Byte
                numberOfBytes = CType(_Connection, IConnectionIO).Available
                If numberOfBytes > 0 Then
                    outBuffer = New Byte(numberOfBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, numberOfBytes)

                End If

                ' first do the counter setup on the device
                sw = New Stopwatch
                returnString = ChrW(0) & "X" & CType(_ClockDivider(1), Int32).ToString("X2")
                CType(_Connection, IConnectionIO).Write(Encoding.ASCII.GetBytes(returnString), 0, Len(returnString))
                sw.Start()
                Do While (CType(_Connection, IConnectionIO).Available < 3) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                numberOfBytes = CType(_Connection, IConnectionIO).Available
                If numberOfBytes >= 0 Then
                    outBuffer = New Byte(numberOfBytes - 1) {}
                    CType(_Connection, IConnectionIO).Read(outBuffer, 0, numberOfBytes)
                    returnString = Encoding.ASCII.GetString(outBuffer)
                Else
                    returnString = ""
                End If
                returnString = ChrW(0) & "M" & CType(_ClockDivider(1), Int32).ToString("X4")
                CType(_Connection, UsbConnection)._SerialPort.Write(returnString)
                sw.Restart()
                Do While (CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5) And (sw.ElapsedMilliseconds < 10000)
                    Thread.Sleep(10)
                Loop
                sw.Stop()
                returnString = CType(_Connection, UsbConnection)._SerialPort.ReadExisting
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>
        ''' Decodes every whole scan waiting in the connection into _DataBuffer and the channel
        ''' buffers, advances the heads, and raises Gap and NewData. Returns the number of samples
        ''' stored; 0 when less than one scan has arrived or no channel is enabled; or -1 when
        ''' anything throws, in which case the bytes already read are not stored.
        ''' </summary>
        Private Function ProcessBinaryData() As Integer
            Try

                Dim numberOfScans As Integer
                Dim i As Integer
                Dim sampleCount As Integer
                Dim inBuffer() As Byte
                Dim j As Integer
                Dim bufferString As String
                Dim ch As Integer = 0
                Dim counter As Integer
                Dim delta As Integer = 0
                Dim channelNumber As Integer
                Dim channelHead As Integer = 0
                Dim channelBuffer() As Short
                Dim scanPosition As Integer = 0
                Dim storageIndex As Integer = 0
                Dim nextScanPosition As Integer = _headIndex
                Dim newDataArgs As New NewDataEventArgs
                Dim gapArgs As New GapEventArgs
                Dim k As Integer
                Dim dataElement As Short

                If _channelsEnabled <= 0 Then Return 0

                ' Only whole scans are taken, and a partial scan stays in the connection for the
                ' next event. Example: 3 channels and 14 bytes available give 2 scans, so 12 bytes
                ' are read and 2 are left.
                numberOfScans = CType(_Connection, IConnectionIO).Available \ (2 * _channelsEnabled)
                ' _channelsEnabled time 2 bytes each (two's complement)

                sampleCount = numberOfScans * _channelsEnabled
                delta = _DataBuffer.Count - _headIndex

                ' now we're reading binary data only.
                ' check if there's enough samples to fill the buffer
                'finally interleave the new readings with the current data in the buffer
                If (numberOfScans >= 1) Then
                    SyncLock Me
                        inBuffer = New Byte(2 * sampleCount - 1) {}   ' _channelsEnabled time 2 bytes each (two's complement)
                        CType(_Connection, IConnectionIO).Read(inBuffer, 0, 2 * (sampleCount))
                        ' i is the index of the last sample's first byte; j steps over sample
                        ' pairs, with the low byte at j and the high byte at j+1.
                        i = 2 * (sampleCount - 1)

                        For j = 0 To i Step 2
                            ' Bit 0 of each sample's first byte must be clear on a scan's first
                            ' sample and set on the others; a mismatch raises Gap at that ring
                            ' position, and the sample is still stored. Whole scans are read and
                            ' the ring length is a multiple of the channel count, so position Mod
                            ' channels is the sample's slot in its scan.
                            If nextScanPosition Mod _channelsEnabled = 0 Then
                                If (inBuffer(j) Mod 2 = 1) Then
                                    gapArgs.Position = nextScanPosition
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            Else
                                If (inBuffer(j) Mod 2 = 0) Then
                                    gapArgs.Position = nextScanPosition
                                    RaiseEvent Gap(Me, gapArgs)
                                End If
                            End If
                            ' The slot picks the channel through _scanList, and its Number indexes
                            ' _Channels.
                            channelNumber = _scanList(nextScanPosition Mod _channelsEnabled).Number

                            If TypeOf (_Channels(channelNumber)) Is DI710AnalogVoltageIn Then
                                With CType(_Channels(channelNumber), DI710AnalogVoltageIn)
                                    ' Bit 0 of both bytes is dropped: the high byte's bits 1..7
                                    ' become bits 7..13 and the low byte's bits 1..7 become bits
                                    ' 0..6, giving 0..16383. That value is subtracted from &H2000
                                    ' and scaled by the gain's factor. Example: low &H03 and high
                                    ' &H81 give &H2000 Or 1 = 8193, and 8192 - 8193 = -1, stored
                                    ' as -1 with factor 1.0. A product outside the Short range
                                    ' throws and ends the batch with -1.
                                    _DataBuffer(nextScanPosition) = CType((CType(&H2000 - ((CType(((inBuffer(j + 1) And &HFE) << 6) Or ((inBuffer(j) And &HFE) >> 1), Short))), Short) * _CalConstant(._GainIndex)), Short)
                                    ' The channel's ring is indexed by scan number, so its entry
                                    ' matches this sample's scan; the head moves one past it and
                                    ' wraps at 1,000,000.
                                    ._ChannelBuffer(nextScanPosition \ _channelsEnabled) = _DataBuffer(nextScanPosition)
                                    channelHead = (nextScanPosition \ _channelsEnabled) + 1
                                    If channelHead >= 1000000 Then
                                        channelHead = 0
                                    End If
                                    ._HeadIndex = channelHead
                                    ' When the head reaches the tail, the tail moves on by one,
                                    ' dropping the oldest unread sample.
                                    If ._TailIndex = ._HeadIndex Then
                                        ._TailIndex += 1
                                        If ._TailIndex >= ._ChannelBuffer.Length Then
                                            ._TailIndex = 0
                                        End If
                                    End If
                                End With
                                ' Interlocked.Increment here adds one to the local position.
                                nextScanPosition = Interlocked.Increment(nextScanPosition)
                                ' At the end of the ring the position wraps to 0, and the head's
                                ' wrap count goes up and is copied into all 17 channels.
                                If (nextScanPosition >= _DataBuffer.Length) Then

                                    nextScanPosition = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)
                                    ch0._CurrentWrapCount = _currentWrapCount
                                    ch1._CurrentWrapCount = _currentWrapCount
                                    ch2._CurrentWrapCount = _currentWrapCount
                                    ch3._CurrentWrapCount = _currentWrapCount
                                    ch4._CurrentWrapCount = _currentWrapCount
                                    ch5._CurrentWrapCount = _currentWrapCount
                                    ch6._CurrentWrapCount = _currentWrapCount
                                    ch7._CurrentWrapCount = _currentWrapCount
                                    ch8._CurrentWrapCount = _currentWrapCount
                                    ch9._CurrentWrapCount = _currentWrapCount
                                    ch10._CurrentWrapCount = _currentWrapCount
                                    ch11._CurrentWrapCount = _currentWrapCount
                                    ch12._CurrentWrapCount = _currentWrapCount
                                    ch13._CurrentWrapCount = _currentWrapCount
                                    ch14._CurrentWrapCount = _currentWrapCount
                                    ch15._CurrentWrapCount = _currentWrapCount
                                    ch16._CurrentWrapCount = _currentWrapCount
                                End If
                            ElseIf TypeOf (_Channels(channelNumber)) Is DI710Digital Then
                                With CType(_Channels(channelNumber), DI710Digital)
                                    ' Digital samples keep the high byte's bits 1..7 in place and
                                    ' take bit 0 from bit 7 of the low byte. Example: low &H81 and
                                    ' high &H06 give 6 Or 1 = 7.
                                    _DataBuffer(nextScanPosition) = CType(((inBuffer(j + 1) And &HFE)) Or ((inBuffer(j) And &H80) >> 7), Short)
                                    ' The per-channel ring handling here matches the analog
                                    ' branch, and the two branches must be kept alike.
                                    ._ChannelBuffer(nextScanPosition \ _channelsEnabled) = _DataBuffer(nextScanPosition)
                                    channelHead = (nextScanPosition \ _channelsEnabled) + 1
                                    If channelHead >= 1000000 Then
                                        channelHead = 0
                                    End If
                                    ._HeadIndex = channelHead
                                    If ._TailIndex = ._HeadIndex Then
                                        ._TailIndex += 1
                                        If ._TailIndex >= ._ChannelBuffer.Length Then
                                            ._TailIndex = 0
                                        End If
                                    End If
                                End With
                                nextScanPosition = Interlocked.Increment(nextScanPosition)
                                If (nextScanPosition >= _DataBuffer.Length) Then
                                    nextScanPosition = 0
                                    _currentWrapCount = Interlocked.Increment(_currentWrapCount)

                                    ch0._CurrentWrapCount = _currentWrapCount
                                    ch1._CurrentWrapCount = _currentWrapCount
                                    ch2._CurrentWrapCount = _currentWrapCount
                                    ch3._CurrentWrapCount = _currentWrapCount
                                    ch4._CurrentWrapCount = _currentWrapCount
                                    ch5._CurrentWrapCount = _currentWrapCount
                                    ch6._CurrentWrapCount = _currentWrapCount
                                    ch7._CurrentWrapCount = _currentWrapCount
                                    ch8._CurrentWrapCount = _currentWrapCount
                                    ch9._CurrentWrapCount = _currentWrapCount
                                    ch10._CurrentWrapCount = _currentWrapCount
                                    ch11._CurrentWrapCount = _currentWrapCount
                                    ch12._CurrentWrapCount = _currentWrapCount
                                    ch13._CurrentWrapCount = _currentWrapCount
                                    ch14._CurrentWrapCount = _currentWrapCount
                                    ch15._CurrentWrapCount = _currentWrapCount
                                    ch16._CurrentWrapCount = _currentWrapCount
                                End If
                            Else

                                ' A channel of any other type throws, and the whole batch ends
                                ' with -1.
                                Throw New NotSupportedException
                            End If
                        Next

                        ' increment _headIndex to next firstscan position
                        _headIndex = nextScanPosition
                        ' If the new head has reached the interleaved tail, the tail moves on by
                        ' one element. Because the loop stops after a whole scan, the head is
                        ' again at a scan start.
                        If _headIndex = _interleavedTailIndex Then
                            _interleavedTailIndex += 1
                            If _interleavedTailIndex >= _DataBuffer.Length Then _interleavedTailIndex = 0
                        End If
                    End SyncLock

                    SyncLock Me
                        ' Stored for the NewData arguments; NumberOfScansAvailable computes its
                        ' own value and does not read this field.
                        _availableScans = CalculateAvailableScans()
                    End SyncLock

                    ' With the default minimum of 0 this fires after every batch, and the args
                    ' carry the channel count and the available scans.
                    If _availableScans >= _newDataMinimum Then

                        newDataArgs.ChannelsEnabled = _channelsEnabled
                        newDataArgs.Scans = _availableScans

                        RaiseEvent NewData(Me, newDataArgs)
                    End If
                    Return sampleCount ' processed


                Else

                    ' new data is not yet fully arrived ... 
                    Return 0
                End If

            Catch ex As Exception
                Return -1  ' indicates something is wrong with the data 
            End Try

        End Function


        ''' <summary>
        ''' Counts whole scans between the interleaved tail and head using the two wrap counts; both
        ''' callers hold SyncLock Me. Returns 0 with no channels and 1,000,000 when the head has
        ''' lapped the tail. Returns -1 for a negative channel count, for a tail wrap count ahead of
        ''' the head's, or on an exception.
        ''' </summary>
        Private Function CalculateAvailableScans() As Integer
            Dim delta As Integer
            Dim derivedIndex As Integer
            Try

                If _channelsEnabled = 0 Then Return 0
                If _channelsEnabled < 0 Then Return -1

                ' The cases are tested in order, so the case for more than one wrap behind must
                ' stay ahead of the case for one wrap behind.
                Select Case _previousWrapCount
                    Case Is = _currentWrapCount
                        ' Same lap. Example: 3 channels with head 30 and tail 6 give 24 \ 3 = 8
                        ' scans.
                        delta = _headIndex - _interleavedTailIndex
                        delta = delta \ _channelsEnabled
                        If delta < 0 Then delta = 0
                        Return delta

                    ' Two or more wraps behind means the tail's data has been overwritten, so a
                    ' full ring is reported.
                    Case Is < _currentWrapCount - 1
                        ' some data has been overwritten
                        ' return full ring buffer 
                        derivedIndex = 1000000
                        If derivedIndex < 0 Then derivedIndex = 0


                        Return derivedIndex


                    Case Is < _currentWrapCount
                        ' One wrap behind with the head at or past the tail means a full lap.
                        If _headIndex >= _interleavedTailIndex Then
                            Return 1000000
                        Else
                            ' Otherwise the space from head up to tail holds no unread data.
                            ' Example: 2 channels with tail 1,999,990 and head 10 give 1,000,000 -
                            ' 1,999,980 \ 2 = 10 scans, 5 before the wrap and 5 after.
                            derivedIndex = 1000000 - (_interleavedTailIndex - _headIndex) \ _channelsEnabled
                            If derivedIndex < 0 Then derivedIndex = 0
                            Return derivedIndex
                        End If

                    Case Else
                        Return -1
                End Select

            Catch ex As Exception
                Dim errString As String
                errString = ex.Message
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Searches for the sample divider s and burst divider b whose rate, base / ((channels +
        ''' storage + b) * (s + 1)), is nearest the requested rate, and stores them in
        ''' _ClockDivider. For each s, b is the rounded value that would give the rate exactly,
        ''' clamped to 0..32767. Returns -1 and leaves the dividers unchanged for a negative rate,
        ''' no enabled channel, or a rate of 0, whose infinite quotient overflows the Integer
        ''' conversion.
        ''' </summary>
        Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
            Dim rawBurstIndex As Integer
            Dim sampleRateIndex As Integer
            Dim firstEstimate As Double = 0
            Dim calculatedRate As Double = 0
            Dim delta As Double = _BaseClockFrequency
            Dim temp As Double = 0
            Dim bestBurstDivider As Integer = 0
            Dim bestSampleDivider As Integer = 0
            Dim smallestError As Double = 14400
            Dim potentialDelta As Double

            Try
                If requestedRate < 0 Or _channelsEnabled < 1 Then
                    Return -1
                End If
                sampleRateIndex = 0
                rawBurstIndex = 0
                firstEstimate = 0
                calculatedRate = 0
                delta = _BaseClockFrequency
                temp = 0
                bestBurstDivider = 0
                bestSampleDivider = 0
                smallestError = _BaseClockFrequency

                ' The sample divider that would be needed with a burst divider of 0. Below 13, or
                ' with _PGHFlag set, s is searched from 0; otherwise from 13. Example: 100 on 1
                ' channel gives 14400 / 100 / 1 - 1 = 143, so the search starts at 13.
                firstEstimate = _BaseClockFrequency / requestedRate / (_channelsEnabled + _StorageEnabled + rawBurstIndex) - 1
                If _PGHFlag Or firstEstimate < 13 Then

                    sampleRateIndex = 0

                    For sampleRateIndex = 0 To 255
                        rawBurstIndex = Math.Round((_BaseClockFrequency / requestedRate / (sampleRateIndex + 1)) - (_channelsEnabled + _StorageEnabled))
                        ' The burst divider is held within 0..32767. With very low rates the cap
                        ' can leave a large error for small sample dividers.
                        If rawBurstIndex > 32767 Then rawBurstIndex = 32767
                        If rawBurstIndex < 0 Then rawBurstIndex = 0
                        calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + rawBurstIndex) * (sampleRateIndex + 1))
                        potentialDelta = Math.Abs(calculatedRate - requestedRate)
                        ' The strict comparison keeps the smallest s among equal errors, and an
                        ' exact hit ends the search.
                        If potentialDelta < smallestError Then
                            smallestError = potentialDelta
                            bestBurstDivider = rawBurstIndex
                            bestSampleDivider = sampleRateIndex
                        End If
                        If smallestError = 0.0 Then Exit For
                    Next

                Else
                    sampleRateIndex = 13
                    ' Example for 100 on 1 channel: s = 13 gives b = 9 and 102.86, s = 14 gives b
                    ' = 9 and 96, and s = 15 gives b = 8 and exactly 100, so the dividers become
                    ' 15 and 8.
                    For sampleRateIndex = 13 To 255
                        rawBurstIndex = Math.Round((_BaseClockFrequency / requestedRate / (sampleRateIndex + 1)) - (_channelsEnabled + _StorageEnabled))
                        If rawBurstIndex > 32767 Then rawBurstIndex = 32767
                        If rawBurstIndex < 0 Then rawBurstIndex = 0
                        calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + rawBurstIndex) * (sampleRateIndex + 1))
                        potentialDelta = Math.Abs(calculatedRate - requestedRate)
                        If potentialDelta < smallestError Then
                            smallestError = potentialDelta
                            bestBurstDivider = rawBurstIndex
                            bestSampleDivider = sampleRateIndex
                        End If
                        If smallestError = 0.0 Then Exit For
                    Next
                End If

                _ClockDivider(0) = CType(bestSampleDivider, Double)
                _ClockDivider(1) = CType(bestBurstDivider, Double)
                Return 0
            Catch ex As Exception
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Encodes one channel as four hex digits for the scan-list message. Returns an empty
        ''' string for other channel types or on an exception, and SetUpScanList leaves an empty
        ''' string out of the message.
        ''' </summary>
        Private Function GetScanlistElement(ByVal _channel As IChannel) As String
            Dim channelCode As Integer
            Dim channelNumber As Integer
            Dim rangebits As Integer
            Dim inputbits As Integer
            Dim ch As DI710AnalogVoltageIn
            Dim configBits As Integer
            Try
                channelCode = 0
                ' Example: differential channel 5 at gain index 2 gives &HF000 Or &H200 Or 5 =
                ' "F205", and single-ended channel 0 at gain index 0 gives "E000".
                If TypeOf _channel Is DI710AnalogVoltageIn Then
                    ch = CType(_channel, DI710AnalogVoltageIn)
                    ' Configuration
                    If ch.InputConfiguration = Pribero.Channels.InputConfiguration.Differential Then
                        channelCode = &HF000  'differential 
                    Else
                        channelCode = &HE000  ' sing ended
                    End If
                    ' next the gain
                    channelCode = channelCode Or (ch._GainIndex << 8)
                    ' last the channel number 
                    channelCode = channelCode Or ch.Number
                ElseIf TypeOf _channel Is DI710Digital Then
                    ' The digital channel is encoded as F010 whatever its settings.
                    channelCode = &HF010
                Else
                    Return ""
                End If

                Return channelCode.ToString("X4")

            Catch ex As Exception
                Return ""
            End Try

        End Function

#End Region

    End Class

End Namespace
