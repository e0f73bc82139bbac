' Drives the DI808's digital output port by sending one ASCII command built from the first buffer
' element. The channel reports number 11, a fixed output direction and a data range of 0 to 1. Its
' sample rate reads and writes go to the shared DI808 per-channel rate, like the device's other
' channels. Changing the oversampling settings throws.
Imports Pribero.Connections
Imports Pribero.Devices

Namespace Channels

    Public Class DI808DigitalOut
        Implements IDigital, IOut

        Dim _Device As IDevice
        Friend _number As Integer
        Dim _enabled As Boolean
        Dim _acquisitionMethod As OversamplingMethod
        Dim _OverSamplingFactor As Double
        Dim _dataRange As New Range(Of Double)

        Dim _IOdirection As IODirection
        Friend _sampleRate As Double = 0

        Public Sub New(ByVal device As IDevice)
            ' Fixed at 11, the index just past the 0 to 10 range scanned by GetScanListSize.
            Me._number = 11
            Me._Device = device
            Me._enabled = False
            Me._acquisitionMethod = OversamplingMethod.LastPoint
            Me._OverSamplingFactor = 1.0
            Me._dataRange.Maximum = 1
            Me._dataRange.Minimum = 0
            Me._IOdirection = IODirection.Output
        End Sub

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return Me._acquisitionMethod
            End Get
            Set(ByVal value As OversamplingMethod)
                Throw New NotImplementedException
            End Set
        End Property

        Public Property OversamplingFactor() As Double
            Get
                Return Me._OverSamplingFactor
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException
            End Set

        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                Me._enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return Me._number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                Dim device As DI808 = Me._Device
                ' Reads the rate from the device's shared state, so the value matches what every
                ' other channel on the same DI808 reports.
                Return device.GetActualSampleRate(device._SampleRatePerChannel, device._channelsEnabled)
            End Get
            Set(ByVal value As Double)
                Dim device As DI808 = Me._Device
                ' Writes the requested rate to the device, which affects every channel that shares
                ' it.
                device._SampleRatePerChannel = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return Me._dataRange
            End Get
        End Property

        Public Property Direction() As IODirection Implements IDigital.Direction
            Get
                Return Me._IOdirection
            End Get
            Set(ByVal value As IODirection)

            End Set
        End Property

        ''' <summary>
        ''' Ignores offset and size and uses only buffer(0). It returns 0 after the write, and -1 if
        ''' the conversion or the write throws, including when the buffer is empty.
        ''' </summary>
        Public Function SetData(Of T)(ByVal buffer As T(), ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData

            Try

                ' The element goes through ToString and CInt, so any T whose text parses as a
                ' number is accepted, and fractional text is rounded to an integer.
                Dim value As String = CInt(buffer(0).ToString()).ToString()

                Dim command As String

                ' The value is sent as decimal text, so 255 produces "dout -1 255" followed by a
                ' carriage return.
                command = "dout -1 " + value + vbCr
                CType(_Device.Connection, IConnectionIO).Write(System.Text.Encoding.ASCII.GetBytes(command), 0, Len(command))
                Return 0
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Counts the enabled channels among device channel indices 0 to 10.
        ''' </summary>
        Private Function GetScanListSize() As Integer
            Dim i As Integer
            Dim scansize As Integer = 0
            For i = 0 To 10
                If _Device.Channels(i).Enabled = True Then
                    scansize += 1
                End If
            Next
            Return scansize
        End Function

        ''' <summary>
        ''' Clamps the rounded interval 750000/(scansize × rate) to 75..65535 and returns
        ''' 750000/(scansize × interval). For example, 1 channel at 50 gives an interval of 15000
        ''' and returns 50. A rate of 0 or less throws, and no enabled channels returns 0.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double

            Dim interval As Integer
            If _desiredSampleRate > 0 Then
                Dim scansize As Integer = GetScanListSize()

                If scansize > 0 Then
                    interval = CInt(Math.Round(750000 / (scansize * _desiredSampleRate)))
                    If interval < 75 Then
                        interval = 75

                    ElseIf interval > 65535 Then
                        interval = 65535
                    End If

                    Return 750000 / (scansize * interval)
                Else
                    Return 0
                End If
            Else
                Throw New ArgumentException
            End If
        End Function

    End Class


End Namespace
