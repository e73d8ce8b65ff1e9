/*
 * Wraps the center-visit portal actions for one user and school connection, stamping each request
 * with the actor's institution, ID and role and sending it through KindergartenService. Each
 * public method builds a JObject with Request and passes it to Send, which re-checks access before
 * and after the await. SaveAsync replays a preview, then throws AlmanacContractException unless
 * the saved item echoes what the preview proposed.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;


internal sealed class CenterVisitService
{
	private User _user;
	private User_Connection _school;
	private readonly KindergartenService _api;
	/// <summary>
	/// Identity snapshot taken at construction; Require compares the live user and connection
	/// against it, so later changes to those shared objects block requests.
	/// </summary>
	private readonly Int32 _actor;
	private readonly User_Role _role;
	private readonly String _company;
	private readonly String _username;
	private Boolean _active;
	/// <summary>
	/// Incremented with Interlocked and read with Volatile, because Invalidate may run while a Send
	/// is still awaiting the portal.
	/// </summary>
	private Int32 _epoch;

	public CenterVisitService(User user, User_Connection school)
	{
		_user = user;
		_school = school;
		_api = new KindergartenService(_user, _school);
		_actor = _user.ID;
		_role = _school.Role;
		_company = _school.Company_ID;
		_username = _user.Username;
		_active = true;
	}

	/// <summary>
	/// Makes every request issued before this call fail when its response arrives, and blocks new requests.
	/// </summary>
	internal void Invalidate()
	{
		_active = false;
		Interlocked.Increment(ref _epoch);
	}

	private void Require()
	{
		// Fails once invalidated, when the user ID, role or case-insensitive username no longer
		// match the snapshot, or when the current role is not an administrator role.
		if (!_active || _user.ID != _actor || _school.Role != _role || !String.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase) ||
		!SchoolModuleAccess.IsAdministrator(_school.Role))
		{
			throw new DesktopAccessException();
		}
		AlmanacIdentityContract.RequireSameInstitution(_company, _school.Company_ID);
		DesktopAccessPolicy.Require(_role, "center_visits");
	}

	private JObject Request(String action)
	{
		Require();
		return new JObject
		{
			["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,["expectedActorUserId"]=_actor,
			["expectedActorRole"]=(Int32)_role
		};
	}

	private async Task<JObject> Send(JObject q)
	{
		Require();
		CenterVisitContract.ValidateInput(q);
		// Captured before the await and compared afterwards, so a response is rejected when the
		// epoch changed while the call was pending.
		var requestEpoch=Volatile.Read(ref _epoch);
		var response=await _api.PortalAsync(q.Value<String>("action")!,q);
		Require();
		if (requestEpoch!=Volatile.Read(ref _epoch))
		{
			throw new DesktopAccessException();
		}
		return response;
	}

	internal Task<JObject> SourcesAsync(long before=0)
	{
		var q=Request("center_visit_sources");
		q["beforeId"]=before;
		return Send(q);
	}

	internal Task<JObject> PageAsync(String mode,String date,long before=0)
	{
		var q=Request("center_visit_page");
		q["mode"]=mode;
		q["date"]=date;
		q["beforeId"]=before;
		return Send(q);
	}

	internal Task<JObject> GetAsync(long id)
	{
		var q=Request("center_visit_get");
		q["id"]=id;
		return Send(q);
	}

	internal Task<JObject> HistoryAsync(long id,long before=0)
	{
		var q=Request("center_visit_history");
		q["id"]=id;
		q["beforeId"]=before;
		return Send(q);
	}

	internal Task<JObject> StatusAsync(String request)
	{
		var q=Request("center_visit_status");
		q["requestId"]=request;
		return Send(q);
	}

	internal Task<JObject> PreviewAsync(String command,JObject fields,long id=0,int revision=0)
	{
		var q=Request("center_visit_preview");
		q["command"]=command;
		q["id"]=id;
		q["expectedRevision"]=revision;
		q["fields"]=CenterVisitContract.Fields(command,fields);
		return Send(q);
	}

	internal async Task<JObject> SaveAsync(JObject preview,String reason,Boolean confirmed)
	{
		var command=preview.Value<String>("command")!;
		var q=Request("center_visit_save");
		q["requestId"]=Guid.NewGuid().ToString("D");
		q["expectedCenterVisitVersion"]=1;
		// The preview must carry sourceScope, command, id, expectedRevision, fields and proposal;
		// if one is absent, the null-forgiving dereferences here or below throw.
		q["expectedScope"]=preview["sourceScope"]!.DeepClone();
		q["reason"]=reason;
		q["confirmed"]=confirmed;
		foreach (var key in new[] { "command","id","expectedRevision","fields" })
		{
			q[key]=preview[key]!.DeepClone();
		}
		var saved=await Send(q);
		var item=(JObject)saved["item"]!["payload"]!;
		var proposal=(JObject)preview["proposal"]!;
		// Arrive only checks the proposed source; other commands check source and arrival,
		// departure unless departing, and lastCorrection for void_closed.
		if (command=="arrive")
		{
			RequireEcho(item["source"],proposal["source"]);
		}
		else
		{
			var payload=proposal["item"]!["payload"]!;
			RequireEcho(item["source"],payload["source"]);
			RequireEcho(item["arrival"],payload["arrival"]);
			if (command!="depart")
			{
				RequireEcho(item["departure"],payload["departure"]);
			}
			if (command=="void_closed")
			{
				RequireEcho(item["lastCorrection"],payload["lastCorrection"]);
			}
		}
		// Depart checks recipient and attendance on the new departure entry, and correct_departure
		// checks them on lastCorrection.
		if (command=="depart"||command=="correct_departure")
		{
			var attendance=item[command=="depart"?"departure":"lastCorrection"]!;
			RequireEcho(attendance["recipient"],proposal["recipient"]);
			RequireEcho(attendance["attendance"],proposal["attendance"]);
		}
		return saved;
	}

	internal static void RequireEcho(JToken? actual,JToken? expected)
	{
		// Values are compared structurally, so two absent tokens count as equal.
		if (!JToken.DeepEquals(actual,expected))
		{
			throw new AlmanacContractException(
"Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",false
	);
		}
	}
}
