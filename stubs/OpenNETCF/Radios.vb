' Stand-in for OpenNETCF.WindowsMobile's radios (Radios, IRadio, RadioType, RadioState). A radio's
' power state is the value Phone, WiFi or Bluetooth (1 on, 0 off) of the key
' HKLM\System\State\Radios, the same values SystemState reads; a radio is present unless
' "<radio>Present" there is 0. Switching a radio only records the new state.
Namespace OpenNETCF.WindowsMobile

    Public Enum RadioType
        Phone
        WiFi
        Bluetooth
    End Enum

    Public Enum RadioState
        Off = 0
        [On] = 1
    End Enum

    Public Interface IRadio
        ReadOnly Property RadioType() As RadioType
        Property RadioState() As RadioState
        ReadOnly Property DeviceName() As String
    End Interface

    Friend Class Radio
        Implements IRadio
        Friend Const StateKey As String = "HKEY_LOCAL_MACHINE\System\State\Radios"
        Private ReadOnly mType As RadioType

        Friend Sub New(ByVal type As RadioType)
            mType = type
        End Sub

        Public ReadOnly Property RadioType() As RadioType Implements IRadio.RadioType
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property DeviceName() As String Implements IRadio.DeviceName
            Get
                Return mType.ToString()
            End Get
        End Property

        Public Property RadioState() As RadioState Implements IRadio.RadioState
            Get
                Return If(Val(Microsoft.WindowsMobile.PhoneRegistry.Read(StateKey, mType.ToString(), 0)) <> 0, RadioState.On, RadioState.Off)
            End Get
            Set(ByVal value As RadioState)
                Microsoft.WindowsMobile.PhoneRegistry.Write(StateKey, mType.ToString(), If(value = RadioState.Off, 0, 1))
            End Set
        End Property
    End Class

    ''' <summary>The phone's radios as found at the last Refresh.</summary>
    Public Class Radios
        Implements IEnumerable(Of IRadio)
        Private mRadios As New List(Of IRadio)

        Private Sub New()
            Refresh()
        End Sub

        Public Shared Function GetRadios() As Radios
            Return New Radios()
        End Function

        Public Sub Refresh()
            mRadios.Clear()
            For Each t As RadioType In [Enum].GetValues(GetType(RadioType))
                If Val(Microsoft.WindowsMobile.PhoneRegistry.Read(Radio.StateKey, t.ToString() & "Present", 1)) <> 0 Then mRadios.Add(New Radio(t))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of IRadio) Implements IEnumerable(Of IRadio).GetEnumerator
            Return mRadios.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mRadios.GetEnumerator()
        End Function
    End Class
End Namespace
