' Enumerates the machines that the Windows network browser reports for a domain and returns them
' as managed MACHINE records. GetMasterBrowseList calls NetServerEnum at information level 101,
' which fills a native buffer with a packed array of SERVER_INFO_101 entries. It walks that array
' by pointer offset, converts each entry's string pointers and numeric fields into a MACHINE, and
' frees the native buffer in a Finally block. The MACHINEPLATFORM and MACHINETYPE enums give names
' to the raw platform ID and type bit fields copied from each entry.
Imports System.Runtime.InteropServices

''' <summary>
''' Implementation of NetServerEnum. Provides a list of available machines
''' allowing the user to browse for machines
''' </summary>
Public Class MasterBrowseList
#Region " Win32api Declarations "
    'Win32API declarations - Not directly exposed to user 🙂
    <DllImport("netapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function NetApiBufferFree(ByVal bufptr As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Level 101 in the call below must match the SERVER_INFO_101 layout. The buffer that the API
    ''' returns in BufPtr belongs to the caller and must be released with NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)> _
    Private Shared Function NetServerEnum( _
    ByVal nullptr As Integer, _
    ByVal Level As Integer, _
    ByRef BufPtr As IntPtr, _
    ByVal BufMaxLen As Integer, _
    ByRef EntriesRead As Integer, _
    ByRef TotalEntries As Integer, _
    ByVal ServerType As Integer, _
    ByVal Domain As IntPtr, _
    ByVal ResumeHandle As Integer _
    ) As Integer
    End Function
    ''' <summary>
    ''' Passing -1 as the maximum buffer length lets the API allocate as much memory as all the
    ''' entries need.
    ''' </summary>
    Private Const MAX_PREFERRED_LENGTH As Integer = -1
    Private Const NERR_SUCCESS As Long = 0
    Private Const ERROR_MORE_DATA As Long = 234

    'Define constants - used by SV_101 structure
    Private Const SV_TYPE_WORKSTATION As Long = &H1
    Private Const SV_TYPE_SERVER As Long = &H2
    Private Const SV_TYPE_SQLSERVER As Long = &H4
    Private Const SV_TYPE_DOMAIN_CTRL As Long = &H8
    Private Const SV_TYPE_DOMAIN_BAKCTRL As Long = &H10
    Private Const SV_TYPE_TIME_SOURCE As Long = &H20
    Private Const SV_TYPE_AFP As Long = &H40
    Private Const SV_TYPE_NOVELL As Long = &H80
    Private Const SV_TYPE_DOMAIN_MEMBER As Long = &H100
    Private Const SV_TYPE_PRINTQ_SERVER As Long = &H200
    Private Const SV_TYPE_DIALIN_SERVER As Long = &H400
    Private Const SV_TYPE_XENIX_SERVER As Long = &H800
    Private Const SV_TYPE_SERVER_UNIX As Long = SV_TYPE_XENIX_SERVER
    Private Const SV_TYPE_NT As Long = &H1000
    Private Const SV_TYPE_WFW As Long = &H2000
    Private Const SV_TYPE_SERVER_MFPN As Long = &H4000
    Private Const SV_TYPE_SERVER_NT As Long = &H8000
    Private Const SV_TYPE_POTENTIAL_BROWSER As Long = &H10000
    Private Const SV_TYPE_BACKUP_BROWSER As Long = &H20000
    Private Const SV_TYPE_MASTER_BROWSER As Long = &H40000
    Private Const SV_TYPE_DOMAIN_MASTER As Long = &H80000
    Private Const SV_TYPE_SERVER_OSF As Long = &H100000
    Private Const SV_TYPE_SERVER_VMS As Long = &H200000
    Private Const SV_TYPE_WINDOWS As Long = &H400000
    Private Const SV_TYPE_DFS As Long = &H800000
    Private Const SV_TYPE_CLUSTER_NT As Long = &H1000000
    Private Const SV_TYPE_TERMINALSERVER As Long = &H2000000
    Private Const SV_TYPE_DCE As Long = &H10000000
    Private Const SV_TYPE_ALTERNATE_XPORT As Long = &H20000000
    Private Const SV_TYPE_LOCAL_LIST_ONLY As Long = &H40000000
    Private Const SV_TYPE_DOMAIN_ENUM As Long = &H80000000
    ''' <summary>
    ''' With every bit set, no server type is filtered out; this is the value passed to
    ''' NetServerEnum.
    ''' </summary>
    Private Const SV_TYPE_ALL As Long = &HFFFFFFFF
    Private Const MAJOR_VERSION_MASK As Long = &HF
#End Region
#Region " Initialised Enums "
    ''' <summary>
    ''' NET Error Codes
    ''' </summary>
    Public Enum NERR As Integer
        NERR_Success = 0
        ERROR_MORE_DATA = 234
        ERROR_INVALID_LEVEL = 124
        ERROR_ACCESS_DENIED = 5
        ERROR_INVALID_PARAMETER = 87
        ERROR_NOT_ENOUGH_MEMORY = 8
        ERROR_NETWORK_BUSY = 54
        ERROR_BAD_NETPATH = 53
        ERROR_NO_NETWORK = 1222
        ERROR_INVALID_HANDLE_STATE = 1609
        ERROR_EXTENDED_ERROR = 1208
    End Enum

    ''' <summary>
    ''' These are per machine 
    ''' </summary>
    Public Enum MACHINEPLATFORM As Integer
        DOS = 300
        OS2 = 400
        NT_2K_XP = 500
        OSF = 600
        VMS = 700
    End Enum

    ''' <summary>
    ''' The system type is made up of several member values and is defined as bits. One 
    ''' machine could return any one of these settings.
    ''' </summary>
    <Flags()> Public Enum MACHINETYPE As Integer
        ''' <summary>
        ''' Several bits can be set on one machine. For example, a host that is both a workstation
        ''' and a server reports Type = &amp;H1 Or &amp;H2 = 3, which shows as Workstation, Server.
        ''' </summary>
        Workstation = SV_TYPE_WORKSTATION
        Server = SV_TYPE_SERVER
        SQLServer = SV_TYPE_SQLSERVER
        DomainController = SV_TYPE_DOMAIN_CTRL
        BackupDomainController = SV_TYPE_DOMAIN_BAKCTRL
        TimeSource = SV_TYPE_TIME_SOURCE
        AppleFileProtocolServer = SV_TYPE_AFP
        NovellServer = SV_TYPE_NOVELL
        DomainMember = SV_TYPE_DOMAIN_MEMBER
        PrintServer = SV_TYPE_PRINTQ_SERVER
        DialinServer = SV_TYPE_DIALIN_SERVER
        UnixOrXenix = SV_TYPE_SERVER_UNIX
        NT_2K_XP = SV_TYPE_NT
        WinForWorkgroups = SV_TYPE_WFW
        ServerFilePrintForNetware = SV_TYPE_SERVER_MFPN
        ServerNT = SV_TYPE_SERVER_NT
        PotentialBrowser = SV_TYPE_POTENTIAL_BROWSER
        BackupBrowser = SV_TYPE_BACKUP_BROWSER
        MasterBrowser = SV_TYPE_MASTER_BROWSER
        DomainMaster = SV_TYPE_DOMAIN_MASTER
        ServerOSF = SV_TYPE_SERVER_OSF
        ServerVMS = SV_TYPE_SERVER_VMS
        Windows95OrHigher = SV_TYPE_WINDOWS
        DFSRoot = SV_TYPE_DFS
        ClusterNode = SV_TYPE_CLUSTER_NT
        TerminalServer = SV_TYPE_TERMINALSERVER
        ''' <summary>
        ''' This member uses a literal value rather than one of the SV_TYPE constants above.
        ''' </summary>
        ClusterVirtualServer = &H4000000
    End Enum
#End Region

#Region " Declarations "
    ''' <summary>
    ''' Individual machine(s) returned by the NetServerEnum
    ''' </summary>
    Private Structure SERVER_INFO_101
        ''' <summary>
        ''' Field order and sizes must match the native entry, because PtrToStructure reads this
        ''' structure sequentially from the buffer. Name and Comment are pointers into the API
        ''' buffer, so they are only valid until NetApiBufferFree runs.
        ''' </summary>
        Public PlatformID As Integer
        Public Name As IntPtr
        Public VersionMajor As Integer
        Public VersionMinor As Integer
        Public Type As Integer
        Public Comment As IntPtr
    End Structure

    ''' <summary>
    ''' More user friendly structure representing each machine
    ''' </summary>
    Public Structure MACHINE
        ''' <summary>
        ''' Platform holds the raw PlatformID cast to the enum, so an ID that has no matching member
        ''' keeps its number.
        ''' </summary>
        Public Platform As MACHINEPLATFORM
        Public Name As String
        Public VersionMajor As Integer
        Public VersionMinor As Integer
        Public TypeBits As MACHINETYPE
        Public Comment As String
    End Structure
#End Region

#Region " Functions "
    ''' <summary>
    ''' Get the master browse list for the current domain
    ''' </summary>
    ''' <returns>A collection of Machines found on the domain</returns>
    Public Shared Function GetMasterBrowseList() As MACHINE()
        ' Nothing is turned into a zero domain pointer, which makes the API search the primary
        ' domain.
        Return GetMasterBrowseList(Nothing)
    End Function

    ''' <summary>
    ''' Get the master browse list for the specified domain
    ''' </summary>
    ''' <param name="Domain">The domain to search</param>
    ''' <returns>A collection of machines found on the domain</returns>
    ''' <remarks>
    ''' Please check for a result of size zero or nothing in your calling method
    ''' </remarks>
    Public Shared Function GetMasterBrowseList(ByVal Domain As String) As MACHINE()
        Dim arlMachines As New ArrayList
        Dim ptrInfo As IntPtr
        Dim structinfo As SERVER_INFO_101
        Dim EntriesRead As Integer
        Dim TotalEntries As Integer
        Dim ptrDomain As IntPtr
        Dim strucSize As Integer
        Dim intRetVal As Integer

        strucSize = Marshal.SizeOf(structinfo)

        ' Both Nothing and an empty string select the primary domain. Any other name is marshalled
        ' as a BSTR.
        If Domain Is Nothing Or Domain = "" Then
            ptrDomain = New IntPtr(0)
        Else
            ptrDomain = Marshal.StringToBSTR(Domain & vbNullChar)
        End If

        ' The Nothing passed for the server argument becomes 0, so the query runs on the local
        ' machine.
        intRetVal = NetServerEnum(Nothing, 101, ptrInfo, MAX_PREFERRED_LENGTH, EntriesRead, TotalEntries, SV_TYPE_ALL, ptrDomain, 0)

        ' The domain string is released right after the call because the API has no further use
        ' for it.
        Marshal.FreeBSTR(ptrDomain)

        Try
            ' Only a zero return is read. Any other code, including ERROR_MORE_DATA, leaves the
            ' list empty, and the caller gets a zero-length array.
            If intRetVal = NERR_SUCCESS Then
                Dim intCounter As Integer
                Dim infoitem As New IntPtr
                ' MACHINE is a structure, so each Add below boxes a copy. That is why reusing this
                ' one variable across iterations does not make the entries overwrite each other.
                Dim structValue As New MACHINE

                For intCounter = 0 To EntriesRead - 1
                    ' Entry i begins i structure sizes past the start of the buffer. For example,
                    ' if strucSize were 24, the third entry (i = 2) would be read at offset 48.
                    ' ToInt64 keeps the arithmetic correct for 64-bit addresses.
                    infoitem = New IntPtr(ptrInfo.ToInt64 + strucSize * intCounter)

                    structinfo = Marshal.PtrToStructure(infoitem, GetType(SERVER_INFO_101))

                    structValue.Name = Marshal.PtrToStringUni(structinfo.Name)
                    structValue.Comment = Marshal.PtrToStringUni(structinfo.Comment)
                    structValue.Platform = structinfo.PlatformID
                    structValue.TypeBits = structinfo.Type
                    ' Only the low four bits of the major version are kept. For example, a raw
                    ' value of &H15 becomes 5.
                    structValue.VersionMajor = structinfo.VersionMajor And MAJOR_VERSION_MASK
                    structValue.VersionMinor = structinfo.VersionMinor

                    arlMachines.Add(structValue)
                Next
            End If
        Catch ex As Exception
            Throw ex
        Finally
            'Free up the memory whatever happens.
            NetApiBufferFree(ptrInfo)
        End Try

        ' ToArray with the MACHINE type builds a typed array, so the CType cast succeeds. When
        ' nothing was found, the array is empty rather than Nothing.
        Return CType(arlMachines.ToArray(GetType(MACHINE)), MACHINE())

    End Function
#End Region

End Class
