''' <summary>
''' Loads the system section of my_settings into typed properties, matching each parsed key
''' case-insensitively and converting its value to a flag, a number or text. Unlisted keys are
''' ignored, and settings missing from the store keep their current values, so calling ReadAll again
''' overwrites only what it finds.
''' </summary>
Public Class SyneNoSettings

    Private XX As SyneNo

    Public Sub New(Syneno As SyneNo)
        Me.XX = Syneno
    End Sub
    Public Sub ReadAll()
        Dim parsed = System_Settings.ParseSettingsJson(XX.Parent_Connection.Get_Records("my_settings", "section = 'system'", "", ""))
        For Each Setting In parsed
            Select Case Setting.Key0.ToString.ToLower
                Case "thermal after bill"
                    ' For these flags a null value means False, and any other value goes through
                    ' Convert.ToBoolean.
                    Me.ThermalAfterBill = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "print prices in shank marker"
                    Me.Print_Prices_In_Shank_Marker = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "notes on table"
                    Me.Notes_On_Table = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "main on enter"
                    ' A null value maps to the OnEnter value 0.
                    Me.Main_On_Enter = If(Setting.Value Is DBNull.Value, 0, Convert.ToInt32(Setting.Value))
                Case "post print"
                    Me.Post_Print = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "editable tax on sale"
                    Me.Editable_Tax_On_Sale = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "print company name"
                    Me.Print_Company_Name = Setting.Value IsNot DBNull.Value AndAlso Convert.ToBoolean(Setting.Value)
                Case "print custom name"
                    Me.Print_Custom_Name = If(Setting.Value Is DBNull.Value, "", Setting.Value.ToString())
                Case "allow multiple waiters per table"
                    ' Unlike the other flags, this one falls back to True on a null or
                    ' unrecognised value, which matches the property's initial value.
                    Me.Allow_Multiple_Waiters_Per_Table = ParseBooleanSetting(Setting.Value, True)
            End Select
        Next
    End Sub
    Private Shared Function ParseBooleanSetting(ByVal value As Object, ByVal defaultValue As Boolean) As Boolean
        ' Nothing or DBNull returns the default, and a real Boolean is returned as it is. Text is
        ' trimmed and lowercased before it is matched against a fixed list: " Yes " gives True,
        ' while "maybe" gives the default.
        If value Is Nothing OrElse value Is DBNull.Value Then Return defaultValue
        If TypeOf value Is Boolean Then Return CBool(value)

        Select Case value.ToString().Trim().ToLowerInvariant()
            Case "1", "true", "yes", "on", "да"
                Return True
            Case "0", "false", "no", "off", "не"
                Return False
            Case Else
                Return defaultValue
        End Select
    End Function

    Public Property ThermalAfterBill As Boolean
    Public Property Print_Prices_In_Shank_Marker As Boolean
    Public Property Notes_On_Table As Boolean
    Public Property Main_On_Enter As OnEnter
    Public Property Post_Print As Boolean
    Public Property Editable_Tax_On_Sale As Boolean
    Public Property Print_Company_Name As Boolean
    Public Property Print_Custom_Name As String
    ''' <summary>
    ''' Stays True until ReadAll finds a value that parses as false.
    ''' </summary>
    Public Property Allow_Multiple_Waiters_Per_Table As Boolean = True

End Class

Class SyneNoSettings_Item

End Class
