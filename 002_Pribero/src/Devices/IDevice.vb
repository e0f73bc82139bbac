Imports Pribero.Connections
Imports Pribero.Channels

Namespace Devices
    ''' <summary>
    ''' Common device contract. Read and Write are not on IConnection but on the Friend
    ''' IConnectionIO. Per BaseClockFrequency, the sample rate is the base clock divided by the scan
    ''' rate divider, for example 1000 Hz / 10 = 100 Hz.
    ''' </summary>
    Public Interface IDevice
        ''' <summary>
        ''' Gets the collection of channels belonging to this device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property Channels() As List(Of IChannel)
        ''' <summary>
        ''' Returns if device is in the process of streaming data
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property IsRunning() As Boolean
        ''' <summary>
        ''' Gets the basic clock frequency of the device (Hz) When enabled divided by the scan rate divider for a channel configured to acquire data will determine the channel sample rate for the device and vise versa.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property BaseClockFrequency() As Double
        ''' <summary>
        ''' Gets a list of all available burst rates.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property BurstRateDivider() As List(Of Double)
        ''' <summary>
        ''' Gets or sets the connection object via which device communication occurs (i.e. Ethernet, USB etc.). See also AttemptConnect.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Connection() As Connections.IConnection
        ''' <summary>
        ''' Gets the serial number of this device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property SerialNumber() As String
        ''' <summary>
        ''' Gets or sets the minimum number of scans required before the NewData event is fired
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property NewDataMinimum() As Integer

        ''' <summary>
        ''' Specifies the type of channel for a particular channel number.
        ''' </summary>
        ''' <param name="number">The channel number.</param>
        ''' <param name="newType">The Channels.ChannelType.</param>
        ''' <returns>Returns whether or not it is possible to make the change.</returns>
        ''' <remarks></remarks>
        Function ChangeChannelType(ByVal number As Integer, ByVal newType As System.Type) As Boolean
        ''' <summary>
        ''' Starts the device collecting data according to the various configuration settings that have been previously entered
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Start() As StartResultCode
        ''' <summary>
        ''' Stops the device from collecting data
        ''' </summary>
        ''' <remarks></remarks>
        Sub [Stop]()

        ''' <summary>
        ''' Reads available data from the device.
        ''' </summary>
        ''' <typeparam name="T">One of the various data types corresponding to bytes, integers, doubles, etc. depending on the device.</typeparam>
        ''' <param name="buffer">An array of which to place the data. For performance, you should either reuse the array or make it a multiple of NewDataMinimum.</param>
        ''' <param name="offset">Specifies the array index at which to begin placing data.</param>
        ''' <param name="scans">Specifies the desired number of scans to return. May not necessarily fit in the buffer.</param>
        ''' <returns>Returns the actual number of scans read.</returns>
        ''' <remarks></remarks>
        Function GetInterleavedData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal scans As Integer) As Integer
        ''' <summary>
        ''' Occurs when a new minimum number of new data, as specified by NewDataMinimum, becomes available.
        ''' </summary>
        ''' <remarks></remarks>
        Event NewData As NewDataEventHandler
        ''' <summary>
        ''' Occurs when there is a break in the hardware streaming of data on the DI-149/DI-155.
        ''' </summary>
        ''' <remarks></remarks>
        Event Gap As GapEventHandler
    End Interface
    ''' <summary>
    ''' Public counterpart of the Friend Connections.NewDataEventHandler. Per its remarks, the
    ''' device NewData event is governed by NewDataMinimum rather than by each byte arrival.
    ''' </summary>
    Public Delegate Sub NewDataEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub GapEventHandler(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Success is 0, so an uninitialized StartResultCode reads as Success.
    ''' </summary>
    Public Enum StartResultCode
        Success
        GeneralFailure
    End Enum
End Namespace
