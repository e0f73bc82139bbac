' Drives the DI-155 digital output by turning the first value of a buffer into a short ASCII
' command, which it writes to the device connection. It takes no part in acquisition. Its
' sample-rate property only shares the request with the seven input channels and reports the
' achievable rate, using the same decimation arithmetic they use. Direction always reads Output,
' and the data range is 0 to 1.
Imports System.IO.Ports
Imports Pribero.Devices
Namespace Channels
    ''' <summary>
    ''' digital output channel class
    ''' </summary>
    Public Class DI155DigitalOut
        Implements IDigital
        Implements IOut
        Private _Device As IDevice
        Friend _number As Integer
        Private _enabled As Boolean
        Private _acquisitionMethod As OversamplingMethod
        Private _OverSamplingFactor As Double
        Private _dataRange As New Range(Of Double)
        Private _IOdirection As IODirection
        Friend _sampleRate As Double = 0.0#

        Public Sub New(ByVal device As IDevice)
            ' This channel sits in slot 7, outside the input slots 0 to 6 that GetScanListSize
            ' counts, so it never adds to the sample-rate divisor.
            _number = 11
            _Device = device
            _enabled = False
            _acquisitionMethod = OversamplingMethod.LastPoint
            _OverSamplingFactor = 1.0
            _dataRange.Maximum = 1.0#
            _dataRange.Minimum = 0.0#
            _IOdirection = IODirection.Output
        End Sub

        Public Property OversamplingMethod() As OversamplingMethod
            Get
                Return _acquisitionMethod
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

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property SampleRate() As Double Implements IChannel.SampleRate
            Get
                ' The setter stores the shared request on the input channels only, so it is read
                ' back from channel 0.
                Return GetActualSampleRate(CType(Me._Device.Channels(0), DI155AnalogVoltageIn)._sampleRate)
            End Get
            Set(ByVal value As Double)
                ' The request is stored only on input slots 0 to 6, each cast to its expected
                ' type. A slot holding another type raises InvalidCastException.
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
        ''' Reads only buffer(0); offset and size are not used. The value passes through its string
        ''' form and CInt, then becomes upper-case hex of at least two digits. So 5 sends D05, 255
        ''' sends DFF and 300 sends D12C, each followed by a carriage return. Returns 0 once Write
        ''' returns. Returns -1 on any exception, such as an empty buffer, a value CInt cannot
        ''' parse, or a connection that does not implement IConnectionIO.
        ''' </summary>
        Public Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IOut.SetData
            Dim rc As Integer
            Try
                Dim hex As String = CInt(buffer(0).ToString).ToString("X2")
                Dim command As String = "D" & hex & Chr(13)
                ' Len of the command equals its byte count because every character is ASCII.
                CType(Me._Device.Connection, Connections.IConnectionIO).Write(System.Text.ASCIIEncoding.ASCII.GetBytes(command), 0, Len(command))

                rc = 0
            Catch ex As Exception
                rc = -1
            End Try
            Return rc
        End Function

#Region "Privates"
        ''' <summary>
        ''' Counts enabled channels in slots 0 to 6 only, the same count the input channels use.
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
        ''' Converts the request the way the input channels do: 750,000 / (channels × decimation),
        ''' with decimation rounded and held to 75..65535. At the low end, 1 channel at 10 gives
        ''' 75,000, which is clamped to 65,535, so the rate reads about 11.44. No enabled channels
        ''' give 0, and a request of 0 or below throws ArgumentException.
        ''' </summary>
        Private Function GetActualSampleRate(ByVal _desiredSampleRate As Double) As Double
            Dim rc As Double
            If (_desiredSampleRate > 0) Then
                Dim scanlistSize As Integer = Me.GetScanListSize
                'Mimimum decimation factor is 75
                'Max decimation factor is 65535
                If (scanlistSize > 0) Then
                    Dim decimationFactor As Integer = CInt(Math.Round(750000.0 / (scanlistSize * _desiredSampleRate)))
                    If (decimationFactor < 75) Then
                        decimationFactor = 75
                    ElseIf (decimationFactor > 65535) Then
                        decimationFactor = 65535
                    End If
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
