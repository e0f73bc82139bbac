Imports Pribero.Devices
Imports System.Threading
Imports System.Threading.Interlocked

Namespace Channels

    ''' <summary>
    ''' Digital input channel with the same 1,000,000-entry circular buffer and read logic as the
    ''' analog voltage channel, over a fixed 0 to 3 range.
    ''' </summary>
    Public Class DI245DigitalIn
        Implements IDigital
        Implements IIn


        Public Sub New(ByVal device As IDevice)

            'handle that pesky CDO problem
            _channelBuffer = New Int16(999999) {}
            ' The buffer holds indices 0 to 999,999. Every 1000000 in the read and count logic is
            ' this length.
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0
            _OverSamplingFactor = 1
            _InputRange.Minimum = 0
            _InputRange.Maximum = 3
            _DataRange.Minimum = 0
            _DataRange.Maximum = 3
            _Available = 0

            'digtal in pecific settable properties
            _AcquisitionMethod = OversamplingMethod.LastPoint

            Dim i3 As New Range(Of Double)
            i3.Maximum = 3
            i3.Minimum = 0
            ' This list is not what PossibleInputRanges returns.
            _inputRangeList.Add(i3)


            ' The InputRange setter stores nothing, so these two lines leave the 0 to 3 range set
            ' above unchanged.
            InputRange = New Range(Of Double)
            InputRange = _InputRange

        End Sub


#Region "Properties"


        Public ReadOnly Property DataRange As Range(Of Double) Implements IDigital.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        Public Property Enabled As Boolean Implements IDigital.Enabled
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

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingMethod As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        'get the sample rate
        Public Property SampleRate As Double Implements IDigital.SampleRate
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
                    ' Only analog voltage and thermocouple channels count, so no digital channel's
                    ' enabled state, this one included, changes the rate reported here.
                    If GetType(IAnalogVoltage).IsAssignableFrom(channel.GetType) AndAlso channel.Enabled = True Then
                        enabledChannelCount += 1
                    ElseIf (GetType(IThermocouple).IsAssignableFrom(channel.GetType)) AndAlso channel.Enabled = True Then
                        enabledChannelCount += 1
                    End If
                Next

                If enabledChannelCount > 1 Then
                    ' Same sharing as the analog channel: a derived 800 with 4 counted channels
                    ' gives 20.
                    Return DirectCast(_Device, DI245).DeriveSampleRate(DirectCast(_Device, DI245)._SampleRatePerChannel, enabledChannelCount, sf, af, sinc4) / (10 * enabledChannelCount)
                ElseIf enabledChannelCount > 0 Then
                    Return DirectCast(_Device, DI245).DeriveSampleRate(DirectCast(_Device, DI245)._SampleRatePerChannel, enabledChannelCount, sf, af, sinc4)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Double)
                ' This is a device-wide value that every channel on the device reads.
                DirectCast(_Device, DI245)._SampleRatePerChannel = value
            End Set
        End Property

        Public Property Direction As IODirection Implements IDigital.Direction
            Get
                'digital io channel is always input
                Return IODirection.Input
            End Get
            Set(ByVal value As IODirection)
                'digital io channel is always input.
                Throw New NotImplementedException
            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' Same device lock GetData holds while moving the tail.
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

            ' Returns only after size points are copied, polling at once when none are waiting. A
            ' negative count copies nothing and repeats, and any exception returns -1.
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
                            ' Never reads more than is waiting or more than is still owed.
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
                                ' Wrap example: with the tail at 999,000 and 1,500 to read, this
                                ' copies 1,000 to the end, then 500 from index 0, leaving the tail
                                ' at 500.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, wrapAroundCopySize)
                                bufferOffset += wrapAroundCopySize

                                'copy from beginning of buffer to client
                                remainingPoints = pointsToCopy - wrapAroundCopySize

                                If remainingPoints <= 0 Then
                                End If

                                Array.Copy(_channelBuffer, 0, buffer, bufferOffset, remainingPoints)
                                bufferOffset += remainingPoints

                                _tailIndex = pointsToCopy - wrapAroundCopySize
                                ' Having crossed the end, the tail is back in the head's wrap.
                                System.Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)
                            ElseIf _tailIndex + pointsToCopy = 1000000 Then
                                'buffer just fits
                                Array.Copy(_channelBuffer, _tailIndex, buffer, bufferOffset, pointsToCopy)

                                bufferOffset += pointsToCopy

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

                            ' A size of zero or below skips the loop and returns size at once.
                            unprocessedPoints -= pointsToCopy
                            pointsToCopy = 0
                        End SyncLock
                    End If
                Loop
                ' Stored in interleaved terms: a tail of 500 with 4 channels enabled gives 2,000.
                ' It is written only after a full read.
                DirectCast(_Device, DI245)._interleavedTailIndex = _tailIndex * DirectCast(_Device, DI245)._channelsEnabled

                Return size
            Catch ex As Exception
                Return -1
            End Try
        End Function

#End Region

#Region "Input Properties"

        Public Property InputRange As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' A new list is built on each call, so a caller's changes never reach the channel.
                Dim retVal As New System.Collections.Generic.List(Of Range(Of Double))
                retVal.Add(_InputRange)
                Return retVal

            End Get
        End Property


#End Region

#Region "Private Functions"

        ''' <summary>
        ''' Being private, it cannot be called from outside, so other code must use the constructor
        ''' that takes a device.
        ''' </summary>
        Private Sub New()

            'handle that pesky CDO problem
            _headIndex = 0
            _tailIndex = 0
            _Available = 0
        End Sub

        ''' <summary>
        ''' Same rules as the analog channel. Within one wrap it is head minus tail. It is 1,000,000
        ''' when the head is two or more wraps ahead, or one wrap ahead and at or past the tail,
        ''' otherwise 1,000,000 minus the gap. It is -1 when the previous count is ahead. Tail
        ''' 999,000 with head 500 one wrap ahead gives 1,500.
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
                    ' GetData treats this as nothing to read and polls again.
                    availableData = -1
                End If
            Catch ex As Exception

                'avaliable data is no good so we set it to error (negative number)
                availableData = -1
            End Try

            Return availableData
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
        ''' After construction only the tail and the previous wrap count change in this class.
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
