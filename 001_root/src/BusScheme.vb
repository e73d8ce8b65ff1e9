''' <summary>
''' Holds one seat layout from the bus_schemes table, along with a Transporter that runs its queries
''' and the DataRow it came from. Save flattens the 64 Int16 seat properties into one string in the
''' seats column. ChangeName writes the name to the database first, then copies it into Name and the
''' row. The constructor sets neither ID nor any seat, and both updates match on ID.
''' </summary>
Public Class BusScheme
    Dim XX As Transporter
    Dim RW As DataRow

    Public Property ID As Integer
    Public Property Name As String

    'screen 4x16 --> wagon will have 16 seats in each screen
    Public Property C0R0 As Int16
    ''' <summary>
    ''' Property names give a screen index after C (0 to 3) and a slot index after R (0 to 15). Save
    ''' writes each one as c&lt;screen&gt;r&lt;slot&gt;-&lt;value&gt;.
    ''' </summary>
    Public Property C0R1 As Int16
    Public Property C0R2 As Int16
    Public Property C0R3 As Int16
    Public Property C0R4 As Int16
    Public Property C0R5 As Int16
    Public Property C0R6 As Int16
    Public Property C0R7 As Int16
    Public Property C0R8 As Int16
    Public Property C0R9 As Int16
    Public Property C0R10 As Int16
    Public Property C0R11 As Int16
    Public Property C0R12 As Int16
    Public Property C0R13 As Int16
    Public Property C0R14 As Int16
    Public Property C0R15 As Int16

    Public Property C1R0 As Int16
    Public Property C1R1 As Int16
    Public Property C1R2 As Int16
    Public Property C1R3 As Int16
    Public Property C1R4 As Int16
    Public Property C1R5 As Int16
    Public Property C1R6 As Int16
    Public Property C1R7 As Int16
    Public Property C1R8 As Int16
    Public Property C1R9 As Int16
    Public Property C1R10 As Int16
    Public Property C1R11 As Int16
    Public Property C1R12 As Int16
    Public Property C1R13 As Int16
    Public Property C1R14 As Int16
    Public Property C1R15 As Int16

    Public Property C2R0 As Int16
    Public Property C2R1 As Int16
    Public Property C2R2 As Int16
    Public Property C2R3 As Int16
    Public Property C2R4 As Int16
    Public Property C2R5 As Int16
    Public Property C2R6 As Int16
    Public Property C2R7 As Int16
    Public Property C2R8 As Int16
    Public Property C2R9 As Int16
    Public Property C2R10 As Int16
    Public Property C2R11 As Int16
    Public Property C2R12 As Int16
    Public Property C2R13 As Int16
    Public Property C2R14 As Int16
    Public Property C2R15 As Int16

    Public Property C3R0 As Int16
    Public Property C3R1 As Int16
    Public Property C3R2 As Int16
    Public Property C3R3 As Int16
    Public Property C3R4 As Int16
    Public Property C3R5 As Int16
    Public Property C3R6 As Int16
    Public Property C3R7 As Int16
    Public Property C3R8 As Int16
    Public Property C3R9 As Int16
    Public Property C3R10 As Int16
    Public Property C3R11 As Int16
    Public Property C3R12 As Int16
    Public Property C3R13 As Int16
    Public Property C3R14 As Int16
    Public Property C3R15 As Int16

    ''' <summary>
    ''' Only keeps the two references. ID and every seat stay 0 until set, so an update run before
    ''' ID is assigned targets id = 0.
    ''' </summary>
    Sub New(Company As Transporter, R As DataRow)
        XX = Company
        RW = R
    End Sub
    Sub ChangeName(NewName As String)
        ' Backslashes and single quotes are doubled so they stay literal inside the quoted SQL
        ' text; for example O'Brien\ becomes O''Brien\\.
        Dim SafeName As String = Replace(Replace(NewName, "\", "\\"), "'", "''")
        XX.RunQuery("update bus_schemes set name = '" & SafeName & "' where id = " & ID, CStr(True), "")
        ' Name and the row's name column change only after RunQuery returns.
        Name = NewName
        RW("name") = NewName
    End Sub

    Sub Save()
        ' Tokens run screen by screen, slots 0 to 15 within each, and each ends with a semicolon,
        ' the last included. With C0R0 = 3 and C0R1 = 0 the value starts c0r0-3;c0r1-0; and holds
        ' 64 tokens. Name is not written here.
        Dim SS As String = "update bus_schemes set seats = 'c0r0-" & C0R0 & ";c0r1-" & C0R1 & ";c0r2-" & C0R2 & ";c0r3-" & C0R3 _
            & ";c0r4-" & C0R4 & ";c0r5-" & C0R5 & ";c0r6-" & C0R6 & ";c0r7-" & C0R7 & ";c0r8-" & C0R8 & ";c0r9-" & C0R9 & ";c0r10-" & C0R10 _
            & ";c0r11-" & C0R11 & ";c0r12-" & C0R12 & ";c0r13-" & C0R13 & ";c0r14-" & C0R14 & ";c0r15-" & C0R15 & ";c1r0-" & C1R0 & ";c1r1-" & C1R1 & ";c1r2-" _
            & C1R2 & ";c1r3-" & C1R3 & ";c1r4-" & C1R4 & ";c1r5-" & C1R5 & ";c1r6-" & C1R6 & ";c1r7-" & C1R7 & ";c1r8-" & C1R8 & ";c1r9-" & C1R9 & ";c1r10-" _
            & C1R10 & ";c1r11-" & C1R11 & ";c1r12-" & C1R12 & ";c1r13-" & C1R13 & ";c1r14-" & C1R14 & ";c1r15-" & C1R15 & ";c2r0-" & C2R0 & ";c2r1-" & C2R1 & ";c2r2-" _
            & C2R2 & ";c2r3-" & C2R3 & ";c2r4-" & C2R4 & ";c2r5-" & C2R5 & ";c2r6-" & C2R6 & ";c2r7-" & C2R7 & ";c2r8-" & C2R8 & ";c2r9-" & C2R9 & ";c2r10-" _
            & C2R10 & ";c2r11-" & C2R11 & ";c2r12-" & C2R12 & ";c2r13-" & C2R13 & ";c2r14-" & C2R14 & ";c2r15-" & C2R15 & ";c3r0-" & C3R0 & ";c3r1-" & C3R1 & ";c3r2-" _
            & C3R2 & ";c3r3-" & C3R3 & ";c3r4-" & C3R4 & ";c3r5-" & C3R5 & ";c3r6-" & C3R6 & ";c3r7-" & C3R7 & ";c3r8-" & C3R8 & ";c3r9-" & C3R9 & ";c3r10-" _
            & C3R10 & ";c3r11-" & C3R11 & ";c3r12-" & C3R12 & ";c3r13-" & C3R13 & ";c3r14-" & C3R14 & ";c3r15-" & C3R15 & ";' where id = " & ID
        XX.RunQuery(SS, CStr(True), "")
    End Sub
    Public Function Seats() As Integer
    End Function
    Sub SaveAs(Name As String)

    End Sub

End Class
