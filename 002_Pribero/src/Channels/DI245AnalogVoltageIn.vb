Imports Pribero.Devices
Imports System.Threading
Imports System.Threading.Interlocked

Namespace Channels

    ''' <summary>
    ''' Analog voltage input channel. Samples sit in a 1,000,000-entry circular buffer; this class
    ''' reads from the tail and tracks how many wraps the head is ahead.
    ''' </summary>
    Public Class DI245AnalogVoltageIn
        Implements IAnalogVoltage
        Implements IIn


        Public Sub New(ByVal device As IDevice)
            'handle that pesky CDO problem
            _channelBuffer = New Int16(999999) {}
            _headIndex = 0
            _tailIndex = 0
            _Available = 0

            _Device = device
            _Enabled = False
            _Number = 0

            'voltage specific settable properties
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1

            _InputRange.Minimum = -50
            _InputRange.Maximum = 50

            _DataRange.Minimum = -8192
            _DataRange.Maximum = 8192
            'fill in our list of possible input ranges
            _gainIndex = 0
            ' List order matters. GetInputRange treats entries 0 to 5 as ±50 down to ±1 and entries
            ' 6 to 11 as ±0.5 down to ±0.01 when it maps a choice to a gain index.
            Dim i50 As New Range(Of Double)
            i50.Maximum = 50
            i50.Minimum = -50
            _inputRangeList.Add(i50)

            Dim i25 As New Range(Of Double)
            i25.Maximum = 25
            i25.Minimum = -25
            _inputRangeList.Add(i25)

            Dim i10 As New Range(Of Double)
            i10.Maximum = 10
            i10.Minimum = -10
            _inputRangeList.Add(i10)

            Dim i5 As New Range(Of Double)
            i5.Maximum = 5
            i5.Minimum = -5
            _inputRangeList.Add(i5)

            Dim i2_5 As New Range(Of Double)
            i2_5.Maximum = 2.5
            i2_5.Minimum = -2.5
            _inputRangeList.Add(i2_5)

            Dim i1 As New Range(Of Double)
            i1.Maximum = 1.0
            i1.Minimum = -1.0
            _inputRangeList.Add(i1)

            Dim i0_5 As New Range(Of Double)
            i0_5.Maximum = 0.5
            i0_5.Minimum = -0.5
            _inputRangeList.Add(i0_5)

            Dim i0_25 As New Range(Of Double)
            i0_25.Maximum = 0.25
            i0_25.Minimum = -0.25
            _inputRangeList.Add(i0_25)

            Dim i0_1 As New Range(Of Double)
            i0_1.Maximum = 0.1
            i0_1.Minimum = -0.1
            _inputRangeList.Add(i0_1)

            Dim i0_05 As New Range(Of Double)
            i0_05.Maximum = 0.05
            i0_05.Minimum = -0.05
            _inputRangeList.Add(i0_05)

            Dim i0_025 As New Range(Of Double)
            i0_025.Maximum = 0.025
            i0_025.Minimum = -0.025
            _inputRangeList.Add(i0_025)

            Dim i0_01 As New Range(Of Double)
            i0_01.Maximum = 0.01
            i0_01.Minimum = -0.01
            _inputRangeList.Add(i0_01)

            'just use it in a property setter
            InputRange = New Range(Of Double)
            ' Going through the setter picks ±50, sets _gainIndex to 8 and computes slope and
            ' offset. It replaces the assignment on the line above.
            InputRange = i50
        End Sub

#Region "Properties"

        Public ReadOnly Property DataRange As Range(Of Double) Implements IAnalogVoltage.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Enabled As Boolean Implements IAnalogVoltage.Enabled
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IAnalogVoltage.OversamplingFactor
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingMethod As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property



        'get the sample rate
        Public Property SampleRate As Double Implements IAnalogVoltage.SampleRate
            Get
                Dim enabledChannelCount As Integer
                Dim af As Integer
                Dim sf As Integer
                Dim sinc4 As Integer

                enabledChannelCount = 0
                sf = 0
                af = 0
                sinc4 = 0

                'Determine which channels are enabled as well as how many channels are enabled
                'in order to calculate the sample interval for each channel.
                For Each channel As IChannel In _Device.Channels
                    ' Only enabled analog voltage and thermocouple channels count toward the
                    ' divisor; digital channels on the device do not.
                    If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) AndAlso channel.Enabled = True Then
                        enabledChannelCount += 1
                    ElseIf (GetType(IThermocouple).IsAssignableFrom(channel.GetType)) AndAlso channel.Enabled = True Then
                        enabledChannelCount += 1
                    End If
                Next

                If enabledChannelCount > 1 Then
                    ' With several channels the device rate is shared out. A derived rate of 800
                    ' with 4 channels gives 800 / (10 * 4) = 20.
                    Return DirectCast(_Device, DI245).DeriveSampleRate(DirectCast(_Device, DI245)._SampleRatePerChannel, enabledChannelCount, sf, af, sinc4) / (10 * enabledChannelCount)
                ElseIf enabledChannelCount > 0 Then
                    Return DirectCast(_Device, DI245).DeriveSampleRate(DirectCast(_Device, DI245)._SampleRatePerChannel, enabledChannelCount, sf, af, sinc4)
                Else
                    ' With no enabled analog or thermocouple channel it returns 0 without calling
                    ' the device.
                    Return 0
                End If
            End Get
            Set(ByVal value As Double)
                ' This is a device-wide value, so setting it here changes the rate every channel
                ' on the same device reports.
                DirectCast(_Device, DI245)._SampleRatePerChannel = value
            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' Locks on the device, the same lock GetData holds while it moves the tail.
                SyncLock (_Device)
                    _Available = CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>Retrieves size number of points from the internal buffer</summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="buffer">Array in which to copy the data</param>
        ''' <param name="offset">Index in the array to start inserting data</param>
        ''' <param name="size">Maximum number of points to put within the buffer</param>
        ''' <returns>The number of points retrieved from the driver. Note this will 
        ''' normally equal size but if this number is unavailable then the method checks again im
        ''' mediately and keeps polling until it has retrieved size points.</returns>
        ''' <remarks></remarks>
        Public Function GetData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData

            ' Returns only once size points have been copied. When none are waiting it polls again
            ' at once without waiting, and a negative count copies nothing and repeats. Any
            ' exception, such as a destination too short for offset plus size, makes it return -1.
            Dim availableData As Integer
            Dim pointsToCopy As Integer
            Dim remainingPoints As Integer
            Dim wrapAroundCopySize As Integer
            Dim unprocessedPoints As Integer = size
            pointsToCopy = 0
            availableData = 0
            Dim bufferOffset = offset

            Try
                Do While unprocessedPoints > 0
                    SyncLock _Device
                        availableData = CalculateAvailablePoints()
                    End SyncLock

                    If availableData < 0 Then
                        'overflow error has occured
                    ElseIf availableData = 0 Then
                    Else
                        SyncLock _Device
                            ' Takes the smaller of what is waiting and what is still owed, so one
                            ' pass never reads past the head.
                            If availableData > unprocessedPoints Then
                                pointsToCopy = unprocessedPoints
                            Else
                                pointsToCopy = availableData
                            End If
                            If pointsToCopy < 0 Then
                                'this is a validation for parameters checks 
                            End If

                            'as of right now I do believe that the pribero driver does a circular buffer
                            'so this was in the provided examples as an aside for how you could have
                            'outgrown the buffer but it is really a threshold condition

                            'copy section of data in our channel's buffer to client's 

                            'determine if our cdo will wrap around the buffer
                            If _tailIndex + pointsToCopy > 1000000 Then
                                'cdo wraps around the buffer, copy in two steps
                                'copy from the cdo to the end of our buffer
                                wrapAroundCopySize = 1000000 - _tailIndex
                                ' Wrap example: with the tail at 999,000 and 1,500 points to read,
                                ' this copies 1,000 to the end, the next copy takes 500 from index
                                ' 0, and the tail ends at 500.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, wrapAroundCopySize)
                                bufferOffset += wrapAroundCopySize

                                'copy from beginning of buffer to client
                                remainingPoints = pointsToCopy - wrapAroundCopySize

                                If remainingPoints <= 0 Then
                                End If

                                Array.Copy(_channelBuffer, 0, buffer, bufferOffset, remainingPoints)
                                bufferOffset += remainingPoints

                                _tailIndex = pointsToCopy - wrapAroundCopySize
                                ' After reading across the end the tail is in the head's wrap, so
                                ' the previous count is brought up to the current one.
                                System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + pointsToCopy = 1000000 Then
                                'buffer just fits
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, pointsToCopy)

                                bufferOffset += pointsToCopy

                                ' An exact fit to the end leaves the tail at 0 and, as in the wrap
                                ' case, in the head's current wrap.
                                _tailIndex = 0
                                System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else
                                'buffer will not wrapafound
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, pointsToCopy)
                                bufferOffset += pointsToCopy
                                _tailIndex = _tailIndex + pointsToCopy

                                ' Two or more wraps behind: the reader takes the writer's lap if the
                                ' head is past the tail, else the lap before it.
                                If _previousWrapCount + 1 < _currentWrapCount Then

                                    If _headIndex > _tailIndex Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If
                                End If

                            End If

                            ' The loop ends only when this reaches zero. A size of zero or below
                            ' skips the loop and returns size at once.
                            unprocessedPoints -= pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If
                Loop
                ' The device keeps the tail in interleaved terms: a tail of 500 with 4 channels
                ' enabled stores 2,000. It is written only after every requested point has been
                ' read.
                DirectCast(_Device, DI245)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI245)._channelsEnabled

                Return size
            Catch ex As Exception
                Return -1
            End Try
        End Function

#End Region

#Region "Input Properties"

        Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                ' Snaps the request to the closest listed range, so the stored range can differ
                ' from value.
                _InputRange = GetInputRange(value)
                ' Volts per count over a 32,768-count span. For ±10 this is 20 / 32768, about
                ' 0.00061.
                _slope = (_InputRange.Maximum - _InputRange.Minimum) / 32768
                ' The midpoint of the range, which is 0 for every listed range. It reads the
                ' property, so _InputRange must be assigned first.
                _offset = (InputRange.Maximum + InputRange.Minimum) / 2
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Returns the field itself, so a caller's changes to this list change what
                ' GetInputRange chooses from.
                Return _inputRangeList
            End Get
        End Property


#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Returns the number of waiting points. Within one wrap it is head minus tail. It is the
        ''' full 1,000,000 when the head is two or more wraps ahead, or one wrap ahead and at or
        ''' past the tail. It is -1 when the previous wrap count is ahead of the current one.
        ''' Example: one wrap behind with tail 999,000 and head 500 gives 1,000,000 - 998,500 =
        ''' 1,500.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            'Start by assuming that the buffer is empty
            Dim availableData As Integer
            Dim maxToRead As Integer

            'This is dependent upon the arrangement of the CDO parameters so please do not change.
            Try
                'Indicate an error if the entire CDO has overflowed
                If _previousWrapCount = _currentWrapCount Then
                    'indicates that tail and head are in the same frame
                    'therefor available is the cials distance a part
                    maxToRead = _headIndex - _tailIndex
                    ' In the same wrap, a tail past the head counts as empty, not as an error.
                    If maxToRead < 0 Then
                        maxToRead = 0
                    End If
                    availableData = maxToRead
                ElseIf _previousWrapCount < _currentWrapCount - 1 Then
                    'tail is at least one wrap behind the head
                    'headIndex--------previousWrapCount=currentWrapCount-1
                    'tailIndex--------previousWrapCount+1=currentWrapCount
                    availableData = 1000000
                ElseIf _previousWrapCount < _currentWrapCount Then
                    'tail is behind head by one wrap
                    'headIndex--------previousWrapCount=currentWrapCount
                    'tailIndex--------previousWrapCount or currentWrapCount
                    If _headIndex >= _tailIndex Then
                        availableData = 1000000
                    Else
                        maxToRead = 1000000 - (_tailIndex - _headIndex)
                        If maxToRead < 0 Then
                            'this is a validation for parameters checks
                            maxToRead = 0
                        End If
                        availableData = maxToRead
                    End If
                Else
                    ' GetData copies nothing on a negative result.
                    availableData = -1
                End If
            Catch ex As Exception

                'avaliable data is no good so we set it to error (negative number)
                availableData = -1
            End Try

            Return availableData
        End Function

        ''' <summary>
        ''' Picks the range whose maximum is nearest the requested maximum. The minimum only breaks
        ''' ties, and a later entry must be strictly closer to replace an earlier one. A request of
        ''' 0 to 10 gives ±10, ±3 gives ±2.5 with gain index 12, and anything above 50 gives ±50.
        ''' </summary>
        Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
            'set the gain index
            ' 8 is the gain index of entry 0, the ±50 range, which is the starting choice.
            _gainIndex = 8
            Dim closestRange As Range(Of Double)
            Dim tempRange As Range(Of Double)
            closestRange = _inputRangeList(0)

            Dim maxDifferential = Math.Abs(closestRange.Maximum - desiredInputRange.Maximum)
            Dim minDifferential = Math.Abs(closestRange.Minimum - desiredInputRange.Minimum)
            'loop thru the 50 to 1 ranges
            For i As Integer = 0 To 5
                tempRange = _inputRangeList(i)
                If maxDifferential > Math.Abs(tempRange.Maximum - desiredInputRange.Maximum) Then
                    closestRange = tempRange
                    ' Entries 0 to 5 map to gain indices 8 to 13.
                    _gainIndex = i + 8
                    maxDifferential = Math.Abs(closestRange.Maximum - desiredInputRange.Maximum)
                    minDifferential = Math.Abs(closestRange.Minimum - desiredInputRange.Minimum)
                ElseIf maxDifferential = Math.Abs(tempRange.Maximum - desiredInputRange.Maximum) Then
                    If minDifferential > Math.Abs(tempRange.Minimum - desiredInputRange.Minimum) Then
                        closestRange = tempRange
                        _gainIndex = i + 8
                        maxDifferential = Math.Abs(closestRange.Maximum - desiredInputRange.Maximum)
                        minDifferential = Math.Abs(closestRange.Minimum - desiredInputRange.Minimum)
                    End If

                End If
            Next

            For i As Integer = 6 To 11
                tempRange = _inputRangeList(i)
                If maxDifferential > Math.Abs(tempRange.Maximum - desiredInputRange.Maximum) Then
                    closestRange = tempRange
                    ' Entries 6 to 11 map to gain indices 0 to 5.
                    _gainIndex = i - 6
                    maxDifferential = Math.Abs(closestRange.Maximum - desiredInputRange.Maximum)
                    minDifferential = Math.Abs(closestRange.Minimum - desiredInputRange.Minimum)
                ElseIf maxDifferential = Math.Abs(tempRange.Maximum - desiredInputRange.Maximum) Then
                    If minDifferential > Math.Abs(tempRange.Minimum - desiredInputRange.Minimum) Then
                        closestRange = tempRange
                        _gainIndex = i - 6
                        maxDifferential = Math.Abs(closestRange.Maximum - desiredInputRange.Maximum)
                        minDifferential = Math.Abs(closestRange.Minimum - desiredInputRange.Minimum)
                    End If

                End If
            Next

            'return the closest match
            Return closestRange
        End Function
#End Region

#Region "Fields"
        Private _Device As Devices.IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer

        'driver fields for multi channel/sample rate processing
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        Private _DesiredInputRange As New Range(Of Double)


        Friend _slope, _offset As Double

#End Region

#Region "Multi Channel Fields"

        Friend _channelBuffer As Int16()
        Friend _channelQueue As System.Collections.Queue
        ''' <summary>
        ''' After construction this class only advances the tail and the previous wrap count; it
        ''' does not write the head or the current wrap count.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0

        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _inputRangeList As New System.Collections.Generic.List(Of Range(Of Double))

        'the index of the enum
        Friend _gainIndex As Integer

#End Region



    End Class
End Namespace
