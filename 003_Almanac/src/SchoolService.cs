/*
 * Creates and updates schools through the API. Creation first looks up any pending request id in
 * WriteRecovery and asks the status endpoint about it before starting a new one. If the creation
 * call fails on the network or is cancelled, it queries the status of the new request id. Outcomes
 * that stay uncertain return a failure that includes the request id. An update checks governance
 * access and that the update targets the connection's own institution.
 */
using System;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

public sealed class SchoolService
{
    const int CreateNewCompany = 140;
    const int UpdateCompanyData = (int)Operation_Type.Update_Company;

    public async Task<Data_Out> CreateAsync(User user, string shortName, string wholeName, string city, string address, string institutionType = "school")
    {
        var bindingScope = WriteRecovery.Scope(user.Username, "root.data", JObject.FromObject(new { request = new { Operation_Type = CreateNewCompany } }));
        var previousId = WriteRecovery.PendingId(bindingScope);
        // A pending id that completed returns its school GUID as success. A failed one allows a
        // new request. Any other status blocks creation and returns the pending id.
        if (previousId != null) {
            var status = await AlmanacApiClient.SendAsync(user, "almanac.school.creation.status", new {requestId=previousId});
            if (status.Value<string>("status") == "completed") return new Data_Out { Success=true, New_Company_Result=new New_Company_Data_Out { GUID=status.Value<string>("schoolGuid") } };
            if (status.Value<string>("status") != "failed") return new Data_Out { Success=false, Message=$"Исходот е неизвесен. Провери статус пред ново барање. ID: {previousId}" };
        }
        var requestId = Guid.NewGuid();
        try {
            // A blank wholeName falls back to shortName; for example, a value of " " sends
            // shortName as wholeName.
            var response=await AlmanacApiClient.SendAsync(user,"root.data",new{request=new{Operation_Type=CreateNewCompany,institutionType,school=new{shortName,wholeName=string.IsNullOrWhiteSpace(wholeName)?shortName:wholeName,city,location=address}}},requestId);
            return response.ToObject<Data_Out>() ?? new Data_Out { Success=false };
        } catch (Exception ex) when (ex is System.Net.Http.HttpRequestException or TaskCanceledException) {
            try { var status=await AlmanacApiClient.SendAsync(user,"almanac.school.creation.status",new{requestId});
                if (status.Value<string>("status") == "completed") return new Data_Out { Success=true, New_Company_Result = new New_Company_Data_Out { GUID=status.Value<string>("schoolGuid") } };
            } catch (Exception statusEx) when (statusEx is System.Net.Http.HttpRequestException or TaskCanceledException or InvalidOperationException) { }
            return new Data_Out { Success = false, Message = $"Исходот е неизвесен. Провери статус пред ново барање. ID: {requestId}" };
        }
    }
    public Task<Data_Out> UpdateAsync(User user, User_Connection school, Update_Company_Data update)
        => UpdateViaApiAsync(user, school, update);

    static async Task<Data_Out> UpdateViaApiAsync(User user, User_Connection school, Update_Company_Data update)
    {
        // This check sits outside the try, so an access denial propagates as an exception. Later
        // errors are turned into a failed Data_Out that carries the exception message.
        DesktopAccessPolicy.Require(school.Role, "governance");
        try {
            AlmanacIdentityContract.RequireSameInstitution(update.Company_GUID, school.Company_ID);
            var fields = AlmanacApiClient.Fields(update);
            // After the match check, Company_GUID is overwritten with the connection's id.
            fields["Company_GUID"] = school.Company_ID;
            var response = await AlmanacApiClient.SendAsync(user, "root.data", new { request = new { Operation_Type = UpdateCompanyData, Update_Company_Data = fields } });
            return response.ToObject<Data_Out>() ?? new Data_Out { Success = false };
        } catch (Exception ex) {
            return new Data_Out { Success = false, Message = ex.Message };
        }
    }
}
