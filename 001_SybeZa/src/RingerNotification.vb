Imports System.Runtime.InteropServices

''' <summary>
''' All members are shared and the constructor is private, so one saved ringer state serves every
''' caller in the process.
''' </summary>
Public NotInheritable Class RingerNotification

#Region "P/Invokes"
    'This function sets the current notification state and BSTR path for the sound file to be played on notification.
    'This function is synchronous and returns only after the sound event has been played by the Sounds and Notification Manager.
    'The current notification state can be obtained by SndGetSound. 
    'Also calling this function sets the values in the registry for notifications other than Bluetooth.
    'For Bluetooth notifications, the sound should be stored in the path \Storage\Sounds\btsoundsplayer.
    'This location should be changed to the one specified in the registry 
    'and the value of this location should be changed in the registry. 
    'Changing the value in the registry is done using standard registry APIs 
    'and not through the Sound and Notifications Manager.
    <DllImport("aygshell.dll", SetLastError:=True)> _
    Private Shared Function SndSetSound(ByVal seSoundEvent As SoundEvent, ByRef pSoundFileInfo As SNDFILEINFO, ByVal fSuppressUI As Boolean) As Integer
    End Function

    'This function gets the current notification state and BSTR path for the sound file to be played on notification.
    'This function only returns the information if it 
    ' .MUST be called in the same process that registered as the Sound and Notification Manager handler (using SndRegister)
    ' .MUST be called in the related notification handler called by the Sound and Notification Manager
    '  in response to a call to SndSetSound. 
    ' outside of these conditions SndGetSound will fail with E_ACCESSDENIED.
    <DllImport("aygshell.dll", SetLastError:=True)> _
    Private Shared Function SndGetSound(ByVal seSoundEvent As SoundEvent, ByRef pSoundFileInfo As SNDFILEINFO) As Integer
    End Function
#End Region

#Region "Enums, Types and variables"
    ''' <summary>
    ''' Field order and the 260-character buffer sizes must match the native structure, or the
    ''' native call reads the type from the wrong offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SNDFILEINFO
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)> _
        Public szPathNameNative As String
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)> _
        Public szDisplayNameNative As String
        Public SstType As SoundType
    End Structure

    ''' <summary>
    ''' Members are numbered from zero in this order and passed as such to native code, so
    ''' reordering changes which event is set.
    ''' </summary>
    Private Enum SoundEvent
        All
        RingLine1
        RingLine2
        KnownCallerLine1
        RoamingLine1
        RingVoip
    End Enum

    ''' <summary>
    ''' These values also cross into native code; On is zero, which is also the type of an empty
    ''' structure.
    ''' </summary>
    Public Enum SoundType
        [On]
        File
        Vibrate
        None
        ' The same states under the names that the programs use.
        Ring = [On]
        Normal = [On]
        Unknown = File
        Vibration = Vibrate
        Silent = None
        Mute = None
    End Enum

    ''' <summary>
    ''' Written only by SaveSound; before its first call it is an empty structure.
    ''' </summary>
    Private Shared mOldSoundFileInfo As SNDFILEINFO
#End Region


#Region "Public methods"

    ''' <summary>Set device ringer to vibrate.</summary>
    ''' <returns>True if it successfully sets the device in vibration mode, False if not.</returns>
    Public Shared Function SetRingerVibrate() As Boolean
        Dim lResult As Integer
        Dim lFileInfo As New SNDFILEINFO()

        lFileInfo.SstType = SoundType.Vibrate
        ' Only the type is filled in and both name strings stay Nothing; a zero return alone
        ' counts as success.
        lResult = SndSetSound(SoundEvent.All, lFileInfo, True)
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>Set device ringer to off.</summary>
    ''' <returns>True if it successfully sets the device in off mode, False if not.</returns>
    Public Shared Function SetRingerOff() As Boolean
        Dim lResult As Integer
        Dim lFileInfo As New SNDFILEINFO()

        lFileInfo.SstType = SoundType.None
        lResult = SndSetSound(SoundEvent.All, lFileInfo, True)
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>Set device ringer to on.</summary>
    ''' <returns>True if it successfully sets the device in on mode, False if not.</returns>
    Public Shared Function SetRingerOn() As Boolean
        Dim lResult As Integer
        Dim lFileInfo As New SNDFILEINFO()

        lFileInfo.SstType = SoundType.On
        lResult = SndSetSound(SoundEvent.All, lFileInfo, True)
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>Save device ringer state.</summary>
    ''' <returns> True if it successfully saves the device ringer state, False if not.</returns>
    ''' <remarks>Saved state is restored by call to RestoreSound.</remarks>
    Public Shared Function SaveSound() As Boolean
        ' A new save overwrites the earlier one, so only the most recent state can be restored.
        Dim lResult As Integer
        'Get the current sound setting before changing it
        lResult = SndGetSound(SoundEvent.All, mOldSoundFileInfo)
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>Restore device ringer state.</summary>
    ''' <returns>True if it successfully restores the device ringer state, False if not.</returns>
    ''' <remarks> You must save the state via call to SaveSound to be able to restore it.</remarks>
    Public Shared Function RestoreSound() As Boolean
        Dim lResult As Integer
        ' Without a prior save this sends the empty structure, whose type is On.
        lResult = SndSetSound(SoundEvent.All, mOldSoundFileInfo, True)
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>Get current device sound state.</summary>
    ''' <param name="SoundType">ByRef</param>
    ''' <returns>True if successful, False if not.</returns>
    Public Shared Function GetCurrentSoundType(ByRef SoundType As SoundType) As Boolean
        Dim lResult As Integer
        Dim lFileInfo As New SNDFILEINFO()
        lResult = SndGetSound(SoundEvent.All, lFileInfo)
        ' The type is copied out even when the call fails, so read it only after a True return.
        SoundType = lFileInfo.SstType
        If lResult = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Private methods"
    'Disables new instanciation of this class
    Private Sub New()
    End Sub

#End Region
End Class
