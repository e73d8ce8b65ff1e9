''' <summary>
''' Holds one payment row against a managed object and a resident. Managed_Object looks up the
''' object by Object_ID in the connection's shared Managed_Objects list and caches it, and
''' Object_Name reads through it. Parent_Connection must be set before these properties are read, as
''' Managed_Object_Payments.Read does.
''' </summary>
Public Class Managed_Object_Payment
    Public Parent_Connection As User_Connection
    Public Property ID As Integer
    Public Property UID As Integer
    Public Property [Date] As Date
    Public Property Object_ID As Integer
    Public Property Invoice_Number As Integer
    Public Property Resident_ID As Integer
    Public Property Bank_Statement_ID As Integer?
    Public Property Bank_Statement_Date As Date
    Public Property Amount As Decimal
    Public Property Systime As Date
    Public Sub New()
    End Sub
    Dim _Managed_Object As Managed_Object
    Public ReadOnly Property Managed_Object As Managed_Object
        Get
            ' A failed lookup leaves the cache Nothing, so the search repeats on the next access.
            If _Managed_Object Is Nothing Then
                If Parent_Connection.ManagedObjects Is Nothing Then
                    Parent_Connection.ManagedObjects = New Managed_Objects(Parent_Connection)
                End If
                ' Find searches List as already loaded and does not call Read, so a freshly
                ' created Managed_Objects yields Nothing here.
                _Managed_Object = Parent_Connection.ManagedObjects.List.Find(Function(x) x.ID = Object_ID)
            End If
            Return _Managed_Object
        End Get
    End Property

    Public ReadOnly Property Object_Name As String
        Get
            ' If no object has Object_ID, Managed_Object is Nothing and this raises
            ' NullReferenceException.
            Return Managed_Object.Name
        End Get
    End Property

    Dim _Resident As Resident
    Public ReadOnly Property Resident As Resident
        Get
            If _Resident Is Nothing Then
                ' Creates a connection-wide Residents with no parent object when the connection
                ' has none yet.
                If Parent_Connection.Residents Is Nothing Then Parent_Connection.Residents = New Residents(Parent_Connection, Nothing)
            End If
            Return _Resident
        End Get
    End Property

    Public ReadOnly Property Resident_Name As String
        Get
            Return Resident.Name & " " & Resident.Surname
        End Get
    End Property
End Class
