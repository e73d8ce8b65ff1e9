''' <summary>
''' Sort stations by Ordinal_Number and relations by Start_Time, in ascending order, through each
''' value's CompareTo. A Nothing argument throws when dereferenced.
''' </summary>
Public Class StationComparer
    Implements IComparer(Of StationX)
    Public Function Compare(x As StationX, y As StationX) As Integer Implements IComparer(Of StationX).Compare
        Return x.Ordinal_Number.CompareTo(y.Ordinal_Number)
    End Function
End Class
Public Class RelationComparer
    Implements IComparer(Of RelationX)
    Public Function Compare(x As RelationX, y As RelationX) As Integer Implements IComparer(Of RelationX).Compare
        Return x.Start_Time.CompareTo(y.Start_Time)
    End Function
End Class
