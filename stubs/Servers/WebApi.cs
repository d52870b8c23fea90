// Stand-in for the suite's web API, under /webapi/. It checks the Basic and Api-Key headers
// (settings WebApi:User, WebApi:Password, WebApi:ApiKey), stores what is posted per resource,
// finds it by id, guid or code, filters it by the query fields the client sends, applies the
// status-update posts to the stored items, and answers a page ({"Items": [...]}) where the
// client reads one. The first property of an item is its key; a zero or empty key is assigned.
using System.Globalization;
using System.Text;
using System.Text.Json.Nodes;

public class WebApi
{
    record Stored(JsonObject Item, DateTime Posted);

    readonly Dictionary<string, List<Stored>> store = new();
    static readonly HashSet<string> paged = new() { "changeemployee", "wechangeemployee", "leaveplanning", "leaveapplication", "leavehistory", "lookups", "employeedetails", "sessionlog", "leavereasons", "timesheetemployee", "paymentsummarypdf", "annualisedsalimportheader" };
    static readonly Dictionary<string, string> aliases = new() { ["lookuplist"] = "lookups", ["paymentsummarydata"] = "paymentsummarypdf", ["employeebasic"] = "employeedetails", ["testleavereasons"] = "leavereasons" };

    public static void Map(WebApplication app, IConfiguration settings)
    {
        var basic = Convert.ToBase64String(Encoding.ASCII.GetBytes(settings["User"] + ":" + settings["Password"]));
        var apiKey = Convert.ToBase64String(Encoding.ASCII.GetBytes(settings["ApiKey"] ?? ""));
        var api = new WebApi();
        app.Map("/webapi/api/{**path}", async (HttpContext ctx, string path) =>
        {
            var parts = path.ToLowerInvariant().Split('/', StringSplitOptions.RemoveEmptyEntries);
            var resource = aliases.GetValueOrDefault(parts[0], parts[0]);
            var rest = parts.Skip(1).ToArray();
            if (resource != "clientserverconnection" &&
                (ctx.Request.Headers.Authorization != "Basic " + basic || ctx.Request.Headers["Api-Key"] != apiKey))
                return Results.Unauthorized();
            var body = ctx.Request.ContentLength > 0 || ctx.Request.Headers.TransferEncoding == "chunked"
                ? JsonNode.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync()) : null;
            lock (api.store)
                return api.Handle(ctx, resource, rest, body, settings["User"]);
        });
    }

    List<Stored> Items(string resource) => store.TryGetValue(resource, out var list) ? list : store[resource] = new List<Stored>();

    IResult Handle(HttpContext ctx, string resource, string[] rest, JsonNode body, string user)
    {
        var query = ctx.Request.Query.ToDictionary(q => q.Key.ToLowerInvariant(), q => q.Value.ToString());
        var items = Items(resource);
        switch (ctx.Request.Method)
        {
            case "DELETE":
                var gone = items.FirstOrDefault(s => HasKey(s.Item, rest[0]));
                if (gone == null) return Results.NotFound();
                items.Remove(gone);
                return Results.Ok();
            case "PUT":
                return Results.Ok(Add(items, (JsonObject)body));
            case "POST" when resource == "timeouttest":
                Thread.Sleep(TimeSpan.FromSeconds(body.GetValue<double>()));
                return Results.Ok();
            case "POST" when resource.EndsWith("statusupdate"):
                var target = Items(resource[..^"statusupdate".Length]);
                foreach (var update in body is JsonArray list ? list.Cast<JsonObject>() : new[] { (JsonObject)body })
                {
                    var (keyName, keyValue) = update.First();
                    var match = target.FirstOrDefault(s => Same(s.Item[keyName], keyValue?.ToString()));
                    if (match == null) return Results.NotFound(keyName + " " + keyValue);
                    foreach (var (name, field) in update) match.Item[Field(match.Item, name)] = field?.DeepClone();
                }
                return Results.Ok();
            case "POST" when body is JsonArray ids && ids.All(i => i is JsonValue v && v.TryGetValue<int>(out _)):
                var wanted = ids.Select(i => i.ToString()).ToHashSet();
                return Results.Ok(Filter(items, query).Where(s => wanted.Contains(Key(s.Item).ToString())).Select(s => s.Item));
            case "POST":
                var added = (body is JsonArray many ? many.Cast<JsonObject>() : new[] { (JsonObject)body }).Select(o => Add(items, o)).ToList();
                return Results.Ok(body is JsonArray ? added : added[0]);
        }

        if (resource == "connectapi") return Results.Ok();
        if (resource == "user" && rest.FirstOrDefault() == "getcurrentloginuser")
            return Single(items.Where(s => Same(s.Item["UserName"], user)));
        if (resource == "version" && rest.FirstOrDefault() == "getlatestversion")
            return Single(items.OrderBy(s => (int)Key(s.Item)).TakeLast(1));
        if (resource == "leavereasons" && ctx.Request.Path.Value.Contains("TestLeaveReasons", StringComparison.OrdinalIgnoreCase))
            return Single(items);
        var key = rest.LastOrDefault(p => p != "getversion" && p != "getserviceinfobydb" && p != "getannualisedsalimportheasderbymaxidandchangestatus");
        if (rest.FirstOrDefault() == "getserviceinfobydb")
            return Results.Ok(items.Where(s => Same(s.Item["DatabaseId"], key)).Select(s => s.Item));
        if (key != null)
        {
            var byKey = items.Where(s => HasKey(s.Item, key));
            return resource == "employeeleavebalances" ? Results.Ok(byKey.Select(s => s.Item)) : Single(byKey);
        }
        if (query.TryGetValue("purgeaftdays", out var days))
            return Results.Ok(items.Where(s => s.Posted > DateTime.Now.AddDays(-int.Parse(days))).Select(s => (int)Key(s.Item)).DefaultIfEmpty(0).Min());
        var found = Filter(items, query);
        if (query.ContainsKey("code") || query.ContainsKey("referencenumber") || resource == "payadvicepdf" || (resource == "paymentsummarypdf" && query.ContainsKey("type")))
            return Single(found);
        if (query.TryGetValue("page", out var page) && query.TryGetValue("pagesize", out var size))
            found = found.Skip((int.Parse(page) - 1) * int.Parse(size)).Take(int.Parse(size));
        var answer = found.Select(s => s.Item).ToList();
        if (paged.Contains(resource) && !(resource == "leaveapplication" && query.ContainsKey("fromid") && query.ContainsKey("changestatus")))
            return Results.Ok(new { Items = answer });
        return Results.Ok(answer);
    }

    static IResult Single(IEnumerable<Stored> found) => found.FirstOrDefault() is Stored s ? Results.Ok(s.Item) : Results.NotFound();

    static JsonObject Add(List<Stored> items, JsonObject item)
    {
        var (keyName, key) = item.First();
        if (key is JsonValue number && number.TryGetValue<int>(out var id) && id == 0)
            item[keyName] = items.Select(s => (int)Key(s.Item)).DefaultIfEmpty(0).Max() + 1;
        else if (key == null || key.ToString() == Guid.Empty.ToString())
            item[keyName] = Guid.NewGuid().ToString();
        items.RemoveAll(s => Same(s.Item[keyName], item[keyName].ToString()));
        items.Add(new Stored(item, DateTime.Now));
        return item;
    }

    static JsonNode Key(JsonObject item) => item.First().Value;

    static bool HasKey(JsonObject item, string key) =>
        item.Any(p => (p.Key.EndsWith("Id") || p.Key.EndsWith("Guid") || p.Key.EndsWith("Code")) && Same(p.Value, key));

    static string Field(JsonObject item, string name) =>
        item.Select(p => p.Key).FirstOrDefault(k => k.Equals(name, StringComparison.OrdinalIgnoreCase))
        ?? (name.EndsWith("status", StringComparison.OrdinalIgnoreCase) ? item.Select(p => p.Key).FirstOrDefault(k => k.EndsWith("Status")) : null)
        ?? name;

    static IEnumerable<Stored> Filter(IEnumerable<Stored> items, Dictionary<string, string> query)
    {
        foreach (var (name, value) in query.Where(q => q.Value != "" && q.Key != "page" && q.Key != "pagesize"))
        {
            items = name switch
            {
                "fromid" => items.Where(s => (int)Key(s.Item) >= int.Parse(value)),
                "toid" => int.Parse(value) > 0 ? items.Where(s => (int)Key(s.Item) <= int.Parse(value)) : items,
                "changedsince" => items.Where(s => Date(s.Item["LastChanged"]) >= Date(value)),
                "includeterminated" => bool.Parse(value) ? items : items.Where(s => s.Item["TerminationDate"] == null),
                "terminatedsince" => items.Where(s => s.Item["TerminationDate"] == null || !bool.Parse(query["includeterminated"]) || Date(s.Item["TerminationDate"]) >= Date(value)),
                "includepickedup" => bool.Parse(value) ? items : items.Where(s => s.Item["PickedUp"]?.GetValue<bool>() != true),
                "errorsonly" => items.Where(s => s.Item["IsError"]?.GetValue<bool>() == true),
                _ when name.StartsWith("from") => items.Where(s => Compare(s.Item[Field(s.Item, name[4..])], value) >= 0),
                _ when name.EndsWith("from") => items.Where(s => Compare(s.Item[Field(s.Item, name[..^4])], value) >= 0),
                _ when name.StartsWith("to") => items.Where(s => Compare(s.Item[Field(s.Item, name[2..])], value) <= 0),
                _ when name.EndsWith("to") => items.Where(s => Compare(s.Item[Field(s.Item, name[..^2])], value) <= 0),
                _ => items.Where(s => Same(s.Item[Field(s.Item, name)], value)),
            };
        }
        return items;
    }

    static DateTime Date(object value) => DateTime.Parse(value.ToString(), CultureInfo.InvariantCulture);

    static int Compare(JsonNode field, string value) =>
        field == null ? -1
        : decimal.TryParse(field.ToString(), CultureInfo.InvariantCulture, out var a) && decimal.TryParse(value, CultureInfo.InvariantCulture, out var b) ? a.CompareTo(b)
        : Date(field).Date.CompareTo(Date(value).Date);

    static bool Same(JsonNode field, string value) =>
        field != null && (string.Equals(field.ToString(), value, StringComparison.OrdinalIgnoreCase)
            || (DateTime.TryParse(value, CultureInfo.InvariantCulture, out var d) && field.GetValueKind() == System.Text.Json.JsonValueKind.String
                && DateTime.TryParse(field.ToString(), CultureInfo.InvariantCulture, out var f) && f == d));
}
