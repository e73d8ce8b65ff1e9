''' <summary>
''' Twenty-one members named for sign-in, authentication, connection and database cases, numbered
''' from zero in declared order, Username being zero.
''' </summary>
Public Enum TranslateID
    Username
    Password
    SignIn
    SigningIn
    EnterUsername
    EnterPassword
    SigningInStatus
    AuthenticationNoResult
    AuthenticationFailed
    AuthenticationError
    AuthenticationResult
    AuthenticationSucceeded
    LoginUsernameResult
    LoginConnectionsResult
    AvailableConnections
    MoreInfoPrefix
    UnknownUser
    UserNumber
    NoConnectionData
    NoDatabase
    Language
End Enum
