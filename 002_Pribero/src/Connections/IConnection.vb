Namespace Connections
    ''' <summary>
    ''' Implemented by TCPConnection and UsbConnection, and their rules differ. UsbConnection maps
    ''' timeout 0 to infinite and ignores negatives, while TCPConnection puts twice the value on the
    ''' socket. TCPConnection.Connect does not throw after five failed attempts, while
    ''' UsbConnection.Connect lets Open throw, so callers should check IsConnected.
    ''' </summary>
    Public Interface IConnection
        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a read from this device may take before timing out.
        ''' </summary>
        ''' <value>The Read Timeout value, in milliseconds. A value of 0 means an infinite timeout.</value>
        ''' <returns>The Read Timeout value, in milliseconds. A value of 0 means an infinite timeout.</returns>
        ''' <remarks>The default value is 500 ms.</remarks>
        Property ReadTimeout() As Integer
        ''' <summary>
        ''' Gets or sets the time, in milliseconds, that a write to this device may take before timing out.
        ''' </summary>
        ''' <value>The Write Timeout value, in milliseconds.</value>
        ''' <returns>The Write Timeout value, in milliseconds. A value of 0 means an infinite timeout.</returns>
        ''' <remarks>The default value is 500 ms.</remarks>
        Property WriteTimeout() As Integer
        ''' <summary>
        ''' Opens a connection to this device.
        ''' </summary>
        ''' <remarks></remarks>
        Sub Connect()
        ''' <summary>
        ''' Closes the connection when hardware streaming is in-use
        ''' </summary>
        ''' <remarks>When this occurs, the pulse count on the DI-7xB Series is lost causing any output synchronization strategies to be reset.</remarks>
        Sub Disconnect()
        ''' <summary>
        ''' Gets whether or not the device is currently connected
        ''' </summary>
        ''' <value></value>
        ''' <returns>True if the device is connected, false otherwise</returns>
        ''' <remarks></remarks>
        ReadOnly Property IsConnected() As Boolean
        ''' <summary>
        ''' Returns the manufacturer name of this object
        ''' </summary>
        ''' <value></value>
        ''' <returns>For all devices, this returns a value "Pribero Instruments, Inc"</returns>
        ''' <remarks></remarks>
        ReadOnly Property Manufacturer() As String
        ''' <summary>
        ''' Returns the model of this device as a string
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device model.</returns>
        ''' <remarks>e.g. "DI-718", "DI-71-S"</remarks>
        ReadOnly Property Model() As String
        ''' <summary>
        ''' Returns the model of this device as a type
        ''' </summary>
        ''' <value></value>
        ''' <returns>A type indicating the device model.</returns>
        ''' <remarks></remarks>
        ReadOnly Property ModelType() As Type
        ''' <summary>
        ''' Gets the series of this object
        ''' </summary>
        ''' <value></value>
        ''' <returns>A string indicating the device series.</returns>
        ''' <remarks></remarks>
        ReadOnly Property Series() As String

    End Interface
    ''' <summary>
    ''' Friend delegate for the connection NewData events. It is a separate type from the public
    ''' Devices.NewDataEventHandler with the same signature.
    ''' </summary>
    Friend Delegate Sub NewDataEventHandler(sender As Object, e As EventArgs)
End Namespace
