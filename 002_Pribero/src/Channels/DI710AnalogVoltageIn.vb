Namespace Channels
''' <summary>
''' Analog voltage input of a DI710 device. Samples are kept as Short counts in a ring buffer of
''' 1,000,000 entries. This class only moves the tail and the reader's lap count. _HeadIndex and
''' _CurrentWrapCount are Friend fields advanced from outside this class.
''' </summary>
Public Class DI710AnalogVoltageIn
    Implements IAnalogVoltage
    Implements IIn
    Private _Device As Devices.DI710Family
    Private _Enabled As Boolean
    Private _AcquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _InputRange As Range(Of Double)
    Private _DataRange As Range(Of Double)
    Private _DesiredInputRange As Range(Of Double)
    Private _Slope As Double
    Private _Offset As Double
    ''' <summary>
    ''' Its length must stay 1,000,000, the literal that GetData and CalculateAvailablePoints use
    ''' for wrap and full-buffer checks.
    ''' </summary>
    Friend _ChannelBuffer() As Short
    Friend _ChannelNumber As Integer
    ''' <summary>
    ''' The reader is on the writer's lap while _PreviousWrapCount equals _CurrentWrapCount. It is
    ''' one lap behind when the writer has crossed the end and the reader has not yet.
    ''' </summary>
    Friend _HeadIndex As Integer = 0
    Friend _TailIndex As Integer = 0
    Friend _CurrentWrapCount As Integer = 0
    Friend _PreviousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Private _InputRangeList As List(Of Range(Of Double))
    Friend _GainIndex As Integer
    Friend _sampleRate As Double = 0
    Private _ChannelCounter As Double
    Private _PGHFlag As Boolean
    Private _GainCal As Integer
    Private _OffsetCal As Integer
    Friend _CalConstant0 As Integer = 32768
    Friend _CalConstant1 As Integer = 32768
    Friend _CalConstant2 As Integer = 32768
    Friend _CalConstant3 As Integer = 32768

    Private _InputConfiguration As InputConfiguration
    ''' <summary>
    '''   Constructor
    ''' </summary>
    ''' <param name="device"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal device As Devices.IDevice)
        _Device = device
        _Enabled = False
        _AcquisitionMethod = OversamplingMethod.LastPoint
        _InputConfiguration = channels.InputConfiguration.SingleEnded
        _OverSamplingFactor = 1.0
        _InputRange = New Range(Of Double)
        _InputRange.Maximum = 10.0
        _InputRange.Minimum = -10.0
        _DataRange = New Range(Of Double)
        ' This gives 16384 counts in all, the same divisor the InputRange setter uses for _Slope.
        _DataRange.Maximum = 8192.0
        _DataRange.Minimum = -8192.0
        _DesiredInputRange = New Range(Of Double)
        _DesiredInputRange.Maximum = 10.0
        _DesiredInputRange.Minimum = -10.0
        _Slope = 1.0
        _Offset = 0.0
        ' An upper bound of 999999 gives 1,000,000 entries, matching the literal in the wrap
        ' arithmetic.
        ReDim _ChannelBuffer(999999)
        _HeadIndex = 0
        _TailIndex = 0
        _CurrentWrapCount = 0
        _PreviousWrapCount = 0
        _Available = 0
        _GainIndex = 0
        _sampleRate = 100.0
        _ChannelCounter = 0.0
        _InputRangeList = New List(Of Range(Of Double))

        Dim range10vBipolar As New Range(Of Double)
        range10vBipolar.Maximum = 10.0
        range10vBipolar.Minimum = -10.0
        Dim range5vBipolar As New Range(Of Double)
        range5vBipolar.Maximum = 5.0
        range5vBipolar.Minimum = -5.0
        Dim range2p5vBipolar As New Range(Of Double)
        range2p5vBipolar.Maximum = 2.5
        range2p5vBipolar.Minimum = -2.5
        Dim range1p25vBipolar As New Range(Of Double)
        range1p25vBipolar.Maximum = 1.25
        range1p25vBipolar.Minimum = -1.25
        Dim range10v As New Range(Of Double)
        range10v.Maximum = 10.0
        range10v.Minimum = -10.0
        Dim range1v As New Range(Of Double)
        range1v.Maximum = 1.0
        range1v.Minimum = -1.0
        Dim range0p1v As New Range(Of Double)
        range0p1v.Maximum = 0.1
        range0p1v.Minimum = -0.1
        Dim range0p01v As New Range(Of Double)
        range0p01v.Maximum = 0.01
        range0p01v.Minimum = -0.01

        ' Which four ranges are offered depends on the device's flag. The order of the list fixes
        ' what each value of _GainIndex means.
        If _Device._PGHFlag Then
            _InputRangeList.Add(range10vBipolar)
            _InputRangeList.Add(range5vBipolar)
            _InputRangeList.Add(range2p5vBipolar)
            _InputRangeList.Add(range1p25vBipolar)
        End If
        If Not _Device._PGHFlag Then
            _InputRangeList.Add(range10v)
            _InputRangeList.Add(range1v)
            _InputRangeList.Add(range0p1v)
            _InputRangeList.Add(range0p01v)
        End If
        _GainCal = &H8000
        _OffsetCal = &H0
        _ChannelNumber = 0
    End Sub

    ''' <summary>
    '''   Get or Set the input range of this channel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>There are 4 possible ranges for this channel.</remarks>
    Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            ' The value is snapped to the nearest entry of _InputRangeList, so InputRange may read
            ' back different from what was set. _GainIndex is updated as a side effect.
            _InputRange = GetInputRange(value)
            ' Volts per count over 16384 counts. For example, ±10 V gives 20 / 16384 ≈ 0.00122 V,
            ' and ±2.5 V gives about 0.000305 V.
            _Slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384
        End Set
    End Property

    ''' <summary>
    ''' Get all possible input ranges.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            ' This returns the list object itself, so a caller's changes alter what GetInputRange
            ' can pick. An emptied list makes the next InputRange set throw.
            Return _InputRangeList
        End Get
    End Property

    ''' <summary>
    '''Get the range for the data returned by the device.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The returned range is independent of the current input range and gain of this channel</remarks>
    Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    ''' <summary>
    ''' Get or Set the Enabled state of this channel.
    ''' </summary>
    ''' <value>True if channel enabled, False if disabled</value>
    ''' <returns>True if channel is enabled, False if disabled</returns>
    ''' <remarks>True enables the state of the channel.  False disables it</remarks>
    Public Property Enabled As Boolean Implements IAnalogVoltage.Enabled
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
    Public ReadOnly Property Number As Integer Implements IAnalogVoltage.Number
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
    Public Property OversamplingFactor As Double Implements IAnalogVoltage.OversamplingFactor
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
    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            _AcquisitionMethod = channels.OversamplingMethod.LastPoint
        End Set
    End Property

    ''' <summary>
    ''' Get Or Set the input configuration of this analog input.
    ''' </summary>
    ''' <value>
    ''' <para>One of SingleEnded, Differential, Common, Ground</para></value>
    ''' <returns></returns>
    ''' <remarks>The DI710 supports only SingleEnded or Differential.  When PGH option is installed, 
    ''' the device can be configured for differntial operation, else the channel can be configured
    ''' either as Single-Ended or Common reference cahnnel.</remarks>
    Public Property InputConfiguration As InputConfiguration
        Get
            Return _InputConfiguration
        End Get
        Set(ByVal value As InputConfiguration)
            _InputConfiguration = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set the collection sample rate of this channel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    '''	 <para>The <see cref="IChannel.SampleRate">SampleRate</see> is defined by: 
    ''' Base Clock Rate / ((channels enabled + Storage Enabled + ClockDivider[1]) * (ClockDivider[0]+1))</para>
    ''' </remarks>
    Public Property SampleRate As Double Implements IAnalogVoltage.SampleRate
        Get
            ' The rate is recomputed from device state on every read, so it reflects dividers set
            ' by any channel of the same device. Example: base 1,000,000 Hz, 4 channels, storage 1
            ' and dividers 9 and 0 give 1,000,000 / (10 × 5) = 20,000 Hz.
            _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
            Return _sampleRate
        End Get
        Set(ByVal value As Double)
            ' The result code is dropped, and a rejected rate leaves the dividers as they were.
            DeriveClockDividers(value)
        End Set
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

        ' The loop polls with no delay until size points have been copied, so the call spins for
        ' as long as data is short. Negative and zero counts simply go round again.
        Try


            startPoint = offset

            'Loop through data until all points are transferred
            While (availableToGet > 0)

                'Get current amount of data
                SyncLock _Device
                    ' The count is taken under the lock on _Device, the same object the copy step
                    ' locks on. The lock is released between the two steps.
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
                            ' entries from the tail to the end, then 200 from index 0.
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
                            ' The new tail is the length of the second run, 200 in the example.
                            ' Crossing the end puts the reader on the writer's lap.
                            _TailIndex = points - firstRunCount

                            'Increment Wrap Count
                            Threading.Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)

                        ElseIf ((_TailIndex + points) = 1000000) Then

                            'Copy Data In one Piece
                            Array.Copy(_ChannelBuffer, _TailIndex, buffer, startPoint, points)

                            'Increment Pointers
                            startPoint += points
                            ' Ending exactly on the last entry resets the tail to 0, so it never
                            ' holds 1,000,000.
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

                                ' This is reached only when the writer is two or more laps ahead,
                                ' which CalculateAvailablePoints reports as a full buffer.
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

            ' The per-channel tail is scaled to the interleaved stream, and its lap goes with it.
            ' For example, tail 500 with 4 channels enabled gives 2,000. This is written after the
            ' lock is released.
            _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
            _Device._previousWrapCount = _PreviousWrapCount
            ' Success always reports the requested size, because the loop only ends once all of it
            ' has been copied.
            returnValue = size

        Catch ex As Exception
            ' Any exception gives -1, for example a destination that is too short, or an element
            ' type that Array.Copy cannot widen Short into. Chunks already copied stay consumed.
            returnValue = -1
        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Dermine the number of unread points in the buffer for this channel.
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
                ' The writer is one lap ahead and at or past the tail, so the whole buffer counts
                ' as unread.
                Return 1000000
            Else
                ' Example: head 300 and tail 999,800 give 1,000,000 - 999,500 = 500 unread
                ' entries.
                Return 1000000 - (_TailIndex - _HeadIndex)
            End If

        Else

            'Buffer Overflow
            Return -1

        End If


    End Function

    ''' <summary>
    ''' This function gets the gain code for this instance of the channel
    ''' from the specified LogicalChannel array.
    ''' </summary>
    ''' <param name="desiredInputRange">Logical channel array from which to configure device</param>
    ''' <returns>Gain setting for this channel instance</returns>
    ''' <remarks></remarks>
    Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
        Dim bestFit As Range(Of Double)
        Dim index As Integer = 0
        Dim maxDifference As Double
        Dim minDifference As Double

        ' The pick is the entry nearest by distance of maxima, with ties broken by distance of
        ' minima. Strict comparisons keep the earliest entry on a full tie. Example with the
        ' flagged list and ±3 V: maximum distances 7, 2, 0.5 and 1.75 pick ±2.5 V, index 2.
        _GainIndex = 0
        ' This throws when the list is empty.
        bestFit = _InputRangeList(0)
        maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
        minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)

        For Each r As Range(Of Double) In _InputRangeList
            If maxDifference > Math.Abs(r.Maximum - desiredInputRange.Maximum) Then
                bestFit = r
                _GainIndex = index
                maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
            ElseIf maxDifference = Math.Abs(r.Maximum - desiredInputRange.Maximum) Then
                If minDifference > Math.Abs(r.Minimum - desiredInputRange.Minimum) Then
                    bestFit = r
                    _GainIndex = index
                    maxDifference = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    minDifference = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                End If
            End If
            index += 1
        Next
        Return bestFit
    End Function

    ''' <summary>
    ''' Deprecated.
    ''' </summary>
    ''' <param name="requestedRate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DeriveClockDividers(ByVal requestedRate As Double) As Integer
        ' The search steps the first divider from its start value up to 255. For each value it
        ' derives the second divider and keeps the pair whose rate is closest to the request. The
        ' result is 0 on success and -1 on rejection or exception.
        Try
            ' A rate of 0 is not rejected here. Dividing by it gives Infinity, whose conversion to
            ' Integer throws and lands in the Catch.
            If ((requestedRate < 0.0) Or (_Device.ChannelsEnabled < 1)) Then
                Return -1
            End If

            Dim clockDivider0 As Integer = 0
            Dim clockDivider1 As Integer = 0
            Dim firstDividerEstimate As Double = 0.0
            Dim rateError As Double = 0.0
            Dim smallestError As Double = _Device._BaseClockFrequency
            Dim actualSampleRate As Double = 0.0
            Dim achievedRate As Double = 0.0



            Dim bestClockDivider0 As Integer = 0
            Dim bestClockDivider1 As Integer = 0

            'Initialize clockDivider0
            'Compute SampleRate with clockDivider1=0
            firstDividerEstimate = (_Device._BaseClockFrequency / requestedRate) / ((_Device.ChannelsEnabled + _Device._StorageEnabled + clockDivider1)) - 1

            ' firstDividerEstimate is the first divider that would give the rate with the second one at 0.
            ' Example: base 1,000,000 Hz, 50,000 Hz, 4 channels and storage 1 give 20 / 5 - 1 = 3,
            ' so the search starts at 0. A value of 13 or more starts it at 13 instead.
            If _Device._PGHFlag Or firstDividerEstimate < 13.0 Then
                clockDivider0 = 0
                Do
                    ' Assigning the Double to Integer rounds to nearest. In the example, first
                    ' divider 0 gives 20 - 5 = 15, which makes exactly 50,000 Hz.
                    clockDivider1 = (_Device._BaseClockFrequency / requestedRate) / ((clockDivider0 + 1)) - (_Device.ChannelsEnabled + _Device._StorageEnabled)
                    ' The second divider is held within 0..32767.
                    If clockDivider1 > 32767 Then
                        clockDivider1 = 32767
                    ElseIf clockDivider1 < 0 Then
                        clockDivider1 = 0
                    End If

                    actualSampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + clockDivider1) * (clockDivider0 + 1))
                    rateError = Math.Abs(actualSampleRate - requestedRate)

                    ' The strict comparison keeps the lowest first divider among pairs with equal
                    ' error.
                    If rateError < smallestError Then
                        smallestError = rateError
                        bestClockDivider0 = clockDivider0
                        bestClockDivider1 = clockDivider1
                    End If

                    ' An exact match ends the search early.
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

                    actualSampleRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + clockDivider1) * (clockDivider0 + 1))
                    rateError = Math.Abs(actualSampleRate - requestedRate)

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

            ' Both dividers live on the device, so they set the rate of every channel on it.
            _Device._ClockDivider(0) = bestClockDivider0
            _Device._ClockDivider(1) = bestClockDivider1

            achievedRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + bestClockDivider1) * (bestClockDivider0 + 1))

            If achievedRate > 0 Then
                requestedRate = achievedRate
                ' The device keeps the rate actually achieved, not the one requested.
                _Device._SampleRate = achievedRate
            Else
                Return -1
            End If

            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
End Namespace
