' Stand-in for Microsoft.WindowsMobile.PocketOutlook over a plain PIM store in the registry that a
' person can fill: HKCU\PIM\Appointments\<Oid> (Start, AllDayEvent 0/1, Categories) and
' HKCU\PIM\Contacts\<Oid> (Name, Categories). Categories are comma-separated.
Namespace Microsoft.WindowsMobile.PocketOutlook

    Public Enum BusyStatus
        Free
        Tentative
        Busy
        OutOfOffice
    End Enum

    Public Enum AppointmentProperty
        Categories
    End Enum

    Public Enum ContactProperty
        Categories
    End Enum

    ''' <summary>An appointment or contact: a key of the PIM store, or a new item outside it.</summary>
    Public MustInherit Class PimItem
        Friend Const Store As String = "HKEY_CURRENT_USER\PIM\"
        Protected mFolder As String
        Protected mOid As Integer = -1

        Public ReadOnly Property Oid() As Integer
            Get
                Return mOid
            End Get
        End Property

        Protected Function Field(ByVal name As String) As Object
            If mOid < 0 Then Return Nothing
            Return PhoneRegistry.Read(Store & mFolder & "\" & mOid, name)
        End Function

        Public ReadOnly Property Categories() As String
            Get
                Return Convert.ToString(Field("Categories"))
            End Get
        End Property

        ''' <summary>For an item outside the store, the categories gives every category the store's items use.</summary>
        Protected Function CategoryList() As String
            If mOid >= 0 Then Return Categories
            Dim all As New List(Of String)
            For Each oid As String In PhoneRegistry.SubKeys(Store & mFolder)
                For Each c As String In Split(Convert.ToString(PhoneRegistry.Read(Store & mFolder & "\" & oid, "Categories", "")), ",")
                    If Trim(c) > "" AndAlso Not all.Contains(Trim(c)) Then all.Add(Trim(c))
                Next
            Next
            Return String.Join(",", all.ToArray())
        End Function
    End Class

    Public Class Appointment
        Inherits PimItem
        Public Sub New()
            mFolder = "Appointments"
        End Sub
        Friend Sub New(ByVal oid As Integer)
            Me.New()
            mOid = oid
        End Sub
        Public ReadOnly Property Start() As DateTime
            Get
                Return CDate(Field("Start"))
            End Get
        End Property
        Public ReadOnly Property AllDayEvent() As Boolean
            Get
                Return Val(Field("AllDayEvent")) <> 0
            End Get
        End Property
        Public ReadOnly Property Properties(ByVal p As AppointmentProperty) As Object
            Get
                Return CategoryList()
            End Get
        End Property
    End Class

    Public Class Contact
        Inherits PimItem
        Public Sub New()
            mFolder = "Contacts"
        End Sub
        ''' <summary>The stored contact with this Oid, or Nothing.</summary>
        Friend Shared Function Find(ByVal oid As Integer) As Contact
            If PhoneRegistry.SubKeys(Store & "Contacts").Contains(CStr(oid)) = False Then Return Nothing
            Dim c As New Contact
            c.mOid = oid
            Return c
        End Function
        Public ReadOnly Property Properties(ByVal p As ContactProperty) As Object
            Get
                Return CategoryList()
            End Get
        End Property
    End Class

    Public Class AppointmentCollection
        Implements IEnumerable, IDisposable
        Private mItems As New List(Of Appointment)

        Friend Sub New(ByVal oids As IEnumerable(Of String))
            For Each oid As String In oids
                mItems.Add(New Appointment(CInt(oid)))
            Next
        End Sub

        ''' <summary>Only the filter form "[Oid]=n" is understood.</summary>
        Public Function Restrict(ByVal filter As String) As AppointmentCollection
            ' Everything before the first "=" is ignored, so any filter is read as a match on Oid.
            ' The PocketOutlook Restrict evaluates the named property and supports comparisons
            ' other than equality.
            Dim wanted As String = Trim(Mid(filter, InStr(filter, "=") + 1))
            Dim found As New List(Of String)
            For Each a As Appointment In mItems
                If CStr(a.Oid) = wanted Then found.Add(wanted)
            Next
            Return New AppointmentCollection(found)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AppointmentFolder
        Public ReadOnly Property Items() As AppointmentCollection
            Get
                Return New AppointmentCollection(PhoneRegistry.SubKeys(PimItem.Store & "Appointments"))
            End Get
        End Property
    End Class

    Public Class OutlookSession
        Implements IDisposable
        Public ReadOnly Property Appointments() As AppointmentFolder
            Get
                Return New AppointmentFolder()
            End Get
        End Property
        ''' <summary>
        ''' Dispose does nothing in this stub; the PocketOutlook OutlookSession releases its
        ''' connection to the PIM store there.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
