' Holds one accountant schema row, with ten input and ten output text slots, and saves edits back
' to the accountant_schemas table. Update builds one SQL statement from all twenty values, runs it
' through the FX accountant's RunQuery, and only afterwards copies the values into the object's
' properties. FX and ID must be set before Update is called, because the statement uses FX to run
' and ID to pick the row.
Imports MySql.Data.MySqlClient

Public Class Konto_Sema
    Public Property ID As Integer
    Public FX As Accountant
    Public Property Name As String
    Public Property Type As Konto_Sema_Type

    Public Property In_01 As String
    Public Property In_02 As String
    Public Property In_03 As String
    Public Property In_04 As String
    Public Property In_05 As String
    Public Property In_06 As String
    Public Property In_07 As String
    Public Property In_08 As String
    Public Property In_09 As String
    Public Property In_10 As String

    Public Property Out_01 As String
    Public Property Out_02 As String
    Public Property Out_03 As String
    Public Property Out_04 As String
    Public Property Out_05 As String
    Public Property Out_06 As String
    Public Property Out_07 As String
    Public Property Out_08 As String
    Public Property Out_09 As String
    Public Property Out_10 As String

    ''' <summary>
    ''' Turns Nothing into an empty string before escaping, so a missing slot is stored as '' rather
    ''' than SQL NULL.
    ''' </summary>
    Private Shared Function Esc(Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(Value)
    End Function

    Public Sub Update(
        In_01 As String,
        In_02 As String,
        In_03 As String,
        In_04 As String,
        In_05 As String,
        In_06 As String,
        In_07 As String,
        In_08 As String,
        In_09 As String,
        In_10 As String,
        Out_01 As String,
        Out_02 As String,
        Out_03 As String,
        Out_04 As String,
        Out_05 As String,
        Out_06 As String,
        Out_07 As String,
        Out_08 As String,
        Out_09 As String,
        Out_10 As String)
        ' All twenty columns are always written, so a caller changing one slot must pass the
        ' current values for the other nineteen. Each value is escaped and put in single quotes,
        ' while ID is an integer and is added unquoted.
        FX.RunQuery("update accountant_schemas set " &
                    "in_01 = '" & Esc(In_01) & "', " &
                    "in_02 = '" & Esc(In_02) & "', " &
                    "in_03 = '" & Esc(In_03) & "', " &
                    "in_04 = '" & Esc(In_04) & "', " &
                    "in_05 = '" & Esc(In_05) & "', " &
                    "in_06 = '" & Esc(In_06) & "', " &
                    "in_07 = '" & Esc(In_07) & "', " &
                    "in_08 = '" & Esc(In_08) & "', " &
                    "in_09 = '" & Esc(In_09) & "', " &
                    "in_10 = '" & Esc(In_10) & "', " &
                    "out_01 = '" & Esc(Out_01) & "', " &
                    "out_02 = '" & Esc(Out_02) & "', " &
                    "out_03 = '" & Esc(Out_03) & "', " &
                    "out_04 = '" & Esc(Out_04) & "', " &
                    "out_05 = '" & Esc(Out_05) & "', " &
                    "out_06 = '" & Esc(Out_06) & "', " &
                    "out_07 = '" & Esc(Out_07) & "', " &
                    "out_08 = '" & Esc(Out_08) & "', " &
                    "out_09 = '" & Esc(Out_09) & "', " &
                    "out_10 = '" & Esc(Out_10) & "' where id = " & ID, "", "")
        ' The properties are set only after RunQuery returns, so if it throws, the object keeps
        ' its old values. A Nothing argument stays Nothing here even though the database now holds
        ' ''.
        Me.In_01 = In_01
        Me.In_02 = In_02
        Me.In_03 = In_03
        Me.In_04 = In_04
        Me.In_05 = In_05
        Me.In_06 = In_06
        Me.In_07 = In_07
        Me.In_08 = In_08
        Me.In_09 = In_09
        Me.In_10 = In_10
        Me.Out_01 = Out_01
        Me.Out_02 = Out_02
        Me.Out_03 = Out_03
        Me.Out_04 = Out_04
        Me.Out_05 = Out_05
        Me.Out_06 = Out_06
        Me.Out_07 = Out_07
        Me.Out_08 = Out_08
        Me.Out_09 = Out_09
        Me.Out_10 = Out_10
    End Sub
End Class
