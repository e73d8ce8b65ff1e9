''' <summary>
''' Turns a company and its employees into MPIN output. BuildMpin runs the builder and then the
''' government validator with the FileSubmission profile. Each generate or save method calls
''' BuildMpin afresh and passes its result to the generator, so validation runs before any XML
''' string or file is produced, in both the file and web-service forms. Collaborators can be
''' injected through the constructor, and any left as Nothing get default instances.
''' </summary>
Public Class SalaryService

    Private ReadOnly builder As MpinSalaryBuilder
    Private ReadOnly generator As MpinXmlGenerator
    Private ReadOnly validator As MpinGovernmentValidator

    Public Sub New(Optional builder As MpinSalaryBuilder = Nothing, Optional generator As MpinXmlGenerator = Nothing, Optional validator As MpinGovernmentValidator = Nothing)
        Me.builder = If(builder, New MpinSalaryBuilder(Nothing))
        Me.generator = If(generator, New MpinXmlGenerator())
        Me.validator = If(validator, New MpinGovernmentValidator())
    End Sub

    Public Function ReadEmployees(user As User) As List(Of Emploeyee_Result)
        Dim ctrl As New Emploeyees
        Return ctrl.Get_By_User(user)
    End Function

    Public Function GetCompanyEmployees(user As User, companyId As String) As List(Of Emploeyee_Result)
        If String.IsNullOrWhiteSpace(companyId) Then Return New List(Of Emploeyee_Result)
        ' Keeps employees whose Company_ID equals companyId and whose Role is present and equal to
        ' 14. Null entries are skipped, and a blank companyId returns an empty list without
        ' reading any employees.
        Return ReadEmployees(user).Where(Function(employee) employee IsNot Nothing AndAlso employee.Company_ID = companyId AndAlso employee.Role.HasValue AndAlso employee.Role.Value = 14).ToList()
    End Function

    Public Function BuildMpin(company As Company, employees As IEnumerable(Of Emploeyee_Result), options As MpinSalaryBuildOptions) As MpinCalculation
        Dim mpin As MpinCalculation = builder.Build(company, employees, options)
        validator.EnsureValid(mpin, MpinXmlProfile.FileSubmission)
        Return mpin
    End Function

    Public Function GenerateMpinXml(company As Company, employees As IEnumerable(Of Emploeyee_Result), options As MpinSalaryBuildOptions) As String
        Dim mpin As MpinCalculation = BuildMpin(company, employees, options)
        Return generator.GenerateXml(mpin)
    End Function

    Public Function GenerateMpinWebServiceXml(company As Company, employees As IEnumerable(Of Emploeyee_Result), options As MpinSalaryBuildOptions) As String
        Dim mpin As MpinCalculation = BuildMpin(company, employees, options)
        ' Unlike the other outputs, this passes options.KorisnickoIme to the generator along with
        ' the validated calculation.
        Return generator.GenerateWebServiceXml(mpin, options.KorisnickoIme)
    End Function

    Public Sub SaveMpinXml(company As Company, employees As IEnumerable(Of Emploeyee_Result), options As MpinSalaryBuildOptions, filePath As String)
        Dim mpin As MpinCalculation = BuildMpin(company, employees, options)
        generator.SaveXmlToFile(mpin, filePath)
    End Sub

End Class
