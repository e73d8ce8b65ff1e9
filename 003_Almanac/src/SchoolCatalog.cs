/*
 * Loads four JSON catalogs (subjects, sectors, qualifications and the specialized curriculum) from
 * the Catalogs folder beside the application, each the first time it is asked for, and answers
 * filtered queries over them. When the specialized curriculum has no entry for a qualification and
 * year, RequiredSubjects falls back to the mandatory subjects of the general subject catalog,
 * whose grade ranges are written as Roman numerals.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;

namespace Almanac
{
/// <summary>
/// ToString returns only the name, so a list bound to these records shows the readable label and
/// not the code.
/// </summary>
public sealed record CatalogSector(string Code, string Name){public override string ToString()=>Name;}
public sealed record CatalogQualification(string Code, string Name, string Level){public override string ToString()=>Name;}
public sealed record CurriculumSubject(string Qualification, int Year, string Code, string Title, int Hours);

/// <summary>Bildungskataloge: Fächer, Berufsgruppen, Qualifikationen und Fachlehrpläne.</summary>
public static class SchoolCatalogService
{
 static readonly JsonSerializerOptions JsonOptions=new(){PropertyNameCaseInsensitive=true};
 /// <summary>
 /// Each Lazy defers the file read to the first access of its property, so a missing or malformed
 /// catalog fails there and not at type initialization.
 /// </summary>
 static readonly System.Lazy<IReadOnlyList<CatalogSubject>> SubjectsData=new(()=>Load<CatalogSubject>("subjects.json"));
 static readonly System.Lazy<IReadOnlyList<CatalogSector>> SectorsData=new(()=>Load<CatalogSector>("sectors.json"));
 static readonly System.Lazy<IReadOnlyList<CatalogQualification>> QualificationsData=new(()=>Load<CatalogQualification>("qualifications.json"));
 static readonly System.Lazy<IReadOnlyList<CurriculumSubject>> CurriculumData=new(()=>Load<CurriculumSubject>("specialized-curriculum.json"));
 public static IReadOnlyList<CatalogSubject> Subjects=>SubjectsData.Value;
 public static IReadOnlyList<CatalogSector> Sectors=>SectorsData.Value;
 public static IReadOnlyList<CatalogQualification> Qualifications=>QualificationsData.Value;
 /// <summary>
 /// A blank sector code yields an empty list. Otherwise the match is on an ordinal prefix ending in
 /// a dot, so sector "01" matches "01.3" but not "013.1".
 /// </summary>
 public static IReadOnlyList<CatalogQualification> QualificationsFor(string sectorCode)=>Qualifications.Where(item=>!string.IsNullOrWhiteSpace(sectorCode)&&item.Code.StartsWith(sectorCode+".",System.StringComparison.Ordinal)).ToList();
 public static IReadOnlyList<CatalogSubject> FilterSubjects(string level,string type)=>Subjects.Where(item=>item.Level==level&&item.Type==type).ToList();
 public static IReadOnlyList<CurriculumSubject> RequiredSubjects(string qualificationCode,int grade)
 {
  var exact=CurriculumData.Value.Where(item=>item.Qualification==qualificationCode&&item.Year==grade).ToList();
  if(exact.Count>0)return exact;
  // Fallback when no exact curriculum row exists. A blank qualification means general schooling:
  // grades up to 9 use the primary level and higher grades the gymnasium level. Any other
  // qualification uses the vocational level.
  var level=string.IsNullOrWhiteSpace(qualificationCode)?(grade<=9?"PrimaryLevel":"GymnasiumLevel"):"VocationalLevel";
  // Gymnasium grades are renumbered from 1, so grade 10 becomes 1 (I). Vocational grades are
  // capped at 4, so grade 6 is looked up as 4.
  var catalogGrade=level=="GymnasiumLevel"?grade-9:System.Math.Min(grade,4);
  // Fallback rows carry 0 hours because the general subject catalog supplies none, and a null
  // qualification is stored as an empty string.
  return Subjects.Where(item=>item.Level==level&&item.Type=="MandatoryType"&&GradeIncluded(item.Grades,catalogGrade)).Select(item=>new CurriculumSubject(qualificationCode??string.Empty,grade,item.Code,item.Title,0)).ToList();
 }
 /// <summary>
 /// A range such as "V-IX" gives 5 to 9. A single numeral such as "III" gives 3 to 3.
 /// </summary>
 static bool GradeIncluded(string range,int grade){var parts=range.Split('-',2);var low=RomanToInt(parts[0]);var high=parts.Length==2?RomanToInt(parts[1]):low;return grade>=low&&grade<=high;}
 static int RomanToInt(string roman){var values=new Dictionary<char,int>{['I']=1,['V']=5,['X']=10};var sum=0;for(int i=0;i<roman.Length;i++){if(!values.TryGetValue(char.ToUpperInvariant(roman[i]),out var value))return 0;sum+=i+1<roman.Length&&values.GetValueOrDefault(char.ToUpperInvariant(roman[i+1]))>value?-value:value;}return sum;}
 static IReadOnlyList<T> Load<T>(string name)
    {
        // A file whose JSON is the literal null makes Deserialize return null, which is turned
        // into an exception. A missing file throws from ReadAllText.
        return JsonSerializer.Deserialize<List<T>>(File.ReadAllText(Path.Combine(AppContext.BaseDirectory,"Catalogs",name)),JsonOptions)
            ?? throw new InvalidOperationException("Catalog is empty: "+name);
    }
}

}
