' Stand-in for OpenNETCF.WindowsCE.Notification (Notify, UserNotification, UserNotificationTrigger,
' UserNotificationInfoHeader and their enums) over a plain notification database in the registry:
' each scheduled notification is the key HKLM\System\UserNotifications\<handle> with the values
'   Type         Time, Event, Period or ClassicTime
'   Event        the system event of an Event notification (e.g. TimeZoneChange)
'   Application  the program to start; Arguments its command line
'   StartTime, EndTime   "yyyy-MM-dd HH:mm:ss"
'   Action, Title, Text, Sound   the notification shown to the user, when there is one
' The key's value LastHandle numbers the entries. As on the phone, a program set with RunAppAtTime
' is started with the argument "AppRunAtTime", and one set with RunAppAtEvent with "AppRunAfter..."
' for the event. Nothing here starts a program: the database records what is scheduled.
Imports System.Globalization

Namespace OpenNETCF.WindowsCE.Notification

    Public Enum NotificationType
        [Event] = 1
        Time
        Period
        ClassicTime
    End Enum

    Public Enum NotificationEvent
        None
        TimeChange
        SyncEnd
        OnACPower
        OffACPower
        NetConnect
        NetDisconnect
        DeviceChange
        IRDiscovered
        RS232Detected
        RestoreEnd
        Wakeup
        TimeZoneChange
        MachineNameChange
    End Enum

    <Flags()> Public Enum NotificationAction
        Led = 1
        Vibrate = 2
        Dialog = 4
        Sound = 8
        Repeat = 16
        [Private] = 32
    End Enum

    ''' <summary>What starts a notification: a time or a system event, and the program to run.</summary>
    Public Class UserNotificationTrigger
        Public Property Type As NotificationType = NotificationType.Time
        Public Property [Event] As NotificationEvent = NotificationEvent.None
        Public Property Application As String
        Public Property Arguments As String
        Public Property StartTime As DateTime
        Public Property EndTime As DateTime
    End Class

    ''' <summary>What the user is shown when a notification comes due.</summary>
    Public Class UserNotification
        Public Property Action As NotificationAction
        Public Property Title As String
        Public Property Text As String
        Public Property Sound As String
        Public Property MaxSound As Integer
    End Class

    ''' <summary>A stored notification as read back from the database.</summary>
    Public Class UserNotificationInfoHeader
        Public hNotification As Integer
        Public dwStatus As Integer
        Public pcent As UserNotificationTrigger
        Public pceun As UserNotification
    End Class

    Public Class Notify
        Private Const Database As String = "HKEY_LOCAL_MACHINE\System\UserNotifications"
        Private Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>Adds a notification; returns its handle.</summary>
        Public Shared Function SetUserNotification(ByVal trigger As UserNotificationTrigger, ByVal notification As UserNotification) As Integer
            Dim handle As Integer = CInt(Val(Microsoft.WindowsMobile.PhoneRegistry.Read(Database, "LastHandle", 0))) + 1
            Microsoft.WindowsMobile.PhoneRegistry.Write(Database, "LastHandle", handle)
            Return SetUserNotification(handle, trigger, notification)
        End Function

        ''' <summary>Stores the notification under the handle, replacing what it held.</summary>
        Public Shared Function SetUserNotification(ByVal handle As Integer, ByVal trigger As UserNotificationTrigger, ByVal notification As UserNotification) As Integer
            Dim key As String = Database & "\" & handle
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Type", trigger.Type.ToString())
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Event", trigger.Event.ToString())
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Application", If(trigger.Application, ""))
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Arguments", If(trigger.Arguments, ""))
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "StartTime", trigger.StartTime.ToString(TimeFormat, CultureInfo.InvariantCulture))
            Microsoft.WindowsMobile.PhoneRegistry.Write(key, "EndTime", trigger.EndTime.ToString(TimeFormat, CultureInfo.InvariantCulture))
            If notification IsNot Nothing Then
                Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Action", notification.Action.ToString())
                Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Title", If(notification.Title, ""))
                Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Text", If(notification.Text, ""))
                Microsoft.WindowsMobile.PhoneRegistry.Write(key, "Sound", If(notification.Sound, ""))
            End If
            Return handle
        End Function

        ''' <summary>Adds a timed notification shown to the user, on behalf of the named application.</summary>
        Public Shared Function SetUserNotification(ByVal application As String, ByVal time As DateTime, ByVal notification As UserNotification) As Integer
            Dim trigger As New UserNotificationTrigger With {.Type = NotificationType.Time, .Application = application, .StartTime = time, .EndTime = time}
            Return SetUserNotification(trigger, notification)
        End Function

        ''' <summary>Runs the program at the time; replaces its earlier run-at-time request. Nothing
        ''' (DateTime.MinValue) only removes it; entries set with SetUserNotification stay.</summary>
        Public Shared Sub RunAppAtTime(ByVal application As String, ByVal time As DateTime)
            Clear(application, NotificationType.Time)
            If time = DateTime.MinValue Then Return
            SetUserNotification(New UserNotificationTrigger With {.Type = NotificationType.Time, .Application = application, .Arguments = "AppRunAtTime", .StartTime = time, .EndTime = time}, Nothing)
        End Sub

        ''' <summary>Runs the program on the system event; replaces its earlier event entries.
        ''' NotificationEvent.None only clears them.</summary>
        Public Shared Sub RunAppAtEvent(ByVal application As String, ByVal whichEvent As NotificationEvent)
            Clear(application, NotificationType.Event)
            If whichEvent = NotificationEvent.None Then Return
            Dim args As String = "AppRunAt" & whichEvent.ToString()
            If whichEvent = NotificationEvent.TimeChange Then args = "AppRunAfterTimeChange"
            If whichEvent = NotificationEvent.TimeZoneChange Then args = "AppRunAfterTzChange"
            SetUserNotification(New UserNotificationTrigger With {.Type = NotificationType.Event, .[Event] = whichEvent, .Application = application, .Arguments = args}, Nothing)
        End Sub

        Public Shared Function GetUserNotificationHandles() As Integer()
            Dim found As New List(Of Integer)
            For Each name As String In Microsoft.WindowsMobile.PhoneRegistry.SubKeys(Database)
                If IsNumeric(name) Then found.Add(CInt(name))
            Next
            found.Sort()
            Return found.ToArray()
        End Function

        ''' <summary>The stored notification, or Nothing when the handle is unknown.</summary>
        Public Shared Function GetUserNotification(ByVal handle As Integer) As UserNotificationInfoHeader
            Dim key As String = Database & "\" & handle
            If Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Type") Is Nothing Then Return Nothing
            Dim header As New UserNotificationInfoHeader With {.hNotification = handle}
            header.pcent = New UserNotificationTrigger With {
                .Type = CType([Enum].Parse(GetType(NotificationType), CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Type"))), NotificationType),
                .[Event] = CType([Enum].Parse(GetType(NotificationEvent), CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Event", "None"))), NotificationEvent),
                .Application = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Application", "")),
                .Arguments = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Arguments", "")),
                .StartTime = ReadTime(key, "StartTime"),
                .EndTime = ReadTime(key, "EndTime")}
            If Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Action") IsNot Nothing Then
                header.pceun = New UserNotification With {
                    .Action = CType([Enum].Parse(GetType(NotificationAction), CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Action"))), NotificationAction),
                    .Title = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Title", "")),
                    .Text = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Text", "")),
                    .Sound = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Sound", ""))}
            End If
            Return header
        End Function

        Private Shared Function ReadTime(ByVal key As String, ByVal name As String) As DateTime
            Dim value As DateTime
            DateTime.TryParseExact(CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, name, "")), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, value)
            Return value
        End Function

        ''' <summary>Removes the program's run-at-event or run-at-time requests (names compared without
        ''' quotes and case).</summary>
        Private Shared Sub Clear(ByVal application As String, ByVal kind As NotificationType)
            Dim wanted As String = If(application, "").Trim(""""c)
            For Each handle As Integer In GetUserNotificationHandles()
                Dim n As UserNotificationInfoHeader = GetUserNotification(handle)
                If n Is Nothing Then Continue For
                Dim isKind As Boolean = If(kind = NotificationType.Event, n.pcent.Type = NotificationType.Event, n.pcent.Arguments = "AppRunAtTime")
                If isKind AndAlso String.Equals(n.pcent.Application.Trim(""""c), wanted, StringComparison.OrdinalIgnoreCase) Then
                    Microsoft.WindowsMobile.PhoneRegistry.DeleteKey(Database & "\" & handle)
                End If
            Next
        End Sub
    End Class
End Namespace
