/*
 * Covers the school side: a CSV round trip of student rows, loading and checking a OneRoster CSV
 * package, the identity rule for school data requests, and filtering of teacher workspace replies.
 * It also covers the password-sealed portable archive, the shipped subject and qualification
 * catalogs, and an enrolment save that stores its continuation through the write-recovery
 * operation. File-based tests each work in a fresh temporary folder. The last test points the
 * commands endpoint at a local HttpListener, answers every command itself and records the order of
 * the actions; that process-wide variable is why the class shares the commands-endpoint
 * collection.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;
using Almanac;
using Microsoft.VisualBasic.FileIO;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

[Collection(CommandsEndpointCollection.Name)]
public class SchoolTests
{
    /// <summary>
    /// Each call makes a new folder under the temp path, named with a GUID, so no two tests share
    /// files.
    /// </summary>
    static string Folder()
    {
        var folder = Path.Combine(Path.GetTempPath(), "almanac-school-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    [Fact]
    public void StudentsExportedToCsvImportBackAndABadRowIsRefused()
    {
        var folder = Folder();
        var path = Path.Combine(folder, "students.csv");
        // The mixed-case header, the value holding a comma and quotes, the value with a line break
        // and the null cell test the header casing, quoting and empty-cell paths.
        SchoolCsvService.Write(path, ["number", "First_Name", "last_name", "address", "class_name"],
        [
            ["1", "Ана", "Петрова, \"Мала\"", "Улица 1\nСкопје", "VII-1"],
            ["2", "Марко", "Илиев", null!, "VII-2"]
        ]);

        // Read returns one dictionary per data row, keyed by the lowercased header.
        var rows = SchoolCsvService.Read(path);
        Assert.Equal(2, rows.Count);
        // Headers come back lowercased; quoted commas, quotes and line breaks survive the round trip.
        Assert.Equal("Ана", SchoolCsvService.Get(rows[0], "first_name"));
        Assert.Equal("Петрова, \"Мала\"", SchoolCsvService.Get(rows[0], "last_name"));
        // The embedded line break may come back as CRLF, so it is normalised before the
        // comparison.
        Assert.Equal("Улица 1\nСкопје", rows[0]["address"].Replace("\r\n", "\n"));
        // A null cell is written out empty and reads back as an empty string.
        Assert.Equal("", SchoolCsvService.Get(rows[1], "address"));
        Assert.Equal("VII-2", SchoolCsvService.Get(rows[1], "class_name"));

        // The second data row closes a quoted field and then continues with x; Read lets
        // MalformedLineException, the Microsoft.VisualBasic.FileIO error, reach the caller.
        File.WriteAllText(path, "number,first_name,last_name\n1,Ана,Петрова\n2,\"Марко\"x,Илиев\n");
        Assert.Throws<MalformedLineException>(() => SchoolCsvService.Read(path));
    }

    [Fact]
    public void OneRosterPackageLoadsTheFourFilesAndDropsInvalidRows()
    {
        var folder = Folder();
        // u3 has no given name and u4 has the administrator role; both rows are expected to be
        // dropped, leaving u1 and the teacher u2.
        File.WriteAllText(Path.Combine(folder, "users.csv"),
            "sourcedId,identifier,givenName,familyName,email,role\n" +
            "u1,100,Ана,Петрова,ana@example.org,student\n" +
            "u2,200,Марко,Илиев,marko@example.org,teacher\n" +
            "u3,300,,Без име,,student\n" +
            "u4,400,Гоце,Гоцев,,administrator\n");
        // The second class row has an empty sourcedId and is expected to be dropped.
        File.WriteAllText(Path.Combine(folder, "classes.csv"), "sourcedId,title,classCode,grades\nc1,VII-1,7A,07\n,Без ид,X,08\n");
        File.WriteAllText(Path.Combine(folder, "enrollments.csv"),
            "sourcedId,classSourcedId,userSourcedId,role\ne1,c1,u1,student\ne2,c1,u2,teacher\n");
        File.WriteAllText(Path.Combine(folder, "academicSessions.csv"), "sourcedId,title,startDate,endDate\ns1,2025/2026,2025-09-01,2026-06-10\n");

        // Invalid rows are dropped without being reported, since Errors stays empty here.
        var package = OneRosterPackage.Load(folder);

        Assert.Empty(package.Errors);
        Assert.Equal(["u1", "u2"], package.Users.Select(u => u.SourceId));
        Assert.True(package.Users[1].IsTeacher);
        Assert.Equal("c1", Assert.Single(package.Classes).SourceId);
        Assert.Equal("e1", Assert.Single(package.Enrollments).SourceId);
        // Session dates are parsed into DateTime values at midnight.
        var session = Assert.Single(package.AcademicSessions);
        Assert.Equal(new DateTime(2025, 9, 1), session.StartDate);
        Assert.Equal(new DateTime(2026, 6, 10), session.EndDate);
    }

    [Fact]
    public void OneRosterPackageReportsMissingFilesAndDuplicateIds()
    {
        var folder = Folder();
        File.WriteAllText(Path.Combine(folder, "users.csv"), "sourcedId,givenName,familyName,role\nu1,Ана,Петрова,student\n");
        // Only users.csv exists: each missing required file gives one error, in this order, and
        // academicSessions.csv is not reported, so that file is optional.
        Assert.Equal(["Missing required file: classes.csv", "Missing required file: enrollments.csv"], OneRosterPackage.Load(folder).Errors);

        // u1 and U1 collide, so sourcedId comparison ignores case; the error reports the id as u1.
        File.WriteAllText(Path.Combine(folder, "users.csv"), "sourcedId,givenName,familyName,role\nu1,Ана,Петрова,student\nU1,Марко,Илиев,teacher\n");
        File.WriteAllText(Path.Combine(folder, "classes.csv"), "sourcedId,title\nc1,VII-1\n");
        // An enrolments file with a header and no rows gives no error.
        File.WriteAllText(Path.Combine(folder, "enrollments.csv"), "sourcedId,classSourcedId,userSourcedId,role\n");
        Assert.Equal(["Duplicate sourcedId in users.csv: u1"], OneRosterPackage.Load(folder).Errors);
    }

    [Fact]
    public void SchoolDataRequestsNeedTheirInstitutionUnderCompanyGuid()
    {
        var school = Guid.NewGuid().ToString("D");
        var request = new JObject
        {
            ["companyGuid"] = school,
            ["action"] = "save_student",
            ["fields"] = new JObject { ["Student_ID"] = 12, ["First_Name"] = "Ана" }
        };
        // The institution named under companyGuid passes.
        AlmanacIdentityContract.ValidateRequest("almanac.school.data", request);

        // The same institution under company_id is refused, so the identity must sit under
        // companyGuid.
        var unnamed = (JObject)request.DeepClone();
        unnamed.Remove("companyGuid");
        unnamed["company_id"] = school;
        Assert.Throws<AlmanacIdentityException>(() => AlmanacIdentityContract.ValidateRequest("almanac.school.data", unnamed));

        var otherSchool = (JObject)request.DeepClone();
        // A Company_GUID inside fields that names another school is refused, so ids nested in the
        // fields are compared with the top-level one.
        otherSchool["fields"]!["Company_GUID"] = Guid.NewGuid().ToString("D");
        Assert.Throws<AlmanacIdentityException>(() => AlmanacIdentityContract.ValidateRequest("almanac.school.data", otherSchool));
    }

    [Fact]
    public void TeacherWorkspaceRepliesKeepOnlyCatalogColumnsOfTheAskedSchool()
    {
        var school = Guid.NewGuid().ToString("D");
        var request = new JObject { ["companyGuid"] = school, ["screen"] = "homework_assignments" };
        // Each reply carries a column outside the catalog (internal_note) and an extra audit_log
        // array, which the validation must strip.
        JObject Reply(string company) => new()
        {
            ["workspaceVersion"] = 1, ["role"] = 23, ["screen"] = "homework_assignments", ["company_guid"] = company,
            ["workspaceHash"] = new string('a', 64),
            ["classes"] = new JArray(new JObject { ["id"] = 1, ["name"] = "VII-1", ["internal_note"] = "x" }),
            ["subjects"] = new JArray(), ["staff"] = new JArray(), ["class_subjects"] = new JArray(),
            ["students"] = new JArray(new JObject { ["id"] = 5, ["first_name"] = "Ана", ["class_id"] = 1 }),
            ["audit_log"] = new JArray(new JObject { ["id"] = 9 })
        };

        // Validate returns a filtered copy: catalog columns stay, other columns and unexpected
        // top-level arrays are removed.
        var safe = SchoolWorkspaceService.Validate(request, Reply(school), false);
        Assert.Equal("VII-1", safe["classes"]![0]!.Value<string>("name"));
        Assert.Null(safe["classes"]![0]!["internal_note"]);
        Assert.Equal("Ана", safe["students"]![0]!.Value<string>("first_name"));
        Assert.Null(safe["audit_log"]);

        // A reply for another school is refused even when it is otherwise well-formed.
        Assert.Throws<AlmanacContractException>(() => SchoolWorkspaceService.Validate(request, Reply(Guid.NewGuid().ToString("D")), false));
        var withoutStaff = Reply(school);
        withoutStaff.Remove("staff");
        // A reply without the staff array is refused, so the listed arrays are required.
        Assert.Throws<AlmanacContractException>(() => SchoolWorkspaceService.Validate(request, withoutStaff, false));
    }

    [Fact]
    public void PartialSchoolArchiveOpensOnlyForItsSchoolAndPassword()
    {
        var school = new root.User_Connection { Company_ID = Guid.NewGuid().ToString("D") };
        var data = new root.Almanac_Structure_Data_Out { Company_GUID = school.Company_ID };
        data.Students.Add(new root.Almanac_Student { ID = 5, First_Name = "Ана", Last_Name = "Петрова" });
        // Create seals the school's data with the password, and it reopens only with the same
        // password and the same company.
        var package = PortableSchoolArchive.Create(data, school, "recovery password 16+");

        Assert.True(PortableSchoolArchive.IsPortable(package));
        var summary = PortableSchoolArchive.Verify(package, school, "recovery password 16+");
        Assert.Equal("Ана", Assert.Single(summary.Data.Students).First_Name);
        // A wrong password fails as InvalidDataException and a foreign school as
        // AlmanacIdentityException, so the two cases can be told apart.
        Assert.Throws<InvalidDataException>(() => PortableSchoolArchive.Verify(package, school, "another password 16+"));
        var other = new root.User_Connection { Company_ID = Guid.NewGuid().ToString("D") };
        Assert.Throws<AlmanacIdentityException>(() => PortableSchoolArchive.Verify(package, other, "recovery password 16+"));
        // Three arbitrary bytes are not taken as a portable archive.
        Assert.False(PortableSchoolArchive.IsPortable([1, 2, 3]));
    }

    [Fact]
    public void SchoolCatalogReadsItsShippedCatalogs()
    {
        Assert.NotEmpty(SchoolCatalogService.Subjects);
        Assert.NotEmpty(SchoolCatalogService.Sectors);
        // Sector "1" owns "1.x" but not "10.x" or "11.x".
        var first = SchoolCatalogService.QualificationsFor("1");
        Assert.NotEmpty(first);
        Assert.All(first, q => Assert.StartsWith("1.", q.Code));
        // An empty sector gives no qualifications.
        Assert.Empty(SchoolCatalogService.QualificationsFor(""));

        // A qualification with its own curriculum for the grade gets exactly those rows and hours.
        var vocational = SchoolCatalogService.RequiredSubjects("2.1", 10);
        Assert.NotEmpty(vocational);
        Assert.All(vocational, s => { Assert.Equal("2.1", s.Qualification); Assert.Equal(10, s.Year); Assert.True(s.Hours > 0); });

        // Without a qualification, grade 7 reads primary grade IV and grade 11 gymnasium grade II.
        var primary = SchoolCatalogService.RequiredSubjects("", 7).Select(s => s.Code).ToList();
        // The presence and absence of these codes show which grade table was read.
        Assert.Contains("TO", primary);
        Assert.DoesNotContain("ER", primary);
        var gymnasium = SchoolCatalogService.RequiredSubjects("", 11).Select(s => s.Code).ToList();
        Assert.Contains("FIZ", gymnasium);
        Assert.DoesNotContain("SOC", gymnasium);
        // The gymnasium rows carry zero hours.
        Assert.All(SchoolCatalogService.RequiredSubjects("", 11), s => Assert.Equal(0, s.Hours));
    }

    [Fact]
    public async Task AnEnrolmentSaveStoresItsContinuationUnderTheWritesMessageBeforeItIsAcknowledged()
    {
        var school = new root.User_Connection { Company_ID = Guid.NewGuid().ToString("D"), Role = root.User_Role.Direktor };
        var service = new SchoolStructureService(new root.User { ID = 7, Username = "school-enrolment", Password = "secret" }, school);
        // The recovery key is derived from the user name, the company and the form, and is passed
        // to the save so that a continuation can be looked up under it.
        var key = StudentEnrollmentRecovery.Key("school-enrolment", school.Company_ID, new { FirstName = "Ана", ClassId = 3 });

        // A host that keeps no journal rows, stores the continuation it is sent and answers the
        // student save with the new student's id.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/api/commands/";
        probe.Stop();
        using var host = new HttpListener();
        host.Prefixes.Add(url);
        host.Start();
        var endpoint = Environment.GetEnvironmentVariable(AlmanacApiClient.EndpointVariable);
        Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, url);
        var actions = new List<string>();
        JToken? stored = null;
        // write keeps the messageId of the save_student request, which the stored continuation
        // must reference as SaveRequestId.
        string? write = null;
        // An accept still waiting when one call ends takes the first request of the next call.
        Task<HttpListenerContext>? next = null;
        // Serves commands until the given call finishes, then awaits it so that any failure is
        // rethrown.
        async Task Answer(Task work)
        {
            while (!work.IsCompleted)
            {
                next ??= host.GetContextAsync();
                if (await Task.WhenAny(next, work, Task.Delay(10000)) != next) break;
                var context = await next;
                next = null;
                using var reader = new StreamReader(context.Request.InputStream);
                var request = JObject.Parse(await reader.ReadToEndAsync());
                var data = (JObject)request["data"]!;
                var action = data.Value<string>("action")!;
                var result = new JObject();
                // Write-recovery requests get an empty journal with the reserved entry echoed;
                // only enrollment_ actions are recorded from this operation.
                if (request.Value<string>("operation") == WriteRecovery.Operation)
                {
                    result["recoveryVersion"] = 1; result["entries"] = new JObject(); result["reserved"] = data["entry"]; result["replay"] = false;
                    // enrollment_read gets a null enrollment, so the service finds no continuation
                    // and saves; enrollment_save has its enrollment stored and echoed back.
                    if (action.StartsWith("enrollment_", StringComparison.Ordinal)) { actions.Add(action); result["enrollment"] = action == "enrollment_save" ? stored = data["enrollment"] : null; }
                }
                else
                {
                    // Every other operation is a school data command, and all of them are
                    // recorded.
                    actions.Add(action);
                    result["students"] = new JArray();
                    // Each data reply carries an audit block that echoes the request's messageId
                    // with the completed phase.
                    result["_audit"] = new JObject { ["version"] = 1, ["eventId"] = 41, ["messageId"] = request["messageId"], ["correlation"] = Guid.NewGuid().ToString("D"), ["source"] = "server", ["phase"] = "completed" };
                    // The host assigns the new student id 5, which the continuation must carry as
                    // StudentId.
                    if (action == "save_student") { result["saved_id"] = 5; write = request.Value<string>("messageId"); }
                }
                var answer = new JObject { ["schemaVersion"] = 1, ["messageId"] = request["messageId"], ["operation"] = request["operation"], ["sentAtUtc"] = DateTimeOffset.UtcNow.ToString("O"), ["status"] = "completed", ["data"] = result };
                await context.Response.OutputStream.WriteAsync(Encoding.UTF8.GetBytes(answer.ToString()));
                context.Response.Close();
            }
            await work;
        }
        try
        {
            // ReadAsync runs first; its two read commands are the first two recorded actions.
            await Answer(service.ReadAsync());
            // Class 3, year 2 and the enroll_student action are expected back unchanged in the
            // stored continuation.
            await Answer(service.SaveStudentForEnrollmentAsync(new root.Almanac_Structure_Data_In { Action = "save_student", First_Name = "Ана", Last_Name = "Петрова" }, key, 3, 2, "enroll_student"));
        }
        finally
        {
            Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, endpoint);
        }

        // The save is sent only after no continuation was found under the key, and the
        // continuation is stored before the write is acknowledged.
        Assert.Equal(["read", "read", "enrollment_read", "save_student", "enrollment_save"], actions);
        // The continuation joins the host's new student id with the class, year and action of the
        // enrolment.
        Assert.NotNull(stored);
        Assert.Equal(5, stored.Value<long>("StudentId"));
        Assert.Equal(3, stored.Value<long>("ClassId"));
        Assert.Equal(2, stored.Value<long>("YearId"));
        Assert.Equal("enroll_student", stored.Value<string>("Action"));
        // SaveRequestId ties the continuation to the exact save_student message the host
        // acknowledged.
        Assert.Equal(write, stored.Value<string>("SaveRequestId"));
    }
}
