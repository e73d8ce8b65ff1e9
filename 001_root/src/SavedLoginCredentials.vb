''' <summary>
''' Plain holder of three strings; nothing here checks or encodes them.
''' </summary>
Public Class SavedLoginCredentials
    ''' <summary>
    ''' корисничко име
    ''' </summary>
    Public Property Username As String
    ''' <summary>
    ''' лозинка
    ''' </summary>
    Public Property Password As String
    ''' <summary>
    ''' Јазик
    ''' </summary>
    Public Property Language As String


End Class
