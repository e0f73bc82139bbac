' Exposes the DI-155 frequency input as a channel that readers drain from a 1,000,000-sample Int16
' ring buffer, using the same head, tail and lap-count scheme as the digital input. Setting
' InputRange snaps the request to the nearest of eleven fixed 0-to-N ranges and records that
' range's one-based position as _gainIndex. It also derives _slope as the range span over 16,384
' counts, which matches the 0 to 16,384 data range. Available and GetData count unread points
' under a lock on the device object, and GetData reports its tail to the device after each read.
' The shared sample-rate request is stored on every input channel and reported after the
' decimation limits are applied.
Imports System.IO.Ports

Namespace Channels

    ''' <summary>
    '''  The DI-155 frequency input channel
    ''' </summary>
    Public Class DI155FrequencyIn
        Implements IFrequency
        Implements IIn


        Private _Device As Devices.IDevice
        Private _Enabled As Boolean
        Friend _Number As Integer
        Private _AcquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _InputRange As New Range(Of Double)
        Private _DataRange As New Range(Of Double)
        ''' <summary>
        ''' Units per count. Within this class only the InputRange setter assigns it, so it stays 0
        ''' until a range is set.
        ''' </summary>
        Friend _slope As Double
        Friend _offset As Double
        ''' <summary>
        ''' Ring of 1,000,000 samples. GetData's wrap tests use the same literal 1000000.
        ''' </summary>
        Friend _channelBuffer() As Int16
        Friend _channelQueue As Queue
        ''' <summary>
        ''' _headIndex is the next slot to fill and _tailIndex is the next slot GetData reads.
        ''' </summary>
        Friend _headIndex As Integer = 0
        Friend _tailIndex As Integer = 0
        ''' <summary>
        ''' Lap counts for the head and the tail. They are equal while the tail is on the head's
        ''' lap, and GetData brings the tail's count up to the head's whenever the tail wraps.
        ''' </summary>
        Friend _currentWrapCount As Integer = 0
        Friend _previousWrapCount As Integer = 0
        Friend _Available As Integer = 0
        Friend _rate As Double
        Friend _inputRangeList As New List(Of Range(Of Double))
        ''' <summary>
        ''' One-based position in _inputRangeList of the range GetInputRange last chose. The
        ''' starting value 1 matches the 0 to 10,000 entry.
        ''' </summary>
        Friend _gainIndex As Integer
        Friend _sampleRate As Double = 0.0#

        ''' <summary>
        ''' Starts empty, with head and tail at 0 on lap 0, the channel disabled, a requested sample
        ''' rate of 100 and a Rate of 10,000. The initial _InputRange is its own 0 to 10,000 object,
        ''' not a list entry, until the InputRange setter replaces it.
        ''' </summary>
        Friend Sub New(ByVal device As Devices.IDevice)

            _channelBuffer = New Int16(999999) {}
            _headIndex = 0
            _tailIndex = 0

            _Device = device
            _Enabled = False
            _Number = 0

            _InputRange.Minimum = 0#
            _InputRange.Maximum = 10000.0#


            _DataRange.Minimum = 0#
            _DataRange.Maximum = 16384.0#
            _Available = 0
            _AcquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _rate = 10000.0#
            _sampleRate = 100.0#
            _gainIndex = 1
            Dim range10000 As Range(Of Double)
            Dim range50 As Range(Of Double)
            Dim range2000 As Range(Of Double)
            Dim range1000 As Range(Of Double)
            Dim range20 As Range(Of Double)
            Dim range200 As Range(Of Double)
            Dim range5 As Range(Of Double)
            Dim range100 As Range(Of Double)
            Dim range10 As Range(Of Double)
            Dim range500 As Range(Of Double)
            Dim range5000 As Range(Of Double)

            ' Ranges are added widest first, 10000 down to 5. GetInputRange reports an entry's
            ' position plus one as the gain index, so reordering changes the gain index chosen for
            ' a given range.
            range10000 = New Range(Of Double)
            range10000.Maximum = 10000
            range10000.Minimum = 0.0#
            _inputRangeList.Add(range10000)


            range5000 = New Range(Of Double)
            range5000.Maximum = 5000.0#
            range5000.Minimum = 0.0#
            _inputRangeList.Add(range5000)


            range2000 = New Range(Of Double)
            range2000.Maximum = 2000.0#
            range2000.Minimum = 0.0#
            _inputRangeList.Add(range2000)

            range1000 = New Range(Of Double)
            range1000.Maximum = 1000.0#
            range1000.Minimum = 0.0#
            _inputRangeList.Add(range1000)

            range500 = New Range(Of Double)
            range500.Maximum = 500.0#
            range500.Minimum = 0.0#
            _inputRangeList.Add(range500)

            range200 = New Range(Of Double)
            range200.Maximum = 200.0#
            range200.Minimum = 0.0#
            _inputRangeList.Add(range200)

            range100 = New Range(Of Double)
            range100.Maximum = 100.0#
            range100.Minimum = 0.0#
            _inputRangeList.Add(range100)

            range50 = New Range(Of Double)
            range50.Maximum = 50.0#
            range50.Minimum = 0.0#
            _inputRangeList.Add(range50)


            range20 = New Range(Of Double)
            range20.Maximum = 20.0#
            range20.Minimum = 0.0#
            _inputRangeList.Add(range20)

            range10 = New Range(Of Double)
            range10.Maximum = 10.0#
            range10.Minimum = 0.0#
            _inputRangeList.Add(range10)

            range5 = New Range(Of Double)
            range5.Maximum = 5.0#
            range5.Minimum = 0.0#
            _inputRangeList.Add(range5)

        End Sub

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _AcquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return _OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set
        End Property

        ''' <summary>
        ''' GetScanListSize on every channel reads this flag, so toggling it changes the sample rate
        ''' each channel reports.
        ''' </summary>
        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _Enabled
            End Get
            Set(ByVal value As Boolean)
                _Enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _Number
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored request after GetActualSampleRate has applied the decimation limits,
        ''' not the raw value that was set.
        ''' </summary>
        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                Return Me.GetActualSampleRate(Me._sampleRate)
            End Get
            Set(ByVal value As Double)
                ' Stores the raw request on all seven input slots, casting each slot to the type
                ' expected there. A slot of another type throws InvalidCastException.
                For i As Integer = 0 To 3
                    CType(Me._Device.Channels(i), DI155AnalogVoltageIn)._sampleRate = value
                Next
                CType(Me._Device.Channels(4), DI155DigitalIn)._sampleRate = value
                CType(Me._Device.Channels(5), DI155FrequencyIn)._sampleRate = value
                CType(Me._Device.Channels(6), DI155CounterIn)._sampleRate = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _DataRange
            End Get
        End Property

        ''' <summary>
        ''' The setter stores the chosen list entry itself, not a copy, so editing the returned
        ''' range later changes that entry. For a request of 0 to 800, the chosen range is 0 to
        ''' 1,000, _gainIndex becomes 4, and _slope is 1,000 / 16,384, about 0.061 per count.
        ''' </summary>
        Public Property InputRange() As Range(Of Double)
            Get
                Return _InputRange
            End Get
            Set(ByVal value As Range(Of Double))
                'the device will adjust the desired input range to the actual avilable range
                _InputRange = Me.GetInputRange(value)
                'find the slope for the selected range
                _slope = (_InputRange.Maximum - _InputRange.Minimum) / 16384.0#
            End Set
        End Property

        ''' <summary>
        ''' The live list is returned, so a caller that edits it changes the choices GetInputRange
        ''' picks from.
        ''' </summary>
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _inputRangeList
            End Get
        End Property

        Public Property Rate() As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                _rate = value
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' Holds the lock on the device object, the same object GetData locks, while the
                ' unread count is computed and cached.
                SyncLock (_Device)
                    _Available = Me.CalculateAvailablePoints()
                    Return _Available
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Copies size points into buffer from offset onward and returns size, or -1 on any
        ''' exception. The loop polls with no wait until all requested points are copied, so the
        ''' call blocks until that much data is unread. Array.Copy converts each Int16, so T must be
        ''' a type Int16 widens to; otherwise the copy throws.
        ''' </summary>
        Public Function GetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IIn.GetData
            Dim sizeLeft As Integer = size
            Dim count As Integer = 0
            Dim availableCount As Integer = 0
            Dim currentOffset As Integer = offset
            Dim rc As Integer
            Try

                While (sizeLeft > 0)

                    SyncLock (Me._Device)
                        availableCount = Me.CalculateAvailablePoints()
                    End SyncLock
                    ' A count of -1, when the tail's lap is ahead of the head's or the count
                    ' failed, and a count of 0 both copy nothing and go round the loop again.
                    If (availableCount < 0) Then
                    ElseIf (availableCount = 0) Then
                    Else
                        SyncLock (Me._Device)

                            ' Copies no more than is unread and no more than is still wanted.
                            If (availableCount > sizeLeft) Then
                                count = sizeLeft
                            Else
                                'get what data is available
                                count = availableCount
                            End If

                            ' The read crosses the end of the ring. For example, tail 998,000 and
                            ' count 3,000 copy 2,000 points up to the end, then 1,000 from index
                            ' 0, leaving the tail at 1,000.
                            If (_tailIndex + count) > 1000000 Then
                                Dim firstHalf As Integer = 1000000 - _tailIndex
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, firstHalf)
                                currentOffset += firstHalf
                                Dim secondHalf As Integer = count - firstHalf
                                Array.Copy(_channelBuffer, 0, buffer, currentOffset, secondHalf)
                                currentOffset += secondHalf
                                _tailIndex = count - firstHalf
                                ' The tail has completed its lap, so it takes the head's lap
                                ' count.
                                Threading.Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                            ElseIf (_tailIndex + count = 1000000) Then
                                ' Ending exactly on the last slot wraps the tail to 0 and updates
                                ' its lap count the same way.
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, count)
                                currentOffset += count
                                _tailIndex = 0
                                Threading.Interlocked.Exchange(Me._previousWrapCount, Me._currentWrapCount)
                            Else
                                Array.Copy(_channelBuffer, _tailIndex, buffer, currentOffset, count)
                                currentOffset += count
                                _tailIndex = _tailIndex + count
                                ' After a gap of two or more laps the tail is on the head's lap when
                                ' the head is past it, else one lap behind.
                                If (_previousWrapCount + 1) < Me._currentWrapCount Then
                                    If (Me._headIndex > _tailIndex) Then
                                        _previousWrapCount = Me._currentWrapCount
                                    Else
                                        _previousWrapCount = Me._currentWrapCount - 1
                                    End If
                                End If
                            End If
                            sizeLeft -= count
                            count = 0
                        End SyncLock
                    End If
                End While
                ' Reports the tail to the device as an interleaved index: per-channel tail times
                ' _channelsEnabled. For example, tail 1,000 with 4 channels gives 4,000. The
                ' tail's lap count is reported with it.
                CType(Me._Device, Devices.DI155)._interleavedTailIndex = _tailIndex * CType(Me._Device, Devices.DI155)._channelsEnabled
                CType(Me._Device, Devices.DI155)._previousWrapCount = _previousWrapCount
                rc = size
            Catch ex As Exception
                ' Earlier passes of the loop keep their advanced indices when a later copy throws.
                rc = -1
            End Try
            Return rc
        End Function

        ''' <summary>
        ''' Counts unread points. On the same lap, the count is head minus tail, floored at 0. With
        ''' the tail two or more laps behind, it reports the full 1,000,000. With the tail one lap
        ''' behind, it reports the full buffer if the head has reached the tail, otherwise the gap
        ''' across the end. For example, tail 999,500 and head 200 give 1,000,000 - 999,300 = 700. A
        ''' tail lap ahead of the head's, or an exception, gives -1.
        ''' </summary>
        Private Function CalculateAvailablePoints() As Integer
            Try
                Dim availableCount As Integer
                If Me._previousWrapCount = Me._currentWrapCount Then
                    availableCount = Me._headIndex - Me._tailIndex
                    If availableCount < 0 Then
                        availableCount = 0
                    End If
                    Return availableCount
                ElseIf Me._previousWrapCount < Me._currentWrapCount - 1 Then
                    'under flow
                    Return (Me._channelBuffer.Length)
                ElseIf Me._previousWrapCount < Me._currentWrapCount Then
                    'if the wrapcounts are different then the difference can be no more than one.
                    'That means that the tailindex did not finish it's lap and the headindex did.
                    If (Me._headIndex >= _tailIndex) Then
                        'under flow
                        Return (Me._channelBuffer.Length)
                    Else
                        availableCount = Me._channelBuffer.Length - (_tailIndex - _headIndex)
                        If (availableCount < 0) Then
                            availableCount = 0
                        End If
                        Return availableCount
                    End If
                Else
                    Return -1
                End If
            Catch ex As Exception
                Return -1
            End Try

        End Function

#Region "privates"
        ''' <summary>
        ''' Picks the list entry whose Maximum is closest to the requested Maximum, and breaks a tie
        ''' on Maximum with the closer Minimum. The comparisons are strict, so on a full tie the
        ''' earlier, wider entry stays. For 0 to 750, the 1,000 and 500 entries are both 250 away
        ''' with equal minimums, so 0 to 1,000 and gain index 4 are kept. An empty list throws when
        ''' entry 0 is read.
        ''' </summary>
        Private Function GetInputRange(ByVal desiredInputRange As Range(Of Double)) As Range(Of Double)
            Dim i As Integer = 0
            Dim bestFit As Range(Of Double)
            Me._gainIndex = 1
            ' Seeding with entry 0 means the loop's first pass compares that entry with itself and
            ' changes nothing.
            bestFit = Me._inputRangeList(0)

            Dim differenceMax As Double = System.Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
            Dim differenceMin As Double = System.Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)

            For Each rng As Range(Of Double) In Me._inputRangeList
                If differenceMax > System.Math.Abs(rng.Maximum - desiredInputRange.Maximum) Then
                    bestFit = rng
                    ' Sets the gain index to the entry's one-based position, so the order of the
                    ' list decides the gain index reported.
                    Me._gainIndex = i + 1
                    differenceMax = System.Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                    differenceMin = System.Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                ElseIf differenceMax = System.Math.Abs(rng.Maximum - desiredInputRange.Maximum) Then
                    If differenceMin > System.Math.Abs(rng.Minimum - desiredInputRange.Minimum) Then
                        bestFit = rng
                        Me._gainIndex = i + 1
                        differenceMax = System.Math.Abs(bestFit.Maximum - desiredInputRange.Maximum)
                        differenceMin = System.Math.Abs(bestFit.Minimum - desiredInputRange.Minimum)
                    End If
                End If
                i = i + 1
            Next
            Return bestFit
        End Function

        ''' <summary>
        ''' Counts enabled channels among the input slots 0 to 6, as the analog channels do.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim size As Integer = 0
            For i As Integer = 0 To 6
                If Me._Device.Channels(i).Enabled Then
                    size = size + 1
                End If
            Next
            Return size
        End Function

        ''' <summary>
        ''' The 750,000 figure is split across every enabled channel. The per-channel rate is
        ''' 750,000 / (channels × decimation), with decimation rounded and then clamped to
        ''' 75..65535. For example, 3 channels at 100 give decimation 2,500 and exactly 100. 7
        ''' channels at 2,000 round to 54, clamp to 75 and give 1,428.57.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            Dim rc As Double
            If (_desiredSampleRate > 0) Then
                Dim scanlistSize As Integer = Me.GetScanListSize
                'Mimimum decimation factor is 75
                'Max decimation factor is 65535
                If (scanlistSize > 0) Then
                    ' Math.Round rounds halves to even. CInt throws OverflowException when the
                    ' quotient passes Int32; for one channel this happens with requests below
                    ' about 0.00035.
                    Dim decimationFactor As Integer = CInt(Math.Round(750000.0 / (scanlistSize * _desiredSampleRate)))
                    If (decimationFactor < 75) Then
                        decimationFactor = 75
                    ElseIf (decimationFactor > 65535) Then
                        decimationFactor = 65535
                    End If
                    ' Because the decimation factor is clamped, the reported rate can differ from
                    ' the request at both ends. For example, 1 channel at 10 clamps to 65,535 and
                    ' reads about 11.44.
                    rc = 750000.0 / (scanlistSize * decimationFactor)
                Else
                    rc = 0.0#
                End If
            Else
                Throw New ArgumentException
            End If
            Return rc
        End Function

#End Region

    End Class


End Namespace
