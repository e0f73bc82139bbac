Option Strict On
Option Explicit On

Imports System.Threading
Imports Pribero.Devices

Namespace Channels


    ''' <summary>
    ''' Analog voltage input channel of a DI718Bx device. It uses the same 1,000,000-sample ring
    ''' buffer and lap counting as the digital channel. It adds a list of gain ranges chosen through
    ''' GetInputRange and a volts-per-count slope. The clock dividers are stored on the device and
    ''' shared with every other channel.
    ''' </summary>
    Public Class DI718BxAnalogVoltageIn
        Implements IAnalogVoltage, IIn

#Region "Fields"
        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store a pointer to the DI718B device
        ''' </summary>
        Private _Device As DI718Bx

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the whether the channel should be sampled
        ''' </summary>
        Private _Enabled As Boolean

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to determine how the channel gets sampled
        ''' </summary>
        Private _AcquisitionMethod As OversamplingMethod

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the oversample factor for the channel
        ''' </summary>
        Private _OverSamplingFactor As Double

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the input range for this channel
        ''' </summary>
        Private _InputRange As Range(Of Double)

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the data range for this channel
        ''' </summary>
        Private _DataRange As Range(Of Double)

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the input range for this channel
        ''' </summary>
        Private _DesiredInputRange As Range(Of Double)

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the slope value for converting the input value
        ''' </summary>
        Private _Slope As Double

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the offset value for converting the input value
        ''' </summary>
        Private _Offset As Double

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the list of buffers for the channel based on
        ''' the number of channels
        ''' </summary>
        ''' <remarks></remarks>
        Friend _ChannelBuffer() As Short

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the channel number
        ''' </summary>
        ''' <remarks></remarks>
        Friend _ChannelNumber As Integer

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the head index
        ''' </summary>
        ''' <remarks></remarks>
        Friend _HeadIndex As Integer = 0

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the tail index
        ''' </summary>
        ''' <remarks></remarks>
        Friend _TailIndex As Integer = 0

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the current wrap around count
        ''' </summary>
        Friend _CurrentWrapCount As Integer = 0

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the previous wrap around count
        ''' </summary>
        Friend _PreviousWrapCount As Integer = 0

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the total available data elements
        ''' </summary>
        Friend _Available As Integer = 0

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the input ranges
        ''' </summary>
        Private _InputRangeList As List(Of Range(Of Double))
        Friend _GainIndex As Integer
        Friend _sampleRate As Double = 0

        Private _ChannelCounter As Double

        'Announce if P,G,H Series
        Private _PGHFlag As Boolean

        Private _GainCal As Integer
        Private _OffsetCal As Integer

        'Variables that store the gain calibration
        Friend _CalConstant0 As Int32 = 32768
        Friend _CalConstant1 As Int32 = 32768
        Friend _CalConstant2 As Int32 = 32768
        Friend _CalConstant3 As Int32 = 32768

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store the input range for this channel
        ''' </summary>
        Private _InputConfiguration As InputConfiguration

#End Region

#Region "Constructor"

        ''' <summary>
        ''' DI718B<br/>
        ''' Creates the DI718B analog voltage channel.
        ''' </summary>
        ''' <param name="device"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal device As IDevice)

            'Assign the pointer to the device
            _Device = CType(device, DI718Bx)

            'Set the member variables to their defaults
            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _InputConfiguration = InputConfiguration.SingleEnded
            _OverSamplingFactor = 1.0R

            'Initialze the tame elements
            _InputRange = New Range(Of Double)
            _InputRange.Maximum = 10.0R
            _InputRange.Minimum = -10.0R
            _DataRange = New Range(Of Double)
            ' 32768 \ 4 is integer division and gives 8192. The data range is therefore -8192 to
            ' 8192, a span of 16,384 (2^14) counts, which is the same denominator used for _Slope.
            _DataRange.Maximum = 32768 \ 4
            _DataRange.Minimum = -32768 \ 4
            _DesiredInputRange = New Range(Of Double)
            _DesiredInputRange.Maximum = 10.0R
            _DesiredInputRange.Minimum = -10.0R
            ' _Slope stays 1.0 until InputRange is assigned; the default ±10 V range is not
            ' reflected in it.
            _Slope = 1.0R
            _Offset = 0.0R
            ' Holds 1,000,000 elements, which must match the 1000000 literal in GetData and
            ' CalculateAvailablePoints.
            _ChannelBuffer = New Short(999999) {}

            _HeadIndex = 0
            _TailIndex = 0
            _CurrentWrapCount = 0
            _PreviousWrapCount = 0
            _Available = 0

            '----------------
            _GainIndex = 0
            _sampleRate = 100
            _ChannelCounter = 0

            _InputRangeList = New List(Of Range(Of Double))
            'Setup the list of ranges (P,G,H Series)
            Dim InputRangeItem1 As New Range(Of Double)
            InputRangeItem1.Maximum = 5
            InputRangeItem1.Minimum = -5

            Dim InputRangeItem2 As New Range(Of Double)
            InputRangeItem2.Maximum = 2.5
            InputRangeItem2.Minimum = -2.5

            Dim InputRangeItem3 As New Range(Of Double)
            InputRangeItem3.Maximum = 1.25
            InputRangeItem3.Minimum = -1.25

            Dim InputRangeItem4 As New Range(Of Double)
            InputRangeItem4.Maximum = 0.625
            InputRangeItem4.Minimum = -0.625

            'Add elements according to DI718Bx Series
            If _Device._PGHFlag = True Then
                ' The four ranges are added only when the device's _PGHFlag is true at
                ' construction. Otherwise the list stays empty, and assigning InputRange throws
                ' ArgumentOutOfRangeException in GetInputRange.
                _InputRangeList.Add(InputRangeItem1)
            End If
            If _Device._PGHFlag = True Then
                _InputRangeList.Add(InputRangeItem2)
            End If
            If _Device._PGHFlag = True Then
                _InputRangeList.Add(InputRangeItem3)
            End If
            If _Device._PGHFlag = True Then
                _InputRangeList.Add(InputRangeItem4)
            End If
            ' 2 ^ 15 is a Double in VB, so CInt is needed under Option Strict. The value is 32768.
            _GainCal = CInt(2 ^ 15)
            _OffsetCal = 0
            '-------------------------
            _ChannelNumber = 0

        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' DI718B<br/>
        ''' Used to set the input range for the channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property InputRange() As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                ' Snaps the request to the closest listed range and updates _GainIndex as a side
                ' effect. _Slope then follows the chosen range; for example, ±2.5 V gives 5 /
                ' 16384 ≈ 0.000305 V per count.
                _InputRange = GetInputRange(value)
                _Slope = (_InputRange.Maximum - _InputRange.Minimum) / (2 ^ 14)
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to hold the possible input range for the channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _InputRangeList
            End Get
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to get the channel's data range
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to enable the channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to set the channel number
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _ChannelNumber
            End Get
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to set the number of samples to acquire
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                _OverSamplingFactor = value
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' This is used to determine the type of method when acquiring the samples.
        ''' ie.) Average, LastPoint, etc.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                _AcquisitionMethod = OversamplingMethod.LastPoint
            End Set
        End Property

        Public Property InputConfiguration() As InputConfiguration
            Get
                Return _InputConfiguration
            End Get
            Set(ByVal value As InputConfiguration)
                _InputConfiguration = value
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' This is used to get the set the sampling rate for the device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' Recomputed from the device-wide dividers on each read, so it reflects the last
                ' channel that set the rate.
                _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
                Return _sampleRate
            End Get
            Set(ByVal value As Double)
                ' The status code is not returned to the caller. On success, the achieved rate is
                ' also written to _Device._SampleRate.
                DeriveClockDividers(value)
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' This is used to retreive the number of samples that are 
        ''' available for the channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                _Available = CalculateAvailablePoints()
                Return _Available
            End Get
        End Property

#End Region

#Region "Functions"
        ''' <summary>
        ''' DI718B<br/>
        ''' Used to retreive data from the channel buffer
        ''' </summary>
        ''' <typeparam name="T">Input data type</typeparam>
        ''' <param name="buffer">Input buffer (array)</param>
        ''' <param name="offset">An offset into the input buffer</param>
        ''' <param name="size">The size of the buffer to be read</param>
        ''' <returns>The number of records read, or -1 for an error.</returns>
        ''' <remarks>Waits until the number of records asked for has
        ''' been read.</remarks>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData

            ' Blocks until size samples are copied, polling again straight away whenever the
            ' buffer is empty. Returns size on success and -1 on any exception.
            Dim samplesLeft As Integer = size
            Dim chunkSize As Integer = 0
            Dim availableCount As Integer = 0
            Dim lengthToWrapAround As Integer
            Dim remainingSamplesToCopy As Integer
            '--------------

            Dim returnValue As Integer
            Dim newOffset As Integer = offset

            ' If Array.Copy throws (an incompatible T or a destination too small), the catch
            ' returns -1. Any samples copied in earlier passes have already moved _TailIndex.
            Try
                While (samplesLeft > 0)

                    'Grab the device lock so no one steps on the data when trying to fetch it            
                    SyncLock _Device
                        'update the variable, number of available data samples on the channel
                        availableCount = CalculateAvailablePoints()
                    End SyncLock

                    'No data available. Maybe an error

                    If (availableCount < 0) Then
                        Continue While

                    ElseIf (availableCount = 0) Then
                        Continue While
                    End If

                    'Copy data under device safety         
                    SyncLock _Device
                        If (availableCount > samplesLeft) Then

                            'We have more data on the channel than we need, So get as much as needed
                            chunkSize = samplesLeft

                        Else

                            'We have less data than we need, So get whatever data that's there right now
                            chunkSize = availableCount
                        End If

                        'Get out of the loop because no data left to be copied
                        If (chunkSize < 0) Then Exit While


                        ' The read crosses the end of the buffer. Example: _TailIndex 999,995 and
                        ' 12 samples copy 5 from the end and 7 from index 0, leaving _TailIndex at
                        ' 7.
                        If (_TailIndex + chunkSize > 1000000) Then

                            lengthToWrapAround = 1000000 - _TailIndex

                            System.Array.Copy(_ChannelBuffer, _TailIndex, buffer, newOffset, lengthToWrapAround)
                            newOffset += lengthToWrapAround

                            remainingSamplesToCopy = chunkSize - lengthToWrapAround
                            If (remainingSamplesToCopy <= 0) Then Exit While
                            System.Array.Copy(_ChannelBuffer, 0, buffer, newOffset, remainingSamplesToCopy)
                            newOffset += remainingSamplesToCopy
                            _TailIndex = chunkSize - lengthToWrapAround
                            Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)

                        ElseIf (_TailIndex + chunkSize = 1000000) Then
                            System.Array.Copy(_ChannelBuffer, _TailIndex, buffer, newOffset, chunkSize)
                            newOffset += chunkSize
                            ' The read ends on the last element, so the tail restarts at 0 and its
                            ' lap count is set equal to the head's.
                            _TailIndex = 0
                            Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)

                        Else

                            System.Array.Copy(_ChannelBuffer, _TailIndex, buffer, newOffset, chunkSize)
                            newOffset += chunkSize
                            _TailIndex += chunkSize

                            If (_PreviousWrapCount + 1 < _CurrentWrapCount) Then
                                If (_HeadIndex > _TailIndex) Then
                                    _PreviousWrapCount = _CurrentWrapCount

                                Else
                                    _PreviousWrapCount = _CurrentWrapCount - 1
                                End If

                            End If

                        End If

                        samplesLeft -= chunkSize
                        chunkSize = 0

                    End SyncLock

                End While
                ' Per-channel tail times the enabled channel count; for example, tail 2,000 with 3
                ' channels gives 6,000.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                returnValue = size

            Catch ex As Exception
                returnValue = -1
            End Try
            Return returnValue

        End Function

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to calculate the number of samples available in the 
        ''' channel buffer.
        ''' </summary>
        ''' <returns>The number of samples available.</returns>
        ''' <remarks></remarks>
        Private Function CalculateAvailablePoints() As Integer

            ' A single snapshot of _PreviousWrapCount is used for all the comparisons below.
            Dim lastWrapCount As Integer = _PreviousWrapCount

            If (lastWrapCount = _CurrentWrapCount) Then
                Return (_HeadIndex - _TailIndex)

            ElseIf (lastWrapCount < (_CurrentWrapCount - 1)) Then
                ' The head is more than one lap ahead, so the whole buffer is reported as
                ' available.
                Return 1000000

            ElseIf (lastWrapCount < _CurrentWrapCount) Then
                If (_HeadIndex >= _TailIndex) Then
                    Return 1000000
                Else
                    ' One lap ahead with the head behind the tail. Example: tail 900,000 and head
                    ' 100,000 give 1,000,000 - 800,000 = 200,000.
                    Return 1000000 - (_TailIndex - _HeadIndex)
                End If

            Else
                Return -1

            End If

        End Function


        ''' <summary>
        ''' Returns the listed range whose Maximum is nearest the request. A tie on Maximum goes to
        ''' the nearer Minimum, and a full tie keeps the earlier entry. Example: a request of ±3 V
        ''' gives Maximum distances of 2, 0.5, 1.75 and 2.375, so ±2.5 V is chosen and _GainIndex
        ''' becomes 1.
        ''' </summary>
        Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim counter As Integer = 0
            _GainIndex = 0
            ' Item 0 seeds the search, so the list must not be empty. The first loop pass compares
            ' it with itself and changes nothing.
            Dim bestFit As Range(Of Double) = _InputRangeList(0)
            Dim diffMax As Double = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
            Dim diffMin As Double = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)


            For Each range As Range(Of Double) In _InputRangeList

                If (diffMax > Math.Abs(range.Maximum - desiredInputRange.Maximum)) Then
                    bestFit = range
                    _GainIndex = counter
                    diffMax = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    diffMin = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                ElseIf (diffMax = Math.Abs(range.Maximum - desiredInputRange.Maximum)) Then
                    If (diffMin > Math.Abs(range.Minimum - desiredInputRange.Minimum)) Then
                        bestFit = range
                        _GainIndex = counter
                        diffMax = Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                        diffMin = Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)

                    End If
                End If

                ' counter follows the list order so that _GainIndex is the position of the chosen
                ' range in _InputRangeList.
                counter += 1
            Next
            Return bestFit
        End Function

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to derive the clock dividers required to achieve the user specfied sample rate.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function DeriveClockDividers(ByVal requestedSampleRate As Double) As Integer
            ' A negative rate or no enabled channels returns -1 with the dividers unchanged. A
            ' rate of 0 makes CInt overflow, and the Catch returns -1.
            Try

                ' Return a -1 if there is an error. Should be 0 or a +ve number
                If (requestedSampleRate < 0 Or _Device.ChannelsEnabled < 1) Then
                    Return -1
                End If

                '------------------
                ' Initialize the
                '------------------

                Dim clockDivider As Integer = 0
                Dim scalar As Integer = 0
                Dim firstDividerEstimate As Double = 0
                Dim diff As Double = 0
                Dim minDiff As Double = _Device._BaseClockFrequency
                Dim candidateRate As Double = 0

                Dim bestScalar As Integer = 0
                Dim bestClockDivider As Integer = 0
                Dim actualRate As Double = 0

                '-----------------------------------------------------------------------
                ' Value of the scalar is derived by the following formula:
                ' ScanRate = BaseClock / ((ClockDivider + 1) * (ChannelCount + Scalar))
                '-----------------------------------------------------------------------

                firstDividerEstimate = (_Device._BaseClockFrequency / requestedSampleRate / (_Device.ChannelsEnabled + _Device._StorageEnabled + scalar)) - 1.0

                '-----------------------------------------------------------------------------------------------------------------
                ' Scalar must be >= 13 if ClockDivider != 0 for Base Clock of 150MHz (P/GH Series Only)
                '-----------------------------------------------------------------------------------------------------------------

                If (_Device._PGHFlag = True Or firstDividerEstimate < 13) Then

                    '==============================================================================================================
                    ' diff is used as the measure of accuracy when determining the clock divider.
                    ' To be more accurate mindiff should be closer to 0
                    ' mindiff = absulte value (actual rate - desired rate)
                    ' In this loop, we try to loop through each of the possible 255*32767 clock divider combinations to find the 
                    ' minimum diff accurate sampling rate that can be attained
                    '==============================================================================================================

                    For clockDivider = 0 To 255

                        ' CInt rounds to nearest with halves to even. With base 19,200,000, rate
                        ' 1000, 4 channels and no storage, clockDivider 14 gives 1276 and an exact 1000
                        ' Hz.
                        scalar = CInt(_Device._BaseClockFrequency / requestedSampleRate / (clockDivider + 1) - (_Device.ChannelsEnabled + _Device._StorageEnabled))

                        'scalar is a 16 bit unsigned number by default. So max value is 32767

                        If (scalar > 32767) Then

                            scalar = 32767

                        ElseIf (scalar < 0) Then

                            ' A rate high enough to make the rounded scalar negative would shrink
                            ' the divisor below channels + storage. Clamping to 0 keeps it there.
                            ' Example: 10,000,000 Hz with 4 channels gives CInt(1.92 - 4) = -2,
                            ' clamped to 0, for 19,200,000 / 4 = 4,800,000 Hz.
                            scalar = 0

                        End If

                        candidateRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + scalar) * (clockDivider + 1))

                        diff = Math.Abs(candidateRate - requestedSampleRate)

                        'If the difference found in this iteration is less than the one existing, Let's make that our new standard

                        If (diff < minDiff) Then

                            ' Strict less-than keeps the first, smallest divider among equally
                            ' close results.
                            minDiff = diff
                            bestScalar = scalar
                            bestClockDivider = clockDivider

                        End If

                        'Hmm...Do we have the exact rate? It's not possible to get a lesser diff
                        If (minDiff = 0) Then

                            ' An exact match cannot be improved on, so the search stops.
                            Exit For

                        End If

                    Next clockDivider

                    '=========================================================================================================================
                    ' ClockDivider >= 13 if ClockDivider = 0.  This will give base clock of 1.2MHz for a Base Clock Frequency of 19.2MHz 
                    '=========================================================================================================================

                Else

                    ' Runs only when firstDividerEstimate is 13 or more; dividers below 13 are then never tried.
                    For clockDivider = 13 To 255

                        scalar = CInt(_Device._BaseClockFrequency / requestedSampleRate / (clockDivider + 1) - (_Device._channelsEnabled + _Device._StorageEnabled))

                        If (scalar > 32767) Then

                            scalar = 32767

                        End If

                        candidateRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + scalar) * (clockDivider + 1))

                        diff = Math.Abs(candidateRate - requestedSampleRate)

                        'If the difference found in this iteration is less than the one existing, Let's make that our new standard

                        If (diff < minDiff) Then

                            minDiff = diff
                            bestScalar = scalar
                            bestClockDivider = clockDivider

                        End If

                        'Hmm...Do we have the exact rate? It's not possible to get a lesser diff
                        If (minDiff = 0) Then

                            Exit For

                        End If

                    Next clockDivider

                End If

                ' Store the values found in the loop above to the device 

                _Device._ClockDivider(0) = bestClockDivider
                _Device._ClockDivider(1) = bestScalar

                '-------------------------------------
                ' Calculate the effective sample rate
                '-------------------------------------

                ' Return a -1 if there is an error 
                actualRate = _Device._BaseClockFrequency / ((_Device._channelsEnabled + _Device._StorageEnabled + bestScalar) * (bestClockDivider + 1))
                ' The rate is recomputed from the stored dividers. Only a positive value reaches
                ' _Device._SampleRate; otherwise -1 is returned after the dividers have already
                ' been written.
                If (actualRate > 0) Then

                    requestedSampleRate = actualRate
                    _Device._SampleRate = actualRate
                Else
                    Return -1
                End If

                Return 0


            Catch ex As Exception

                Return -1

            End Try


        End Function

#End Region

    End Class ' /DI718BxAnalogVoltageIn

End Namespace
