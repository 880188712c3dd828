' Stand-in for Microsoft.WindowsMobile.Status: the phone's state is read from registry values that a
' person (or a test) sets, as listed in SystemState.Location; a watched value raises Changed by
' polling (one thread polls all of a process's watched values); an application launcher is the key
' HKLM\System\Notifications\<id> holding the program, its argument and the condition. Nothing here
' starts a launcher by itself.
Imports Microsoft.Win32

Namespace Microsoft.WindowsMobile.Status

    Public Enum StatusComparisonType
        AnyChange
        Equal
        NotEqual
        Greater
        GreaterOrEqual
        LessOrEqual
        Less
    End Enum

    Public Enum SystemProperty
        CradlePresent = 1
        HeadsetPresent
        CarKitPresent
        PhoneIncomingCall
        PhoneCallTalking
        PhoneCallOnHold
        PimAlarmNext
        PimTaskAlarmNext
        PhoneRoaming = 66
        PhoneHomeService = 78
    End Enum

    <Flags()> Public Enum BatteryState
        Normal = 0
        NotPresent = 1
        Charging = 2
        Low = 4
        Critical = 8
    End Enum

    Public Class ChangeEventArgs
        Inherits EventArgs
        Private mNewValue As Object
        Public Sub New(ByVal newValue As Object)
            mNewValue = newValue
        End Sub
        Public ReadOnly Property NewValue() As Object
            Get
                Return mNewValue
            End Get
        End Property
    End Class

    Public Delegate Sub ChangeEventHandler(ByVal sender As Object, ByVal args As ChangeEventArgs)

    ''' <summary>A watched registry value; RegistryState and SystemState differ only in how the value is named.</summary>
    Public MustInherit Class StateBase
        Implements IDisposable
        Friend Const NotificationsPath As String = "HKEY_LOCAL_MACHINE\System\Notifications\"
        Protected mPath, mName As String
        Private mComparisonType As StatusComparisonType = StatusComparisonType.AnyChange
        Private mComparisonValue As Object
        Private mHandlers As ChangeEventHandler
        Private mLast As String
        ' Mono forgets a registry key for every thread of a process when one thread closes it, so
        ' the watched values are all read, and their handlers run, on one thread.
        Private Shared ReadOnly Watched As New List(Of StateBase)
        Private Shared Watcher As Threading.Thread

        Public Property ComparisonType() As StatusComparisonType
            Get
                Return mComparisonType
            End Get
            Set(ByVal value As StatusComparisonType)
                mComparisonType = value
            End Set
        End Property

        Public Property ComparisonValue() As Object
            Get
                Return mComparisonValue
            End Get
            Set(ByVal value As Object)
                mComparisonValue = value
            End Set
        End Property

        Public ReadOnly Property CurrentValue() As Object
            Get
                Return PhoneRegistry.Read(mPath, mName)
            End Get
        End Property

        ''' <summary>Raised from the watching thread when the value changes and the condition holds.</summary>
        Public Custom Event Changed As ChangeEventHandler
            AddHandler(ByVal value As ChangeEventHandler)
                SyncLock Watched
                    mHandlers = CType([Delegate].Combine(mHandlers, value), ChangeEventHandler)
                    If Watched.Contains(Me) Then Return
                    Do
                        mLast = Convert.ToString(CurrentValue)
                    Loop Until Convert.ToString(CurrentValue) = mLast
                    Watched.Add(Me)
                    If Watcher Is Nothing Then
                        Watcher = New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
                        Watcher.Start()
                    End If
                End SyncLock
            End AddHandler
            RemoveHandler(ByVal value As ChangeEventHandler)
                ' Waits for a handler that runs at that moment: none runs once this returns.
                SyncLock Watched
                    mHandlers = CType([Delegate].Remove(mHandlers, value), ChangeEventHandler)
                End SyncLock
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal args As ChangeEventArgs)
                If mHandlers IsNot Nothing Then mHandlers.Invoke(sender, args)
            End RaiseEvent
        End Event

        Private Shared Sub Watch()
            Do
                ' Changes are found by polling every 250 ms here. A value that changes and changes
                ' back between two polls raises nothing, and an event can come up to a quarter
                ' second late. On the device, the notification broker reports each change as it is
                ' written.
                Threading.Thread.Sleep(250)
                Dim states As StateBase()
                SyncLock Watched
                    states = Watched.ToArray()
                End SyncLock
                For Each state As StateBase In states
                    SyncLock Watched
                        state.Poll()
                    End SyncLock
                Next
            Loop
        End Sub

        Private Sub Poll()
            Dim value As Object = CurrentValue
            Dim text As String = Convert.ToString(value)
            If text = mLast Then Return
            ' A reading is confirmed by a second one: a key that another thread closes at that
            ' moment reads as empty once.
            If Convert.ToString(CurrentValue) <> text Then Return
            mLast = text
            ' Handlers run on the background watching thread in this stub, so a handler that
            ' touches controls must marshal to the UI thread itself. On the device, Changed
            ' arrives through a notification window on the thread that owns it.
            If Matches(value) Then RaiseEvent Changed(Me, New ChangeEventArgs(value))
        End Sub

        Private Function Matches(ByVal value As Object) As Boolean
            If mComparisonType = StatusComparisonType.AnyChange Then Return True
            Dim order As Integer
            If IsNumeric(value) AndAlso IsNumeric(mComparisonValue) Then
                order = Val(value).CompareTo(Val(mComparisonValue))
            ElseIf IsDate(value) AndAlso IsDate(mComparisonValue) Then
                order = CDate(value).CompareTo(CDate(mComparisonValue))
            Else
                order = String.Compare(Convert.ToString(value), Convert.ToString(mComparisonValue), StringComparison.Ordinal)
            End If
            Select Case mComparisonType
                Case StatusComparisonType.Equal : Return order = 0
                Case StatusComparisonType.NotEqual : Return order <> 0
                Case StatusComparisonType.Greater : Return order > 0
                Case StatusComparisonType.GreaterOrEqual : Return order >= 0
                Case StatusComparisonType.Less : Return order < 0
                Case Else : Return order <= 0
            End Select
        End Function

        ''' <summary>Registers the launcher: the system would start the program when the condition holds.</summary>
        Public Sub EnableApplicationLauncher(ByVal appId As String, ByVal filename As String, ByVal parameters As String)
            ' Only the key is written here, and nothing in this stub later starts the program when
            ' the condition holds. On the device, the notification broker launches the program
            ' with these arguments even when it is not running.
            Dim key As String = NotificationsPath & appId
            PhoneRegistry.Write(key, "Application", filename)
            PhoneRegistry.Write(key, "Arguments", parameters)
            PhoneRegistry.Write(key, "Key", mPath)
            PhoneRegistry.Write(key, "Value", mName)
            PhoneRegistry.Write(key, "ComparisonType", CInt(mComparisonType))
            PhoneRegistry.Write(key, "ComparisonValue", Convert.ToString(mComparisonValue))
        End Sub

        Public Shared Sub DisableApplicationLauncher(ByVal appId As String)
            PhoneRegistry.DeleteKey(NotificationsPath & appId)
        End Sub

        Public Shared Function IsApplicationLauncherEnabled(ByVal appId As String) As Boolean
            Return PhoneRegistry.Read(NotificationsPath & appId, "Application") IsNot Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Watched
                Watched.Remove(Me)
            End SyncLock
        End Sub
    End Class

    Public Class RegistryState
        Inherits StateBase
        Public Sub New(ByVal key As String, ByVal valueName As String, Optional ByVal trackingOnly As Boolean = False)
            mPath = key
            mName = valueName
        End Sub
    End Class

    Public Class SystemState
        Inherits StateBase
        Private Const Hardware As String = "HKEY_LOCAL_MACHINE\System\State\Hardware"
        Private Const Phone As String = "HKEY_LOCAL_MACHINE\System\State\Phone"
        Private Const Radios As String = "HKEY_LOCAL_MACHINE\System\State\Radios"
        Private Const Pim As String = "HKEY_CURRENT_USER\System\State\Pim"
        Private Const NextAppointment As String = "HKEY_CURRENT_USER\System\State\Appointments\Next"
        Private Const CurrentAppointment As String = "HKEY_CURRENT_USER\System\State\Appointments\Current"

        Public Sub New(ByVal p As SystemProperty, Optional ByVal trackingOnly As Boolean = False)
            Dim place As String() = Location(p)
            mPath = place(0)
            mName = place(1)
        End Sub

        ''' <summary>The registry key and value behind each property.</summary>
        Private Shared Function Location(ByVal p As SystemProperty) As String()
            Select Case p
                Case SystemProperty.CradlePresent : Return New String() {Hardware, "Cradled"}
                Case SystemProperty.HeadsetPresent : Return New String() {Hardware, "Headset"}
                Case SystemProperty.CarKitPresent : Return New String() {Hardware, "CarKit"}
                Case SystemProperty.PhoneIncomingCall : Return New String() {Phone, "Incoming Call"}
                Case SystemProperty.PhoneCallTalking : Return New String() {Phone, "Call Talking"}
                Case SystemProperty.PhoneCallOnHold : Return New String() {Phone, "Call On Hold"}
                Case SystemProperty.PhoneRoaming : Return New String() {Phone, "Roaming"}
                Case SystemProperty.PhoneHomeService : Return New String() {Phone, "Home Service"}
                Case SystemProperty.PimAlarmNext : Return New String() {Pim, "Next Alarm"}
                Case Else : Return New String() {Pim, "Next Task Alarm"}
            End Select
        End Function

        Private Shared Function Flag(ByVal p As SystemProperty) As Boolean
            Dim place As String() = Location(p)
            Return PhoneRegistry.ReadInt(place(0), place(1)) <> 0
        End Function

        Public Shared ReadOnly Property CradlePresent() As Boolean
            Get
                Return Flag(SystemProperty.CradlePresent)
            End Get
        End Property
        Public Shared ReadOnly Property HeadsetPresent() As Boolean
            Get
                Return Flag(SystemProperty.HeadsetPresent)
            End Get
        End Property
        Public Shared ReadOnly Property CarKitPresent() As Boolean
            Get
                Return Flag(SystemProperty.CarKitPresent)
            End Get
        End Property
        Public Shared ReadOnly Property PhoneIncomingCall() As Boolean
            Get
                Return Flag(SystemProperty.PhoneIncomingCall)
            End Get
        End Property
        Public Shared ReadOnly Property PhoneCallTalking() As Boolean
            Get
                Return Flag(SystemProperty.PhoneCallTalking)
            End Get
        End Property
        Public Shared ReadOnly Property PhoneCallOnHold() As Boolean
            Get
                Return Flag(SystemProperty.PhoneCallOnHold)
            End Get
        End Property
        Public Shared ReadOnly Property PhoneRoaming() As Boolean
            Get
                Return Flag(SystemProperty.PhoneRoaming)
            End Get
        End Property
        Public Shared ReadOnly Property PhoneHomeService() As Boolean
            Get
                Return Flag(SystemProperty.PhoneHomeService)
            End Get
        End Property

        ' The radios' power states are the ones the radio stand-in keeps (1 on, 0 off); a radio is
        ' present unless "<radio>Present" is 0.
        Public Shared ReadOnly Property PhoneRadioOff() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "Phone") = 0
            End Get
        End Property
        Public Shared ReadOnly Property WiFiStatePowerOn() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "WiFi") <> 0
            End Get
        End Property
        Public Shared ReadOnly Property BluetoothStatePowerOn() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "Bluetooth") <> 0
            End Get
        End Property
        Public Shared ReadOnly Property PhoneRadioPresent() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "PhonePresent", 1) <> 0
            End Get
        End Property
        Public Shared ReadOnly Property WiFiStateHardwarePresent() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "WiFiPresent", 1) <> 0
            End Get
        End Property
        Public Shared ReadOnly Property BluetoothStateHardwarePresent() As Boolean
            Get
                Return PhoneRegistry.ReadInt(Radios, "BluetoothPresent", 1) <> 0
            End Get
        End Property

        Public Shared ReadOnly Property PowerBatteryState() As BatteryState
            Get
                Return CType(PhoneRegistry.ReadInt("HKEY_LOCAL_MACHINE\System\State\Battery", "State"), BatteryState)
            End Get
        End Property

        ' The caller's contact is the Oid of a contact in the PIM store.
        Public Shared ReadOnly Property PhoneIncomingCallerContact() As PocketOutlook.Contact
            Get
                Return PocketOutlook.Contact.Find(PhoneRegistry.ReadInt(Phone, "Incoming Caller Contact"))
            End Get
        End Property
        Public Shared ReadOnly Property PhoneLastIncomingCallerContact() As PocketOutlook.Contact
            Get
                Return PocketOutlook.Contact.Find(PhoneRegistry.ReadInt(Phone, "Last Incoming Caller Contact"))
            End Get
        End Property

        Public Shared ReadOnly Property CalendarNextAppointmentStart() As DateTime
            Get
                Return PhoneRegistry.ReadDate(NextAppointment, "Start Time")
            End Get
        End Property
        Public Shared ReadOnly Property CalendarNextAppointmentCategories() As String
            Get
                Return Convert.ToString(PhoneRegistry.Read(NextAppointment, "Categories", ""))
            End Get
        End Property
        Public Shared ReadOnly Property CalendarNextAppointmentBusyStatus() As PocketOutlook.BusyStatus
            Get
                Return CType(PhoneRegistry.ReadInt(NextAppointment, "Busy Status"), PocketOutlook.BusyStatus)
            End Get
        End Property
        Public Shared ReadOnly Property CalendarAppointmentEndTime() As DateTime
            Get
                Return PhoneRegistry.ReadDate(CurrentAppointment, "End Time")
            End Get
        End Property
        Public Shared ReadOnly Property CalendarAppointmentCategories() As String
            Get
                Return Convert.ToString(PhoneRegistry.Read(CurrentAppointment, "Categories", ""))
            End Get
        End Property
        Public Shared ReadOnly Property CalendarHomeScreenAppointmentBusyStatus() As PocketOutlook.BusyStatus
            Get
                Return CType(PhoneRegistry.ReadInt(CurrentAppointment, "Busy Status"), PocketOutlook.BusyStatus)
            End Get
        End Property
    End Class
End Namespace
