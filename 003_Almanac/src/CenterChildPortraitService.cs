using Newtonsoft.Json.Linq;
namespace Almanac;
internal sealed class CenterChildPortraitService
{
    private SchoolModuleNavigation nav;private KindergartenService api;
    private const string Prefix="data:image/jpeg;base64,";internal const string Capability="centerChildPortraitVersion";
    private const string Incompatible="Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";
    /// <summary>
    /// Image holds the full data URL, or null when no portrait is stored.
    /// </summary>
    internal sealed record Portrait(int Revision,string? Image);
    public CenterChildPortraitService(SchoolModuleNavigation navigation,KindergartenService service)
    {nav=navigation;api=service;}
    internal Task<Portrait> ReadAsync(long childId)=>SendAsync(
        "center_child_portrait_get",childId,new());
    internal Task<Portrait> SaveAsync(long childId,int expectedRevision,string image)
    {
        // An empty image clears the portrait and is sent as null; otherwise it must be a JPEG data
        // URL.
        if(image.Length>0&&!image.StartsWith(Prefix,StringComparison.Ordinal))
            throw new AlmanacValueException(false);
        return SendAsync("center_child_portrait_set",childId,new()
        {["expectedRevision"]=expectedRevision,
         ["jpeg"]=image.Length==0?JValue.CreateNull():new JValue(image[Prefix.Length..])});
    }
    internal async Task<string> DisplayAsync(string module,long childId,bool enabled)
    {if(module=="ec_children"&&enabled)
     {var v=await ReadAsync(childId);if(v.Revision>0)return v.Image??"";}
     return await ChildPortraitStore.ReadAsync(nav,module,childId);}
    /// <summary>
    /// Looks in the background for the portrait this profile keeps of a child whose server keeps
    /// none; Changed is true when it differs from the portrait saved with the record, so the view
    /// that asked, of the given size, is drawn again.
    /// </summary>
    internal async Task<(bool Changed,string? Image)> EnsureAsync(JObject child,long childId,ChildPortraitSize size)
    {var image=await ChildPortraitStore.ReadAsync(nav,KindergartenService.IsEducationCenter(nav.School.Company_ID)?"ec_children":"children",childId);
     return (image is {Length:>0}&&image!=NativeChildIdentity.SavedPortrait(child),image);}
    private async Task<Portrait> SendAsync(string action,long childId,JObject request)
    { request["childId"]=childId;request["expectedActorUserId"]=nav.User.ID;
      request["expectedActorRole"]=(int)nav.School.Role;
      var r=await api.PortalAsync(action,request);
      // The reply must echo the requested child and carry a non-negative integer revision and a
      // string or null image.
      if(r["childId"]?.Type!=JTokenType.Integer||r.Value<long>("childId")!=childId||
         r["revision"]?.Type!=JTokenType.Integer||r.Value<int>("revision")<0||
         r["jpeg"]?.Type is not(JTokenType.String or JTokenType.Null))
          throw new AlmanacContractException(Incompatible,false);
      var image=r.Value<string>("jpeg");
      return new(r.Value<int>("revision"),image==null?null:Prefix+image);}
}
/// <summary>
/// The view a portrait is shown in; the child dossier shows it large.
/// </summary>
internal enum ChildPortraitSize{Large}
