''' <summary>
''' Caches users of type 'driver' as Sofer objects sorted by surname, and inserts new drivers.
''' Register does not touch List, so a new driver appears only after Read(True).
''' </summary>
Public Class Soferi

    Dim XX As Transporter
    Public List As New List(Of Sofer)


    Sub New(Company As Company)

        XX = Company


    End Sub

    Default Public ReadOnly Property Item(index As Integer) As Sofer
        Get
            Return List(index)
        End Get
    End Property

    Sub Read(Reload As Boolean)

        ' If the query returns no drivers, Count stays 0 and every later call queries again.
        If Reload Or List.Count = 0 Then

            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Sofer))(XX.Parent_Connection.Get_Records($"{XX.Prefix}users", "type = 'driver'", "", ""))

            List = (From x In List Order By x.Surname).ToList

        End If

    End Sub

    Function Register(Name As String, Surname As String) As Boolean

        Try

            XX.RunQuery($"insert into {XX.Prefix}users (name, surname, type) values ('{SqlText(Name)}', '{SqlText(Surname)}', 'driver')", "", "")

            Return True

        Catch ex As Exception

        End Try

        ' Any exception from the insert is swallowed and reported only as False.
        Return False

    End Function

    Private Shared Function SqlText(Value As String) As String
        ' Nothing becomes an empty string, backslashes and single quotes are doubled, so O'Neil
        ' becomes O''Neil inside the quoted literal.
        Return If(Value, "").Replace("\", "\\").Replace("'", "''")
    End Function

End Class
