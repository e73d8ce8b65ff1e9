/*
 * Guards an edit against concurrent changes by keeping a canonical copy of every array-valued
 * property of the last read result, together with a clone of the request that produced it. Capture
 * must run first: PrepareRead and RequireSame throw a conflict exception until a capture holding
 * at least one array exists. RequireSame compares a fresh read with the stored copy and drops the
 * copy on any difference. Saved then replaces the copy with the arrays returned by the save. The
 * same file also holds the role checks that decide which school modules a user may open.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Linq;

namespace Almanac
{
    internal sealed class SchoolEditSnapshot
    {
        /// <summary>
        /// Null or empty means no usable baseline, and every guarded operation then demands a
        /// refresh.
        /// </summary>
        JObject? _projection;

        internal JObject? ReadRequest { get; private set; }

        internal void Capture(JObject request, JObject result)
        {
            ReadRequest=(JObject)request.DeepClone();
            _projection=Projection(result);
        }

        internal void Invalidate()
        {
            _projection=null;
        }

        internal JObject PrepareRead()
        {
            if(_projection==null||_projection.Count==0||ReadRequest==null)throw new AlmanacEditConflictException("client-school-refresh-required");
            return (JObject)ReadRequest.DeepClone();
        }

        internal void RequireSame(JObject fresh)
        {
            // Each stored array must still be present as an array in the fresh result and equal
            // after canonicalization. Properties present only in the fresh result are not
            // compared.
            if(_projection==null||_projection.Count==0||_projection.Properties().Any(p=>!(fresh[p.Name] is JArray)||!JToken.DeepEquals(p.Value,Collection((JArray)fresh[p.Name]!))))
            {
                Invalidate();
                throw new AlmanacEditConflictException("client-school-edit-conflict");
            }
        }

        internal void Saved(JObject result)
        {
            // Without a baseline the save result is ignored, so a later RequireSame still fails
            // until the next Capture.
            if(_projection==null)return;
            // The baseline is refreshed only if the save returned every tracked collection. One
            // missing collection discards the baseline entirely.
            if(_projection.Properties().All(p=>result[p.Name] is JArray))
            {
                _projection=new JObject(_projection.Properties().Select(p=>new JProperty(p.Name,Collection((JArray)result[p.Name]!))));
                return;
            }
            Invalidate();
        }

        /// <summary>
        /// Non-array properties such as counters or messages are ignored, so they never cause a
        /// conflict.
        /// </summary>
        static JObject Projection(JObject result)=>new(result.Properties().Where(p=>p.Value is JArray).OrderBy(p=>p.Name,System.StringComparer.Ordinal).Select(p=>new JProperty(p.Name,Collection((JArray)p.Value))));
        /// <summary>
        /// Rows are sorted by their compact JSON text, so two arrays holding the same rows in a
        /// different order compare equal.
        /// </summary>
        static JArray Collection(JArray rows)=>new(rows.Select(Canonical).OrderBy(item=>item.ToString(Formatting.None),System.StringComparer.Ordinal));
        /// <summary>
        /// Object keys are sorted recursively, so {"b":1,"a":2} becomes {"a":2,"b":1}. Nested
        /// arrays keep their order and only have their elements canonicalized.
        /// </summary>
        static JToken Canonical(JToken? value)=>value is JObject obj?new JObject(obj.Properties().OrderBy(p=>p.Name,System.StringComparer.Ordinal).Select(p=>new JProperty(p.Name,Canonical(p.Value)))):value is JArray arr?new JArray(arr.Select(Canonical)):value!.DeepClone();
    }
    public static class SchoolModuleAccess
    {
        public static bool IsAdministrator(root.User_Role role)=>role is root.User_Role.Owner or root.User_Role.Manager or root.User_Role.Direktor;
        public static bool CanOpenStructure(root.User_Role role)=>DesktopAccessPolicy.Allows(role,"administration");
        /// <summary>
        /// Administrators bypass the portal policy, but CanOpenStructure has no such bypass.
        /// </summary>
        public static bool CanOpenStudentPortal(root.User_Role role)=>IsAdministrator(role)||DesktopAccessPolicy.Allows(role,"student_portal");
        public static bool CanOpenParentPortal(root.User_Role role)=>IsAdministrator(role)||DesktopAccessPolicy.Allows(role,"parent_portal");
        public static bool CanOpenAdaptivePractice(root.User_Role role)=>IsAdministrator(role)||DesktopAccessPolicy.Allows(role,"student_portal");
        public static bool CanOpenStructureModule(root.User_Role role,string moduleKey)
        {
            // The guardians module additionally needs read access to guardianship data. Only the
            // seven keys listed next are accepted, and any other key is refused.
            bool allowed=CanOpenStructure(role)&&(moduleKey!="guardians"||SensitiveDataAccess.Allows(role,"guardianship",SensitiveDataAccess.Operation.Read));
            if(allowed)allowed=moduleKey is "academic_years" or "classes" or "subjects" or "students" or "teaching" or "staff" or "guardians";
            return allowed;
        }
    }

}
