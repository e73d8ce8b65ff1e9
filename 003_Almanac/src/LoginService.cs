/*
 * Signs a user in with two authenticated API calls, one for the profile and one for the school
 * list, and turns the JSON replies into a User with one connection per school. On success it
 * returns the user and connections. Any failure returns a failed result carrying the exception
 * message instead of throwing, and credential errors also clear the remembered login.
 */
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

public sealed class LoginService
{
    /// <summary>
    /// The profile request runs before the schools request, so a rejected login fails on the first
    /// call and the second call is never sent.
    /// </summary>
    public async Task<Data_Out_Login> LoginAsync(string username, string password)
    {
        try
        {
            JObject profile = await AlmanacApiClient.SendAsync(username, password, "user.me", new { });
            JObject schools = await AlmanacApiClient.SendAsync(username, password, "almanac.schools", new { });
            User user = new()
            {
                ID = profile.Value<int>("userId"),
                Username = profile.Value<string>("username") ?? username,
                Password = password,
                Name = profile.Value<string>("name"),
                Surname = profile.Value<string>("surname"),
                EMail = profile.Value<string>("email"),
                Language_ID = profile.Value<int?>("languageId"),
                Image_Data = profile.Value<string>("profilePicture")
            };
            // A reply without an items array gives zero connections but still counts as a
            // successful login.
            foreach (JObject school in schools["items"]?.OfType<JObject>() ?? Array.Empty<JObject>())
            {
                Company company = new()
                {
                    GUID = school.Value<string>("guid"),
                    Short_Name = school.Value<string>("shortName"),
                    Whole_Name = school.Value<string>("wholeName"),
                    Phone = school.Value<string>("phone"),
                    EMail = school.Value<string>("email"),
                    Address = school.Value<string>("address"),
                    City = school.Value<string>("city"),
                    Number = school.Value<string>("number"),
                    PID = school.Value<string>("pid"),
                    Tax_Number = school.Value<string>("taxNumber"),
                    Image_Data = school.Value<string>("logo")
                };
                user.Connections.Add(new()
                {
                    Company_ID = school.Value<string>("guid"),
                    Short_Name = school.Value<string>("shortName"),
                    City = school.Value<string>("city"),
                    Logo = school.Value<string>("logo"),
                    Phone = school.Value<string>("phone"),
                    Mail = school.Value<string>("email"),
                    Address = school.Value<string>("address"),
                    Company = company,
                    Role = (User_Role?)school.Value<int?>("role") ?? default,
                    User_OK = true,
                    Company_OK = true
                });
            }
            return new Data_Out_Login { Success = true, User = user, Connection = user.Connections };
        }
        catch (AlmanacApiException exception) when (exception.Code is "invalid-credentials" or "invalid-password" or "user-disabled" or "account-disabled" or "user-not-found")
        {
            // Only these error codes clear the remembered login; other API errors fall to the
            // general catch below and leave it in place.
            RememberedLogin.Clear();
            return new Data_Out_Login { Success = false, Message = exception.Message };
        }
        catch (Exception exception)
        {
            return new Data_Out_Login { Success = false, Message = exception.Message };
        }
    }
}
