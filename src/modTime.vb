' Provides Windows time helpers. It reads the local zone's offset from UTC through
' GetTimeZoneInformation and declares the FILETIME and SYSTEMTIME layouts for the
' FileTimeToSystemTime import. It also formats a seconds count as a clock string. The timeBias
' field and the timeType constant are module-wide and open to every caller.
Imports System.Runtime.InteropServices
Imports System.Math

Module modTime
    Public timeBias As Integer

    Public Enum TIME_TYPE
        MODIFIED_TIME
        CREATED_TIME
    End Enum

    ''' <summary>
    ''' As a constant it is fixed at MODIFIED_TIME and cannot change at run time.
    ''' </summary>
    Public Const timeType As TIME_TYPE = TIME_TYPE.MODIFIED_TIME

#Region "GetBiasofLocalAndUTC"

    ''' <summary>
    ''' The sequential Unicode layout marshals each 32-character name as an inline wide-character
    ''' buffer, which keeps the later fields at their native offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure TIME_ZONE_INFORMATION
        <MarshalAs(UnmanagedType.I4)> _
        Public Bias As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public StandardName As String
        Public StandardDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)> _
        Public StandardBias As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public DaylightName As String
        Public DaylightDate As SYSTEMTIME
        <MarshalAs(UnmanagedType.I4)> _
        Public DaylightBias As Integer
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function GetTimeZoneInformation(ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As UInt32
    End Function

    ''' <summary>
    ''' ローカルと協定世界時との時差をInteger型で返す
    ''' </summary>
    Function GetBiasOfLocalAndUTC() As Integer

        Dim timezone As New TIME_ZONE_INFORMATION
        ' The returned status code is discarded, so if the call writes nothing, Bias keeps its
        ' zero default.
        GetTimeZoneInformation(timezone)

        ' Bias is in minutes, with UTC equal to local time plus Bias, so a zone at UTC+9 yields
        ' -540; the daylight and standard biases are not added.
        GetBiasOfLocalAndUTC = timezone.Bias

    End Function

#End Region

    Public Structure FILETIME
        Public dwLowDateTime As UInt32
        Public dwHighDateTime As UInt32
    End Structure

    Public Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Function FileTimeToSystemTime(<[In]()> ByRef lpFileTime As FILETIME, _
                   <Out()> ByRef lpSystemTime As SYSTEMTIME) As Boolean
    End Function

    Public Structure BY_HANDLE_FILE_INFORMATION
        Public dwFileAttributes As Long
        Public ftCreationTime As FILETIME
        Public ftLastAccessTime As FILETIME
        Public ftLastWriteTime As FILETIME
        Public dwVolumeSerialNumber As Long
        Public nFileSizeHigh As Long
        Public nFileSizeLow As Long
        Public nNumberOfLinks As Long
        Public nFileIndexHigh As Long
        Public nFileIndexLow As Long
    End Structure

    Public Function SecondToHHMMSS(ByVal timeGo As UInteger) As String

        ' Integer division splits the total: 3725 gives hour 1, minute 2 and second 5 and returns
        ' "01:02:05", while more than 99 hours prints more than two digits.
        Dim hour As Integer = timeGo \ 3600
        Dim minuit As Integer = (timeGo - hour * 3600) \ 60
        Dim second As Integer = timeGo - hour * 3600 - minuit * 60

        Return Format(hour, "00") & ":" & Format(minuit, "00") & ":" & _
               Format(second, "00")

    End Function

End Module
