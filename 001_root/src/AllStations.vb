''' <summary>
''' Keeps an in-memory list of stations read from the all_stations table through Get_Data, under the
''' owning Transporter's connection user. Read queries only when told to reload or when the list is
''' empty, and each AllStation gives its country name through its attached Country object.
''' </summary>
Public Class AllStations
    Public Property List As List(Of AllStation)
    Dim XX As Transporter
    Public Sub New(Company As Transporter)
        List = New List(Of AllStation)
        XX = Company
    End Sub
    Public Sub Read(Reload As Boolean)
        ' The constructor leaves List empty, so the first Read always loads, and later calls with
        ' Reload False keep the cached list.
        If Reload = True Or List Is Nothing OrElse (List IsNot Nothing AndAlso List.Count = 0) Then
            Dim TBL As Table_To_Read = New Table_To_Read With {
            .Database_Name = "01_tranet",
            .Table_Name = "all_stations"
            }
            Dim IN_Data = New Data_In(XX.Parent_Connection.User, Operation_Type.ReadData) With {
            .Tables_To_Read = New List(Of Table_To_Read) From {TBL}
            }
            Dim DTX = Get_Data(IN_Data, "")
            If DTX.Success Then
                ' If the fetch does not succeed, the previous list stays as it was.
                List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of AllStation))(DTX.Tables_Data(0).Data.ToString)
            End If
        End If
    End Sub

End Class

Public Class AllStation
    Public Property ID As Integer
    Public Property Name As String
    Public Property Country_ID As Integer
    Public ReadOnly Property Country_Name As String
        Get
            Return Country.Name
        End Get
    End Property

    Public Property Parent As Integer
    Public Property Country As Country
    Sub New()
    End Sub
End Class
