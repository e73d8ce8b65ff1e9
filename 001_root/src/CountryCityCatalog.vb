''' <summary>
''' Requests the country and city structure from the server through Zallavex_Module.Get_Data and
''' normalizes the reply into a Country_City_Data_Out. A failed reply whose message is "Invalid
''' operation type", or a reply with no countries, falls back to a built-in catalog of one country
''' and its cities. Any other failure, or a null reply, throws. Every returned catalog has non-null
''' Countries and Cities lists.
''' </summary>
Public Module CountryCityCatalog
    Public Function Load(user As User,
                         Optional language As String = "mk",
                         Optional countryId As Integer? = Nothing,
                         Optional activeOnly As Boolean = True) As Country_City_Data_Out

        ' A blank or whitespace-only language falls back to "mk", the same as the parameter
        ' default. Country_ID and Active_Only are passed through unchanged.
        Dim data_in = New Data_In(user, Operation_Type.Country_City_Structure) With {
            .Country_City_Data = New Country_City_Data_In() With {
                .Language = If(String.IsNullOrWhiteSpace(language), "mk", language),
                .Country_ID = countryId,
                .Active_Only = activeOnly
            }
        }
        Dim result = Zallavex_Module.Get_Data(data_in, "")

        If result Is Nothing Then
            Throw New Exception("No country/city structure response.")
        End If

        If Not result.Success Then
            ' This one message is compared case-insensitively and answered with the built-in list
            ' instead of an exception. Any other failure message is thrown, with a generic text
            ' used when the message is null.
            If String.Equals(result.Message, "Invalid operation type", StringComparison.OrdinalIgnoreCase) Then
                Return CreateMacedoniaCatalog()
            Else
                Throw New Exception(If(result.Message, "Failed to load country/city structure."))
            End If
        End If

        Dim catalog = result.Country_City_Result
        If catalog Is Nothing Then
            ' When the reply has no nested result, the lists are taken from the top level of the
            ' reply, and each one defaults to an empty list.
            catalog = New Country_City_Data_Out() With {
                .Countries = If(result.Countries, New List(Of Root_Country)()),
                .Cities = If(result.Cities, New List(Of Root_City)())
            }
        End If
        If catalog.Countries Is Nothing OrElse catalog.Countries.Count = 0 Then
            Return CreateMacedoniaCatalog()
        End If
        If catalog.Cities Is Nothing Then catalog.Cities = New List(Of Root_City)()
        Return catalog
    End Function

    Private Function CreateMacedoniaCatalog() As Country_City_Data_Out
        Dim macedonia = New Root_Country() With {
            .ID = 0,
            .Code = "MK",
            .Name = "Македонија",
            .Name_MK = "Македонија",
            .Name_EN = "North Macedonia",
            .Name_SQ = "Maqedonia e Veriut",
            .Active = True,
            .Sort_Order = 10
        }
        Dim names = New String() {
            "Скопје", "Кичево", "Битола", "Охрид", "Струга", "Тетово", "Гостивар", "Дебар", "Куманово", "Прилеп",
            "Велес", "Штип", "Струмица", "Гевгелија", "Кавадарци", "Неготино", "Радовиш", "Кочани", "Виница", "Делчево",
            "Берово", "Пехчево", "Пробиштип", "Кратово", "Крива Паланка", "Свети Николе", "Ресен", "Демир Хисар", "Крушево", "Македонски Брод",
            "Валандово", "Дојран", "Богданци", "Македонска Каменица"
        }
        Dim cities = New List(Of Root_City)
        For index As Integer = 0 To names.Length - 1
            ' Sort_Order steps by 10 in array order, so the first of the 34 names gets 10, the
            ' second 20, and the last 340. Every city has ID 0 and Country_ID 0, matching the
            ' country's ID of 0.
            cities.Add(New Root_City() With {
                .ID = 0,
                .Country_ID = 0,
                .Country_Code = macedonia.Code,
                .Name = names(index),
                .Name_MK = names(index),
                .Active = True,
                .Sort_Order = (index + 1) * 10
            })
        Next
        Return New Country_City_Data_Out() With {
            .Countries = New List(Of Root_Country) From {macedonia},
            .Cities = cities
        }
    End Function
End Module
