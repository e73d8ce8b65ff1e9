using Almanac;
using Newtonsoft.Json.Linq;
using root;
using Xunit;

namespace Almanac.Tests;

/// <summary>The access check every kindergarten and centre request passes before it is sent.</summary>
public class KindergartenAccessTests
{
    static readonly JObject Managing = new() { ["canManage"] = true, ["canPrepareAdmissions"] = true };

    [Fact]
    public void AProfileReadAndAFinanceReadPassAndAnUnlistedActionIsRefused()
    {
        // The institution profile, the first request of every workspace.
        DesktopAccessPolicy.RequireKindergarten(User_Role.Owner, new JObject { ["action"] = "profile" }, null!);
        // A centre finance read, checked against the finance contract's reads.
        DesktopAccessPolicy.RequireKindergarten(User_Role.Owner, new JObject
        {
            ["companyGuid"] = "3f2504e0-4f89-11d3-9a0c-0305e82c3301", ["action"] = "center_finance_options",
            ["expectedActorUserId"] = 7, ["expectedActorRole"] = (int)User_Role.Owner,
        }, Managing);
        // An admission action the policy does not list.
        Assert.Throws<DesktopAccessException>(() => DesktopAccessPolicy.RequireKindergarten(User_Role.Owner,
            new JObject { ["action"] = "admission_child", ["childId"] = "5" }, Managing));
    }

    [Fact]
    public void ATeacherMayReadComplaints()
    {
        DesktopAccessPolicy.RequireKindergarten(User_Role.Teacher, new JObject { ["action"] = "complaint_page", ["page"] = 0 }, null!);
        Assert.Throws<DesktopAccessException>(() => DesktopAccessPolicy.RequireKindergarten(User_Role.Parent, new JObject { ["action"] = "complaint_page", ["page"] = 0 }, null!));
    }

    [Fact]
    public void TheAdmissionSaveAsTheEditorSendsItPassesForAPreparingRole()
    {
        // The request AdmissionEditor.SaveAsync sends: the record's id, revision and request id,
        // the kind, parent and enrolment, and the form's fields.
        var request = new JObject
        {
            ["id"] = 0, ["revision"] = 0, ["requestId"] = "0f8fad5b-d9cb-469f-a165-70867728950e", ["kind"] = "application",
            ["parentId"] = 0, ["enrollmentId"] = 0, ["fields"] = new JObject { ["first_name"] = "Ана", ["year"] = "2025/2026" },
            ["action"] = "admission_save",
        };
        DesktopAccessPolicy.RequireKindergarten(User_Role.Direktor, request, Managing);
        Assert.Throws<DesktopAccessException>(() => DesktopAccessPolicy.RequireKindergarten(User_Role.Direktor, request, new JObject { ["canManage"] = true }));
    }
}
