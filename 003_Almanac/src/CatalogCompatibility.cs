/*
 * Checks that a module definition from the server profile matches the client's built-in catalog,
 * and derives the definition the client should use. Modules picks the local catalog from the
 * profile's institution type. Require and Summary compare modules only through Wire, a normalized
 * projection, so the two sides can differ in other properties without counting as a mismatch.
 * EffectiveDefinition finds the advertised module, runs Require in "read" mode, then returns a
 * clone of the local entry whose readOnly flag is the OR of both sides.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Windows.ApplicationModel;
using Windows.Graphics;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.UI;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WinRT.Interop;

namespace Almanac
{
  internal static class CatalogCompatibility
  {
    internal const string Mismatch = "Клиентскиот и серверскиот каталог не се усогласени за оваа функција. Потребен е соодветен пакет; зачувувањето не е испратено.";
    /// <summary>
    /// Only the exact type "education_center" selects the center catalog; any other value, or a
    /// missing one, falls back to the default definitions.
    /// </summary>
    private static JArray Modules(JObject profile) => profile.Value<string>("institutionType")=="education_center" ? KindergartenService.CenterDefinitions : KindergartenService.Definitions;
    internal static void Require(JObject profile, JObject published, string action)
    {
      var local = Modules(profile).OfType<JObject>().FirstOrDefault(m=>m.Value<string>("key")==published.Value<string>("key"));
      // A module the server advertises but the client lacks fails the same way as a shape
      // difference.
      if (local==null || !JToken.DeepEquals(Wire(local), Wire(published))) throw new AlmanacContractException(Mismatch,false);
      // Write actions are refused when either side marks the module readOnly; "read" and other
      // actions pass this check.
      if ((action=="save"||action=="finalize"||action=="archive") && (local.Value<bool?>("readOnly")==true || published.Value<bool?>("readOnly")==true)) throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.",false);
    }
    internal static JObject EffectiveDefinition(JObject profile,JObject local)
    {
      var published=(profile["modules"] as JArray ?? new JArray()).OfType<JObject>().FirstOrDefault(m=>m.Value<string>("key")==local.Value<string>("key")); if(published==null) throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.",false);
      // The First call cannot miss here, because Require already found a local module with the
      // same key. The clone keeps the catalog entry itself unchanged.
      Require(profile,published,"read"); var effective=(JObject)Modules(profile).OfType<JObject>().First(m=>m.Value<string>("key")==local.Value<string>("key")).DeepClone(); effective["readOnly"]=effective.Value<bool?>("readOnly")==true||published.Value<bool?>("readOnly")==true; return effective;
    }
    internal static JObject Summary(JObject profile)
    {
      var server=(profile["modules"] as JArray ?? new JArray()).OfType<JObject>().ToArray(); var result=new JObject();
      // Each local module gets one status: "not-advertised" when the server lists no module with
      // its key, else "matching" or "mismatch" by Wire. Server-only modules are not reported.
      foreach(var local in Modules(profile).OfType<JObject>()){ var published=server.FirstOrDefault(m=>m.Value<string>("key")==local.Value<string>("key")); result[local.Value<string>("key")]=published==null?"not-advertised":(JToken.DeepEquals(Wire(local),Wire(published))?"matching":"mismatch");}
      return result;
    }
    /// <summary>
    /// Missing values are normalized: type defaults to "text", ref to "", and flags to false.
    /// Fields are sorted by key and option values ordinally, so two definitions listing fields or
    /// options in different orders still compare equal. Labels and other properties are dropped.
    /// </summary>
    private static JObject Wire(JObject module)=>new JObject{["key"]=module["key"]?.DeepClone(),["periodIndependent"]=module.Value<bool?>("periodIndependent")==true,["fields"]=new JArray(((module["fields"] as JArray ?? new JArray()).OfType<JObject>().OrderBy(f=>f.Value<string>("key"),StringComparer.Ordinal).Select(f=>new JObject{["key"]=f["key"]?.DeepClone(),["type"]=f.Value<string>("type")??"text",["required"]=f.Value<bool?>("required")==true,["ref"]=f.Value<string>("ref")??"",["options"]=new JArray((f["options"] as JArray ?? new JArray()).OfType<JObject>().Select(o=>o.Value<string>("value")??"").Order(StringComparer.Ordinal))})))};
  }
}
