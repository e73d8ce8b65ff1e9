''' <summary>
''' Carries login context: a Company value and internal and external flags, both false by default.
''' </summary>
Public Class Login_Info
    Property XX As Company
    Property IsInternal As Boolean = False
    Property IsExternal As Boolean = False
End Class
