Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Text
#Region "Free Propellent Wrapper and Compiler"
''' <summary>
''' Property Propellent Wrapper and Compiler.
''' Converted from pascal code into VB.Net to work with
''' The Propeller Loader.
''' </summary>
''' <remarks></remarks>
''' <created>Nov 2006</created>
Public Class PropLib
    Implements IDisposable

#Region "Enumerations"
    ''' <summary>
    ''' Controls what reset process is initiated.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ResetSig As Byte
        ''' <summary>
        ''' These byte values cross into the native library unchanged through GetResetSignal and
        ''' SetResetSignal. Renumbering them changes what the library receives.
        ''' </summary>
        DTR = 0
        RTS = 1
        Both = 2
    End Enum

    ''' <summary>
    ''' The propeller limits the operations you can do depending on what method you load
    ''' with. With RAM you can only run the code after load, and with non-empty EEpromes
    ''' you can only load to RAM when you connect to the Propeller (RAM is still loaded again
    ''' after the correct/incorrect check sum is found.)
    ''' </summary>
    Public Enum LoadType As Byte
        ''' <summary>
        ''' These values go to DownloadToPropeller unchanged as the download command. EEPROM_RUN (3)
        ''' equals RAM Or EEPROM as bits.
        ''' </summary>
        RAM = &H1
        EEPROM = &H2
        EEPROM_RUN = &H3
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' Retuns the Com port and the Version of the library if it is the correct version.
    ''' ComPort is -1 and PropVersion is -1 if an error occures. PropVersion is 0 if the program
    ''' can not contact the Propeller.
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure PropellerVerson
        Dim ComPort As Integer
        Dim PropVerson As Integer
    End Structure
#End Region

#Region "Enables function lists"
    ''' <summary>
    ''' This flag gates every property and method. While it is False, no DLL entry point is called,
    ''' so Propellent.dll is never loaded. Getters return fixed defaults and setters and methods do
    ''' nothing.
    ''' </summary>
    Private Initialized As Boolean = False
#End Region

#Region "Import Function List"
    'Initalize
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="InitPropellent")> _
    Private Shared Sub InitPropellent(ByVal WinHandel As IntPtr, ByVal StorePrefs As Boolean, ByVal PChar As IntPtr)
    End Sub
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="FinalizePropellent")> _
    Private Shared Sub FinalizePropellent()
    End Sub

    'LoadOptions
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetLibraryVersion")> _
    Private Shared Function GetLibraryVersion() As UInteger
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetResetSignal")> _
    Private Shared Function GetResetSignal() As ResetSig
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetResetSignal")> _
    Private Shared Sub SetResetSignal(ByVal Value As ResetSig)
    End Sub
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetSerialSearchMethod")> _
    Private Shared Function GetSerialSearchMethod() As UInteger
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetSerialSearchMethod")> _
    Private Shared Sub SetSerialSearchMethod(ByVal Value As UInteger)
    End Sub

    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetSerialSearchRules")> _
    Private Shared Function GetSerialSearchRules() As StringBuilder
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetSerialSearchRules")> _
    Private Shared Sub SetSerialSearchRules(ByVal Value As StringBuilder)
    End Sub
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetLibraryPath")> _
    Private Shared Function GetLibraryPath() As StringBuilder
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetLibraryPath")> _
    Private Shared Sub SetLibraryPath(ByVal Value As StringBuilder)
    End Sub

    'Dialog
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="ShowEditPorts")> _
    Private Shared Sub ShowEditPorts()
    End Sub
    'LoadOptions/Dialog/Load
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetPorts")> _
    Private Shared Function GetPorts(ByVal Scannable As Boolean) As StringBuilder
    End Function
    'Compiler
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="CompileSource")> _
    Private Shared Function CompileSource(ByVal Filename As StringBuilder, ByVal ShowError As Boolean) As IntPtr
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="CompileSourceDocs")> _
    Private Shared Function CompileSourceDocs(ByVal Filename As StringBuilder) As StringBuilder
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetSourceHierarchy")> _
    Private Shared Function GetSourceHierarchy() As IntPtr
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SaveImage")> _
    Private Shared Function SaveImage(ByVal AsBinary As Boolean, ByVal Filename As StringBuilder, ByVal ShowSaveAs As Boolean) As Boolean
    End Function
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetPropellerVersion")> _
    Private Shared Function GetPropellerVersion() As UInteger
    End Function

    'Loader
    <DllImport("Propellent.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="DownloadToPropeller")> _
    Private Shared Sub DownloadToPropeller(ByVal Filename As StringBuilder, ByVal DownloadCmd As LoadType)
    End Sub

#End Region

#Region "Properteries"
    ''' <summary>
    ''' Controls what reset line in used if autoreset is true. You can select either or both.
    ''' </summary>
    ''' <value>ResetSig</value>
    ''' <returns>DTR = Sets line to data terminal ready,  RTS = set line to request to send, Both</returns>
    ''' <remarks></remarks>
    Public Property ResetLine() As ResetSig
        Get
            ' When gated the getter reports DTR even though the library was never asked, so this
            ' value does not confirm the real setting.
            If Initialized = False Then Return ResetSig.DTR
            Return GetResetSignal()
        End Get
        Set(ByVal value As ResetSig)
            ' When gated the assignment is dropped silently, and a later read still returns DTR.
            If Initialized = False Then Return
            SetResetSignal(value)
        End Set
    End Property

    ''' <summary>
    ''' Controls the search method the library uses to find a serial port.
    ''' </summary>
    ''' <value>UInteger</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SearchSerial() As UInteger
        Get
            ' When gated the getter reports zero without asking the library.
            If Initialized = False Then Return 0
            Return GetSerialSearchMethod()
        End Get
        Set(ByVal value As UInteger)
            ' When gated the assignment is dropped silently, and a later read still returns zero.
            If Initialized = False Then Return
            SetSerialSearchMethod(value)
        End Set
    End Property

    ''' <summary>
    ''' When SearchSerial is set to two, this is used to controls what method of scanning is user. You can list
    ''' either a set of number to scan with a "-" or a set of number <see>SearchSerial</see>.
    ''' </summary>
    ''' <value>String ("#-#" or "#,#,#")</value>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' # = 0 and less then 256,
    ''' The format you can use is "8-11" or "8,9,10,11".
    ''' "8,11" is not valid. All other text besides the digit block and the dash is ignored so "Com 8-11" is a valid setting.
    ''' The string would be parsed to scan at COM8,9,10, and 11. There is no limit to the number of items you can have in the
    ''' list "1,2,3,4,5,6,7,8,9,10 COM11 and COM12 - COM3" is a valid string.
    ''' </remarks>
    Public Property SearchSerialMode() As String
        Get
            ' When gated this returns Nothing, not an empty string, so callers must check for
            ' Nothing before using the result.
            If Initialized = False Then Return Nothing
            Return GetSerialSearchRules.ToString
        End Get
        Set(ByVal value As String)
            If Initialized = False Then Return
            ' The text is marshalled as an ANSI character buffer, so characters outside the system
            ' code page do not survive. A Nothing value gives an empty builder, so an empty rule
            ' string is sent.
            SetSerialSearchRules(New StringBuilder(value))
        End Set
    End Property

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Shows a dialog that allows you to set what ports the serial searching method will search when you ask it to find a Propeller.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowPortDialog()
        If Initialized = False Then Return
        ShowEditPorts()
    End Sub

    ''' <summary>
    ''' Gets the comport value set in SearchSerialMode
    ''' </summary>
    ''' <param name="Scannable">If true the function will return only the com ports the user has set to search for, if false it will return all the
    ''' user has set as existing.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetComPorts(ByVal Scannable As Boolean) As String
        ' When gated this returns Nothing rather than an empty list, so callers must check for
        ' Nothing before using the result.
        If Initialized = False Then Return Nothing
        Return GetPorts(Scannable).ToString
    End Function

    ''' <summary>
    ''' Returns the comport and serial number if the propeller is found. It returns -1 if it can not find a serial number.
    ''' If ComPort is found, PropVerson is -2 is it does not recgonize the verson number or if ComPort is -1.</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPropVersion() As PropellerVerson
        ' Both fields start at -1 before any check, so every early return hands back the same
        ' -1/-1 pair.
        Dim PV As UInteger
        Dim Data As New PropellerVerson
        Data.ComPort = -1
        Data.PropVerson = -1
        If Initialized = False Then Return Data
        PV = GetPropellerVersion()
        ' A zero result leaves both fields at -1, so callers cannot tell a zero from the native
        ' call apart from the gated case.
        If PV = 0 Then Return Data
        ' The native result packs two values into one UInteger: the high 16 bits are the COM port
        ' and the low 16 bits are the chip version. For example, &H00040001 (262145) gives ComPort
        ' 4 and PropVerson 1.
        Data.ComPort = CInt(PV) >> 16
        Data.PropVerson = CInt(PV) And &HFFFF
        Return Data
    End Function

    ''' <summary>
    ''' Attempts to download the binary file at a specific location, in a specifc Load Mode.
    ''' </summary>
    ''' <param name="Filename">Filename to download</param>
    ''' <param name="LoadType">Which mode that you wish to load.</param>
    ''' <remarks></remarks>
    Public Sub Download(ByVal Filename As String, ByVal LoadType As LoadType)
        If Initialized = False Then Return
        ' The path is marshalled as ANSI, so characters outside the system code page do not
        ' survive. A Nothing filename becomes an empty string rather than an error.
        DownloadToPropeller(New StringBuilder(Filename), LoadType)
    End Sub

#End Region

#Region "Startup"
    ''' <summary>
    ''' Initializes Propellent.dll with no owner window and no stored preferences, then opens the gate.
    ''' </summary>
    Public Sub New()
        InitPropellent(IntPtr.Zero, False, IntPtr.Zero)
        Initialized = True
    End Sub
#End Region

#Region "Cleanup"
    ''' <summary>
    ''' Finalizes Propellent.dll and closes the gate again. A second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Initialized = False Then Return
        FinalizePropellent()
        Initialized = False
    End Sub
#End Region

End Class
#End Region
