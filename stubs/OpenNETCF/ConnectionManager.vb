' Stand-in for OpenNETCF.Net's connection manager (ConnectionManager, DestinationInfo,
' DestinationInfoCollection, ConnectionMode). The destination networks are the keys
' HKLM\Comm\ConnMgr\Destinations\<any name> with the values Description and Guid, which a person
' adds. Connect records the request: the destination's value Connected becomes 1.
Namespace OpenNETCF.Net

    Public Enum ConnectionMode
        Synchronous
        Asynchronous
    End Enum

    Public Class DestinationInfo
        Public Property Description As String
        Public Property Guid As Guid
        Friend Property Key As String
    End Class

    Public Class DestinationInfoCollection
        Inherits System.Collections.ObjectModel.Collection(Of DestinationInfo)
    End Class

    Public Class ConnectionManager
        Friend Const Destinations As String = "HKEY_LOCAL_MACHINE\Comm\ConnMgr\Destinations"

        ''' <summary>Milliseconds a synchronous Connect may take.</summary>
        Public Property Timeout As Integer = 60000

        Public Function EnumDestinations() As DestinationInfoCollection
            Dim all As New DestinationInfoCollection
            For Each name As String In Microsoft.WindowsMobile.PhoneRegistry.SubKeys(Destinations)
                Dim key As String = Destinations & "\" & name
                Dim id As Guid
                Guid.TryParse(CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Guid", "")), id)
                all.Add(New DestinationInfo With {.Description = CStr(Microsoft.WindowsMobile.PhoneRegistry.Read(key, "Description", "")), .Guid = id, .Key = key})
            Next
            Return all
        End Function

        ''' <summary>Connects to the destination with this Guid; an unknown one throws.</summary>
        Public Sub Connect(ByVal destination As Guid, ByVal exclusive As Boolean, ByVal mode As ConnectionMode)
            For Each d As DestinationInfo In EnumDestinations()
                If d.Guid = destination Then
                    Microsoft.WindowsMobile.PhoneRegistry.Write(d.Key, "Connected", 1)
                    Return
                End If
            Next
            Throw New InvalidOperationException("No destination " & destination.ToString())
        End Sub
    End Class
End Namespace
