Imports System.IO

Public Class MpinSchemaTests

    ''' <summary>
    ''' SalaryWindow checks its payroll XML against the mpin.xsd beside the program before the upload.
    ''' </summary>
    <Fact>
    Public Sub ShippedSchemaBesideTheProgramAcceptsThePayrollXml()
        Dim validator As New MpinXmlValidator()

        Dim valid = validator.ValidateMpinObject(New MpinXmlGenerator().CreateTestMpinData(), Path.Combine(AppContext.BaseDirectory, "mpin.xsd"))

        Assert.True(valid, String.Join(Environment.NewLine, validator.GetValidationErrors()))
    End Sub

End Class
