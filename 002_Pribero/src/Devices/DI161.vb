#Region "Imports statements"

Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Pribero.Devices
Imports Pribero.Channels
Imports Pribero.Connections
Imports System.IO
Imports System.Text


#End Region

Namespace Devices
''' <summary>
''' Driver for the DI-161. Commands are ASCII text prefixed with a NUL. Samples arrive as 2-byte
''' words, one per enabled channel per scan, and are stored in one interleaved ring of
''' _channelsEnabled * 1,000,000 words and one 1,000,000-entry ring per channel.
''' </summary>
Public Class DI161
    Inherits DI710Family
    Implements IDevice

#Region "Constants"

    Friend Const ModelName = "DI-161"

#End Region

#Region "Private Variables"

    Private _Channels As List(Of IChannel)                      ' Collection of channel objects

    Private _Description As String                              ' Device description

    Public WithEvents _Connection As IConnection = Nothing      ' Shared reference to device connection

    ''' <summary>
    ''' Must follow the order in which the device sends words, because ProcessBinaryData maps a
    ''' word's position modulo _channelsEnabled to an entry here.
    ''' </summary>
    Private _scanList As List(Of IChannel)                      ' the internal scan list: holds a reference to channels in scan order

    Private _Running As Boolean                                 ' Running status: True = acquiring data FROM hardware REGARDLESS of whether it is stored or not

    Private _acquiring As Boolean                               ' Acquiring status: True = storing acquired data

    Private _newDataMinimum As Integer                          ' minimum scan count before new data event is raised

    ''' <summary>
    ''' A word index into _DataBuffer; it wraps to 0 at the buffer's length and increments
    ''' _currentWrapCount.
    ''' </summary>
    Friend _headIndex As Integer = 0                            ' index at which next scan will be stored

    Private _DataBuffer As Int16()                              ' buffer that holds incoming data from the device

    Friend _currentWrapCount As Integer = 0                     ' the number of times the head index has wrapped around the data buffer

    Private _asciData As String = ""                            ' Buffer to collect ascii data

    Private _availableScans As Integer = 0                     ' the total scans available across all enabled channels 

    ''' <summary>
    ''' Indexed by a channel's _GainIndex, so gain indexes must be 0 to 3. Scales each decoded
    ''' analog sample.
    ''' </summary>
    Private _CalConstant(3) As Double                           ' Calibration constant for 16-bit A/D

    ''' <summary>
    ''' Receive the wrap count in ProcessBinaryData, so they must be assigned before the first wrap.
    ''' </summary>
    Dim ch0 As DI710AnalogVoltageIn
    Dim ch1 As DI710AnalogVoltageIn
    Dim ch2 As DI710AnalogVoltageIn
    Dim ch3 As DI710AnalogVoltageIn
    Dim ch4 As DI710AnalogVoltageIn
    Dim ch5 As DI710AnalogVoltageIn
    Dim ch6 As DI710AnalogVoltageIn
    Dim ch7 As DI710AnalogVoltageIn
    Dim ch8 As DI710AnalogVoltageIn
    Dim ch9 As DI710AnalogVoltageIn
    Dim ch10 As DI710AnalogVoltageIn
    Dim ch11 As DI710AnalogVoltageIn
    Dim ch12 As DI710AnalogVoltageIn
    Dim ch13 As DI710AnalogVoltageIn
    Dim ch14 As DI710AnalogVoltageIn
    Dim ch15 As DI710AnalogVoltageIn

    Dim ch16 As DI710Digital

    Friend Lockobject As New Object

    Private _serialNumber As String                             ' Serial number of the device


#End Region

#Region "Private methods"

    ''' <summary>
    ''' Clears the scan list and resets the buffer indexes of all channels.
    ''' </summary>
    ''' <returns>0 if O.K., -1 on error.</returns>
    Private Function ResetChannels() As Integer
        ' Channels of other types are left unchanged. Returns -1 only if something throws; Start
        ' ignores the result.
        Try

            '======================================================================================
            ' reset the scan list pointers for all channels
            '=======================================================================================
            _scanList.Clear()

            Dim counter As Integer = 0
            For Each channel As IChannel In _Channels
                If TypeOf channel Is DI710AnalogVoltageIn Then
                    CType(channel, DI710AnalogVoltageIn)._HeadIndex = 0
                    CType(channel, DI710AnalogVoltageIn)._TailIndex = 0
                    CType(channel, DI710AnalogVoltageIn)._CurrentWrapCount = 0
                    CType(channel, DI710AnalogVoltageIn)._PreviousWrapCount = 0
                    CType(channel, DI710AnalogVoltageIn)._Available = 0
                ElseIf TypeOf channel Is DI710Digital Then
                    CType(channel, DI710Digital)._HeadIndex = 0
                    CType(channel, DI710Digital)._TailIndex = 0
                    CType(channel, DI710Digital)._CurrentWrapCount = 0
                    CType(channel, DI710Digital)._PreviousWrapCount = 0
                    CType(channel, DI710Digital)._Available = 0
                Else
                    'this should not happen and is an enforced design decision
                End If
            Next

            Return 0
        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Works only with a UsbConnection. The reply is "N0", 8 serial characters and 2 flag
    ''' characters; "00" clears _PGHFlag and anything else sets it. Blocks until 6 bytes are
    ''' waiting, then needs 12 characters in all or returns "".
    ''' </summary>
    Private Function GetSerialNumberOld() As String
        'clear out the input buffer

        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "N0")


        Dim timer As New Stopwatch()
        timer.Start()

        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 6
            System.Threading.Thread.Sleep(10)
        End While
        timer.Stop()


        Dim returnstring As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

        If Len(returnstring) >= 12 Then
            'look for the sentry elements
            Try
                Dim pos As Integer = returnstring.IndexOf("N0")

                'Look for the PGH info

                Dim pghString As String = returnstring.Substring(pos + 10, 2)
                If pghString = "00" Then
                    _PGHFlag = False
                Else
                    _PGHFlag = True
                End If

                returnstring = returnstring.Substring(pos + 2, 8)

            Catch ex As Exception
                returnstring = ""

            End Try

        Else
            returnstring = ""

        End If

        Return returnstring

    End Function

    ''' <summary>
    ''' Drains pending input, sends NUL "N0" and waits up to 10 seconds until 12 bytes are
    ''' waiting, then returns the 8 ASCII characters after the first "N0". A reply too short to hold
    ''' 8 bytes after the match, or none, makes GetBytesAfterSignature return Nothing and GetString
    ''' throw; the exception is rethrown. Unlike GetSerialNumberOld, this does not touch _PGHFlag.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Try
            'clear out the input buffer
            Dim availableBytes As Integer = CType(_Connection, IConnectionIO).Available
            If availableBytes > 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)

            End If
            Dim command As String = ControlChars.NullChar & "N0"
            Dim commandBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            ' Len equals the byte count because ASCII encodes each character as one byte.
            CType(_Connection, IConnectionIO).Write(commandBytes, 0, Len(command))

            Dim timer As New Stopwatch()
            timer.Start()

            While CType(_Connection, IConnectionIO).Available < 12 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()


            availableBytes = CType(_Connection, IConnectionIO).Available
            Dim inBuffer(availableBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(inBuffer, 0, availableBytes)
            Dim sBytes As Byte() = GetBytesAfterSignature(inBuffer, System.Text.Encoding.ASCII.GetBytes("N0"), 0, 8)
            command = System.Text.Encoding.ASCII.GetString(sBytes)

            Return command
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns length bytes that start offset bytes past the end of the first full match of
    ''' signature. Returns Nothing when the buffer is too short or an exception occurs.
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(inBuffer As Byte(),
                                              signature As Byte(),
                                              offset As Integer,
                                              length As Integer) As Byte()
        Try
            Dim sigCount As Integer = 0

            Dim compareByte As Byte = signature(0)
            Dim found As Boolean = False

            Dim outData(length - 1) As Byte

            For inCount As Integer = 0 To inBuffer.Count - 1
                If compareByte = inBuffer(inCount) Then
                    found = True
                    sigCount += 1
                    If sigCount = signature.Length Then
                        ' From here sigCount holds the index of the last signature byte instead of
                        ' a match count.
                        sigCount = inCount
                        Exit For
                    Else
                        compareByte = signature(sigCount)
                    End If
                Else
                    If found Then
                        ' A mismatch restarts the match, and this byte may begin it.
                        found = False
                        compareByte = signature(0)
                        sigCount = 0
                        inCount -= 1
                    End If
                End If
            Next
            ' Example: "N0" at indexes 4 and 5 with offset 0 gives a copy starting at 6; with a
            ' length of 8 the buffer needs at least 14 bytes.
            sigCount += offset + 1
            If inBuffer.Count >= sigCount + length Then
                Buffer.BlockCopy(inBuffer, sigCount, outData, 0, length)
            Else
                outData = Nothing
            End If

            Return outData
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Determines the nearest achievable sample rate to the desired based on the number of clock dividers needed, the scan list length and the existence of storage
    ''' devices that need to be accommodated.  This routine calls DeriveClockDividers function to calculate the values for the clock dividers.  The device-specific
    ''' class will be responsible for storing the clock divider values as internal properties of the devie object.
    ''' </summary>
    ''' <param name="_DesiredSampleRate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeriveSampleRate(ByVal _DesiredSampleRate As Double) As Double
        ' Stores the rate the dividers actually produce in _SampleRate and returns it, or -1 when
        ' it is not positive or an exception occurs. The result of DeriveClockDividers is not
        ' checked, so on its failure the previous dividers are used. Example: 15 and 8 with one
        ' channel and no storage give 14400 / (16 * 9) = 100, the rate the next Start asks for.
        Try
            Call DeriveClockDividers(_DesiredSampleRate)

            '======================================================================================
            ' Derive the _SampleRate
            '=======================================================================================
            _SampleRate = _BaseClockFrequency / ((_ClockDivider.Item(0) + 1) * (_channelsEnabled + _StorageEnabled + _ClockDivider.Item(1)))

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
    ''' Obtain the calibration constant from the device memory by sending it a command and reading the response.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCalConstants() As Integer

        Dim availableBytes As Integer = CType(_Connection, IConnectionIO).Available
        If availableBytes > 0 Then
            Dim tempBuffer(availableBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)

        End If

        Dim command As String = ControlChars.NullChar & "E06A4"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))

        Dim timer As New Stopwatch()
        timer.Start()

        While CType(_Connection, IConnectionIO).Available < 5 And timer.ElapsedMilliseconds < 10000
            System.Threading.Thread.Sleep(10)
        End While
        timer.Stop()

        availableBytes = CType(_Connection, IConnectionIO).Available

        ' When nothing arrived, the bound of -1 gives an empty array and the read takes no bytes.
        If availableBytes >= 0 Then
            Dim tempBuffer(availableBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)

        End If

        command = ControlChars.NullChar & "Y0008"
        CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
        ' Stopwatch.Start resumes rather than restarts, so both waits share one 10-second limit.
        timer.Start()

        While CType(_Connection, IConnectionIO).Available < 29 And timer.ElapsedMilliseconds < 10000
            System.Threading.Thread.Sleep(10)
        End While
        timer.Stop()

        availableBytes = CType(_Connection, IConnectionIO).Available

        If availableBytes >= 0 Then
            Dim tempBuffer(availableBytes - 1) As Byte
            CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            command = System.Text.Encoding.ASCII.GetString(tempBuffer)
        Else
            command = ""
        End If

        ' 29 characters: "Y0008" (5), one separator and 23 data characters.
        If Len(command) >= 29 Then
            'look for the sentry elements
            Try
                Dim pos As Integer = command.IndexOf("Y0008")

                'Now get the binary eprom data from the response; the low byte is first
                'extract the CAL bytes from the response string
                Dim calString As String = command.Substring(pos + 6, 23)

                Dim calTokens() As String = Split(calString)
                ' Each pair arrives low byte first, so the second field goes in front. Example:
                ' "00 40" becomes "&H4000" = 16384, and 16384 / 32768 = 0.5; "FF FF" gives about
                ' 2.0.
                command = "&H" & calTokens(1) & calTokens(0)
                _CalConstant(0) = CDbl(CInt(command)) / 32768
                command = "&H" & calTokens(3) & calTokens(2)
                _CalConstant(1) = CDbl(CInt(command)) / 32768
                command = "&H" & calTokens(5) & calTokens(4)
                _CalConstant(2) = CDbl(CInt(command)) / 32768
                command = "&H" & calTokens(7) & calTokens(6)
                _CalConstant(3) = CDbl(CInt(command)) / 32768


            Catch ex As Exception
                Return -1

            End Try
        Else
            Return -1
        End If
        Return 0


    End Function
    ''' <summary>
    ''' The same exchange through the serial port of a UsbConnection. Any other connection type
    ''' throws InvalidCastException, which this method does not catch.
    ''' </summary>
    Private Function GetCalConstantsOld() As Integer

        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E06A4")

        Dim timer As New Stopwatch()
        timer.Start()

        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
            System.Threading.Thread.Sleep(10)
        End While
        timer.Stop()

        Dim returnstring As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
        ' clear the input buffer (just in case something is still in the pipe) 
        CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
        CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "Y0008")
        timer.Start()

        ' Wait for 29 characters or time-out. 
        While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 29 And timer.ElapsedMilliseconds < 10000
            System.Threading.Thread.Sleep(10)
        End While
        timer.Stop()

        ' Read the entire response
        returnstring = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

        If Len(returnstring) >= 29 Then
            'look for the sentry elements
            Try
                Dim pos As Integer = returnstring.IndexOf("Y0008")

                'Now get the binary eprom data from the response; the low byte is first
                'extract the CAL bytes from the response string
                Dim calString As String = returnstring.Substring(pos + 6, 23)

                Dim calTokens() As String = Split(calString)
                returnstring = "&H" & calTokens(1) & calTokens(0)
                _CalConstant(0) = CDbl(CInt(returnstring)) / 32768
                returnstring = "&H" & calTokens(3) & calTokens(2)
                _CalConstant(1) = CDbl(CInt(returnstring)) / 32768
                returnstring = "&H" & calTokens(5) & calTokens(4)
                _CalConstant(2) = CDbl(CInt(returnstring)) / 32768
                returnstring = "&H" & calTokens(7) & calTokens(6)
                _CalConstant(2) = CDbl(CInt(returnstring)) / 32768


            Catch ex As Exception
                Return -1

            End Try
        Else
            Return -1
        End If
        Return 0


    End Function

    ''' <summary>
    ''' Set up the scan list on the device. In this case also set up the input dta buffers for the two channels used
    ''' This function, as well as all peripheral functions MUST set and acquire hardware error if data comm fails
    ''' </summary>
    ''' <returns>Number of channels in the scan list if O.K. Negative if an error. </returns>
    ''' <remarks></remarks>
    Private Function SetUpScanList() As Integer
        Try
            Dim channelIndex As Integer = 0
            Dim availableBytes As Integer = 0
            Dim chanListElement As String = ""

            _scanList.Clear()

            Dim command As String = ControlChars.NullChar & "L00"
            For Each channel As IChannel In _Channels
                If channel.Enabled Then
                    _scanList.Add(channel)
                    chanListElement = GetScanlistElement(channel)
                    If chanListElement.Length > 0 Then
                        If chanListElement = "-1" Then
                            Return -1
                        End If
                        command = command + chanListElement

                    End If

                End If
            Next

            command = command & ControlChars.NullChar
            availableBytes = CType(_Connection, IConnectionIO).Available
            If availableBytes > 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            End If
            Dim outCommand As String = ControlChars.NullChar & command
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(outCommand), 0, Len(outCommand))

            Dim _timer As New Stopwatch()
            _timer.Start()

            ' Example: two channels give NUL "L00", 8 hex digits and a NUL, 13 characters, so the
            ' wait is for 11 bytes.
            While CType(_Connection, IConnectionIO).Available < command.Count() - 2 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            availableBytes = CType(_Connection, IConnectionIO).Available
            If availableBytes >= 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            End If

            ' X2 pads to at least two digits; a count of 17 is sent as "11".
            outCommand = ControlChars.NullChar & "C" & _channelsEnabled.ToString("X2")

            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(outCommand), 0, Len(outCommand))
            _timer.Restart()

            While CType(_Connection, IConnectionIO).Available < 3 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            availableBytes = CType(_Connection, IConnectionIO).Available

            If availableBytes >= 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            End If
            Return _scanList.Count
        Catch ex As Exception
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' The same sequence through the serial port of a UsbConnection; any other connection type
    ''' makes it return -1.
    ''' </summary>
    Private Function SetUpScanListOld() As Integer
        Try
            Dim channelIndex As Integer = 0
            Dim availableBytes As Integer = 0
            Dim chanListElement As String = ""

            _scanList.Clear()

            Dim command As String = ControlChars.NullChar & "L00"
            For Each channel As IChannel In _Channels
                If channel.Enabled Then
                    _scanList.Add(channel)
                    chanListElement = GetScanlistElement(channel)
                    If chanListElement.Length > 0 Then
                        If chanListElement = "-1" Then
                            Return -1
                        End If
                        command = command + chanListElement

                    End If

                End If
            Next

            command = command & ControlChars.NullChar
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & command)

            Dim _timer As New Stopwatch()
            _timer.Start()

            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < command.Count() - 2 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            Dim resp As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            resp = ControlChars.NullChar & "C" & _channelsEnabled.ToString("X2")
            _timer.Restart()
            CType(_Connection, UsbConnection)._SerialPort.Write(resp)
            _timer.Start()

            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 3 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return _scanList.Count
        Catch ex As Exception
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Sets up the configuration command first for the CFC0 counter, i.e. the clock speed, then 
    ''' for the CFC1 counter, i.e. the sample speed, then issues a "G" command to go or run on CFC1.
    ''' 
    ''' Currently, the encodings for the CFC OF and CFC 1 counters are
    ''' CFC0 10 MHz, CFC1 via the gate or "OR" input of HF5. 
    ''' 10 mHz, or 100 nsec clock pulses are turned into a pulse output by CFC1 at the clock dividce rate.
    ''' the rate of CFC1 determines the scan rate. Note that the PWM char command above provides THE AMOUNT by which CFC 0 is divided
    ''' </summary>
    ''' <param name="requestedRate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SendClockDividersOld(ByVal requestedRate As Double) As Integer
        Try
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E05F2")

            Dim timer As New Stopwatch()
            timer.Start()

            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            Dim resp As String = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' clear the input buffer (just in case something is still in the pipe) 
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            resp = ControlChars.NullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(resp)
            timer.Start()

            ' Wait for 5 characters or time-out
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' next set CFC1 (the sample rate) divider through the interim counter (the DAC under the hood)
            resp = ControlChars.NullChar & "W" & CInt(_ClockDivider(0)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(resp)
            timer.Start()

            ' Wait for 5 characters or time-out
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            ' there is a delay in hardware between the netry of the first O
            ' Therefore the CFC0 counter must be started before CFC1. After this command,
            ' the next command clocks data into the CFC registers

            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            CType(_Connection, UsbConnection)._SerialPort.Write(ControlChars.NullChar & "E0600")
            timer.Restart()

            ' We are NOT testing to see if the hardware responded CORRECTLY
            'hence we do not verify that it did respond on the O port

            ' Wait for 5 characters or time-out
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            ' Read the entire response
            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()


            ' Now do the LAST step
            CType(_Connection, UsbConnection)._SerialPort.DiscardInBuffer()
            resp = ControlChars.NullChar & "W" & CInt(_ClockDivider(1)).ToString("X4")
            CType(_Connection, UsbConnection)._SerialPort.Write(resp)
            timer.Start()

            ' Wait for 5 characters or time-out
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            timer.Stop()

            ' Read the entire response
            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()
            Return 0

            ' DOES NOT RETUN RESULTS FROM GO COMMAND
        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Drains input, sends "X" with at least two hex digits and then "M" with four, and waits for 3
    ''' and 5 bytes, each command's length without its NUL. Replies are read and discarded. The
    ''' parameter is not read.
    ''' </summary>
    Private Function SendClockDividers(ByVal requestedRate As Double) As Integer
        Try
            'clear out the input buffer
            Dim availableBytes As Integer = CType(_Connection, IConnectionIO).Available
            If availableBytes > 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)

            End If

            Dim resp As String
            Dim _timer As New Stopwatch()

            ' first set CFC0 (the clock prescaler) to the sample divider
            resp = ControlChars.NullChar & "X" & CInt(_ClockDivider(0)).ToString("X2")

            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(resp), 0, Len(resp))
            _timer.Start()

            ' Wait for 3 characters or time-out
            '_Connection is TCPconnection or UsbConnection. Cannot check byte by byte
            While CType(_Connection, IConnectionIO).Available < 3 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            availableBytes = CType(_Connection, IConnectionIO).Available

            If availableBytes >= 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            End If


            ' next set CFC1 (the sample rate) to the burst divider
            resp = ControlChars.NullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")

            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(resp), 0, Len(resp))
            ' Start resumes the stopwatch, so this wait gets only what is left of the 10 seconds
            ' after the first wait.
            _timer.Start()

            ' Wait for 5 characters or time-out
            '_Connection is TCPconnection or UsbConnection. Cannot check byte by byte
            While CType(_Connection, IConnectionIO).Available < 5 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            availableBytes = CType(_Connection, IConnectionIO).Available

            If availableBytes >= 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
            End If

            Return 0

            ' DOES NOT RETUN RESULTS FROM GO COMMAND
        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Sends "M" through the serial port of a UsbConnection, so with any other connection type it
    ''' returns -1 after "X" has been sent.
    ''' </summary>
    Private Function SetCounterOnDevice(ByVal requestedRate As Double) As Integer
        Try
            'clear out the input buffer
            Dim availableBytes As Integer = CType(_Connection, IConnectionIO).Available
            If availableBytes > 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)

            End If

            Dim resp As String
            Dim _timer As New Stopwatch()

            ' next set CFC1 (the sample rate) divider through the interim counter (the DAC under the hood)
            resp = ControlChars.NullChar & "X" & CInt(_ClockDivider(1)).ToString("X2")

            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(resp), 0, Len(resp))
            _timer.Start()

            ' Wait for 3 characters or time-out
            '_Connection is TCPconnection or UsbConnection. Cannot check byte by byte
            While CType(_Connection, IConnectionIO).Available < 3 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            availableBytes = CType(_Connection, IConnectionIO).Available

            If availableBytes >= 0 Then
                Dim tempBuffer(availableBytes - 1) As Byte
                CType(_Connection, IConnectionIO).Read(tempBuffer, 0, availableBytes)
                resp = System.Text.Encoding.ASCII.GetString(tempBuffer)
            Else
                resp = ""
            End If

            ' first set CFC0 (the sample rate) divider through the interim counter (the DAC under the hood)
            resp = ControlChars.NullChar & "M" & CInt(_ClockDivider(1)).ToString("X4")

            CType(_Connection, UsbConnection)._SerialPort.Write(resp)
            _timer.Restart()

            ' Wait for 5 characters or time-out
            While CType(_Connection, UsbConnection)._SerialPort.BytesToRead < 5 And _timer.ElapsedMilliseconds < 10000
                System.Threading.Thread.Sleep(10)
            End While
            _timer.Stop()

            resp = CType(_Connection, UsbConnection)._SerialPort.ReadExisting()

            Return 0

            ' DOES NOT RETUN RESULTS FROM GO COMMAND
        Catch ex As Exception
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Decodes every whole scan waiting on the connection into the interleaved _DataBuffer and the
    ''' per-channel buffers, then raises NewData. Returns the number of 16-bit words consumed, 0
    ''' when no whole scan is waiting or no channel is enabled, and -1 if anything throws, including
    ''' NotSupportedException for a channel of another type.
    ''' </summary>
    Private Function ProcessBinaryData() As Integer


        Try
            Dim channelNumber As Integer = 0
            Dim dataIndex As Integer = 0
            Dim localHead As Integer = _headIndex
            Dim newDataArgs As New NewDataEventArgs()
            Dim gapArgs As New GapEventArgs()
            Dim channelHead As Integer
            Dim scanCount As Integer

            '======================================================================================
            'Check if are not acquiring.if we are not, do not waste any more time here, just return
            '=======================================================================================
            If _channelsEnabled <= 0 Then
                Return 0
            End If

            ' the number of complete scans in the incoming stream; each data word is TWO bytes
            scanCount = CType(_Connection, IConnectionIO).Available \ (2 * _channelsEnabled)

            Dim wordCount As Integer = scanCount * _channelsEnabled


            '=======================================================================================
            'Check the count to see if we have at least one complete scan
            'Note that bytesavailable from the serial object returns the number of bytes, whoreas
            ' the scancount really should be the number of words. Each data word is TWO bytes
            'since the data consist of one word per enabled channel
            '=======================================================================================
            channelHead = _DataBuffer.Count - _headIndex
            If scanCount >= 1 Then

                'read into a byte buffer whose length is twice the number of incoming words
                ' because each word comes in as LB,HB 
                SyncLock Me

                    Dim inBuffer(2 * wordCount - 1) As Byte
                    CType(_Connection, IConnectionIO).Read(inBuffer, 0, 2 * wordCount)
                    dataIndex = 2 * (wordCount - 1)

                    For index As Integer = 0 To dataIndex Step 2
                        '=======================================================================================
                        'write a gap in the appropriate buffer if we encounter a gap in the incoming data
                        'thge gap detection mechanism makes sure that the first HB of the incoming word 
                        'does have an LSB = 1, and that subsequent HBs have the LSB= 0
                        '=======================================================================================
                        If localHead Mod _channelsEnabled = 0 Then
                            If (inBuffer(index) Mod 2) = 1 Then
                                gapArgs.Position = localHead
                                RaiseEvent Gap(Me, gapArgs)
                            End If
                        Else
                            If (inBuffer(index) Mod 2) = 0 Then
                                gapArgs.Position = localHead
                                RaiseEvent Gap(Me, gapArgs)
                            End If
                        End If


                        ' Index of channel object in the stream.

                        channelNumber = _scanList.Item(localHead Mod _channelsEnabled).Number

                        If TypeOf _Channels.Item(channelNumber) Is DI710AnalogVoltageIn Then
                            Dim channel As DI710AnalogVoltageIn = _Channels.Item(channelNumber)

                            ' Bit 0 of both bytes is dropped. Bits 1-7 of the second byte become
                            ' bits 7-13 and bits 1-7 of the first byte become bits 0-6, giving
                            ' 0..16383, which is subtracted from 8192. Example: bytes 00 00 give
                            ' 8192 and FE FE give -8191, before scaling by the constant for the
                            ' channel's gain index.
                            _DataBuffer(localHead) = CShort(CSng(CShort(8192 - (CShort((inBuffer(index + 1) And 254) << 6) Or CShort((inBuffer(index) And 254) >> 1))) * _CalConstant(channel._GainIndex)))
                            ' The per-channel index is the scan number. Because _DataBuffer holds
                            ' _channelsEnabled * 1,000,000 words, this index stays below
                            ' 1,000,000, so each _ChannelBuffer needs at least 1,000,000 entries.
                            channel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead)
                            channelHead = (localHead \ _channelsEnabled) + 1
                            If channelHead >= 1000000 Then
                                channelHead = 0
                            End If
                            ' The per-channel head wraps at 1,000,000 scans, the same point at
                            ' which the interleaved head wraps. When it lands on the tail, the
                            ' tail moves one ahead so the oldest sample is dropped instead of the
                            ' buffer reading as empty.
                            channel._HeadIndex = channelHead
                            If channel._TailIndex = channel._HeadIndex Then
                                channel._TailIndex += 1
                                If channel._TailIndex >= channel._ChannelBuffer.Length Then
                                    channel._TailIndex = 0

                                End If
                            End If

                            localHead = Interlocked.Increment(localHead)
                            ' On a wrap the new count is copied to ch0 through ch16, so all
                            ' seventeen must be assigned before the first wrap, which comes after
                            ' _channelsEnabled * 1,000,000 words.
                            If localHead >= _DataBuffer.Count Then

                                localHead = 0
                                _currentWrapCount = Interlocked.Increment(_currentWrapCount)

                                ' write to all channels the new wrap count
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

                        ElseIf TypeOf _Channels.Item(channelNumber) Is DI710Digital Then
                            Dim channel As DI710Digital = _Channels.Item(channelNumber)

                            ' A digital word keeps bits 1-7 of the second byte in place and moves
                            ' bit 7 of the first byte to bit 0, giving an 8-bit value. Example:
                            ' bytes 80 FE give FF (255).
                            _DataBuffer(localHead) = CShort((inBuffer(index + 1) And 254) Or CShort((inBuffer(index) And 128) >> 7))
                            channel._ChannelBuffer(localHead \ _channelsEnabled) = _DataBuffer(localHead)
                            channelHead = (localHead \ _channelsEnabled) + 1
                            If channelHead >= 1000000 Then
                                channelHead = 0
                            End If
                            channel._HeadIndex = channelHead
                            If channel._TailIndex = channel._HeadIndex Then
                                channel._TailIndex += 1
                                If channel._TailIndex >= channel._ChannelBuffer.Length Then
                                    channel._TailIndex = 0
                                End If
                            End If

                            localHead = Interlocked.Increment(localHead)
                            If localHead >= _DataBuffer.Count Then
                                localHead = 0
                                _currentWrapCount = Interlocked.Increment(_currentWrapCount)

                                ' write to all channels the new wrap count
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
                            Throw New NotSupportedException

                        End If ' object is voltage input


                    Next


                    ' The local head is published only once the whole batch is stored. With equal
                    ' wrap counts a head that meets the interleaved tail would read as zero scans,
                    ' so the tail is pushed one word ahead.
                    _headIndex = localHead

                    If _headIndex = _interleavedTailIndex Then
                        _interleavedTailIndex += 1
                        If _interleavedTailIndex >= _DataBuffer.Count Then
                            _interleavedTailIndex = 0
                        End If
                    End If
                End SyncLock

                SyncLock Me
                    _availableScans = CalculateAvailableScans()
                End SyncLock
                ' With the default minimum of 0 this fires after every batch that held a whole
                ' scan, unless the count came back -1. It is raised after the lock is released.
                If _availableScans >= _newDataMinimum Then
                    newDataArgs.ChannelsEnabled = _channelsEnabled
                    newDataArgs.Scans = _availableScans
                    RaiseEvent NewData(Me, newDataArgs)

                End If

                Return wordCount

            End If
            Return 0
        Catch ex As Exception
            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Returns the whole scans between the interleaved tail and head. Returns 0 when no channel is
    ''' enabled, and -1 for a negative channel count, a previous wrap count ahead of the current
    ''' one, or an exception. A full buffer counts as 1,000,000 scans.
    ''' </summary>
    Private Function CalculateAvailableScans() As Integer
        Try

            '======================================================================================
            ' 1. Verify that there is at least one channel enabled
            ' 2. If there is only one wrap detected then at least "whole" scan can be returned. 
            ' 3. In case of more than one wrap counts, the data needs to be interleaved, hence 
            '    return needs to be calculated as the number of "whole scans" available in ONE 
            '    channel full buffer
            '=======================================================================================
            If _channelsEnabled = 0 Then

                Return 0
            End If

            If _channelsEnabled < 0 Then
                Return -1

            End If
            Dim differentialBufferSize As Integer

            ' Case order matters. Is < _currentWrapCount - 1 must be tested before Is <
            ' _currentWrapCount, or a lag of two or more laps would fall into the one-lap branch.
            Select Case _previousWrapCount
                Case _currentWrapCount
                    '======================================================================================
                    ' 4. If there is more than one wrap though, if one wrap is missing then
                    ' return the sum of the free samples in the one buffer that is about to be 
                    ' over-written multiplied by the number of enabled channels
                    '=======================================================================================
                    Dim scans As Integer = (_headIndex - _interleavedTailIndex) \ _channelsEnabled
                    If scans < 0 Then
                        scans = 0
                    End If
                    Return scans


                Case Is < _currentWrapCount - 1
                    ' this is to break the instance if the two wrap counts are more than one away, i.e. missed a complete buffer data
                    differentialBufferSize = 1000000

                    If differentialBufferSize < 0 Then
                        differentialBufferSize = 0

                    End If
                    Return differentialBufferSize

                Case Is < _currentWrapCount
                    ' GET COUNTS IN THE BUFFER INTO WHICH HEADINDEX IS ABOUT TO START OVERWRITING
                    '=======================================================================================
                    ' get the new total for the head Had actually lapped the tail. If the counts ended up being negative then set it at 0
                    '=======================================================================================

                    If _headIndex >= _interleavedTailIndex Then
                        Return 1000000
                    Else
                        Dim tempScans As Integer
                        tempScans = 1000000 - (_interleavedTailIndex - _headIndex) \ _channelsEnabled
                        If tempScans < 0 Then
                            tempScans = 0

                        End If
                        Return tempScans

                    End If

                Case Else

                    Return -1

            End Select


        Catch ex As Exception
            Dim errmsg As String = ex.Message
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Searches for a pair of dividers so that _BaseClockFrequency / ((_channelsEnabled +
    ''' _StorageEnabled + CFC1COUNTER) * (CFC0COUNTER + 1)) comes near the requested rate, and
    ''' stores the pair in _ClockDivider. The _SampleRate field is not
    ''' changed here. Returns -1 for a negative rate, no enabled channel or an exception.
    ''' </summary>
    Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
        Try

            '======================================================================================
            ' Validate inputs. If they do not provide sufficient "room" in the paid channels for storage traffic then DO NOT process
            '=======================================================================================
            If (requestedRate < 0 Or _channelsEnabled < 1) Then
                Return -1
            End If
            '======================================================================================
            ' Initialize the clock throttle system
            '=======================================================================================

            Dim CFC0COUNTER As Integer = 0

            Dim CFC1COUNTER As Integer = 0
            Dim firstEstimate As Double = 0
            Dim rateError As Double = 0

            Dim lowestResidue As Double = _BaseClockFrequency

            Dim calculatedRate As Double = 0

            Dim bestCFC1Counter As Integer = 0
            Dim bestCFC0Counter As Integer = 0

            Dim tempDivider As Double = 0
            Dim storageClockRate As Double = 0

            '======================================================================================
            ' Check for lower frequencies and single channel case. The analysis in this loop should make the distinction
            ' If the rate is less than 100 hz the T port is not used to carry data; it is used as an interval counter
            ' This must be sensed in "GetSerialNumber" by setting PGH flag = true/false
            '=======================================================================================


            firstEstimate = ((_BaseClockFrequency / requestedRate) / (_channelsEnabled + _StorageEnabled + CFC1COUNTER)) - 1
            'if pgh is true or the "theoretical divide " is less than 13, go thru a more "coarse" resolution
            If _PGHFlag Or (firstEstimate < 13) Then

                For CFC0COUNTER = 0 To 255
                    ' Assigning to an Integer rounds to nearest, with halves to even. Example for
                    ' one channel at 100 Hz: CFC0COUNTER 13 gives 144 / 14 - 1 = 9.29, rounded to
                    ' 9, for a rate of 14400 / (10 * 14) = 102.86. CFC0COUNTER 15 gives 144 / 16 -
                    ' 1 = 8 and exactly 100.
                    CFC1COUNTER = _BaseClockFrequency / requestedRate / (CFC0COUNTER + 1) - (_channelsEnabled + _StorageEnabled)

                    'If the CFC1COUNTER exceeds 32767, reset it to the max value; below 0, to 0

                    If CFC1COUNTER > 32767 Then
                        CFC1COUNTER = 32767
                    ElseIf CFC1COUNTER < 0 Then
                        CFC1COUNTER = 0
                    End If

                    calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + CFC1COUNTER) * (CFC0COUNTER + 1))
                    rateError = Math.Abs(calculatedRate - requestedRate)

                    If rateError < lowestResidue Then
                        'save the highest Residue object and its value
                        lowestResidue = rateError
                        bestCFC1Counter = CFC1COUNTER
                        bestCFC0Counter = CFC0COUNTER
                    End If

                    ' An exact match ends the search: 15 and 8 in the example above.
                    If lowestResidue = 0 Then
                        'We are done; no need to proceed thrugh the loop
                        Exit For
                    End If

                Next
            Else
                For CFC0COUNTER = 13 To 255
                    CFC1COUNTER = _BaseClockFrequency / requestedRate / (CFC0COUNTER + 1) - (_channelsEnabled + _StorageEnabled)

                    'If the CFC1COUNTER exceeds 32767, reset it to the max value; below 0, to 0

                    If CFC1COUNTER > 32767 Then
                        CFC1COUNTER = 32767
                    ElseIf CFC1COUNTER < 0 Then
                        CFC1COUNTER = 0
                    End If

                    calculatedRate = _BaseClockFrequency / ((_channelsEnabled + _StorageEnabled + CFC1COUNTER) * (CFC0COUNTER + 1))
                    rateError = Math.Abs(calculatedRate - requestedRate)

                    If rateError < lowestResidue Then
                        'save the highest Residue object and its value
                        lowestResidue = rateError
                        bestCFC1Counter = CFC1COUNTER
                        bestCFC0Counter = CFC0COUNTER
                    End If

                    If lowestResidue = 0 Then
                        'We are done; no need to proceed thrugh the loop
                        Exit For
                    End If

                Next
            End If


            _ClockDivider(0) = bestCFC0Counter
            _ClockDivider(1) = bestCFC1Counter


            Return 0


        Catch ex As Exception
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Get the scan list element (channel number, gain code and input configuration) that must be sent to the device
    ''' in the device command for scanlist definition, as a four-digit hex string.
    ''' </summary>
    ''' <param name="_channel">A channel object whose scan is to be assessed for its value as an element in the scanlist</param>
    ''' <returns>Scanlist value appropriate for the channel</returns>
    Private Function GetScanlistElement(ByVal _channel As IChannel) As String
        Try
            Dim tempInt As Integer = 0

            If TypeOf _channel Is DI710AnalogVoltageIn Then
                Dim chan As DI710AnalogVoltageIn = _channel
                If chan.InputConfiguration = InputConfiguration.Differential Then
                    tempInt = 61440
                Else
                    tempInt = 57344
                End If
                tempInt = tempInt Or (chan._GainIndex << 8)
                tempInt = tempInt Or chan.Number
            ElseIf TypeOf _channel Is DI710Digital Then
                tempInt = 61456
            Else
                '_channel is a type not currently supported by this hardware
                Return ""
            End If
            Return tempInt.ToString("X4")

        Catch ex As Exception
            Return ""

        End Try

    End Function

#End Region

#Region "Public Interface"

    Public Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean Implements IDevice.ChangeChannelType
        Throw New NotImplementedException

    End Function

    ''' <summary>
    ''' Returns the number of whole scans available in the buffer.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumberOfScansAvailable() As Integer
        Get
            ' Takes the same lock as ProcessBinaryData.
            SyncLock Me
                Return CalculateAvailableScans()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            ' A copy of the list; the channel objects themselves are shared.
            Return New List(Of IChannel)(_Channels)
        End Get

    End Property


    Public ReadOnly Property SerialNumber As String Implements IDevice.SerialNumber
        Get
            Try
                If _serialNumber = "" Then
                    ' Falls back to the IP address of a TCPConnection. For any other connection
                    ' type the cast throws InvalidCastException, which is rethrown.
                    _serialNumber = (CType(_Connection, TCPConnection).IPAddress)
                End If
                Return _serialNumber
            Catch ex As Exception
                Throw ex
            End Try

        End Get
    End Property
    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            _Connection = value

            ' Every assignment subscribes OnNewData to the new connection without detaching it
            ' from the previous one. The value must implement IConnectionIO, or this cast throws
            ' InvalidCastException.
            AddHandler CType(_Connection, IConnectionIO).NewData, AddressOf OnNewData

        End Set
    End Property
    ''' <summary>
    ''' Reads scans values from each enabled channel and writes them scan by scan, one value per
    ''' enabled channel in Channels order, starting at offset. The buffer needs offset + scans *
    ''' _channelsEnabled elements, and T must accept an Int16. Returns scans, since the For variable
    ''' ends one past cc, or 0 when scans is 0. Returns -1 on an exception, including when fewer
    ''' channels are enabled than _channelsEnabled.
    ''' </summary>
    Public Function GetInterleavedData(Of T)(ByVal buffer As T(),
                                                ByVal offset As Integer,
                                                ByVal scans As Integer) As Integer Implements IDevice.GetInterleavedData
        Try

            Dim returnCount As Integer = 0
            Dim bufferIndex As Integer = offset
            Dim count As Integer = scans
            Dim iteration As Integer = 0
            Dim scansAvailable As Integer = 0
            Dim currentSample As Integer = 0
            Dim targetScanIndex As Integer = 0
            Dim targetScanPosition As Integer = 0
            Dim channelNumber As Integer = 0

            Dim queues As List(Of Queue(Of Int16)) = New List(Of Queue(Of Int16))
            For Each element As IIn In Channels

                If element.Enabled Then
                    ' Spins without sleeping until the channel reports at least scans samples.
                    Do While scansAvailable < scans
                        scansAvailable = element.Available
                    Loop
                    ' A bound of scans gives scans + 1 elements, and only scans of them are
                    ' dequeued.
                    Dim tempData(scans) As Int16
                    element.GetData(tempData, 0, scans)

                    Dim q As New Queue(Of Int16)(tempData)
                    queues.Add(q)

                End If

            Next

            Dim cc As Integer = scans - 1

            Dim counter As Integer
            For counter = 0 To cc

                For channelIndex As Integer = 0 To _channelsEnabled - 1
                    buffer.SetValue(queues(channelIndex).Dequeue, bufferIndex)
                    bufferIndex = bufferIndex + 1

                Next
            Next
            Return counter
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

    Public ReadOnly Property BurstRateDivider As List(Of Double) Implements IDevice.BurstRateDivider
        Get
            ' A copy, so callers cannot change the stored dividers.
            Return New List(Of Double)(_ClockDivider)

        End Get
    End Property

    Public Property NewDataMinimum As Integer Implements IDevice.NewDataMinimum
        Get
            Return _newDataMinimum

        End Get
        Set(value As Integer)
            _newDataMinimum = value

        End Set
    End Property

    Public Event NewData As NewDataEventHandler Implements IDevice.NewData
    Public Event Gap As GapEventHandler Implements IDevice.Gap
    Public Overrides ReadOnly Property ChannelsEnabled As Integer
        Get
            Me._channelsEnabled = 0
            ' Recounts channels 0 through 16 and stores the result in _channelsEnabled. _Channels
            ' must hold at least 17 entries, or ArgumentOutOfRangeException propagates.
            For index As Integer = 0 To 16
                'check if the channel is enabled
                If Channels(index).Enabled Then
                    Me._channelsEnabled += 1

                End If

            Next
            Return Me._channelsEnabled
        End Get
    End Property

    ''' <summary>
    ''' Make the connection to the device and read its serial number.
    ''' </summary>
    ''' <returns>Return the connection status, if no error otherwise the error code</returns>
    ''' <remarks></remarks>

    Public Function Connect() As StartResultCode
        ' Any exception, including one from the serial number exchange, gives GeneralFailure even
        ' when the link is up.
        Try
            _Connection.Connect()
            If _Connection.IsConnected Then
                _serialNumber = GetSerialNumber()
                Return StartResultCode.Success
            Else
                Return StartResultCode.GeneralFailure
            End If
        Catch ex As Exception
            Return StartResultCode.GeneralFailure

        End Try

    End Function

    ''' <summary>
    ''' Disconnect from the device.  See comments in Connect above
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function DisConnect() As StartResultCode
        Try
            _Connection.Disconnect()
            If Not _Connection.IsConnected Then
                Return StartResultCode.Success
            Else
                Return StartResultCode.GeneralFailure
            End If

        Catch ex As Exception
            Return StartResultCode.GeneralFailure


        End Try
    End Function

    ''' <summary>
    ''' Resets the indices, derives the dividers, connects, drains input, reads calibration, sends
    ''' the scan list and counters, allocates the buffer, then sends S1 and waits for its echo.
    ''' Returns GeneralFailure at the first failing step, with _Running left as it was.
    ''' </summary>
    Public Function Start() As StartResultCode Implements IDevice.Start
        Try
            Dim echoFound As Boolean = False
            _headIndex = 0
            _interleavedTailIndex = 0
            _availableScans = 0
            _currentWrapCount = 0
            _previousWrapCount = 0
            _asciData = ""

            ResetChannels()

            ' The enabled channels are counted first: the dividers are derived for them and the
            ' "C" command sends the count. This call also replaces _SampleRate with the achievable
            ' rate that SendClockDividers receives.
            _channelsEnabled = ChannelsEnabled
            Dim actualSampleRate As Double = DeriveSampleRate(_SampleRate)
            '======================================================================================
            ' Make the connection if not connected.
            '=======================================================================================
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            End If

            ' Bytes left from earlier traffic are dropped so they are not taken for replies to the
            ' commands below.
            If CType(_Connection, IConnectionIO).Available > 0 Then
                Dim staleCount As Integer = CType(_Connection, IConnectionIO).Available
                Dim staleBuffer(staleCount - 1) As Byte
                Dim burstcount As Integer = CType(_Connection, IConnectionIO).Read(staleBuffer, 0, staleCount)
                Dim burststring As String = System.Text.Encoding.ASCII.GetString(staleBuffer)
            End If

            Dim returnValue As Integer
            ' Streaming starts only after this succeeds. With the constructor's constants of
            ' 32768, scaling almost every sample would overflow the Short conversion in
            ' ProcessBinaryData.
            returnValue = GetCalConstants()
            If returnValue < 0 Then
                Return StartResultCode.GeneralFailure
            End If

            returnValue = SetUpScanList()
            If returnValue >= 0 Then
                _channelsEnabled = returnValue
            Else
                Return StartResultCode.GeneralFailure
            End If

            returnValue = SendClockDividers(_SampleRate)
            If returnValue >= 0 Then
                ' do not do anything. go ahead and start the device
            Else
                Return StartResultCode.GeneralFailure
            End If
            '=======================================================================================
            ' allocate the buffer to receive the data
            '=======================================================================================

            returnValue = _channelsEnabled * 1000000
            ReDim _DataBuffer(returnValue - 1)

            ' ================================================================================
            ' wait 100 ms, then reset the buffer indexes and start the clocks on the device
            ' ================================================================================

            Thread.Sleep(100)

            _headIndex = 0
            _interleavedTailIndex = 0
            _currentWrapCount = 0
            _availableScans = 0

            ' start data acquisition on the device
            Dim startcmd As String = ControlChars.NullChar & "S1"
            CType(_Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(startcmd), 0, Len(startcmd))

            Dim expectedEcho As String = "S1"

            ' There should be a better way to do this
            ' Testing es characer by character is infeasible because it would unnecessarily loadin the main process

            Dim startReply(0) As Byte
            Dim response As String = ""
            Dim _timer As New Stopwatch()
            _timer.Start()

            ' The echo is read one byte at a time, and a byte that breaks the "S1" prefix drops the
            ' first bytes collected until the rest is a prefix again. The loop ends when "S1" is
            ' seen, or after 10 seconds, which fails the start. _acquiring is still False here, so
            ' OnNewData leaves these bytes for this loop instead of decoding them as samples.
            While echoFound = False And _timer.ElapsedMilliseconds < 10000
                Thread.Sleep(5)
                If CType(_Connection, IConnectionIO).Available > 0 Then
                    Dim check As Integer = CType(_Connection, IConnectionIO).Read(startReply, 0, 1)
                    response = response & System.Text.Encoding.ASCII.GetString(startReply)
                    If response = expectedEcho Then
                        echoFound = True

                    End If
                    For index As Integer = 0 To Len(response) - 1
                        If response.Substring(0) <> expectedEcho.Substring(0, Len(response)) Then
                            response = response.Substring(1)
                        End If

                    Next
                End If

            End While

            _timer.Stop()
            If Not echoFound Then
                Return StartResultCode.GeneralFailure
            End If

            ' Set only after the echo, so the next bytes OnNewData decodes are sample data.
            _acquiring = True
            _Running = True

            Return StartResultCode.Success

        Catch ex As Exception
            Return StartResultCode.GeneralFailure

        End Try

    End Function

    ''' <summary>
    ''' Sends T0, waits a fixed 100 ms and drops whatever arrived. _acquiring stays True during that
    ''' wait, so OnNewData can still decode data in that window. A connection without IConnectionIO
    ''' throws NotImplementedException and leaves both flags set.
    ''' </summary>
    Public Sub [Stop]() Implements IDevice.Stop
        Dim _stopCMD As String = ControlChars.NullChar & "T0"

        If GetType(IConnectionIO).IsAssignableFrom(Me._Connection.GetType) Then
            CType(Me._Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(_stopCMD), 0, Len(_stopCMD))
            Thread.Sleep(100)

            If (CType(Me._Connection, IConnectionIO).Available > 0) Then
                Dim availableBytes As Integer = CType(Me._Connection, IConnectionIO).Available
                Dim outbuffer(availableBytes) As Byte
                CType(Me._Connection, IConnectionIO).Read(outbuffer, 0, availableBytes)
            End If

        Else
            Throw New NotImplementedException

        End If
        _acquiring = False
        _Running = False

    End Sub

    ''' <summary>
    ''' Attached to the connection's NewData by the Connection setter. Data arriving while
    ''' _acquiring is False stays on the connection.
    ''' </summary>
    Protected Overridable Sub OnNewData(ByVal sender As Object, ByVal e As EventArgs)
        If _acquiring = True Then

            'Read all available samples from the port and store them in the buffer
            Call ProcessBinaryData()

        Else


        End If


    End Sub
    Protected Overridable Sub OnGap(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Gap(Me, e)
    End Sub

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Several fields are set twice, and the later values stand: base clock 14400, rate 100,
    ''' dividers 144 and 0, calibration constants 32768. ch0 to ch16 are DI-710 channels, as on a
    ''' DI-710. Example: these dividers with one channel and no storage give 14400 / (145
    ''' * 1) ≈ 99.31.
    ''' </summary>
    Public Sub New()

        Try

            ' a list of channels that appear in the scan list, in scan order
            _scanList = New List(Of IChannel)()

            _BaseClockFrequency = 14400
            _acquiring = False
            _Running = False
            _newDataMinimum = 0   'new data will only be raised if available scans are bigger or equal to this value


            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(0)
            _ClockDivider.Add(0)


            _Channels = New List(Of IChannel)
            ' Channels 0-15 are analog and 16 is digital, each numbered by its index in _Channels.
            ch0 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 0}
            ch1 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 1}
            ch2 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 2}
            ch3 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 3}
            ch4 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 4}
            ch5 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 5}
            ch6 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 6}
            ch7 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 7}
            ch8 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 8}
            ch9 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 9}
            ch10 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 10}
            ch11 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 11}
            ch12 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 12}
            ch13 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 13}
            ch14 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 14}
            ch15 = New DI710AnalogVoltageIn(Me) With {._ChannelNumber = 15}
            ch16 = New DI710Digital(Me) With {._ChannelNumber = 16}
            _Channels.AddRange(New IChannel() {ch0, ch1, ch2, ch3, ch4, ch5, ch6, ch7, ch8, ch9, ch10, ch11, ch12, ch13, ch14, ch15, ch16})

            _CalConstant(0) = 32768
            _CalConstant(1) = 32768
            _CalConstant(2) = 32768
            _CalConstant(3) = 32768
            _SampleRate = 100D
            _Description = ""
            _Running = False
            _acquiring = False
            _availableScans = 0
            _newDataMinimum = 0

            _BaseClockFrequency = 14400
            _ClockDivider = New List(Of Double)
            _ClockDivider.Add(144)
            _ClockDivider.Add(0)


            _serialNumber = ""

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub
#End Region

End Class
End Namespace
