' Provides lazily loaded bitmap resources, two shared lookup tables, and the native declarations
' needed to verify strong-name signatures through the CLR. ImageResources creates one
' ResourceManager on first use and passes its optional culture to every bitmap lookup.
' NativeMethods offers two routes to a strong-name check. One is a direct import from mscoree.dll.
' The other, inside ClrHost, declares class and interface identifiers, CLRCreateInstance and the
' COM interfaces whose method order mirrors the native vtables.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Module members are shared, so the manager and culture fields below are process-wide state used
''' by every caller.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleName()>
<Global.System.Diagnostics.DebuggerNonUserCode()>
Friend Module ImageResources

    ''' <summary>
    ''' Built on the first read of ResourceManager and then reused. Nothing here resets it.
    ''' </summary>
    Private resourceMan As Global.System.Resources.ResourceManager

    ''' <summary>
    ''' Stays Nothing unless Culture is set, and ResourceManager then falls back to the current
    ''' thread's UI culture for each lookup.
    ''' </summary>
    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            ' There is no lock here, so concurrent first calls can each build a manager, and the
            ' later assignment replaces the earlier one.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                ' ResourceManager appends ".resources" to the base name and searches this module's
                ' own assembly, but only when a lookup runs, not at construction.
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("resources", GetType(ImageResources).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(value As Global.System.Globalization.CultureInfo)
            ' Later bitmap reads see the new culture, because each getter passes resourceCulture
            ' on every call rather than caching its result.
            resourceCulture = value
        End Set
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property Chip_24() As System.Drawing.Bitmap
        Get
            ' Each bitmap getter asks the manager anew. A missing name gives Nothing, which CType
            ' passes through, while an object of another type throws InvalidCastException.
            Dim obj As Object = ResourceManager.GetObject("Chip_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property Database_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Database_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property DownLoad_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("DownLoad_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property Reports_24() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("Reports_24", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property SpinningGlobe() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("SpinningGlobe", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend ReadOnly Property StopLog_48() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("StopLog_48", resourceCulture)
            Return CType(obj, System.Drawing.Bitmap)
        End Get
    End Property
End Module

''' <summary>
''' All state is private and shared. ReadOnly fixes which Hashtable each field refers to, but code
''' inside the class can still add or remove entries.
''' </summary>
Friend NotInheritable Class CacheHolder
    Private Shared ReadOnly m_lstReportGaps As New Hashtable
    Private Shared ReadOnly m_lstStations As New Hashtable

End Class

''' <summary>
''' The U1 markings make each flag cross as one byte, so True and False keep the layout the native
''' strong-name routine expects.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' The U1 markings map each Boolean, the result too, to a one-byte native flag instead of the
    ''' default four-byte BOOL. A True result means the signature is valid; wasVerified reports
    ''' whether a check actually ran.
    ''' </summary>
    <DllImport("mscoree.dll", EntryPoint:="StrongNameSignatureVerificationEx", CharSet:=CharSet.Unicode)>
    Friend Shared Function StrongNameSignatureVerificationEx(
        <MarshalAs(UnmanagedType.LPWStr)> ByVal dllpath As String,
        <MarshalAs(UnmanagedType.U1)> ByVal forceVerification As Boolean,
        <MarshalAs(UnmanagedType.U1)> ByRef wasVerified As Boolean
    ) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' Groups the identifiers, entry point and interface shapes needed to obtain CLR hosting
    ''' interfaces. Every native call here returns an HRESULT as Integer, and zero means success.
    ''' </summary>
    Private NotInheritable Class ClrHost

        ''' <summary>
        ''' Shared but not ReadOnly, and passed ByRef to native calls. The three IID fields hold the
        ''' same values as the GuidAttribute strings on the matching interfaces below, so a change
        ''' to one must be repeated in the other.
        ''' </summary>
        Private Shared CLSID_CLRMetaHost As New Guid(&H9280188DUI, &HE8EUS, &H4867US, &HB3, &HC, &H7F, &HA8, &H38, &H84, &HE8, &HDE)
        Private Shared IID_ICLRMetaHost As New Guid(&HD332DB9EUI, &HB9B3US, &H4125US, &H82, &H7, &HA1, &H48, &H84, &HF5, &H32, &H16)
        Private Shared IID_ICLRRuntimeInfo As New Guid(&HBD39D1D2UI, &HBA2FUS, &H486AUS, &H89, &HB0, &HB4, &HB0, &HCB, &H46, &H68, &H91)
        Private Shared CLSID_CLRStrongName As New Guid(&HB79B0ACDUI, &HF5CDUS, &H409BUS, &HB5, &HA5, &HA1, &H62, &H44, &H61, &HB, &H92)
        Private Shared IID_IClrStrongName As New Guid(&H9FD93CCFUI, &H3280US, &H4391US, &HB3, &HA9, &H96, &HE1, &HCD, &HE7, &H7C, &H8D)

        ''' <summary>
        ''' The GUIDs go ByRef so the native side receives pointers to them. On success ppInterface
        ''' holds a raw interface pointer that carries a reference the caller owns.
        ''' </summary>
        <DllImport("mscoree.dll", EntryPoint:="CLRCreateInstance")>
        Private Shared Function CLRCreateInstance(
            ByRef clsid As Guid,
            ByRef riid As Guid,
            ByRef ppInterface As IntPtr
        ) As Integer
        End Function

        Friend NotInheritable Class ClrPlaceholder
        End Class

        ''' <summary>
        ''' With InterfaceIsIUnknown, slots follow IUnknown's three methods in declaration order.
        ''' The parameterless entries only reserve slots, so none may be reordered, removed or
        ''' called as declared. GetInterface is the only method with a usable signature.
        ''' </summary>
        <ComImportAttribute()>
        <GuidAttribute("BD39D1D2-BA2F-486a-89B0-B4B0CB466891")>
        <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface ICLRRuntimeInfo
            ''' <summary>
            ''' PreserveSig returns the native HRESULT as the Integer result instead of turning
            ''' failures into exceptions.
            ''' </summary>
            <PreserveSig()>
            Function GetVersionString() As Integer
            <PreserveSig()>
            Function GetRuntimeDirectory() As Integer
            <PreserveSig()>
            Function IsLoaded() As Integer
            <PreserveSig()>
            Function LoadErrorString() As Integer
            <PreserveSig()>
            Function LoadLibrary() As Integer
            <PreserveSig()>
            Function GetProcAddress() As Integer
            ''' <summary>
            ''' Takes a class ID and interface ID by reference and writes the resulting raw
            ''' interface pointer to ppUnk.
            ''' </summary>
            <PreserveSig()>
            Function GetInterface(
                ByRef rclsid As Guid,
                ByRef riid As Guid,
                ByRef ppUnk As IntPtr
            ) As Integer
            <PreserveSig()>
            Function IsLoadable() As Integer
            <PreserveSig()>
            Function SetDefaultStartupFlags() As Integer
            <PreserveSig()>
            Function GetDefaultStartupFlags() As Integer
            <PreserveSig()>
            Function BindAsLegacyV2Runtime() As Integer
            <PreserveSig()>
            Function IsStarted() As Integer
        End Interface

        ''' <summary>
        ''' Only GetRuntime and GetVersionFromFile have real signatures. They sit in the first two
        ''' slots after IUnknown, and the stubs that follow keep the count.
        ''' </summary>
        <ComImportAttribute()>
        <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)>
        <GuidAttribute("D332DB9E-B9B3-4125-8207-A14884F53216")>
        Friend Interface ICLRMetaHost
            <PreserveSig()>
            Function GetRuntime(
                ByVal pwzVersion As String,
                ByRef iid As Guid,
                <Out()> ByRef pRuntime As IntPtr
            ) As Integer
            ''' <summary>
            ''' bufferLength is passed in as the StringBuilder's capacity in characters and comes
            ''' back as the count written by the native method, so the buffer's capacity must be set
            ''' before the call.
            ''' </summary>
            <PreserveSig()>
            Function GetVersionFromFile(
                ByVal filePath As String,
                ByVal buffer As StringBuilder,
                ByRef bufferLength As UInteger
            ) As Integer
            <PreserveSig()>
            Function EnumerateInstalledRuntimes() As Integer
            <PreserveSig()>
            Function EnumerateLoadedRuntimes() As Integer
            <PreserveSig()>
            Function RequestRuntimeLoadedNotification() As Integer
            <PreserveSig()>
            Function QueryLegacyV2RuntimeBinding() As Integer
            <PreserveSig()>
            Function ExitProcess() As Integer
        End Interface

        ''' <summary>
        ''' Only StrongNameSignatureVerificationEx has a real signature. Its position among the
        ''' stubs fixes which native slot it calls, so the stubs before it must stay in order.
        ''' </summary>
        <ComImportAttribute()>
        <GuidAttribute("9FD93CCF-3280-4391-B3A9-96E1CDE77C8D")>
        <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)>
        Friend Interface IClrStrongName
            <PreserveSig()>
            Function GetHashFromAssemblyFile() As Integer
            <PreserveSig()>
            Function GetHashFromAssemblyFileW() As Integer
            <PreserveSig()>
            Function GetHashFromBlob() As Integer
            <PreserveSig()>
            Function GetHashFromFile() As Integer
            <PreserveSig()>
            Function GetHashFromFileW() As Integer
            <PreserveSig()>
            Function GetHashFromHandle() As Integer
            <PreserveSig()>
            Function StrongNameCompressPublicKey() As Integer
            <PreserveSig()>
            Function StrongNameFreeBuffer() As Integer
            <PreserveSig()>
            Function StrongNameGetBlob() As Integer
            <PreserveSig()>
            Function StrongNameGetBlobFromImage() As Integer
            <PreserveSig()>
            Function StrongNameGetPublicKey() As Integer
            <PreserveSig()>
            Function StrongNameHashSize() As Integer
            <PreserveSig()>
            Function StrongNameKeyDelete() As Integer
            <PreserveSig()>
            Function StrongNameKeyGen() As Integer
            <PreserveSig()>
            Function StrongNameKeyGenEx() As Integer
            <PreserveSig()>
            Function StrongNameKeyInstall() As Integer
            <PreserveSig()>
            Function StrongNameSignatureGeneration() As Integer
            <PreserveSig()>
            Function StrongNameSignatureGenerationEx() As Integer
            <PreserveSig()>
            Function StrongNameSignatureSize() As Integer
            <PreserveSig()>
            Function StrongNameSignatureVerification() As Integer
            ''' <summary>
            ''' Byte carries the same one-byte flag that the U1 markings produce on the direct
            ''' import. Nonzero means True, and wasVerified is written back by the native side.
            ''' </summary>
            <PreserveSig()>
            Function StrongNameSignatureVerificationEx(
                ByVal filePath As String,
                ByVal forceVerification As Byte,
                ByRef wasVerified As Byte
            ) As Integer
            <PreserveSig()>
            Function StrongNameSignatureVerificationFromImage() As Integer
            <PreserveSig()>
            Function StrongNameTokenFromAssembly() As Integer
            <PreserveSig()>
            Function StrongNameTokenFromAssemblyEx() As Integer
            <PreserveSig()>
            Function StrongNameTokenFromPublicKey() As Integer
        End Interface

    End Class

End Class
