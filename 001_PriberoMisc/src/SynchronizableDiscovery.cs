using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Pribero.Misc {
    using Devices;

    /// <summary>
    /// Only static members are offered. The private constructor below prevents instances.
    /// </summary>
    public sealed class SynchronizableDiscovery {
        /// <summary>
        /// Performs a discovery and lists the device(s) that can be synchronized.
        /// </summary>
        /// <returns>An asynchronous task that contains a list of <see cref="ISynchronized"/> objects.</returns>
        public static async Task<IReadOnlyList<ISynchronized>> AllSynchronizableAsync( ) {
            return await AllSynchronizableAsync( CancellationToken.None ).ConfigureAwait( false );
        }

        /// <summary>
        /// Performs a discovery and lists the device(s) that can be synchronized.
        /// </summary>
        /// <param name="cancellationToken">The cancellation token to cancel the operation.</param>
        /// <returns>An asynchronous task that contains a list of <see cref="ISynchronized"/> objects.</returns>
        public static async Task<IReadOnlyList<ISynchronized>> AllSynchronizableAsync( CancellationToken cancellationToken ) {
            // Cancellation is checked before discovery starts, so no devices are opened when the
            // token is already cancelled.
            cancellationToken.ThrowIfCancellationRequested( );

            List<ISynchronized> ret = new List<ISynchronized>( );
            // The discovered devices are copied into a list that will be pruned, so that at the
            // end it holds only the devices that no group claims.
            List<IDevice> devs = new List<IDevice>( await Discovery.AllDevicesAsync( cancellationToken ).ConfigureAwait( false ) );
            DI2108PSynchronized syncDI2108P = null;
            DI2008Synchronized syncDI2008 = null;
            DI1120DI4108DI4208Synchronized syncDI1120DI4108DI4208 = null;

            cancellationToken.ThrowIfCancellationRequested( );

            // Each family gets at most one group. The group is created when its first device is
            // seen, so groups appear in ret in order of first discovery. Devices of other types
            // are never grouped and end up disposed.
            foreach( IDevice d in devs ) {
                if( d is Devices.DI2108P.Device ) {
                    if( syncDI2108P == null ) {
                        syncDI2108P = new DI2108PSynchronized( );
                        ret.Add( syncDI2108P );
                    }

                    syncDI2108P.Devices.Add( d );
                } else if( d is Devices.DI2008.Device ) {
                    if( syncDI2008 == null ) {
                        syncDI2008 = new DI2008Synchronized( );
                        ret.Add( syncDI2008 );
                    }

                    syncDI2008.Devices.Add( d );
                } else if( (d is Devices.DI1120.Device) || (d is Devices.DI4108.Device) || (d is Devices.DI4208.Device) ) {
                    if( syncDI1120DI4108DI4208 == null ) {
                        syncDI1120DI4108DI4208 = new DI1120DI4108DI4208Synchronized( );
                        ret.Add( syncDI1120DI4108DI4208 );
                    }

                    syncDI1120DI4108DI4208.Devices.Add( d );
                }

                cancellationToken.ThrowIfCancellationRequested( );
            }

            if( syncDI2108P != null ) {
                // A group of one cannot synchronize, so it is dropped and its device stays in devs
                // to be disposed. For example, one DI2008 and three DI2108P devices give a single
                // group of three, and the DI2008 is released.
                if( syncDI2108P.Devices.Count == 1 ) {
                    ret.Remove( syncDI2108P );
                    syncDI2108P = null;
                } else {
                    // Claimed devices are taken out of devs so that the disposal loop below leaves
                    // them open.
                    foreach( IDevice d in syncDI2108P.Devices ) {
                        if( devs.Contains( d ) ) {
                            devs.Remove( d );
                        }
                    }
                }
            }

            if( syncDI2008 != null ) {
                if( syncDI2008.Devices.Count == 1 ) {
                    ret.Remove( syncDI2008 );
                    syncDI2008 = null;
                } else {
                    foreach( IDevice d in syncDI2008.Devices ) {
                        if( devs.Contains( d ) ) {
                            devs.Remove( d );
                        }
                    }
                }
            }

            if( syncDI1120DI4108DI4208 != null ) {
                if( syncDI1120DI4108DI4208.Devices.Count == 1 ) {
                    ret.Remove( syncDI1120DI4108DI4208 );
                    syncDI1120DI4108DI4208 = null;
                } else {
                    foreach( IDevice d in syncDI1120DI4108DI4208.Devices ) {
                        if( devs.Contains( d ) ) {
                            devs.Remove( d );
                        }
                    }
                }
            }

            // Any device left here belongs to no returned group and is disposed. Devices in
            // returned groups stay open, and the caller takes ownership of them through the
            // groups.
            foreach( IDevice d in devs ) {
                cancellationToken.ThrowIfCancellationRequested( );
                (d as IDisposable).Dispose( );
            }

            return ret;
        }

        /// <summary>
        /// Performs a discovery and lists the synchronization(s) supported for the specified device model.
        /// </summary>
        /// <param name="device">The type of device to find the synchronization for.</param>
        /// <returns>An asynchronous task that contains a list of <see cref="ISynchronized"/> objects.</returns>
        /// <exception cref="ArgumentNullException">The device model is null.</exception>
        /// <exception cref="ArgumentException">The device specified is not valid.</exception>
        public static async Task<IReadOnlyList<ISynchronized>> ByCompatibilityAsync( Type device ) {
            return await ByCompatibilityAsync( device, CancellationToken.None ).ConfigureAwait( false );
        }

        /// <summary>
        /// Performs a discovery and lists the synchronization(s) supported for the specified device model.
        /// </summary>
        /// <param name="device">The type of device to find the synchronization for.</param>
        /// <param name="cancellationToken">The cancellation token to cancel the operation.</param>
        /// <returns>An asynchronous task that contains a list of <see cref="ISynchronized"/> objects.</returns>
        /// <exception cref="ArgumentNullException">The device model is null.</exception>
        /// <exception cref="ArgumentException">The device specified is not valid.</exception>
        public static async Task<IReadOnlyList<ISynchronized>> ByCompatibilityAsync( Type device, CancellationToken cancellationToken ) {
            cancellationToken.ThrowIfCancellationRequested( );

            if( device == null ) {
                throw new ArgumentNullException( "device" );
            }

            // The model must be IDevice or a type derived from it. An interface or abstract type
            // is accepted, and matching is done by assignability.
            if( !typeof( IDevice ).IsAssignableFrom( device ) ) {
                throw new ArgumentException( "unsupported model type", "model" );
            }

            List<ISynchronized> ret = new List<ISynchronized>( );
            // Every group here already has at least two devices, and devices outside any group
            // have already been disposed.
            IReadOnlyList<ISynchronized> all = await AllSynchronizableAsync( cancellationToken ).ConfigureAwait( false );
            List<IDevice> devs = new List<IDevice>( );
            List<IDevice> extra = new List<IDevice>( );

            foreach( ISynchronized s in all ) {
                foreach( Type t in s.SupportedDeviceTypes ) {
                    cancellationToken.ThrowIfCancellationRequested( );

                    // Several supported types can match the same model, so this check keeps a
                    // group from being added twice.
                    if( t.IsAssignableFrom( device ) && !ret.Contains( s ) ) {
                        ret.Add( s );
                        // This collects the devices of every group being returned.
                        extra = new List<IDevice>( extra.Union( s.Devices ) );
                    }
                }

                // This collects the devices of every group, whether returned or not.
                devs = new List<IDevice>( devs.Union( s.Devices ) );
            }

            // Extra now holds the devices of groups that support no matching type. Those groups
            // are not returned, so their devices are released. Devices of returned groups stay
            // open.
            extra = new List<IDevice>( devs.Except( extra ) );

            foreach( IDevice d in extra ) {
                (d as IDisposable).Dispose( );
            }

            return ret;
        }

        private SynchronizableDiscovery( ) { }
    }
}
