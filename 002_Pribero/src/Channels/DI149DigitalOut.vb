Imports Pribero.Devices
Imports System.Text
Imports Pribero.Connections


Namespace Channels
''' <summary>
''' Digital output channel that sends the port value to the device as an ASCII text command.
''' </summary>
Public Class DI149DigitalOut
    Implements IDigital, IOut

    Private _Device As IDevice
    ''' <summary>
    ''' Numbered 11, outside the 0-10 range the input channels count as their scan list.
    ''' </summary>
    Friend _number As Integer = 11
    Private _enabled As Boolean
    Private _acquisitionMethod As OversamplingMethod
    Private _OverSamplingFactor As Double
    Private _dataRange As New Range(Of Double)
    Private _IOdirection As IODirection = IODirection.Output

    Public Sub New(device As Pribero.Devices.IDevice)
        _Device = device
        _enabled = False
        _acquisitionMethod = OversamplingMethod.LastPoint
        _OverSamplingFactor = 1

        _dataRange.Maximum = 15
        _dataRange.Minimum = 0

    End Sub

    Public Property OversamplingMethod() As OversamplingMethod
        Get
            Return _acquisitionMethod
        End Get
        Set(value As OversamplingMethod)
            Throw New NotImplementedException
        End Set
    End Property


    Public Property OversamplingFactor() As Double
        Get
            Return _OverSamplingFactor
        End Get
        Set(value As Double)
            Throw New NotImplementedException
        End Set
    End Property

    Public Property Enabled() As Boolean Implements IChannel.Enabled
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
        End Set
    End Property

    Public ReadOnly Property Number() As Integer Implements IChannel.Number
        Get
            Return _number
        End Get
    End Property

    ''' <summary>
    ''' The sample rate is meaningless for the DI-149 digital 
    ''' output and will return 0.0.
    ''' </summary>
    ''' <value>not applicable</value>
    ''' <returns>0.0</returns>
    Public Property SampleRate() As Double Implements IChannel.SampleRate
        Get
            ' Always 0, and the setter discards its value.
            Return 0.0
        End Get
        Set(value As Double)

        End Set
    End Property

    Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
        Get
            Return _dataRange
        End Get
    End Property


    Public Property Direction() As IODirection Implements IDigital.Direction
        Get
            Return _IOdirection
        End Get
        Set(value As IODirection)

        End Set
    End Property

    ''' <summary>
    ''' Sets the value of this digital output channel. 0 or 1 will be written
    ''' to the Device to set or clear the bit
    ''' representing the state of this channel.
    ''' </summary>
    ''' <param name="buffer">a byte array containing the value to write to the channel</param>
    ''' <param name="offset">ignored since a single value is being written rather than a stream of values</param>
    ''' <param name="size">ignored since a single value is being written rather than a stream of values</param>
    ''' <remarks>
    ''' The buffer() value must be 0 or 1.
    ''' </remarks>
    Public Function SetData(Of T)(buffer() As T, offset As Integer, size As Integer) As Integer Implements IOut.SetData
        'the command to set the port value is the letter "D" 
        'followed by 2 hexadecimal digits for the value
        Dim hex As String
        Dim cmd As String
        ' Returns 0 once the command is written. Returns -1 on any failure, including an empty
        ' buffer, a non-numeric value or a connection that is not IConnectionIO.
        Try
            ' The value goes through its text form, so 10 becomes "0A". "X2" is only a minimum
            ' width, so 300 gives "12C".
            hex = CInt(buffer(0).ToString).ToString("X2")
            cmd = "D" & hex & vbCr
            ' Len(cmd) equals the byte count because ASCII encodes each character as one byte.
            CType(_Device.Connection, Pribero.Connections.IConnectionIO).Write(Encoding.ASCII.GetBytes(cmd), 0, Len(cmd))
            Return 0
        Catch ex As Exception
            Return -1
        End Try

    End Function

End Class
End Namespace
