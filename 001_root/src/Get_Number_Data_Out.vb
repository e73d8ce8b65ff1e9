''' <summary>
''' Holds an integer Number alongside an integer Count_Requested.
''' </summary>
Public Class Get_Number_Data_Out
    Public Property Number As Integer
    Public Property Count_Requested As Integer
End Class
