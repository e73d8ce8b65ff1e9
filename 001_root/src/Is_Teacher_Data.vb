''' <summary>
''' Has no members, so its instances carry no data.
''' </summary>
Public Class Is_Teacher_Data

End Class
