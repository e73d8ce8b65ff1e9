' Holds the lines of a warrant in Warrant_Item and loads warrant sub-group records through
' Warrant_Sub_Groups. Each Warrant_Item keeps a Company in XX. Its display properties use that
' Company to load clients, bank accounts, fixed assets or staff so they can resolve a sub-account
' name. ChangeValue uses the same Company to write one field back to the items table for the
' item's year. Several read-only properties swallow errors and return "⚡︎" as a visible fallback
' instead of throwing. Warrant_Sub_Groups fills its List by deserializing the JSON text its
' Accountant's parent connection returns for warrant_sub_groups.
Imports Newtonsoft.Json

Public Class Warrant_Item
    ''' <summary>
    ''' Company context shared by Sub_Account_Name and ChangeValue. It stays Nothing when the
    ''' parameterless constructor is used, so lookups then fall back to "⚡︎" and ChangeValue fails.
    ''' </summary>
    Public XX As Company
    Dim pref As String = ""
    Private _ID As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Private _UID As Integer
    Public Property UID() As Integer
        Get
            Return _UID
        End Get
        Set(ByVal value As Integer)
            _UID = value
        End Set
    End Property
    Private _Number As Integer
    Public Property Number() As Integer
        Get
            Return _Number
        End Get
        Set(ByVal value As Integer)
            _Number = value
        End Set
    End Property
    Private _Konto As Accountent_Plan_Item
    Public Property Konto() As Accountent_Plan_Item
        Get
            Return _Konto
        End Get
        Set(ByVal value As Accountent_Plan_Item)
            _Konto = value
        End Set
    End Property
    Private _Group As String
    Public Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property
    Private _Sub_Group As String
    Public Property Sub_Group() As String
        Get
            Return _Sub_Group
        End Get
        Set(ByVal value As String)
            _Sub_Group = value
        End Set
    End Property
    Private _Sub_Account_Type As SubAccountType
    Public Property Sub_Account_Type() As SubAccountType
        Get
            Return _Sub_Account_Type
        End Get
        Set(ByVal value As SubAccountType)
            _Sub_Account_Type = value
        End Set
    End Property
    ''' <summary>
    ''' Untyped and starting as DBNull, so it can hold an Integer, DBNull or whatever a caller
    ''' assigns; the getter normalises it.
    ''' </summary>
    Private _Sub_Account_ID = DBNull.Value
    Public Property Sub_Account_ID() As Object
        Get
            ' The value is converted to Integer: 7 stays 7, while 0 and DBNull both come back as
            ' DBNull because converting DBNull throws and the catch returns DBNull.
            Try
                Dim result As Integer = _Sub_Account_ID
                If result <> 0 Then
                    Return result
                Else
                    Return DBNull.Value
                End If
            Catch ex As Exception
                Return DBNull.Value
            End Try
        End Get
        Set(value As Object)
            _Sub_Account_ID = value
        End Set
    End Property
    ''' <summary>
    ''' Picks the lookup source from Sub_Account_Type. A missing record makes Find return Nothing,
    ''' the member access throws, the inner catch swallows it, and control falls through to "⚡︎".
    ''' </summary>
    Public ReadOnly Property Sub_Account_Name As String
        Get
            Try
                Select Case Sub_Account_Type
                    Case SubAccountType.None
                        Return ""
                    Case SubAccountType.Clients
                        ' When XX is Nothing this case skips every branch and the result is "⚡︎".
                        ' The client list is created and read with True only on first use, but
                        ' Read(False) runs on every access.
                        If XX IsNot Nothing Then
                            If XX.Clients Is Nothing Then
                                XX.Clients = New Clients(XX)
                                XX.Clients.Read(True)
                            End If
                            If XX.Clients Is Nothing Then XX.Clients = New Clients(XX)
                            XX.Clients.Read(False)
                            Try
                                Return XX.Clients.List.Find(Function(x) x.ID = Sub_Account_ID.ToString).Display_Name
                            Catch ex As Exception

                            End Try
                        End If
                    ' XX is not checked here, so a Nothing company reaches the outer catch. The
                    ' list is reloaded on each read, and the result joins account and bank with a
                    ' space.
                    Case SubAccountType.BankAccounts
                        Dim A As Bank_Account
                        With XX
                            With .Bank_Accounts
                                .Reload(False)
                                A = .List.Find(Function(x) x.ID = Sub_Account_ID.ToString)
                            End With
                        End With
                        Try
                            Return A.Account & " " & A.Bank
                        Catch ex As Exception

                        End Try

                    ' The sub-account ID itself is shown as the percentage, so ID 18 gives the
                    ' label followed by "18%". An ID of 0 reads back as DBNull, whose text is
                    ' empty.
                    Case SubAccountType.Taxes
                        Try
                            Return "Даночна стапка: " & Sub_Account_ID.ToString & "%"
                        Catch ex As Exception

                        End Try
                    ' Uses whatever Fixed_Assets already holds, with no reload.
                    Case SubAccountType.BasicAssets
                        Try
                            Return XX.Fixed_Assets.List.Find(Function(x) x.ID = Sub_Account_ID.ToString).Name
                        Catch ex As Exception

                        End Try
                    ' Staff is created on demand, and all users are read only while the list is
                    ' empty, so later reads reuse the cached list.
                    Case SubAccountType.HumanResources
                        If XX.Staff Is Nothing Then XX.Staff = New Staff(XX, Nothing)
                        If XX.Staff.AllUsers.Count = 0 Then
                            XX.Staff.ReadAllUsers()
                        End If
                        Try
                            Return XX.Staff.AllUsers.Find(Function(x) x.ID = Sub_Account_ID.ToString).Display_Name
                        Catch ex As Exception

                        End Try
                End Select
            Catch ex As Exception

            End Try

            Return "⚡︎"
        End Get
    End Property
    Private _Year As Int16
    Public Property Year() As Int16
        Get
            Return _Year
        End Get
        Set(ByVal value As Int16)
            _Year = value
        End Set
    End Property
    Private _Account_X As String
    Public Property Account_X() As String
        Get
            Return _Account_X
        End Get
        Set(ByVal value As String)
            _Account_X = value
        End Set
    End Property
    ''' <summary>
    ''' The name comes from the Konto object, not from the Account_X text, and a missing Konto is
    ''' reported as "deleted account".
    ''' </summary>
    Public ReadOnly Property Account_X_Name As String
        Get
            Try
                Return If(Konto Is Nothing, "deleted account", Konto.Name)
            Catch ex As Exception

            End Try
            Return "⚡︎"
        End Get
    End Property
    Private _Document_Number As String
    Public Property Document_Number() As String
        Get
            Return _Document_Number
        End Get
        Set(ByVal value As String)
            _Document_Number = value
        End Set
    End Property
    Private _Document_Description As String
    Public Property Document_Description() As String
        Get
            Return _Document_Description
        End Get
        Set(ByVal value As String)
            _Document_Description = value
        End Set
    End Property
    Private _Document_Date As Date
    Public Property Document_Date() As Date
        Get
            Return _Document_Date
        End Get
        Set(ByVal value As Date)
            _Document_Date = value
        End Set
    End Property
    ''' <summary>
    ''' Untyped, so the amount can be an Integer, DBNull or any other value; State converts it when
    ''' reading.
    ''' </summary>
    Private _Incoming
    Public Property Incoming() As Object
        Get
            Return _Incoming
        End Get
        Set(ByVal value As Object)
            _Incoming = value
        End Set
    End Property
    Private _Outgoing
    Public Property Outgoing() As Object
        Get
            Return _Outgoing
        End Get
        Set(ByVal value As Object)
            _Outgoing = value
        End Set
    End Property
    ''' <summary>
    ''' Balance equals Incoming minus Outgoing after converting both to Integer. A side that cannot
    ''' convert, such as DBNull, counts as 0, and fractional amounts are rounded to whole numbers.
    ''' </summary>
    Public ReadOnly Property State() As Object
        Get
            Try
                Dim Ukupno_ulaz As Integer
                Dim Ukupno_izlaz As Integer
                Try

                    Ukupno_ulaz = Incoming
                Catch ex As Exception

                    Ukupno_ulaz = 0
                End Try
                Try
                    Ukupno_izlaz = Outgoing
                Catch ex As Exception

                    Ukupno_izlaz = 0
                End Try
                ' Example: 1500 in and 400 out gives 1100, while 1500 and 1500 give DBNull so a
                ' zero balance shows as empty. An overflowing subtraction throws and ends in "⚡︎".
                Dim State_Razlika As Integer = Ukupno_ulaz - Ukupno_izlaz
                If State_Razlika = 0 Then
                    Return DBNull.Value
                Else
                    Return State_Razlika
                End If


            Catch ex As Exception

            End Try

            Return "⚡︎"
        End Get
    End Property
    ''' <summary>
    ''' Not derived from Incoming or Outgoing here; callers set it themselves.
    ''' </summary>
    Private _Step_State
    Public Property Step_State() As Object
        Get
            Return _Step_State
        End Get
        Set(ByVal value As Object)
            _Step_State = value
        End Set
    End Property
    Private _Items_Count As Integer
    Public Property Items_Count() As Integer
        Get
            Return _Items_Count
        End Get
        Set(ByVal value As Integer)
            _Items_Count = value
        End Set
    End Property
    Private _Note As String
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal value As String)
            _Note = value
        End Set
    End Property
    Private _user_id As Integer
    Public Property user_id() As Integer
        Get
            Return _user_id
        End Get
        Set(ByVal value As Integer)
            _user_id = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves XX and pref unset, with Year 0.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(Company As Company)
        XX = Company
        ' The company prefix is kept unless the data source is MySQL, in which case pref is empty.
        pref = XX.Prefix
        Select Case XX.SourceType
            Case DataSourceType.MySQL
                pref = ""
        End Select
    End Sub

    ''' <summary>
    ''' XX is taken from Company here; ChangeValue and Sub_Account_Name rely on it. Group
    ''' arrives as an Integer and is stored as text, and a Sub_Account_ID of 0 later reads as
    ''' DBNull.
    ''' </summary>
    Sub New(ByVal Company As Company, ByVal ID As Integer, ByVal UID As Integer, ByVal Warrant_Number As Integer, ByVal Group As Integer, ByVal Sub_Group As String, ByVal Sub_Account_Type As SubAccountType, ByVal Sub_Account_ID As Integer, ByVal Year As Int16, ByVal Account_X As String, ByVal Document_Number As String, ByVal Document_description As String, ByVal Document_Date As Date, ByVal Incoming As Integer, ByVal Outgoing As Integer, ByVal Note As String, user_id As Integer)
        XX = Company
        _ID = ID
        _UID = UID
        _Number = Warrant_Number
        _Group = Group
        _Sub_Group = Sub_Group
        _Sub_Account_Type = Sub_Account_Type
        _Sub_Account_ID = Sub_Account_ID
        _Year = Year
        _Account_X = Account_X
        _Document_Number = Document_Number
        _Document_Description = Document_description
        _Document_Date = Document_Date
        _Incoming = Incoming
        _Outgoing = Outgoing
        _Note = Note
        _user_id = user_id
    End Sub
    ''' <summary>
    ''' The field name is lower-cased only to recognise the two date fields, and the original Field
    ''' text is what gets sent in the update. A Nothing date becomes DBNull, and any other date
    ''' value is converted with DateToSql first.
    ''' </summary>
    Public Sub ChangeValue(Field As String, Value As Object)
        Select Case Field.ToLower
            Case "document_date", "warrant_date"
                If Value Is Nothing Then Value = DBNull.Value
                If Value IsNot DBNull.Value Then Value = DateToSql(Value)
        End Select
        Dim changes As New List(Of Insert_Pair) From {
                New Insert_Pair(Field, Value)}

        ' The table is chosen by the item's Year, falling back to the current year when Year is 0
        ' or negative. Only the one field is updated, and the record is identified by ID. A failed
        ' update throws with the returned message, so callers must handle the exception.
        With XX.Update_Tables(New List(Of String) From {XX.Warrant_Items_Table(If(Year > 0, Year, Date.Today.Year))}, ID, Nothing, changes)
            If Not .Success Then Throw New Exception("Error updating record: " & .Message)
        End With
    End Sub
End Class
''' <summary>
''' Collection of sub-groups bound to an Accountant. List starts empty so callers can enumerate it
''' before Read.
''' </summary>
Public Class Warrant_Sub_Groups
    Dim FX As Accountant
    Public Property List() As List(Of Warrant_Sub_Group)
        Get
            Return _List
        End Get
        Set(ByVal value As List(Of Warrant_Sub_Group))
            _List = value
        End Set
    End Property
    Private _List As List(Of Warrant_Sub_Group)
    Sub New(ByVal Company As Accountant)
        List = New List(Of Warrant_Sub_Group)
        FX = Company
    End Sub
    ''' <summary>
    ''' Replaces List with the deserialized result, discarding any earlier entries.
    ''' </summary>
    Sub Read()
        List = JsonConvert.DeserializeObject(Of List(Of Warrant_Sub_Group))(FX.Parent_Connection.Get_Records("warrant_sub_groups", "", "id", ""))
    End Sub
End Class
''' <summary>
''' One sub-group record, filled by Warrant_Sub_Groups.Read from JSON. XX is set only through the
''' constructor.
''' </summary>
Public Class Warrant_Sub_Group
    Dim XX As Accountant
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Private _ID As Integer
    Public Property group_id() As Integer
        Get
            Return _group_id
        End Get
        Set(ByVal value As Integer)
            _group_id = value
        End Set
    End Property
    Private _group_id As Integer
    Public Property Sub_Group() As String
        Get
            Return _Sub_Group
        End Get
        Set(ByVal value As String)
            _Sub_Group = value
        End Set
    End Property
    Private _Sub_Group As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String
    ''' <summary>
    ''' The JSON value passes through BooleanJsonConverter rather than default boolean handling.
    ''' Being nullable, it stays Nothing when never set.
    ''' </summary>
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Systematic() As Boolean?
        Get
            Return _Is_Systematic
        End Get
        Set(ByVal value As Boolean?)
            _Is_Systematic = value
        End Set
    End Property
    Private _Is_Systematic As Boolean?
    Sub New(ByVal Company As Accountant)
        XX = Company
    End Sub
End Class
