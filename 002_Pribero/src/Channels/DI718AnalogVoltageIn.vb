Namespace Channels
''' <summary>
''' Analog voltage input of a DI-718. The device scales each sample by the calibration constant of
''' the channel's number before it lands in this channel's ring.
''' </summary>
Public Class DI718AnalogVoltageIn
    Inherits DI718Channel
    Implements IAnalogVoltage
    Private _AcquisitionMethod As OversamplingMethod = OversamplingMethod.LastPoint
    Private _OverSamplingFactor As Double = 1.0
    Private _InputRange As Range(Of Double)
    Private _InputRangeList As New List(Of Range(Of Double))
    Private _InputConfiguration As InputConfiguration = InputConfiguration.SingleEnded
    Friend _GainIndex As Integer = 0

    Public Sub New(ByVal device As Devices.IDevice)
        MyBase.New(device)
        _DataRange.Maximum = 8192.0
        _DataRange.Minimum = -8192.0
        ' The gain codes 0 to 3 select these ranges, bipolar ones when the device has the PGH
        ' option.
        Dim maxima() As Double = If(_Device._PGHFlag, {10.0, 5.0, 2.5, 1.25}, {10.0, 1.0, 0.1, 0.01})
        For Each maximum In maxima
            _InputRangeList.Add(New Range(Of Double) With {.Maximum = maximum, .Minimum = -maximum})
        Next
        _InputRange = _InputRangeList(0)
    End Sub

    ''' <summary>
    ''' Gets or sets the input range: the nearest of PossibleInputRanges (by maximum, then by
    ''' minimum) is taken, and its gain code is sent in the scan list.
    ''' </summary>
    Public Property InputRange As Range(Of Double) Implements IAnalogVoltage.InputRange
        Get
            Return _InputRange
        End Get
        Set(ByVal value As Range(Of Double))
            _InputRange = _InputRangeList.OrderBy(Function(r) Math.Abs(r.Maximum - value.Maximum)).ThenBy(Function(r) Math.Abs(r.Minimum - value.Minimum)).First()
            _GainIndex = _InputRangeList.IndexOf(_InputRange)
        End Set
    End Property

    Public Overrides ReadOnly Property PossibleInputRanges As List(Of Range(Of Double))
        Get
            Return _InputRangeList
        End Get
    End Property

    Public Property OversamplingFactor As Double Implements IAnalogVoltage.OversamplingFactor
        Get
            Return _OverSamplingFactor
        End Get
        Set(ByVal value As Double)
            _OverSamplingFactor = value
        End Set
    End Property

    ''' <summary>
    ''' The DI-718 only takes the last point.
    ''' </summary>
    Public Property OversamplingMethod() As OversamplingMethod Implements IAnalogVoltage.OversamplingMethod
        Get
            Return _AcquisitionMethod
        End Get
        Set(ByVal value As OversamplingMethod)
            _AcquisitionMethod = Channels.OversamplingMethod.LastPoint
        End Set
    End Property

    Public Property InputConfiguration As InputConfiguration
        Get
            Return _InputConfiguration
        End Get
        Set(ByVal value As InputConfiguration)
            _InputConfiguration = value
        End Set
    End Property
End Class
End Namespace
