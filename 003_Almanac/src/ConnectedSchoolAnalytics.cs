/*
 * Collects headline counts from each school in the user's list whose role is administrator and may
 * open the structure. EligibleSchools filters the almanac.schools items and throws
 * AlmanacIdentityException when an institution ID appears twice. ReadAsync requires the current
 * school to be eligible, then reads each school's structure in turn and checks that its GUID
 * matches the requested school.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

/// <summary>Reads non-personal headline figures from schools where the user manages the structure.</summary>
internal static class ConnectedSchoolAnalytics
{

	internal sealed record Summary(String School,Int32 Students,Int32 Classes,Int32 Attempts,Int32 Correct
	);

	internal static IReadOnlyList<User_Connection> EligibleSchools(JArray schools)
	{
		var unique=new Dictionary<Guid,User_Connection>();
		foreach (var item in schools.OfType<JObject>())
		{
			// A missing role becomes 0 before both role checks.
			var role=(User_Role)item.Value<Int32?>("role").GetValueOrDefault();
			if (item.Value<String>("institutionType")!="school"||!SchoolModuleAccess.IsAdministrator(role)||
			!SchoolModuleAccess.CanOpenStructure(role))
			{
				continue;
			}
			var id=InstitutionId.Read(item.Value<String>("guid"));
			if (!unique.TryAdd(id.Value,new User_Connection
			{
				Company_ID=id.WireValue,Short_Name=item.Value<String>("shortName"),Role=role
			}))
			{
				throw new AlmanacIdentityException(false);
			}
		}
		return [..unique.Values];
	}
	internal static async Task<IReadOnlyList<Summary>> ReadAsync(User user,String currentSchool)
	{
		var schools=EligibleSchools((JArray)(await AlmanacApiClient.SendAsync(user,"almanac.schools",new { })!)["items"]!);
		if (!schools.Any(school=>InstitutionId.Same(school.Company_ID,currentSchool)))
		{
			throw new DesktopAccessException();
		}
		var summaries=new List<Summary>();
		foreach (var school in schools)
		{
			var data=await new SchoolStructureService(user,school).ReadAsync();
			InstitutionId.Read(data.Company_GUID);
			AlmanacIdentityContract.RequireSameInstitution(data.Company_GUID,school.Company_ID);
			var students=data.Students.Select(student=>student.ID).ToHashSet();
			// Only attempts by listed students count; with students 1 and 2, attempts by 1, 2 and
			// 9 give Attempts 2.
			var attempts=data.Practice_Attempts.Where(attempt=>students.Contains(attempt.Student_ID)).ToList();
			summaries.Add(new Summary(school.Short_Name??"",students.Count,data.Classes.Select(item=>item.ID)
				.Distinct().Count(),attempts.Count,attempts.Count(attempt=>attempt.Correct)
));
		}
		return summaries;
	}
}
