' Declares a friend-scoped class with an approval flag and three public creation methods that take
' developer, machine and database connection details as plain strings, each also receiving a Gu
' string.
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Windows

Friend Class FileCreator
    ''' <summary>
    ''' Starts as False; being Friend, any code in the same assembly can read or change it.
    ''' </summary>
    Friend Approved As Boolean = False
    ''' <summary>
    ''' Every argument is a String passed ByVal, including the password.
    ''' </summary>
    Public Sub CreateNewFile(ByVal FileName As String, ByVal DeveloperName As String, ByVal DeveloperPassword As String, ByVal DeveloperEmail As String, ByVal ConnectionListFilename As String,
                    ByVal PcName As String, ByVal Gu As String)
    End Sub

    Public Sub CreateNewConnectionFile(ByVal Filename As String, ByVal Title As String, ByVal Address As String, ByVal Username As String, ByVal Password As String, ByVal Database As String, ByVal Gu As String)
    End Sub

    ''' <summary>
    ''' Carries two credential pairs: MySQL login and accountant login.
    ''' </summary>
    Public Sub CreateNewConnectionFileAccountant(ByVal Filename As String, ByVal Title As String, ByVal Address As String, ByVal MySQLUsername As String, ByVal MySQLPassword As String, ByVal AccountantUserName As String, ByVal AccountantPassword As String, ByVal Database As String, ByVal Gu As String)

    End Sub


End Class
