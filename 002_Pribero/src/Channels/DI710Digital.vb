Namespace Channels

    ''' <summary>
    ''' Eight-bit digital channel of a DI710 device. It uses the same ring buffer scheme as the
    ''' analog input: 1,000,000 Short entries, with the tail and reader lap count moved here.
    ''' _HeadIndex and _CurrentWrapCount are Friend fields advanced from outside this class.
    ''' </summary>
    Public Class DI710Digital
    Implements IDigital
    Implements IOut
    Implements IIn

    Private _Device As Devices.DI710Family
    Private _Enabled As Boolean
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As Range(Of Double)
    Private _inputRangeList As New List(Of Range(Of Double))
    Private _DataRange As Range(Of Double)
    Private _DesiredInputRange As Range(Of Double)
    Private _Slope As Double
    Private _Offset As Double

    ''' <summary>
    ''' Its length must stay 1,000,000, the literal used by GetData and CalculateAvailablePoints.
    ''' </summary>
    Friend _ChannelBuffer() As Short
    Friend _ChannelNumber As Integer
    Friend _HeadIndex As Integer = 0
    Friend _TailIndex As Integer = 0
    Friend _CurrentWrapCount As Integer = 0
    Friend _PreviousWrapCount As Integer = 0
    Friend _Available As Integer = 0

    Friend _sampleRate As Double = 0

    Public Sub New(ByVal device As Devices.IDevice)
        _Device = device
        _Enabled = False
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1.0

        _InputRange = New Range(Of Double)
        ' There is a single 0..255 range, so PossibleInputRanges holds one entry unless a caller
        ' changes the list.
        _InputRange.Maximum = 255
        _InputRange.Minimum = 0
        _inputRangeList.Add(_InputRange)

        _DataRange = New Range(Of Double)
        _DataRange.Maximum = 255
        _DataRange.Minimum = 0

        _Slope = 1.0
        _Offset = 0.0

        ' An upper bound of 999999 gives 1,000,000 entries.
        ReDim _ChannelBuffer(999999)
        _HeadIndex = 0
        _TailIndex = 0
        _CurrentWrapCount = 0
        _PreviousWrapCount = 0
        _Available = 0
    End Sub

    ''' <summary>
    ''' Get the range for the data returned by the device.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The returned range is independent of the current input range and gain of this channel</remarks>
    Public ReadOnly Property DataRange As Range(Of Double) Implements IDigital.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    ''' <summary>
    ''' Get or Set the input range of this channel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>There are 4 possible ranges for this channel.</remarks>
    Public Property InputRange As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))

        End Set
    End Property

    ''' <summary>
    ''' Get all possible input ranges.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Return _inputRangeList
        End Get
    End Property

    ''' <summary>
    ''' Get or Set the Enabled state of this channel.
    ''' </summary>
    ''' <value>True if channel enabled, False if disabled</value>
    ''' <returns>True if channel is enabled, False if disabled</returns>
    ''' <remarks>True enables the state of the channel.  False disables it</remarks>
    Public Property Enabled As Boolean Implements IDigital.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Get the channel number for this channel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>All channels have a channel number</remarks>
    Public ReadOnly Property Number As Integer Implements IDigital.Number
        Get
            Return _ChannelNumber
        End Get
    End Property

    ''' <summary>
    ''' Get or Set the number of samples to acquire and oversample for each data value returned
    ''' by the device.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>If the OversamplingMethod is LastPoint, then this value is ignored.</remarks>
    Public Property OversamplingFactor As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            _OverSamplingFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set the method used to acquire data.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>BoxCar operation is implemented on all channels.  A device may not implement this
    ''' method internally.  For a device that samples all channles, the BoxCar method is not 
    ''' eliminate crosstalk</remarks>
    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            _AcquisitionMethod = channels.OversamplingMethod.LastPoint
        End Set
    End Property

    Public Property SampleRate As Double Implements IDigital.SampleRate
        Get
            ' The rate is recomputed from the shared device dividers on every read. Example: base
            ' 1,000,000 Hz, 4 channels, storage 1 and dividers 9 and 0 give 20,000 Hz.
            _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
            Return _sampleRate
        End Get
        Set(ByVal value As Double)
            ' The result code is dropped, and a rejected rate leaves the dividers unchanged.
            DeriveClockDividers(value)
        End Set
    End Property



    ''' <summary>
    ''' Get or Set the direction of this channel.
    ''' <para>Direction is one of Input, Output, or Both.</para>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>To use this channel as an input channel, set Direction to IODirection.Input and
    ''' configure the device's SetInput method.
    ''' <para>To use this channel as an output channel, set the Direction to IODirectionO.Output
    ''' and configure the device's SetOutput method.</para></remarks>
    Public Property Direction As IODirection Implements IDigital.Direction

        Set(ByVal value As IODirection)

        End Set
        Get

        End Get
    End Property

    ''' <summary>
    ''' Returns the number of available data points.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>When calling the <see cref="IIn.GetData">GetData</see> method, 
    ''' the available number of points are returned.</remarks>
    Public ReadOnly Property Available As Integer Implements IIn.Available
        Get
            _Available = CalculateAvailablePoints()
            Return _Available
        End Get
    End Property

    ''' <summary>
    ''' Get data from the buffer.
    ''' </summary>
    ''' <typeparam name="T">Any valid number datatype</typeparam>
    ''' <param name="Buffer">Buffer to hold data</param>
    ''' <param name="Offset">Starting portion of the buffer where data should be placed</param>
    ''' <param name="Size">Number of points requested</param>
    ''' <returns>
    ''' <para>Number of points returned</para>
    ''' <para>-1 = Error - Buffer too small</para></returns>
    ''' <remarks>The returned number of points may be smaller than the requested number of points.
    ''' Subsequent calls to this method will reduce the number of available points.  When the number
    ''' of available points is zero, this method will block until at least one point is available.
    ''' <b>NOTE</b>  For DI710 devices, only the data associated with the channel is returned in this
    ''' method.  Status-word or Storage-word (FIFO value) is discarded in the data stream.  This is
    ''' different from the DI710UL driver which returns all data received in the data stream.  This
    ''' was done to minimize the unnecessary copyning of data in cases where the Status and 
    ''' Storage words are not needed.</remarks>
    Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData

        'Variable Declarations
        Dim availableToGet = size
        Dim availablePoints = 0
        Dim points = 0
        Dim startPoint As Integer
        Dim returnValue As Integer

        ' The loop polls with no delay until size points have been copied. Zero or negative counts
        ' go round again, so the call spins while data is short.
        Try


            startPoint = offset

            'Loop through data until all points are transferred
            While (availableToGet > 0)

                'Get current amount of data
                SyncLock _Device
                    ' The count is taken under the lock on _Device, which is released before the
                    ' copy step locks it again.
                    availablePoints = CalculateAvailablePoints()
                End SyncLock

                'Check for error
                If (availablePoints < 0) Then
                    'Buffer not synchronized, check again
                ElseIf (availablePoints = 0) Then
                    'No data yet, check again
                Else

                    SyncLock _Device


                        'Get the number of points to copy from buffer
                        If (availablePoints > availableToGet) Then
                            points = availableToGet
                        Else
                            points = availablePoints
                        End If

                        'Just in case...do not remove!!!
                        If (points < 0) Then
                        End If

                        'Check for a need to loop around the end of the buffer
                        If ((_TailIndex + points) > 1000000) Then

                            'Calculate points
                            Dim firstRunCount = 1000000 - _TailIndex
                            ' Example of a copy that wraps: tail 999,900 and 300 points give 100
                            ' entries to the end and 200 from index 0.
                            Dim secondRunCount = points - firstRunCount

                            'Just in case...do not remove!!!
                            If (secondRunCount <= 0) Then
                            End If


                            'Copy Data First Run(Tail to End of Buffer)
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, firstRunCount)

                            'Increment pointers
                            startPoint += firstRunCount

                            'Copy Data Second Run(Start of Buffer to Tail+points)
                            Array.Copy(_ChannelBuffer, 0, buffer, startPoint, secondRunCount)

                            'Increment Pointers
                            startPoint += secondRunCount
                            ' The tail lands at the length of the second run, and the reader joins
                            ' the writer's lap.
                            _TailIndex = points - firstRunCount

                            'Increment Wrap Count
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)

                        ElseIf ((_TailIndex + points) = 1000000) Then

                            'Copy Data In one Piece
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, points)

                            'Increment Pointers
                            startPoint += points
                            ' Ending exactly on the last entry resets the tail to 0.
                            _TailIndex = 0

                            'Increment Wrap Count
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)
                        Else

                            'Copy Data In One Piece
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, points)

                            'Increment pointers
                            startPoint += points
                            _TailIndex += points

                            'Syncronize wrap count
                            If (_PreviousWrapCount + 1) < _CurrentWrapCount Then

                                ' This is reached only when the writer is two or more laps ahead.
                                Dim onLastLap As Boolean = _HeadIndex > _TailIndex
                                If onLastLap Then
                                    _PreviousWrapCount = _CurrentWrapCount
                                Else
                                    _PreviousWrapCount = _CurrentWrapCount - 1
                                End If
                            End If
                        End If

                        'Increment upper loop variable
                        availableToGet -= points
                        points = 0
                    End SyncLock
                End If
            End While

            ' The tail is scaled to the interleaved stream, for example 500 × 4 channels = 2,000,
            ' and its lap goes with it.
            _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
            _Device._previousWrapCount = _PreviousWrapCount
            ' Success always reports the full requested size.
            returnValue = size

        Catch ex As Exception
            ' Any exception gives -1, such as a destination that is too short or an element type
            ' that cannot take a widening copy from Short. Chunks already copied stay consumed.
            returnValue = -1
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' Set data from the specified buffer into the output buffer
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="buffer"></param>
    ''' <param name="offset"></param>
    ''' <param name="size"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData

    End Function

    ''' <summary>
    ''' Set the clock divider for this channel based on 
    ''' SampleRate = Base Clock Rate / ((channels enabled + Storage Enabled + ClockDivider[1]) * (ClockDivider[0]+1))
    ''' </summary>
    ''' <param name="requestedRate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer

        ' For each first divider from its start value to 255, the search derives the second
        ' divider and keeps the pair closest to the request. The device keeps the pair and the
        ' rate it gives, which the next Start derives its dividers from.
        Try
            ' A rate of 0 gets past this check. The Infinity it produces fails the Integer
            ' conversion and returns -1 from the Catch. Reading ChannelsEnabled recounts the
            ' enabled channels.
            If ((requestedRate < 0.0) Or (_Device.ChannelsEnabled < 1)) Then
                Return -1
            End If

            Dim clockDivider0 As Integer = 0
            Dim clockDivider1 As Integer = 0
            Dim firstDividerEstimate As Double = 0.0
            Dim rateError As Double = 0.0
            Dim smallestError As Double = _Device._BaseClockFrequency
            Dim candidateRate As Double = 0.0



            Dim bestClockDivider0 As Integer = 0
            Dim bestClockDivider1 As Integer = 0

            'Initialize clockDivider0
            'Compute SampleRate with clockDivider1=0
            firstDividerEstimate = (_Device._BaseClockFrequency / requestedRate) / ((_Device._channelsEnabled + _Device._StorageEnabled + clockDivider1)) - 1

            ' The threshold compares against the first divider needed with the second at 0.
            ' Example: base 1,000,000 Hz, 10,000 Hz, 4 channels and storage 1 give 100 / 5 - 1 =
            ' 19, so the search starts at 13.
            If _Device._PGHFlag Or firstDividerEstimate < 13.0 Then
                clockDivider0 = 0
                Do
                    ' Assigning the Double to Integer rounds to nearest.
                    clockDivider1 = (_Device._BaseClockFrequency / requestedRate) / ((clockDivider0 + 1)) - (_Device._channelsEnabled + _Device._StorageEnabled)
                    If clockDivider1 > 32767 Then
                        clockDivider1 = 32767
                    ElseIf clockDivider1 < 0 Then
                        clockDivider1 = 0
                    End If

                    candidateRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + clockDivider1) * (clockDivider0 + 1))
                    rateError = Math.Abs(candidateRate - requestedRate)

                    ' The strict comparison keeps the lowest first divider among equal errors.
                    If rateError < smallestError Then
                        smallestError = rateError
                        bestClockDivider0 = clockDivider0
                        bestClockDivider1 = clockDivider1
                    End If

                    ' An exact match ends the search.
                    If smallestError = 0.0 Then
                        Exit Do
                    End If

                    clockDivider0 += 1

                Loop Until clockDivider0 > 255
            Else
                clockDivider0 = 13
                Do
                    clockDivider1 = (_Device._BaseClockFrequency / requestedRate) / ((clockDivider0 + 1)) - (_Device._channelsEnabled + _Device._StorageEnabled)
                    If clockDivider1 > 32767 Then
                        clockDivider1 = 32767
                    ElseIf clockDivider1 < 0 Then
                        clockDivider1 = 0
                    End If

                    candidateRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + clockDivider1) * (clockDivider0 + 1))
                    rateError = Math.Abs(candidateRate - requestedRate)

                    If rateError < smallestError Then
                        smallestError = rateError
                        bestClockDivider0 = clockDivider0
                        bestClockDivider1 = clockDivider1
                    End If

                    If smallestError = 0.0 Then
                        Exit Do
                    End If

                    clockDivider0 += 1

                Loop Until clockDivider0 > 255

            End If

            ' These dividers are shared by every channel of the device.
            _Device._ClockDivider(0) = bestClockDivider0
            _Device._ClockDivider(1) = bestClockDivider1
            _Device._SampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + bestClockDivider1) * (bestClockDivider0 + 1))

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Determine the number of unread points in the buffer for this channel.
    ''' </summary>
    ''' <returns>
    ''' <para>-1 = Error - Buffer was not synchronized with the device</para>
    ''' <para> 0 = No data available</para>
    ''' <para> 1&lt;buffer size = Available points</para></returns>
    ''' <remarks></remarks>
    Private Function CalculateAvailablePoints() As Integer

        'Get the current cache of the wrap around count.
        'This ensures that if the buffer wraps around during the next comparison
        'that the new wrap around will not be seen.  It will be seen in the next
        'calculation
        Dim wrapAround = _PreviousWrapCount

        'Calcuate free space
        If (wrapAround = _CurrentWrapCount) Then

            'Head is in front of the tail.  No wrap around yet
            'This can also mean NO data at all
            Return _HeadIndex - _TailIndex

        ElseIf (wrapAround < (_CurrentWrapCount - 1)) Then

            'Buffer Overflow
            Return 1000000

        ElseIf (wrapAround < _CurrentWrapCount) Then

            'Head has wrapped around all the way to index 0
            'We are currently on the last lap
            If (_HeadIndex >= _TailIndex) Then
                ' The writer is one lap ahead and at or past the tail, so the full buffer is
                ' reported.
                Return 1000000
            Else
                ' Example: head 300 and tail 999,800 give 500 unread entries.
                Return 1000000 - (_TailIndex - _HeadIndex)
            End If

        Else

            'Buffer Overflow
            Return -1

        End If


    End Function

End Class
End Namespace
