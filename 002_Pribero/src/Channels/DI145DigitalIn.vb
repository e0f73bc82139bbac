' Reads one digital input of a DI145 device through a 1,000,000-sample Short ring, with the same
' lap counters and device lock as the analog channel. GetData copies from _tailIndex onward and
' writes the new interleaved tail and lap back to the device. Available counts what lies between
' tail and head. Fixed 0 to 3 ranges are reported as both input and data range. The SampleRate
' setter stores the rate in channels 0 to 3 as analog channels, while the getter divides 240 among
' the enabled channels.
Imports System.Collections

Namespace Channels
Public Class DI145DigitalIn
    Implements IDigital
    Implements IIn


#Region "Declarations"

    ''' <summary>
    ''' Used as the SyncLock object in Available and GetData. It is also the source of sibling
    ''' channels for the rate and scan-list logic.
    ''' </summary>
    Private _Device As Pribero.Devices.IDevice
    Private _Enabled As Boolean
    Friend _Number As Integer
    Private _AcquisitionMethod As Pribero.Channels.OversamplingMethod
    Private _UnitsRange As New Range(Of Double)
    Private _InputLevel As New Range(Of Double)
    Private _InputRange As New Range(Of Double)
    Private _DataRange As New Range(Of Double)
    Private _OversamplingFactor As Double
    Friend _slope As Double
    Friend _offset As Double
    ''' <summary>
    ''' The ring holds 1,000,000 elements. The literal 1000000 in GetData and
    ''' CalculateAvailablePoints must match this size.
    ''' </summary>
    Friend _channelBuffer() As Short
    Friend _channelQueue As Queue
    Friend _headIndex As Integer = 0
    Friend _tailIndex As Integer = 0
    ''' <summary>
    ''' Compared with _previousWrapCount to tell whether the head has wrapped once, more than once,
    ''' or not at all relative to the tail.
    ''' </summary>
    Friend _currentWrapCount As Integer = 0
    Friend _previousWrapCount As Integer = 0
    Friend _Available As Integer = 0
    Friend _sampleRate As Double = 0.0

#End Region


#Region "Constructors"

    Public Sub New(ByVal device As Devices.IDevice)
        _channelBuffer = New Short(999999) {}
        _headIndex = 0
        _tailIndex = 0

        _Device = device

        _Enabled = False
        _Number = 0
        _OversamplingFactor = 1.0
        _UnitsRange.Minimum = 0.0
        _UnitsRange.Maximum = 3.0
        _InputLevel.Minimum = 0.0
        _InputLevel.Maximum = 3.0
        _InputRange.Minimum = 0.0
        _InputRange.Maximum = 3.0
        _DataRange.Minimum = 0.0
        _DataRange.Maximum = 3.0
        _Available = 0

        _AcquisitionMethod = Pribero.Channels.OversamplingMethod.LastPoint
        ' Only its sign is used: the SampleRate getter throws ArgumentException when it is 0 or
        ' less.
        _sampleRate = 100.0
    End Sub

#End Region

    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal Value As OversamplingMethod)
            Throw New NotImplementedException

        End Set
    End Property

    Public Property OversamplingFactor() As Double
        Get
            Return _OversamplingFactor
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property InputRange() As Range(Of Double)
        Get
            Return _InputRange
        End Get
        Set(ByVal Value As Range(Of Double))
            'Don't do anything.
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list on every call, holding just the one fixed range.
    ''' </summary>
    Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
        Get
            Dim _returnList As New System.Collections.Generic.List(Of Range(Of Double))
            _returnList.Add(_InputRange)
            Return _returnList
        End Get
    End Property

    Public Property Enabled() As Boolean Implements Pribero.Channels.IDigital.Enabled
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IDigital.Number
        Get
            Return _Number
        End Get
    End Property

    Public Property SampleRate() As Double Implements IDigital.SampleRate
        Get
            ' The stored rate passes only the positivity check. With four channels enabled, for
            ' example, the read gives 60.
            Return GetActualSampleRate(_sampleRate)
        End Get
        Set(ByVal Value As Double)
            ' Items 0 to 3 must all be DI145AnalogVoltageIn, or DirectCast throws. This channel's
            ' own _sampleRate is not written here.
            For i As Integer = 0 To 3
                DirectCast(_Device.Channels.Item(i), DI145AnalogVoltageIn)._sampleRate = Value
            Next
        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IDigital.DataRange
        Get
            Return _DataRange
        End Get
    End Property

    Public Property Direction() As IODirection Implements IDigital.Direction
        Get
            ' The getter returns Input regardless of any value given.
            Return IODirection.Input
        End Get
        Set(ByVal Value As IODirection)
            Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property Available() As Integer Implements IIn.Available
        Get
            SyncLock (_Device)
                ' Counting under the device lock keeps the read consistent with GetData, which
                ' updates tail and laps under the same lock.
                _Available = CalculateAvailablePoints()
                Return _Available
            End SyncLock
        End Get
    End Property

    Public Function GetData(Of T)(ByVal buffer() As T, _
                           ByVal offset As Integer, _
                           ByVal size As Integer) As Integer Implements IIn.GetData
        ' Returns the requested size once it is fully copied, or -1 if anything throws. An example
        ' is Array.Copy failing because T cannot hold a widened Short, or because buffer is too
        ' short past offset.
        Try
            Dim _copySize As Integer
            Dim _availableCount As Integer = 0
            Dim _bufferPosition As Integer = offset
            Dim _firstCopySize As Integer
            Dim _secondCopySize As Integer

            Dim _sizeCounter As Integer = size

            ' Busy-waits until the whole request is satisfied, so a caller asking for more than
            ' ever arrives does not get control back.
            Do Until (_sizeCounter <= 0)

                SyncLock _Device
                    _availableCount = CalculateAvailablePoints()
                End SyncLock

                ' Both a count of -1 and a count of 0 fall through without copying, and the loop
                ' polls again.
                If (_availableCount < 0) Then
                ElseIf (_availableCount = 0) Then
                Else
                    SyncLock _Device

                        If (_availableCount > _sizeCounter) Then
                            _copySize = _sizeCounter
                        Else
                            _copySize = _availableCount
                        End If

                        ' Splits a copy that crosses the ring end. Example: tail 999,995 and 12 to
                        ' copy gives 5 from the end and 7 from index 0. The new tail is 7, and the
                        ' tail's lap is set to the head's.
                        If (_tailIndex + _copySize > 1000000) Then

                            _firstCopySize = 1000000 - _tailIndex

                            Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _firstCopySize)
                            _bufferPosition += _firstCopySize

                            _secondCopySize = _copySize - _firstCopySize

                            Array.Copy(_channelBuffer, 0, buffer, _bufferPosition, _secondCopySize)
                            _bufferPosition += _secondCopySize

                            _tailIndex = _copySize - _firstCopySize

                            Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)


                        Else

                            ' Landing exactly on the ring end resets the tail to 0 and marks the
                            ' tail as caught up to the head's lap.
                            If (_tailIndex + _copySize = 1000000) Then

                                Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _copySize)
                                _bufferPosition += _copySize

                                _tailIndex = 0

                                Threading.Interlocked.Exchange(_previousWrapCount, _currentWrapCount)

                            Else

                                Array.Copy(_channelBuffer, _tailIndex, buffer, _bufferPosition, _copySize)
                                _bufferPosition += _copySize

                                _tailIndex += _copySize

                                ' Check the wrap count for an overflow condition.

                                If (_previousWrapCount + 1 < _currentWrapCount) Then
                                    ' If the head has gained two or more laps, the tail's lap is
                                    ' set to the head's or one below, depending on whether the
                                    ' head is still past the tail.
                                    If (_headIndex > _tailIndex) Then
                                        _previousWrapCount = _currentWrapCount
                                    Else
                                        _previousWrapCount = _currentWrapCount - 1
                                    End If

                                End If

                            End If

                        End If

                        _sizeCounter = _sizeCounter - _copySize
                        _copySize = 0
                    End SyncLock
                End If
            Loop

            ' Writes the tail into the device as an interleaved index: the per-channel tail times
            ' _channelsEnabled, so tail 200 with 2 channels gives 400. Fails unless the device is
            ' a Devices.DI145.
            CType(_Device, Devices.DI145)._interleavedTailIndex = _tailIndex * CType(_Device, Devices.DI145)._channelsEnabled
            CType(_Device, Devices.DI145)._previousWrapCount = _previousWrapCount

            Return size
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Same lap: head - tail, never below 0. Head one lap ahead and behind the tail: ring size
    ''' minus (tail - head), so tail 999,800 and head 100 give 300. Any other lap state returns -1.
    ''' </summary>
    Private Function CalculateAvailablePoints() As Integer

        Try

            If (_previousWrapCount = _currentWrapCount) Then

                Dim availableCount As Integer = _headIndex - _tailIndex

                If (availableCount < 0) Then
                    availableCount = 0
                End If

                Return availableCount

            Else
                If (_previousWrapCount < _currentWrapCount - 1) Then
                    'More than 1 rollover occurred.  An error has occurred within the buffering process.
                    Return 1000000
                Else

                    If (_previousWrapCount < _currentWrapCount) Then

                        ' The head has lapped and reached or passed the tail again, so the whole
                        ' ring counts as waiting.
                        If (_headIndex >= _tailIndex) Then
                            'Rollover occurred
                            Return 1000000
                        Else
                            Dim availableCount As Integer = 1000000 - (_tailIndex - _headIndex)
                            If (availableCount < 0) Then
                                availableCount = 0
                            End If
                            Return availableCount
                        End If

                    End If

                End If

            End If

            'Unknown condition (which is a bad thing)
            Return -1

        Catch ex As Exception

            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Like the analog count, this one includes Item(4).
    ''' </summary>
    Private Function GetScanListSize() As Integer

        Dim _count As Integer = 0

        ' Items 0 to 4 are counted, so the device's channel list needs at least five entries.
        For i As Integer = 0 To 4
            If _Device.Channels.Item(i).Enabled Then
                _count += 1
            End If
        Next
        Return _count

    End Function

    ''' <summary>
    ''' Divides 240 by the number of enabled channels among items 0 to 4, so two enabled gives 120.
    ''' A stored rate of 0 or less throws ArgumentException. With none enabled no Return runs, and
    ''' the function yields the Double default, 0.
    ''' </summary>
    Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double


        If _desiredSampleRate > 0.0 Then
            Dim _count As Integer = GetScanListSize()
            If _count > 0 Then

                Return 240.0 / _count

            Else
                If _Device.Channels.Item(4).Enabled = True And _count = 0 Then
                    Return 240.0
                Else

                End If

            End If

        Else
            Throw New ArgumentException()
        End If
    End Function

    ''' <summary>
    ''' Being private, this constructor blocks outside code, so instances built from outside always
    ''' receive a device.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
