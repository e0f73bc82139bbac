Option Strict On
Option Explicit On

Imports System.Threading
Imports Pribero.Devices
Namespace Channels

    ''' <summary>
    ''' Digital input channel of a DI718Bx device. Samples are read from a ring buffer of 1,000,000
    ''' Short values per channel. This class only reads _HeadIndex and _CurrentWrapCount; GetData
    ''' moves _TailIndex and _PreviousWrapCount. The clock dividers are stored on the device, so
    ''' every channel on it shares one sample rate.
    ''' </summary>
    Public Class DI718BxDigital
        Implements IDigital, IIn, IOut

#Region "Fields"
        ''' <summary>
        ''' DI718B<br/>
        ''' Used to store a pointer to the DI718B device
        ''' </summary>
        Private _Device As Pribero.Devices.DI718Bx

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
        ''' Used to contain the input range for this channel
        ''' </summary>
        Private _inputRangeList As New List(Of Range(Of Double))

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


        Friend _sampleRate As Double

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

#End Region

#Region "Constructor"
        ''' <summary>
        ''' DI718B<br/>
        ''' Creates the DI718B digital channel.
        ''' </summary>
        ''' <param name="device"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal device As IDevice)

            'Assign the pointer to the device
            _Device = CType(device, Devices.DI718Bx)

            'Set the member variables to their defaults
            _Enabled = False
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0R

            'Initialze the tame elements
            _InputRange = New Range(Of Double)
            ' The input range and the data range are both 0 to 255, so the slope of 1 and offset
            ' of 0 below map one to one. This range is also the only entry in PossibleInputRanges.
            _InputRange.Maximum = 255.0R
            _InputRange.Minimum = 0.0R
            _inputRangeList = New List(Of Range(Of Double))
            _inputRangeList.Add(_InputRange)
            _DataRange = New Range(Of Double)
            _DataRange.Maximum = 255.0R
            _DataRange.Minimum = 0.0R
            _Slope = 1.0R
            _Offset = 0.0R

            ' VB gives the upper bound here, so this allocates 1,000,000 elements. The literal
            ' 1000000 in GetData and CalculateAvailablePoints must match this length.
            _ChannelBuffer = New Short(999999) {}

            _HeadIndex = 0
            _TailIndex = 0
            _CurrentWrapCount = 0
            _PreviousWrapCount = 0
            _Available = 0

        End Sub
#End Region

#Region "Properties"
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
        ''' Used to set the input range for the channel
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property InputRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _InputRange = value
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
                Return _inputRangeList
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
        ''' Used to set the number of samples to acquire
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                _OverSamplingFactor = value
            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to determine the type of method when acquiring the samples.
        ''' ie.) Average, LastPoint, etc.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                _AcquisitionMethod = OversamplingMethod.LastPoint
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
        ''' Used to get and set the sampling rate
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get

                ' This is recomputed from the device-wide dividers on every read, so it reports
                ' the rate set by whichever channel last wrote them. Example: base 19,200,000 Hz,
                ' divider 0 = 14, 4 channels, no storage and divider 1 = 1276 give 19,200,000 /
                ' (15 × 1280) = 1000 Hz.
                _sampleRate = _Device._BaseClockFrequency / ((_Device._ClockDivider(0) + 1) * (_Device._channelsEnabled + _Device._StorageEnabled + _Device._ClockDivider(1)))
                Return _sampleRate

            End Get
            Set(ByVal value As Double)

                ' The status code from DeriveClockDividers is not returned to the caller. Read
                ' SampleRate back to see the rate actually achieved.
                DeriveClockDividers(value)

            End Set
        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' This is used to get the set the direction of the channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Direction() As Pribero.Channels.IODirection Implements Pribero.Channels.IDigital.Direction

            Get
                Return Nothing
            End Get
            Set(ByVal value As Pribero.Channels.IODirection)

            End Set

        End Property

        ''' <summary>
        ''' DI718B<br/>
        ''' This is used to retrieve the number of samples that are 
        ''' available for the channel.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' The result is also cached in _Available. A negative value means
                ' _PreviousWrapCount is ahead of _CurrentWrapCount.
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

            ' An input buffer of type T
            ' T can be only a primitive type

            Dim samplesLeft As Integer = size
            ' The call blocks until size samples are copied. An empty buffer is polled again
            ' straight away with no wait, so the call returns only when enough data has arrived or
            ' an exception occurs. On success it returns size, not the count from one pass.
            Dim chunkSize As Integer = 0
            Dim availableCount As Integer = 0
            Dim lengthToWrapAround As Integer
            Dim remainingSamplesToCopy As Integer
            '--------------

            Dim returnValue As Integer
            Dim newOffset As Integer = offset

            ' Any exception returns -1. This includes Array.Copy rejecting T or a destination too
            ' short for offset plus size. Samples copied in earlier passes have already advanced
            ' _TailIndex and are not put back.
            Try
                While (samplesLeft > 0)

                    'Grab the device lock so no one steps on the data when trying to fetch it            
                    SyncLock _Device
                        'update the variable, number of available data samples on the channel
                        availableCount = CalculateAvailablePoints()
                    End SyncLock

                    'No data available. Maybe an error

                    If (availableCount < 0) Then
                        ' A negative count (wrap counters out of order) also polls again, so the
                        ' loop spins until the counters change.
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


                        ' This read crosses the end of the buffer, so it copies up to the end and
                        ' then the rest from index 0. Example: _TailIndex 999,990 and 25 samples
                        ' copy 10 from the end and 15 from the start, leaving _TailIndex at 15.
                        If (_TailIndex + chunkSize > 1000000) Then

                            lengthToWrapAround = 1000000 - _TailIndex

                            System.Array.Copy(_ChannelBuffer, _TailIndex, buffer, newOffset, lengthToWrapAround)
                            newOffset += lengthToWrapAround

                            remainingSamplesToCopy = chunkSize - lengthToWrapAround
                            If (remainingSamplesToCopy <= 0) Then Exit While
                            System.Array.Copy(_ChannelBuffer, 0, buffer, newOffset, remainingSamplesToCopy)
                            newOffset += remainingSamplesToCopy
                            _TailIndex = chunkSize - lengthToWrapAround
                            ' After wrapping, the tail is on the same lap as the head, so the lap
                            ' counts are made equal.
                            Interlocked.Exchange(_PreviousWrapCount, _CurrentWrapCount)

                        ElseIf (_TailIndex + chunkSize = 1000000) Then
                            ' The read ends exactly on the last element, so the tail restarts at 0
                            ' and joins the head's lap.
                            System.Array.Copy(_ChannelBuffer, _TailIndex, buffer, newOffset, chunkSize)
                            newOffset += chunkSize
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
                ' Scales the per-channel tail by the number of enabled channels; for example, tail
                ' 1,000 with 4 channels gives 4,000. This runs after the loop, outside the device
                ' lock.
                _Device._interleavedTailIndex = _TailIndex * _Device._channelsEnabled
                returnValue = size

            Catch ex As Exception
                returnValue = -1
            End Try
            Return returnValue

        End Function

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to output data on a channel
        ''' </summary>
        ''' <typeparam name="T">Input data type</typeparam>
        ''' <param name="buffer">Input buffer (array)</param>
        ''' <param name="offset">An offset into the input buffer</param>
        ''' <param name="size">The size of the buffer to be written</param>
        ''' <returns>The number of records written. Will be 0 if more data
        ''' is expected or -1 for an error.</returns>
        ''' <remarks>If the number of records returned is less than the
        ''' number of records asked for make another call to write 
        ''' the rest of the data asked for.</remarks>
        Public Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData

        End Function

        ''' <summary>
        ''' DI718B<br/>
        ''' Used to derive the clock dividers required to achieve the user specfied sample rate.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function DeriveClockDividers(ByVal requestedSampleRate As Double) As Integer


            ' A negative rate or no enabled channels returns -1 and leaves the dividers untouched.
            ' A rate of 0 makes the quotients infinite, so CInt throws OverflowException and the
            ' Catch returns -1.
            Try

                ' Return a -1 if there is an error. Should be 0 or a +ve number
                If (requestedSampleRate < 0 Or _Device._channelsEnabled < 1) Then
                    Return -1
                End If

                '------------------
                ' Initialize the
                '------------------


                Dim clockDivider As Integer = 0
                Dim scalar As Integer = 0
                Dim firstDividerEstimate As Double = 0
                Dim diff As Double = 0
                ' minDiff starts at the base clock frequency, so a candidate is kept only if it
                ' lands closer than that. If none does, both dividers are written as 0.
                Dim minDiff As Double = _Device._BaseClockFrequency
                Dim candidateRate As Double = 0

                Dim bestScalar As Integer = 0
                Dim bestClockDivider As Integer = 0

                '-----------------------------------------------------------------------
                ' Value of the scalar is derived by the following formula:
                ' ScanRate = BaseClock / ((ClockDivider + 1) * (ChannelCount + Scalar))
                '-----------------------------------------------------------------------

                firstDividerEstimate = (_Device._BaseClockFrequency / requestedSampleRate / (_Device._channelsEnabled + _Device._StorageEnabled + scalar)) - 1.0

                '-----------------------------------------------------------------------------------------------------------------
                ' Scalar must be >= 13 if ClockDivider != 0 for Base Clock of 150MHz (P/GH Series Only)
                '-----------------------------------------------------------------------------------------------------------------

                If (_Device._PGHFlag Or firstDividerEstimate < 13) Then

                    '=============================================================================================================
                    ' diff is used as the measure of accuracy when determining the clock divider.
                    ' To be more accurate mindiff should be closer to 0where
                    ' mindiff = absulte value (actual rate - desired rate)
                    ' In this loop, we try to loop through each of the possible 255*32767 clock divider combinations to find the 
                    ' minimum diff accurate sampling rate that can be attained
                    '=============================================================================================================

                    For clockDivider = 0 To 255

                        ' For this divider, this is the scalar that lands nearest the requested
                        ' rate; CInt rounds to nearest with halves to even. With base 19,200,000,
                        ' rate 1000, 4 channels and no storage, clockDivider 14 gives CInt(1280 - 4) =
                        ' 1276.
                        scalar = CInt(_Device._BaseClockFrequency / requestedSampleRate / (clockDivider + 1) - (_Device._channelsEnabled + _Device._StorageEnabled))

                        'scalar is a 16 bit unsigned number by default. So max value is 32767

                        If (scalar > 32767) Then
                            ' A scalar above 32767 is capped. This divider then cannot reach the
                            ' rate, and the diff test decides whether a larger divider does
                            ' better.
                            scalar = 32767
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
                            ' An exact match ends the search early. In the example, clockDivider 14
                            ' gives 19,200,000 / (1280 × 15) = 1000 exactly.
                            Exit For
                        End If
                    Next clockDivider

                    '====================================================================================================================
                    ' ClockDivider >= 13 if ClockDivider = 0.  This will give base clock of 1.2MHz for a Base Clock Frequency of 19.2MHz 
                    '====================================================================================================================

                Else

                    ' This branch runs only when _PGHFlag is false and firstDividerEstimate is at least 13. firstDividerEstimate
                    ' is base / rate / (channels + storage) - 1, so 19,200,000 / 1000 / 4 - 1 =
                    ' 4799 starts the search at 13.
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

                Return 0


            Catch ex As Exception

                Return -1


            End Try


        End Function

        ''' <summary>
        ''' Counts unread samples from the head and tail indexes and their lap counts. GetData calls
        ''' it under the device lock.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer

            ' _PreviousWrapCount is read once so every comparison below uses the same value; the
            ' other fields are read directly.
            Dim lastWrapCount As Integer = _PreviousWrapCount

            If (lastWrapCount = _CurrentWrapCount) Then
                ' Head and tail are on the same lap. Example: head 5,000 and tail 3,000 give
                ' 2,000.
                Return (_HeadIndex - _TailIndex)

            ElseIf (lastWrapCount < (_CurrentWrapCount - 1)) Then
                ' The head is more than one lap ahead, so the whole buffer counts as available.
                Return 1000000

            ElseIf (lastWrapCount < _CurrentWrapCount) Then
                ' One lap ahead with the head at or past the tail also counts as a full buffer.
                If (_HeadIndex >= _TailIndex) Then
                    Return 1000000
                Else
                    ' Example: tail 999,000 and head 500 give 1,000,000 - 998,500 = 1,500.
                    Return 1000000 - (_TailIndex - _HeadIndex)
                End If

            Else
                Return -1

            End If

        End Function


#End Region

    End Class ' /DI718B

End Namespace
