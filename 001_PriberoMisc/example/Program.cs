// Lists the instruments discovery finds, with model and serial number, then releases them.
using System;
using System.Threading;
using System.Threading.Tasks;
using Pribero.Devices;
using Pribero.Misc;

internal static class Program
{
    private static async Task Main()
    {
        var devices = await Discovery.AllDevicesAsync();
        foreach (var device in devices)
        {
            // The model is the device's namespace without the "Pribero.Devices." prefix, so a
            // Pribero.Devices.DI2108.Device prints as "DI2108".
            var model = device.GetType().Namespace.Substring("Pribero.Devices.".Length);
            try
            {
                // Connects only when the device supports connecting and is not already connected,
                // so the query that follows has an open connection.
                if (device is IConnection connection && !connection.IsConnected)
                {
                    await connection.ConnectAsync(CancellationToken.None);
                }
                await device.QueryDeviceAsync(CancellationToken.None);
                Console.WriteLine(model + " serial " + device.Serial);
            }
            catch (Exception e)
            {
                // A failure on one device is printed, and the loop goes on to the next device.
                Console.WriteLine(model + " not answering: " + e.Message);
            }
        }
        Console.WriteLine(devices.Count + " device(s) found");

        // Disposal runs in its own loop after every query, so each found device is released,
        // including the ones that failed to answer.
        foreach (var device in devices)
        {
            ((IDisposable)device).Dispose();
        }
        Miscellaneous.AppExitCleanup();
    }
}
