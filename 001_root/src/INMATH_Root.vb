''' <summary>
''' Extends User_Connection with a Clients collection and adds no other behaviour.
''' </summary>
Public Class InMath_Root : Inherits User_Connection

    Public Property Clients As Clients
End Class
