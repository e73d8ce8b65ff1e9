' Keeps lists of Markica or MarkicaX records behind a default indexer. Markici can refill its list
' from the markici records fetched as JSON through the transporter's parent connection, and can
' insert a new row tagged with the current user's ID. MarkiciX holds the same indexer and
' transporter but has no loading or saving here.
Imports Newtonsoft.Json

Public Class Markici
    Private XX As Transporter
    Property List As New List(Of Markica)
    ''' <summary>
    ''' Lets callers write instance(i) to read or replace an element of List; an out-of-range index
    ''' throws.
    ''' </summary>
    Default Property Item(Index As Integer) As Markica
        Get
            Return List(Index)
        End Get
        Set(value As Markica)
            List(Index) = value
        End Set
    End Property
    Sub New(Transporter As Transporter)
        XX = Transporter
    End Sub
    ''' <summary>
    ''' Replaces the whole List with a freshly deserialized one, so references to the old list stop
    ''' reflecting later reloads.
    ''' </summary>
    Sub Reload()
        Dim Literal_List = XX.Parent_Connection.Get_Records("markici", "", "", "")
        List = JsonConvert.DeserializeObject(Of List(Of Markica))(Literal_List)
    End Sub
    Sub Register_New(Name As String, Amount As Decimal)
        ' The name is escaped with SqlText, and the amount is written with invariant culture so
        ' the decimal separator is always a dot, e.g. 12.5 rather than 12,5.
        XX.RunQuery("INSERT INTO Markici (name, amount, user_id) VALUES ('" & SqlText(Name) & "', " & Amount.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & XX.Parent_Connection.User.ID & ")", "", "")
    End Sub
End Class

Partial Public Class Markica
    Property ID As Integer
    Property Name As String
    Property User_ID As Integer
    Property Systime As Date
End Class

Public Class MarkiciX
    Private XX As Transporter
    Property List As New List(Of MarkicaX)
    Default Property Item(Index As Integer) As MarkicaX
        Get
            Return List(Index)
        End Get
        Set(value As MarkicaX)
            List(Index) = value
        End Set
    End Property
    Sub New(Transporter As Transporter)
        XX = Transporter
    End Sub
End Class

Public Class MarkicaX
    Property ID As Integer
    Property Markica_ID As Integer
    Property Name As String
    Property Amount As Decimal
    Property User_ID As Integer
    Property Systime As Date
End Class
