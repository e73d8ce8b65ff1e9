''' <summary>
''' Groups a list of rules under one program key and module name.
''' </summary>
Public Class Ai_Rules_Result
    Property Program_Key As String
    Property Module_Name As String
    Property Rules As List(Of Ai_Rule_Result)
End Class

''' <summary>
''' Each rule repeats its Program_Key and adds a Module_Key and a Rule_Order.
''' </summary>
Public Class Ai_Rule_Result
    Property Id As Integer
    Property Program_Key As String
    Property Module_Key As String
    Property Rule_Order As Integer
    Property Rule_Text As String
End Class
