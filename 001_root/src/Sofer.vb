''' <summary>
''' A driver: a row of the transporter's users table with type 'driver'.
''' </summary>
Public Class Sofer
    Inherits User
End Class
