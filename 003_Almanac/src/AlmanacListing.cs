/*
 * Reads a paged listing through a caller-supplied reader into one list, or throws
 * AlmanacContractException instead of returning partial data. ReadAllAsync requests pages 0, 1, 2
 * and so on, and passes each result to Page for a shape check. A page fails that check if its
 * number differs from the one requested, if any item is not an object, or if it reports more rows
 * while holding fewer than PageSize. Every row needs a distinct positive integer id and is
 * deep-cloned.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Text.Json.Serialization;

namespace Almanac;

internal static class AlmanacListing
{
   internal const int PageSize = 100;
   internal const int MaximumRows = 100_000;
   internal const string Incomplete = "Листата не е целосна или е променета при читањето. Освежете пред извоз или печатење.";
   internal const string TooLarge = "Изборот надминува 100000 записи. Ограничете ја годината или периодот; не е создаден делумен извештај.";

   internal static JArray Page(JObject result, int expectedPage)
   {
      if (result["items"] is not JArray rows || result["hasMore"] is not JValue {Type: JTokenType.Boolean} more || result["page"] is not JValue {Type: JTokenType.Integer} page || result.Value<long>("page") != expectedPage || rows.Count > PageSize || rows.Any(item => item is not JObject) || (result.Value<bool>("hasMore") && rows.Count != PageSize))
         throw new AlmanacContractException(Incomplete, false);
      return rows;
   }

   internal static async Task<List<JObject>> ReadAllAsync(Func<int, Task<JObject>> read)
   {
      var rows = new List<JObject>();
      var ids = new HashSet<long>();
      for (var page = 0;; page++)
      {
         var result = await read(page);
         foreach (JObject item in Page(result, page))
         {
            if (item["id"] is not JValue {Type: JTokenType.Integer} id || item.Value<long>("id") is <= 0 || !ids.Add(item.Value<long>("id")))
               throw new AlmanacContractException(Incomplete, false);
            if (rows.Count == MaximumRows)
               throw new AlmanacContractException(TooLarge, false);
            rows.Add((JObject)item.DeepClone());
         }
         if (!result.Value<bool>("hasMore"))
            return rows;
         // The read stops once MaximumRows rows are held and the server still reports more, so
         // exactly 100000 rows succeed only when the last page has hasMore false.
         if (rows.Count == MaximumRows)
            throw new AlmanacContractException(TooLarge, false);
      }
   }
}
