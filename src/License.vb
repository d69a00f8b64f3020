' Wraps a native licensing library in one object that checks, refreshes and clears a license
' session and reports changes to that session. CheckLicense or CheckLargestLicense first fills the
' app-info structure and asks the library to validate the license and open a session. On success
' it stores the session ID, saving it to an INI value once PersistToINI has run, and takes a tag
' count from the digits of the license name. It then starts a timer that calls RefreshLicense once
' the five-minute refresh time has passed. Every library call runs under a named system mutex and
' a per-object lock. Windowless mode swaps the window-based LKS_ calls for the DO_ calls, and
' TestForStateChange raises StateChanged whenever the licensed flag or the tag count changes.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Timers
Imports BelviMex
Imports BelviMex.Utility

''' <summary>Provides a management layer above the native license service library.</summary>
Public Class License
    Implements IDisposable


    ''' ---------------------------------- EventLogging -- BEGIN
    Private moEventLogger As Utility.EventLog.Logger
    ''' ---------------------------------- EventLogging -- END


#Region "  API Declarations  "

    ''' <summary>
    ''' Supplies the defaults that SetDefaultAppInfo copies into moAppInfo and the logger's source
    ''' name; field initializers run before the constructor body, so both can use it there.
    ''' </summary>
    Private moBuildInfo As BuildInfo = New BuildInfo
    ''' <summary>
    ''' Passed ByRef to the LKS_ calls; its AppName is the application string for the DO_ calls,
    ''' LKS_REFRESH and LKS_CLEAR, so whatever Initialize stored last decides which license the
    ''' library looks up.
    ''' </summary>
    Private moAppInfo As APP_INFO = New APP_INFO
    ''' <summary>
    ''' Marshalled back from the ByRef LKS_CHECK, LKS_STARTUP and LKS_ABOUT calls; until one of them
    ''' runs, its strings are Nothing, which CompanyName turns into an empty string.
    ''' </summary>
    Private moReginfo As REG_INFO = New REG_INFO

    ''' <summary>
    ''' Zero is success and every failure code is negative; the class tests library results against
    ''' zero and keeps the raw integer in mintErrorCode.
    ''' </summary>
    Private Enum ErrorCodes

        None = 0 'NO ERROR
        LIC_ERR_NOFILE = -1 'License file was not found
        LIC_ERR_BADCHECKSUM = -2 'License file was found, but is corrupt
        LIC_ERR_BADAPPNAME = -3 'The license file given does not match the license file on disk
        LIC_ERR_FILEMOVED = -4 'The license file was moved to a new directory after the first run of the server
        LIC_ERR_BADLICENSENO = -5 'The serial number does not closely match the license number in the license file
        LIC_ERR_NOUSERINFO = -6 'User has installed the first time and doesnt have registration keys or license keys entered
        LIC_ERR_EXPIRED = -7 'License has expired.
        LIC_ERR_NOCOUNTS = -8 'No more license watermarks -- product cannot run
        LIC_ERR_NOFREEUSERS = -9 'All available users are currently connected  (warning for tag servers, error for Access Path and Weblink)
        LIC_ERR_BADUSERINFO = -10 'If the company name on the dialog doesnt match the company name in the LIC file
        LIC_ERR_ZEROLICENSE = -11 'If the license number is 0 (should check SUICIDE.LIC in DEMO)
        LIC_ERR_NOFILEACCESS = -12 'If there are problems reading from teh LIC file
        LIC_ERR_PATHCHANGED = -13 'If the path to the LIC file changes in the middle of running
        LIC_ERR_EVALEXPIRED = -14 'If the evaluation period is up
        LIC_ERR_NOSYNC = -15 'If two copies of the license file are connected to the MLS file, but not the same
        LIC_ERR_CLEARSLOT = -16 'If the user gets cleared off - tells the user and exits down
        LIC_ERR_DROPPED = -17 'If the user gets dropped off - server crashes while everyone connected
        LIC_ERR_WORKSTATION = -18 'VES has crashed or exited while running
        LIC_ERR_OLDLICENSE = -19 'SV1 has been talking to an MLS file while SV2 is running on the same licfile
        LIC_ERR_BADSERIALNO = -20 'Product Serial Number is too similar to LIC file serial number
        LIC_ERR_KEY_NOTFOUND = -21 'KEY was not found on the disk 
        LIC_ERR_KEY_INVALID = -22 'KEY file was probably changed by someone but it will check OK
        LIC_ERR_KEY_EXPIRED = -23 'KEY has a expiration date
        LIC_ERR_INVALIDREG = -24 'Trying to add a non-existant server/web module to the registration
        LIC_ERR_CLOSEAPP = -25 'General purpose shutdown code
        LIC_ERR_BADCODE = -26 'Invalid key code entered in Package Utility
        LIC_ERR_UNDEFINED = -100 'GENERAL ERROR

    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Private Structure APP_INFO
        ''' <summary>
        ''' Fields are laid out in order and must match the native layout exactly: AppName takes
        ''' bytes 0-31, AppTitle 32-95, then four 4-byte integers end at 112. The FieldOffset
        ''' values record those offsets; resizing a string field shifts every offset after it.
        ''' ByValTStr keeps at most SizeConst-1 characters plus a terminator, so AppName holds 31
        ''' characters.
        ''' </summary>
        <FieldOffset(0), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public AppName As String
        <FieldOffset(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public AppTitle As String
        <FieldOffset(96)>
        Public MajorVersion As Integer
        <FieldOffset(100)>
        Public MinorVersion As Integer
        <FieldOffset(104)>
        Public Revision As Integer
        <FieldOffset(108)>
        Public Copyright As Integer
    End Structure

    <StructLayout(LayoutKind.Explicit)>
    Private Structure LIC_INFO
        <FieldOffset(0)>
        Public NEEDSTRUCTURE As Short
    End Structure
    <StructLayout(LayoutKind.Sequential)>
    Private Structure REG_INFO
        ''' <summary>
        ''' The fields, laid out in order, fill 32+48+48+128 = 256 bytes, and each offset is the
        ''' sum of the sizes before it.
        ''' </summary>
        <FieldOffset(0), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public SerialNumber As String
        <FieldOffset(32), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=48)>
        Public UserName As String
        <FieldOffset(80), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=48)>
        Public CompanyName As String
        <FieldOffset(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public Extra As String
    End Structure
    ' Library API
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Each LKS_ call takes a window handle first, and the public overloads without one pass 0.
    ''' ByRef structures are marshalled in and back out, so any change the library makes to
    ''' moAppInfo or moReginfo is visible afterwards.
    ''' </summary>
    Private Declare Function LKS_ABOUT Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByRef lpsAppInfo As APP_INFO, ByRef lpsRegInfo As REG_INFO) As Integer
    Private Declare Function LKS_CHECK Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByRef lpsAppInfo As APP_INFO, ByRef lpsRegInfo As REG_INFO) As Integer
    Private Declare Function LKS_UPDATE Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByRef lpsAppInfo As APP_INFO, ByRef lpsRegInfo As REG_INFO) As Integer
    ''' <summary>
    ''' LKS_REFRESH and LKS_CLEAR take the session ID ByRef, so the library may write into
    ''' mintSecurityID; RefreshLicense counts a nonzero LKS_REFRESH result as success, the opposite
    ''' of the DO_ calls.
    ''' </summary>
    Private Declare Function LKS_REFRESH Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByVal szApplication As String, ByRef lpdwUserID As Integer) As Integer
    Private Declare Function LKS_CLEAR Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByVal szApplication As String, ByRef lpdwUserID As Integer, ByVal wValue As Integer) As Integer
    Private Declare Function LKS_STARTUP Lib "iiwSRLX.DLL" (ByVal hWnd As Integer, ByRef lpsAppInfo As APP_INFO, ByRef lpsRegInfo As REG_INFO, ByVal dwShowDlg As Integer) As Integer
    ''' <summary>
    ''' Authenticate treats a return of 0 as acceptance; it applies no other test.
    ''' </summary>
    Private Declare Function CSN Lib "iiwSRLX.DLL" (ByVal szApplication As String) As Integer
    ''' <summary>
    ''' Returns the number of characters written to the buffer; ErrorDescription cuts the buffer to
    ''' that length.
    ''' </summary>
    Private Declare Function GET_ERROR_STRING Lib "iiwSRLX.DLL" (ByVal dwErrorCode As Integer, ByVal szErrBuf As String, ByVal dwErrBufLen As Integer) As Integer
    ' Windowless Library API
    Private Declare Function DO_CHECK Lib "iiwSRLX.DLL" (ByVal szApplication As String, ByVal dwMajorVersion As Integer) As Integer
    ''' <summary>
    ''' Both return 0 on success and take the session ID ByRef; every caller stores the DO_REFRESH
    ''' result in mintErrorCode.
    ''' </summary>
    Private Declare Function DO_REFRESH Lib "iiwSRLX.DLL" (ByVal szApplication As String, ByRef lpdwUserID As Integer) As Integer
    Private Declare Function DO_CLEAR Lib "iiwSRLX.DLL" (ByVal szApplication As String, ByRef lpdwUserID As Integer) As Integer
#Enable Warning IDE1006 ' Naming Styles

#End Region


    'Payload
    Private mdatRefreshTime As Date
    ''' <summary>
    ''' True only after a check or refresh succeeds; Initialize, ClearLicense, CheckLicense and
    ''' CheckLargestLicense set it back to False.
    ''' </summary>
    Private mblnIsLicensed As Boolean
    ''' <summary>
    ''' Session ID exchanged ByRef with the library; PersistToINI can load it from an INI value, and
    ''' the Session setter cannot change it while the object is licensed.
    ''' </summary>
    Private mintSecurityID As Integer
    ''' <summary>
    ''' Set from the CSN result in Authenticate and cleared by ClearLicense.
    ''' </summary>
    Private mblnIsAuthenticated As Boolean
    Private mblnIsWindowless As Boolean
    ''' <summary>
    ''' Raw result of the last DO_CHECK or DO_REFRESH, where 0 means success; the LKS_ paths leave
    ''' it unchanged, and ErrorDescription looks up its text.
    ''' </summary>
    Private mintErrorCode As Integer
    ''' <summary>
    ''' Turned on by PersistToINI; SaveSecurityID and ClearSecurityID touch the INI value only when
    ''' it is set, and it stops RefreshLicense from skipping a call before the refresh time.
    ''' </summary>
    Private mblnPersistSecurityID As Boolean
    ''' <summary>
    ''' Number read from the digits of the license name by SetLicensedTagCount; stays 0 until a
    ''' check succeeds.
    ''' </summary>
    Private mintLicensedTagCount As Integer
    ''' <summary>
    ''' Raises Elapsed on a thread-pool thread, which is why library calls are wrapped in the mutex
    ''' and lock.
    ''' </summary>
    Private WithEvents mtmrRefresh As Timers.Timer

    'Events
    Public Event StateChanged(ByVal sender As Object, ByVal e As LicenseEventArgs)
    ''' <summary>
    ''' The values last reported through StateChanged. They start at False and 0, so the first
    ''' successful check always raises the event.
    ''' </summary>
    Private mblnPriorIsLicensed As Boolean
    Private mintPriorTagCount As Integer

    ' Synchronization
    Private moSyncLock As New Object

    'Private
    Private mstrINIFile As String
    ''' <summary>
    ''' File and Section are joined with a backslash to form the INI path and Key names the value;
    ''' all three stay empty until PersistToINI fills them.
    ''' </summary>
    Private mstrINISection As String
    Private mstrINIKey As String


#Region "  Methods  "

#Region "  Constructor  "
    'CONSTRUCTOR
    Sub New()
        ''' ---------------------------------- EventLogging -- BEGIN
        moEventLogger = New Utility.EventLog.Logger(moBuildInfo.ProductName)
        ''' ---------------------------------- EventLogging -- END
        SetDefaultAppInfo()

        ' The object starts unlicensed with no session; nothing is checked until CheckLicense or
        ' CheckLargestLicense is called.
        mintErrorCode = 0
        mblnIsWindowless = False

        mblnIsLicensed = False
        mblnIsAuthenticated = False
        mblnPersistSecurityID = False
        mintSecurityID = 0
        mintLicensedTagCount = 0

        mstrINIFile = ""
        mstrINISection = ""
        mstrINIKey = ""

        ' Sets the first refresh time five minutes ahead. The timer is only created here and
        ' starts after a successful CheckLicense; AutoReset makes it fire every 30000 ms (30
        ' seconds).
        UpdateRefreshTime()
        mtmrRefresh = New Timers.Timer
        mtmrRefresh.Interval = 30000
        mtmrRefresh.AutoReset = True

    End Sub


    ''' <summary>
    ''' Makes Dispose do its cleanup once; later calls return at once.
    ''' </summary>
    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposedValue Then Return

        ' Stopping the timer first means no new Elapsed events start a refresh while the object is
        ' being torn down.
        If mtmrRefresh IsNot Nothing Then
            mtmrRefresh.Stop()
            mtmrRefresh.Dispose()
            mtmrRefresh = Nothing
        End If

        ''' ---------------------------------- EventLogging -- BEGIN
        If moEventLogger IsNot Nothing Then
            moEventLogger.Dispose()
            moEventLogger = Nothing
        End If
        ''' ---------------------------------- EventLogging -- END

        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region





#Region "  Props  "

    Public ReadOnly Property BuildInfo As BuildInfo
        Get
            Return moBuildInfo
        End Get
    End Property

    ''' <summary>
    ''' Changing the mode resets ErrorCode to 0 so a code from the other mode is not reported; it
    ''' does not recheck the license.
    ''' </summary>
    Public Property IsWindowless As Boolean
        Get
            Return mblnIsWindowless
        End Get
        Set(ByVal value As Boolean)
            mblnIsWindowless = value
            mintErrorCode = 0
        End Set
    End Property

    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return mintErrorCode
        End Get
    End Property

    Public ReadOnly Property ErrorDescription() As String
        Get
            Dim moMtx As Threading.Mutex = Nothing
            Dim i As Integer
            ' New String(szError) makes a 1024-character string of Chr(0) for the library to fill,
            ' and i is the length written: i = 20 returns the first 20 characters, and i <= 0
            ' returns an empty string.
            Dim szError(1023) As Char
            Dim strErrorFromArr As String

            Try
                ' A named mutex is shared by every process that opens the same name, so library
                ' use is serialized across processes; SyncLock adds the per-object lock.
                moMtx = New Threading.Mutex(False, "IQSLIC")
                moMtx.WaitOne()
                SyncLock moSyncLock
                    strErrorFromArr = New String(szError)
                    i = GET_ERROR_STRING(mintErrorCode, strErrorFromArr, szError.Length())
                    If i > 0 Then
                        ErrorDescription = strErrorFromArr.Substring(0, i)
                    Else
                        ErrorDescription = ""
                    End If
                End SyncLock
            Catch ex As Exception
                ' Any exception, including one from the library call, yields an empty description.
                ErrorDescription = ""
            Finally
                ' Releasing in Finally keeps a failed library call from leaving other processes
                ' waiting on the mutex.
                If moMtx IsNot Nothing Then
                    moMtx.ReleaseMutex()
                    moMtx = Nothing
                End If
            End Try
        End Get
    End Property




    Public ReadOnly Property IsLicensed() As Boolean
        Get
            Return mblnIsLicensed
        End Get
    End Property

    Public ReadOnly Property CompanyName As String
        Get
            If moReginfo.CompanyName Is Nothing Then
                Return ""
            Else
                Return moReginfo.CompanyName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setting is ignored while licensed, so a live session's ID cannot be swapped; when
    ''' unlicensed, the value is the ID handed to the next check or refresh.
    ''' </summary>
    Public Property Session As Integer
        Get
            Return mintSecurityID
        End Get
        Set(ByVal value As Integer)
            If mblnIsLicensed Then
                Return
            End If
            mintSecurityID = value
        End Set
    End Property

    Public ReadOnly Property LicensedTagCount As Integer
        Get
            Return mintLicensedTagCount
        End Get
    End Property

#End Region


#Region  "  License Management  "


    ''' <summary>
    ''' Loads the caller's names and version into moAppInfo for the next library call. Both names
    ''' get a trailing Chr(0), and the EXE name is uppercased, so "srv500" becomes "SRV500" plus the
    ''' terminator. It resets IsLicensed without raising StateChanged; CheckLicense calls it first.
    ''' </summary>
    Public Sub Initialize(ByVal ProductName As String, ByVal EXEName As String, Major As Integer, Minor As Integer, Revision As Integer)

        moAppInfo.AppTitle = New String((ProductName & Chr(0)).ToCharArray)
        moAppInfo.AppName = New String((EXEName.ToUpper & Chr(0)).ToCharArray)
        moAppInfo.MajorVersion = Major
        moAppInfo.MinorVersion = Minor
        moAppInfo.Revision = Revision

        LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                 "License Initialization..." & vbNewLine & "  AppTitle: " & ProductName & vbNewLine &
                 "  AppName: " & EXEName.ToUpper & vbNewLine &
                 "  Major: " & Major.ToString() & vbNewLine &
                 "  Minor: " & Minor.ToString() & vbNewLine &
                 "  Revision: " & Revision.ToString())

        mblnIsLicensed = False

    End Sub

    ''' <summary>
    ''' Ends the session in the library, removes the saved ID, marks the object unlicensed and stops
    ''' the refresh timer. The library's return value is not checked, and any exception is
    ''' swallowed.
    ''' </summary>
    Public Sub ClearLicense()
        Dim moMtx As Threading.Mutex = Nothing
        Try
            moMtx = New Threading.Mutex(False, "IQSLIC")
            moMtx.WaitOne()

            SyncLock moSyncLock

                LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                         "Clearing License Session..." & vbNewLine &
                         "  Session: " & mintSecurityID.ToString())

                If mblnIsWindowless Then
                    mintErrorCode = 0
                    DO_CLEAR(moAppInfo.AppName, mintSecurityID)
                Else
                    LKS_CLEAR(0, moAppInfo.AppName, mintSecurityID, 0)
                End If

                LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                         "Clearing Session from preserved values")
                ' Deletes the INI value only when persistence is on.
                ClearSecurityID()

                mblnIsAuthenticated = False
                mblnIsLicensed = False
                ' Raises StateChanged if the object was licensed, since IsLicensed becomes False;
                ' LicensedTagCount keeps its value here.
                TestForStateChange(False)
                ' Without this, the timer's handler would call RefreshLicense again once the
                ' refresh time passed.
                If mtmrRefresh IsNot Nothing Then mtmrRefresh.Stop()
            End SyncLock

        Catch ex As Exception
            ' NoOp
        Finally
            If moMtx IsNot Nothing Then
                moMtx.ReleaseMutex()
                moMtx = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Overload with no window handle; it passes 0 as hWnd.
    ''' </summary>
    Public Function RefreshLicense() As Boolean
        Return RefreshLicense(0)
    End Function

    ''' <summary>
    ''' Renews the session and returns whether the object is still licensed. When persistence is
    ''' off, an object that is already licensed skips the library until mdatRefreshTime: after a
    ''' check at 10:00, calls before 10:05 return True at once. Each real attempt moves the refresh
    ''' time, saves the ID on success and reports any state change.
    ''' </summary>
    Public Function RefreshLicense(hWnd As Integer) As Boolean
        Dim moMtx As Threading.Mutex = Nothing
        Dim dtNow As Date
        Dim intTries As Integer

        Try
            moMtx = New Threading.Mutex(False, "IQSLIC")
            moMtx.WaitOne()

            SyncLock moSyncLock

                dtNow = Now
                If Not mblnPersistSecurityID And mblnIsLicensed And (dtNow < mdatRefreshTime) Then
                    'if the update time has not arrived, dont bother
                    Return mblnIsLicensed
                End If

                LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Refreshing License Session")
                ' The refresh time moves before the attempt, so after a failure the timer also
                ' waits about five minutes. An unlicensed object still reaches the library on
                ' every direct call.
                UpdateRefreshTime()

                If mblnIsWindowless Then

                    ' Up to five attempts, since intTries runs from 1 to 5 and the loop ends once
                    ' it passes 4. A success exits before the sleep; each failure waits 250 ms, so
                    ' five failures hold both locks for about 1.25 seconds.
                    Do
                        intTries = intTries + 1
                        mintErrorCode = DO_REFRESH(moAppInfo.AppName, mintSecurityID)
                        mblnIsLicensed = (mintErrorCode = 0)

                        If mblnIsLicensed Then
                            LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                                     "License session successfully refreshed..." & vbNewLine &
                                     "  Will check again at " & mdatRefreshTime.ToString)
                            Exit Do
                        Else
                            LogEvent(Utility.EventLog.Contract.EventSeverity.Warning,
                                     "License session not refreshed (Try #" & intTries.ToString & ")..." & vbNewLine &
                                     "  Error Code: " & mintErrorCode.ToString)
                        End If

                        System.Threading.Thread.Sleep(250)
                    Loop Until intTries > 4
                Else
                    ' The windowed path leaves mintErrorCode unchanged and counts any nonzero
                    ' result as success.
                    mblnIsLicensed = (LKS_REFRESH(hWnd, moAppInfo.AppName, mintSecurityID) <> 0)
                End If

                If mblnIsLicensed Then
                    SaveSecurityID()
                End If
                TestForStateChange()

                ' Returning inside SyncLock and Try still runs Finally, so the mutex is released
                ' on this path too.
                Return mblnIsLicensed
            End SyncLock

        Catch ex As Exception
            ' NoOp
            Return mblnIsLicensed
        Finally
            If moMtx IsNot Nothing Then
                moMtx.ReleaseMutex()
                moMtx = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records whether CSN accepted the value, which it shows by returning 0. If the call throws,
    ''' the exception is swallowed and the flag keeps its earlier value.
    ''' </summary>
    Public Sub Authenticate(ByVal Value As String)
        Dim moMtx As Threading.Mutex = Nothing

        Try
            moMtx = New Threading.Mutex(False, "IQSLIC")
            moMtx.WaitOne()

            SyncLock moSyncLock

                mblnIsAuthenticated = (CSN(Value) = 0)
                If mblnIsAuthenticated Then
                    LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "License has been authenticated")
                Else
                    LogEvent(Utility.EventLog.Contract.EventSeverity.Warning, "License not authenticated")
                End If

            End SyncLock

        Catch ex As Exception
            ' NoOp
        Finally
            If moMtx IsNot Nothing Then
                moMtx.ReleaseMutex()
                moMtx = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Turns on saving of the session ID so that a later run can load the same ID. Empty arguments
    ''' get defaults, the stored ID is loaded into mintSecurityID (-1 when none is stored), and only
    ''' then is persistence switched on. Call it before CheckLicense so the loaded ID reaches the
    ''' library; a Nothing argument throws on .Length, which is swallowed and leaves persistence
    ''' off.
    ''' </summary>
    Public Sub PersistToINI(ByVal File As String, ByVal Section As String, ByVal Key As String)
        LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Persisting Sessions for Restart")
        Dim moMtx As Threading.Mutex = Nothing
        Try
            moMtx = New Threading.Mutex(False, "IQSLIC")
            moMtx.WaitOne()

            SyncLock moSyncLock

                mstrINIFile = File
                mstrINISection = Section
                mstrINIKey = Key

                ' An empty File becomes "Sessions", an empty Section becomes the current AppName
                ' and an empty Key becomes "Default"; with AppName SRV500, the value lives at
                ' Sessions\SRV500 under key Default.
                If mstrINIFile.Length = 0 Then mstrINIFile = "Sessions"
                If mstrINISection.Length = 0 Then mstrINISection = moAppInfo.AppName
                If mstrINIKey.Length = 0 Then mstrINIKey = "Default"

                GetSecurityID()
                mblnPersistSecurityID = True

            End SyncLock

        Catch ex As Exception
            ' NoOp
        Finally
            If moMtx IsNot Nothing Then
                moMtx.ReleaseMutex()
                moMtx = Nothing
            End If
        End Try
        LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Done Persisting Session")
    End Sub

    Public Function CheckLicense(ProductName As String, EXEName As String, PrevInstance As Boolean, Major As Integer, Minor As Integer, Revision As Integer) As Boolean
        Return CheckLicense(ProductName, EXEName, PrevInstance, Major, Minor, Revision, 0)
    End Function

    ''' <summary>
    ''' Resets the flag and tag count, loads moAppInfo through Initialize, then validates.
    ''' Windowless mode needs DO_CHECK to return 0 and then gives DO_REFRESH up to five tries 250 ms
    ''' apart. Windowed mode needs LKS_CHECK and LKS_REFRESH both nonzero. On success it saves the
    ''' ID, sets IsLicensed, takes the tag count from the name's digits and starts the timer.
    ''' </summary>
    Public Function CheckLicense(ProductName As String, EXEName As String, PrevInstance As Boolean, Major As Integer, Minor As Integer, Revision As Integer, hWnd As Integer) As Boolean
        Dim moMtx As Threading.Mutex = Nothing
        Dim intTries As Integer

        Try
            moMtx = New Threading.Mutex(False, "IQSLIC")
            moMtx.WaitOne()

            SyncLock moSyncLock

                Try
                    LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Checking License Qualities")

                    mblnIsLicensed = False
                    mintLicensedTagCount = 0

                    Initialize(ProductName, EXEName, Major, Minor, Revision)

                    If mblnIsWindowless Then
                        'Verify 
                        mintErrorCode = DO_CHECK(moAppInfo.AppName, moAppInfo.MajorVersion)
                        If mintErrorCode <> 0 Then
                            LogEvent(Utility.EventLog.Contract.EventSeverity.Warning, "License Check Failed..." & vbNewLine & "  Error Code: " & mintErrorCode.ToString)
                            ' Early returns still pass through the inner Finally, so
                            ' TestForStateChange runs on every exit from this block.
                            Return mblnIsLicensed
                        Else
                            LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "License Check Passed!")
                        End If

                        ' The same five-try loop as in RefreshLicense, using the ID already in
                        ' mintSecurityID, which PersistToINI may have loaded.
                        Do
                            intTries = intTries + 1
                            mintErrorCode = DO_REFRESH(moAppInfo.AppName, mintSecurityID)
                            If mintErrorCode = 0 Then
                                LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "License Refresh Passed!")
                                mblnIsLicensed = True
                                Exit Do
                            Else
                                LogEvent(Utility.EventLog.Contract.EventSeverity.Warning,
                                         "License session not refreshed (Try #" & intTries.ToString & ")..." & vbNewLine &
                                         "  AppName: " & moAppInfo.AppName.Substring(0, moAppInfo.AppName.Length - 1) & vbNewLine &
                                         "  SessionId: " & mintSecurityID.ToString() & vbNewLine &
                                         "  Error Code: " & mintErrorCode.ToString)
                            End If

                            System.Threading.Thread.Sleep(250)
                        Loop Until intTries > 4

                        If Not mblnIsLicensed Then
                            LogEvent(Utility.EventLog.Contract.EventSeverity.Error, "Product Not Licensed")
                            Return False
                        End If

                    Else
                        'How to verify 
                        If LKS_CHECK(hWnd, moAppInfo, moReginfo) = 0 Then Return mblnIsLicensed
                        ' Passes EXEName as given, not the uppercased and terminated AppName; a 0
                        ' from either call returns False before anything is saved.
                        If LKS_REFRESH(hWnd, EXEName, mintSecurityID) = 0 Then Return mblnIsLicensed
                    End If

                    SaveSecurityID()
                    mblnIsLicensed = True
                    ' The tag count comes from the digits in AppName, so EXEName "SRV500" gives
                    ' 500.
                    SetLicensedTagCount()
                    If mblnIsLicensed AndAlso mtmrRefresh IsNot Nothing Then mtmrRefresh.Start()

                Catch ex As Exception
                Finally
                    TestForStateChange()
                End Try

                Return mblnIsLicensed

            End SyncLock

        Catch ex As Exception
            ' Reports the flag as it stood when the failure happened, for example when waiting on
            ' the mutex throws.
            Return mblnIsLicensed
        Finally
            If moMtx IsNot Nothing Then
                moMtx.ReleaseMutex()
                moMtx = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds, among the EXEName*.LIC files in the folder named by the PATHS/LICENSE setting, the
    ''' one with the largest number in its name that the library accepts. The files are tried from
    ''' the highest number down in windowless mode: SRV100, SRV500 and SRV1000 are tried as 1000,
    ''' 500, then 100, stopping at the first pass. A missing folder or no matching files returns
    ''' False.
    ''' </summary>
    Public Function CheckLargestLicense(ProductName As String, EXEName As String, PrevInstance As Boolean, Major As Integer, Minor As Integer, Revision As Integer, hWnd As Integer) As Boolean
        LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Checking for largest licensed tag count")
        Dim oSorter As New ValueSorter
        Dim blnSaveMode As Boolean = mblnIsWindowless
        Dim strFiles() As String
        Dim strFilename As String = ""
        Dim strLicensePath As String = New AppSettings().Read("PATHS", "LICENSE")

        mintLicensedTagCount = 0
        mblnIsLicensed = False

        Try
            ' Forced on so the scan uses the DO_ calls, which take no window handle; blnSaveMode
            ' keeps the caller's value, and Finally restores it.
            mblnIsWindowless = True
            If System.IO.Directory.Exists(strLicensePath) = False Then
                Return mblnIsLicensed
            End If
            strFiles = System.IO.Directory.GetFiles(strLicensePath, EXEName & "*.LIC")
            If strFiles.Length = 0 Then
                Return mblnIsLicensed
            End If
            strFiles = SortFileList(strFiles)
            ' Walks the ascending list from its end, so larger counts are tried first.
            For i As Integer = UBound(strFiles) To 0 Step -1
                ' The name without folder or extension becomes EXEName, and so also AppName and
                ' the source of the tag count.
                strFilename = oSorter.ExtractFileName(strFiles(i))
                If CheckLicense(ProductName, strFilename, PrevInstance, Major, Minor, Revision) = True Then
                    Exit For
                End If
                strFilename = ""
            Next

            ' Back in windowless mode, the scan's result stands. In windowed mode a file that
            ' passed gets a windowed refresh with hWnd; when none passed, only the largest file is
            ' checked again with the window-based calls.
            mblnIsWindowless = blnSaveMode
            If mblnIsWindowless Then Return mblnIsLicensed
            If mblnIsLicensed Then
                If Not RefreshLicense(hWnd) Then strFilename = ""
            Else
                strFilename = oSorter.ExtractFileName(strFiles(UBound(strFiles)))
                If Not CheckLicense(ProductName, strFilename, PrevInstance, Major, Minor, Revision, hWnd) Then strFilename = ""
            End If

        Catch ex As Exception
        Finally
            ' Reports the final state; each CheckLicense call has already reported its own.
            TestForStateChange()
            mblnIsWindowless = blnSaveMode
        End Try
        Return mblnIsLicensed
    End Function

#End Region


#Region  "  Dialogs  "

    Public Sub LoadSplashScreen()
        LoadSplashScreen(0)
    End Sub
    ''' <summary>
    ''' The splash calls do nothing in windowless mode; the last LKS_STARTUP argument is 1 here and
    ''' 0 in UnloadSplashScreen.
    ''' </summary>
    Public Sub LoadSplashScreen(hWnd As Integer)
        If mblnIsWindowless Then Exit Sub
        LKS_STARTUP(hWnd, moAppInfo, moReginfo, 1)
    End Sub

    Public Sub UnloadSplashScreen()
        UnloadSplashScreen(0)
    End Sub
    Public Sub UnloadSplashScreen(hWnd As Integer)
        If mblnIsWindowless Then Exit Sub
        LKS_STARTUP(hWnd, moAppInfo, moReginfo, 0)
    End Sub

    Public Sub About()
        About(0)
    End Sub
    ''' <summary>
    ''' Passes moReginfo ByRef, so the library may update the registration details that CompanyName
    ''' reads.
    ''' </summary>
    Public Sub About(hWnd As Integer)
        If mblnIsWindowless Then Exit Sub
        LKS_ABOUT(hWnd, moAppInfo, moReginfo)
    End Sub

#End Region


#Region  "Persistance"
    ''' <summary>
    ''' Reads the saved session ID from the current user's INI store at File\Section under Key,
    ''' using -1 when it is absent, and stores it in mintSecurityID. Returns False only if the read
    ''' throws, which leaves mintSecurityID unchanged.
    ''' </summary>
    Private Function GetSecurityID() As Boolean
        Dim intTmp As Integer
        Try
            LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Retrieving Prior Session Identity")
            intTmp = Utility.Settings.Ini.IniFile.GetValue(Of Integer)(Utility.Settings.Ini.HiveConstants.CurrentUser, mstrINIFile & "\" & mstrINISection, mstrINIKey, -1)
            LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                     "Session Retrieved..." & vbNewLine &
                     "  " & mstrINISection & " - Session: " & intTmp.ToString())
            mintSecurityID = intTmp

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ClearSecurityID()
        If mblnPersistSecurityID Then
            Utility.Settings.Ini.IniFile.DeleteValue(Utility.Settings.Ini.HiveConstants.CurrentUser, mstrINIFile & "\" & mstrINISection, mstrINIKey)
            LogEvent(Utility.EventLog.Contract.EventSeverity.Information, "Session Cleared..." & vbNewLine & "  " & mstrINISection)
        End If
    End Sub

    ''' <summary>
    ''' Writes the current ID only when persistence is on; callers reach it only after a success.
    ''' </summary>
    Private Sub SaveSecurityID()
        If mblnPersistSecurityID Then
            Utility.Settings.Ini.IniFile.SetValue(Of Integer)(Utility.Settings.Ini.HiveConstants.CurrentUser, mstrINIFile & "\" & mstrINISection, mstrINIKey, mintSecurityID)
            LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                     "Session Preserved..." & vbNewLine &
                     "  " & mstrINISection & " - Session: " & mintSecurityID.ToString())
        End If
    End Sub

#End Region


#End Region


#Region  "  Helpers  "


    Private Sub SetDefaultAppInfo()
        moAppInfo.AppName = moBuildInfo.ProductName.Trim().ToUpper()
        moAppInfo.AppTitle = moBuildInfo.ProductTitle.Trim()
        moAppInfo.Copyright = 2012
        moAppInfo.MajorVersion = moBuildInfo.FileVersion.Major
        moAppInfo.MinorVersion = moBuildInfo.FileVersion.Minor
        moAppInfo.Revision = moBuildInfo.FileVersion.Build

        LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                 "Default Application Information Retrieved..." & vbNewLine &
                 "  AppName = " & moAppInfo.AppName & vbNewLine &
                 "  AppTitle = " & moAppInfo.AppTitle & vbNewLine &
                 "  Copyright = " & moAppInfo.Copyright.ToString & vbNewLine &
                 "  Major Version = " & moAppInfo.MajorVersion.ToString & vbNewLine &
                 "  Minor Version = " & moAppInfo.MinorVersion.ToString & vbNewLine &
                 "  Revision = " & moAppInfo.Revision.ToString)
    End Sub


    Private Sub UpdateRefreshTime()
        ' Called at 10:00:00, this gives 10:05:00, and the 30-second timer refreshes on its first
        ' tick at or after that time.
        mdatRefreshTime = DateAdd(DateInterval.Minute, 5, Now)
    End Sub

    Private Sub SetLicensedTagCount()
        Dim sorter As New ValueSorter

        ' AppName may end with the Chr(0) from Initialize; GetNumericValue skips it along with
        ' every other non-digit.
        mintLicensedTagCount = sorter.GetNumericValue(moAppInfo.AppName)
        sorter = Nothing

        LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                 "Tag Counts Determined..." & vbNewLine &
                 "  Count=" & mintLicensedTagCount.ToString)
    End Sub

    ''' <summary>
    ''' Copies the names into a list, sorts them with ValueSorter into ascending numeric order and
    ''' rebuilds the array, so SRV1000, SRV500, SRV100 becomes SRV100, SRV500, SRV1000. List.Sort is
    ''' not stable, so names with equal numbers have no set order.
    ''' </summary>
    Private Function SortFileList(ByVal Files As String()) As String()
        Dim list As New List(Of String)
        For Each strFile As String In Files
            list.Add(strFile)
        Next
        list.Sort(New ValueSorter)

        Dim temp(0 To list.Count - 1) As String
        For i As Integer = 0 To list.Count - 1
            temp(i) = list(i)
        Next
        Return temp
    End Function
#End Region


#Region  " Events and Event Handlers "

    ' Events

    Private Sub mtmrRefresh_Elapsed(sender As Object, e As ElapsedEventArgs) Handles mtmrRefresh.Elapsed
        ' The timer fires every 30 seconds, but a refresh happens only once the stored time has
        ' passed, which is about every five minutes while licensed.
        If mdatRefreshTime <= Now Then
            RefreshLicense()
        End If
    End Sub

    ''' <summary>
    ''' Compares the licensed flag and tag count with the last reported values and updates them; if
    ''' either differs, it raises StateChanged with the error code, flag, count and next refresh
    ''' time. Handlers run on the caller's thread, and for every caller except CheckLargestLicense,
    ''' while the mutex and lock are held.
    ''' </summary>
    Private Sub TestForStateChange(Optional AllowEvent As Boolean = True)
        Dim blnChanged As Boolean = False

        If mblnIsLicensed <> mblnPriorIsLicensed Then
            blnChanged = True
            mblnPriorIsLicensed = mblnIsLicensed
        End If

        If mintLicensedTagCount <> mintPriorTagCount Then
            blnChanged = True
            mintPriorTagCount = mintLicensedTagCount
        End If

        If blnChanged Then
            LogEvent(Utility.EventLog.Contract.EventSeverity.Information,
                 "State Changed..." & vbNewLine &
                 "  ErrorCode: " & mintErrorCode.ToString() & vbNewLine &
                 "  IsLicensed: " & mblnIsLicensed.ToString() & vbNewLine &
                 "  LicensedTagCount: " & mintLicensedTagCount.ToString() & vbNewLine &
                 "  RefreshTime: " & mdatRefreshTime.ToString())

            RaiseEvent StateChanged(Me, New LicenseEventArgs(mintErrorCode, mblnIsLicensed, mintLicensedTagCount, mdatRefreshTime))
        End If
    End Sub

#End Region

    Private Sub LogEvent(Severity As Utility.EventLog.Contract.EventSeverity, Message As String)
        LogEvent(Severity, Message, False)
    End Sub
    ''' <summary>
    ''' Every message goes through moEventLogger, which the constructor creates with the product
    ''' name as its source.
    ''' </summary>
    Private Sub LogEvent(Severity As Utility.EventLog.Contract.EventSeverity, Message As String, Force As Boolean)
        ''' ---------------------------------- EventLogging -- BEGIN
        moEventLogger.Write(Severity, Message)
        ''' ---------------------------------- EventLogging -- END
    End Sub


    ''' <summary>
    ''' Orders file paths by the number formed from the digits in their file names;
    ''' CheckLargestLicense and SetLicensedTagCount also call its helpers directly.
    ''' </summary>
    Friend Class ValueSorter
        Implements IComparer(Of String)

        ''' <summary>
        ''' Compares numbers, not text: "SRV1000" (1000) sorts after "SRV500" (500), where a text
        ''' comparison would put it first.
        ''' </summary>
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
            Dim i As Integer = GetNumericValue(ExtractFileName(x))
            Dim j As Integer = GetNumericValue(ExtractFileName(y))

            If i = j Then
                Return 0
            ElseIf i < j Then
                Return -1
            Else
                Return 1
            End If
        End Function

        Friend Function ExtractFileName(ByVal Value As String) As String
            Dim strTmp As String = Value
            ' Assumes a four-character extension such as ".LIC"; a value shorter than 4
            ' characters throws. The folder ends at the last directory separator ("\" on
            ' Windows); a separator at index 0 is not stripped, because the test is p > 0.
            strTmp = strTmp.Substring(0, strTmp.Length - 4)
            Dim p As Integer = strTmp.LastIndexOf(IO.Path.DirectorySeparatorChar)
            If p > 0 Then
                strTmp = strTmp.Substring(p + 1)
            End If
            Return strTmp
        End Function

        ''' <summary>
        ''' Scans from the end and prepends each digit, so the digits keep their order even when
        ''' separated: "A1B2C" gives "12", and so 12. With no digits, Val returns 0; a digit run
        ''' beyond the Integer range makes CInt throw an OverflowException.
        ''' </summary>
        Friend Function GetNumericValue(ByVal Value As String) As Integer
            Dim strTmp As String = ""
            Dim strChar As String
            Const strNumeric As String = "0123456789"
            For i As Integer = Value.Length - 1 To 0 Step -1
                strChar = Value.Substring(i, 1)
                If strNumeric.IndexOf(strChar) <> -1 Then strTmp = strChar & strTmp
            Next
            Return CInt(Val(strTmp))
        End Function

    End Class

End Class
