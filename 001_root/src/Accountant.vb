Imports TranslateX

''' <summary>
''' Company base built with Nothing as its first argument and the given user connection; the
''' Warrant_Groups field initializer runs after that base call, so it receives a fully constructed
''' base.
''' </summary>
Public Class Accountant
    Inherits Company

    Public Schemas As Konto_Semi
    Public Warrant_Groups As New Warrant_Groups(Me)

    Public Sub New(Connection As User_Connection)
        MyBase.New(Nothing, Connection)
    End Sub

    ''' <summary>
    ''' Builds one batch of UPDATE statements: the connection title, then one my_settings row per
    ''' field, keyed as 'field / id' in the 'internal' section. Text values have backslashes doubled
    ''' and quotes doubled, so O'Neil is written as 'O''Neil'. UPDATE only changes rows that already
    ''' exist, so a missing settings key is silently left unset. Each string argument must be
    ''' non-null, because .Replace on Nothing throws.
    ''' </summary>
    Public Sub UpdateConnection(id As Integer, Name As String, FullName As String, Address As String, Number As String, City As String, TaxNumber As String, TaxObligated As Boolean, PID As String, SourceType As Integer, Accountant_Plan As Account_Plan_Type, Konten_Plan_Source As Konten_Plan_Source)

        Dim SQL As String

        SQL = "UPDATE connections SET title = '" & Name.Replace("\", "\\").Replace("'", "''") & "' WHERE id = " & id & ";"

        SQL &= "UPDATE my_settings SET value = '" & Name.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'short_name / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & FullName.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'full_name / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & Address.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'address / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & Number.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'number / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & City.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'city / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & TaxNumber.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'tax_number / " & id & "';"
        ' The Boolean is stored as the text 1 or 0 rather than True/False.
        SQL &= "UPDATE my_settings SET value = '" & If(TaxObligated, 1, 0) & "' WHERE section = 'internal' AND key0 = 'tax_obligated / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & PID.Replace("\", "\\").Replace("'", "''") & "' WHERE section = 'internal' AND key0 = 'pid / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & SourceType & "' WHERE section = 'internal' AND key0 = 'source / " & id & "';"
        ' The plan enums and SourceType are concatenated without escaping, so their numeric text
        ' is what gets stored.
        SQL &= "UPDATE my_settings SET value = '" & Accountant_Plan & "' WHERE section = 'internal' AND key0 = 'plan_type / " & id & "';"
        SQL &= "UPDATE my_settings SET value = '" & Konten_Plan_Source & "' WHERE section = 'internal' AND key0 = 'plan_source / " & id & "';"

        ' The whole batch goes through a single RunQuery call.
        RunQuery(SQL, "", "")

    End Sub

    Public Sub AddConnection(Name As String, FullName As String, Address As String, Number As String, City As String, SourceType As Integer)

    End Sub

    ''' <summary>
    ''' Packs the new company's fields into a New_Connection_Data_In and sends them to the server as
    ''' a New_Accountant_Connection operation for the connection's user. Every outcome returns a
    ''' Data_Out: a local failure for a missing connection or user, a local failure for a null
    ''' server reply, otherwise the server's own result.
    ''' </summary>
    Public Function AddConnection(
                                 Connection As User_Connection,
                                 Name As String, FullName As String, Address As String, Number As String, City As String,
                                 TaxNumber As String, TaxObligated As Boolean, PID As String,
                                 SourceType As Integer,
                                 Accountant_Plan As Account_Plan_Type, Konten_Plan_Source As Konten_Plan_Source) As Data_Out

        If Connection Is Nothing OrElse Connection.User Is Nothing Then
            Return New Data_Out() With {
                .Success = False,
                .Message = "Нема активна корисничка конекција."
            }
        End If

        ' The target database comes from the active connection, not from any argument.
        Dim New_Connection_Data As New New_Connection_Data_In With {
            .Database_Name = Connection.Database,
            .Short_Name = Name,
            .Whole_Name = FullName,
            .Address = Address,
            .Number = Number,
            .City = City,
            .Tax_Number = TaxNumber,
            .Tax_Obligated = TaxObligated,
            .PID = PID,
            .Source_Type = SourceType,
            .Accountant_Plan = Accountant_Plan,
            .Konten_Plan_Source = Konten_Plan_Source
        }

        Dim Result As Data_Out = Get_Data(New Data_In(
            Connection.User,
            Operation_Type.New_Accountant_Connection) With {
            .New_Connection_Data = New_Connection_Data
           }, "")

        ' Turns a null server reply into an explicit failure, so callers can always read Success.
        If Result Is Nothing Then
            Return New Data_Out() With {
                .Success = False,
                .Message = "Серверот не врати резултат за креирањето на фирмата."
            }
        End If

        Return Result

    End Function

    ''' <summary>
    ''' The table name is the company's Prefix followed by warrant_items. The column name is wrapped
    ''' in backticks with inner backticks doubled, so a`b becomes `a``b`. The value goes through
    ''' Convert.ToString, so Nothing becomes an empty string, and is always written as a quoted
    ''' string whatever its type.
    ''' </summary>
    Public Sub Update_Warrant_Item(Company As Company, Column As String, Value As Object, ID As Integer)
        RunQuery(String.Format("update {0}warrant_items set `{1}` = '{2}' where id = {3}", Company.Prefix, Column.Replace("`", "``"), Convert.ToString(Value).Replace("\", "\\").Replace("'", "''"), ID), "", "")
    End Sub

    ''' <summary>
    ''' Builds a new KontenPlanTables on each call and copies the table that matches the plan type
    ''' into Account_X items. Each item takes its number and name columns and gets Sub_Type None.
    ''' </summary>
    Public Function Get_Plan(Plan As Account_Plan_Type) As List(Of Account_X)

        Dim Table As New KontenPlanTables
        Dim List As New List(Of Account_X)

        Select Case Plan

            Case Account_Plan_Type.Standard

                For Each DR As DataRow In Table.Standard.Rows
                    List.Add(New Account_X() With {
                        .Number = DR("number"),
                        .Name = DR("name"),
                        .Sub_Type = SubAccountType.None
                    })
                Next
                Return List

            Case Account_Plan_Type.AnalitickiSkolski

                For Each DR As DataRow In Table.Ucilisen.Rows
                    List.Add(New Account_X() With {
                        .Number = DR("number"),
                        .Name = DR("name"),
                        .Sub_Type = SubAccountType.None
                    })
                Next
                Return List

            Case Account_Plan_Type.Bucetarski

                For Each DR As DataRow In Table.Budzetarski.Rows
                    List.Add(New Account_X() With {
                        .Number = DR("number"),
                        .Name = DR("name"),
                        .Sub_Type = SubAccountType.None
                    })
                Next
                Return List

        End Select

        ' Any plan type other than the three handled returns Nothing, not an empty list, so
        ' callers must check for null.
        Return Nothing

    End Function

End Class
