''' <summary>
''' Buses keeps an in-memory List of Bus objects for one Transporter and flattens it into a
''' DataTable, resolving each bus's brand and model names from that Transporter's Brands and Models
''' lists. Filter builds row-filter text against that table's plate_number, brand and model columns.
''' Bus is a plain record whose Scheme points at a BusScheme. BusSchemes loads the bus_schemes rows
''' whose owner_id equals the Transporter's ID, keeping both the raw DataTable and one BusScheme per
''' row. Its AddNew inserts a row and then reloads, so the two stay in step.
''' </summary>
Public Class Buses
    Dim XX As Transporter

    Dim Loaded As Boolean
    Public List As List(Of Bus) = New List(Of Bus)

    Sub New(Company As Transporter)
        XX = Company

    End Sub


    Public Function Read_Clean() As DataTable

    End Function

    ''' <summary>
    ''' Column order must match the argument order of Rows.Add below, and the brand and model column
    ''' names are the ones Filter searches.
    ''' </summary>
    Public Function ItemsToDatatable() As DataTable
        Dim X As New DataTable

        X.Columns.Add("id", GetType(Integer))
        X.Columns.Add("brand_id", GetType(Integer))
        X.Columns.Add("model_id", GetType(Integer))
        X.Columns.Add("plate_number", GetType(String))
        X.Columns.Add("seats", GetType(Integer))
        X.Columns.Add("door_position", GetType(Integer))
        X.Columns.Add("door_need_rows", GetType(Integer))
        X.Columns.Add("brand", GetType(String))
        X.Columns.Add("model", GetType(String))

        For Each A As Bus In List
            ' Each bus's Brand_ID and Model_ID must exist in the loaded lists; otherwise Find
            ' returns Nothing, reading Name throws, and no table is returned.
            X.Rows.Add(A.ID, A.Brand_ID, A.Model_ID, A.Plate_Number, A.Seats, A.Door_Position, A.Door_Need_Roes, XX.Brands.List.Find(Function(br) br.ID = A.Brand_ID).Name, XX.Models.List.Find(Function(md) md.ID = A.Model_ID).Name)
        Next

        Return X
    End Function

    Public Sub RegisterItem(Transporter_ID As Integer, Brand_ID As Integer, Model_ID As Integer, Plate_Number As String, Seats As Integer, Door_Position As Integer, Door_Need_Rows As Integer)
        Dim A = "insert into buses (`transporter_id`, `brand_id`, `model_id`, `plate_number`, `seats`, `door_position`, `door_need_rows`) values " _
        & "('" & Transporter_ID & "', '" & Brand_ID & "', '" & Model_ID & "', '" & Plate_Number & "', '" & Seats & "', '" & Door_Position & "', '" & Door_Need_Rows & "'); "

    End Sub

    Public Sub DeleteItem(ID As Integer)

    End Sub

    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        ' Nothing becomes empty and each single quote is doubled so the value stays inside the
        ' quoted literal; Filter("sk") returns plate_number like '*sk*' or brand like '*sk*' or
        ' model like '*sk*'.
        Data = If(Data, "").Replace("'", "''")
        If SpecificColumn = "" Then
            Return "plate_number like '*" & Data & "*' or brand like '*" & Data & "*' or model like '*" & Data & "*'"
        Else
            ' SpecificColumn is inserted unquoted, so it must be an existing column name of the
            ' table.
            Return SpecificColumn & " like '*" & Data & "*'"
        End If
    End Function

End Class

Public Class Bus
    Dim XX As Transporter

    Sub New(Company As Transporter)
        XX = Company
    End Sub


    Public Property ID As Integer
    Public Property Brand_ID As Integer
    Public Property Model_ID As Integer
    Public Property Plate_Number As String
    Public Property Systime As DateTime

    Public Property Brand As String
    Public Property Model As String
    Public Property Seats As Integer
    Public Property Door_Position As Integer
    Public Property Door_Need_Roes As Integer

    Public Property Scheme As BusScheme ' Idniq od site mesta

End Class

Public Class BusSchemes
    Dim XX As Transporter
    Public List As List(Of BusScheme) = New List(Of BusScheme)
    Public Datatable As DataTable

    Sub New(Company As Transporter)
        XX = Company
    End Sub

    Public Sub Read()
        ' Cleared first so repeated calls rebuild the list instead of appending duplicates.
        List.Clear()
        Datatable = XX.GetRecords("select * from bus_schemes where owner_id = " & XX.ID)

        For Each A As DataRow In Datatable.Rows
            List.Add(New BusScheme(XX, A))
        Next
    End Sub

    Public Sub AddNew()
        XX.RunQuery("insert into bus_schemes set owner_id = " & XX.ID, True, "")
        Read()
    End Sub

End Class
