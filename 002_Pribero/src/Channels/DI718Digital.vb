Namespace Channels
''' <summary>
''' The DI-718's digital input: eight bits a sample.
''' </summary>
Public Class DI718Digital
    Inherits DI718Channel
    Implements IDigital
    Private _inputRangeList As New List(Of Range(Of Double))

    Public Sub New(ByVal device As Devices.IDevice)
        MyBase.New(device)
        _DataRange.Maximum = 255
        _DataRange.Minimum = 0
        ' The list holds the same Range object as DataRange, so PossibleInputRanges offers exactly
        ' one range, 0 to 255, and a change to DataRange shows in it.
        _inputRangeList.Add(_DataRange)
    End Sub

    Public Overrides ReadOnly Property PossibleInputRanges As List(Of Range(Of Double))
        Get
            Return _inputRangeList
        End Get
    End Property

    ''' <summary>
    ''' Reads always give Input, and the empty setter leaves that unchanged whatever value is
    ''' assigned.
    ''' </summary>
    Public Property Direction As IODirection Implements IDigital.Direction
        Get
            Return IODirection.Input
        End Get
        Set(ByVal value As IODirection)

        End Set
    End Property
End Class
End Namespace
