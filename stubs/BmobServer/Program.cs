// Stand-in for the Bmob REST server: keeps each class's objects in memory, stores what is posted and answers
// queries whose "where" fields must each equal the object's. Start it with --urls http://127.0.0.1:PORT.
using System.Text.Json.Nodes;

var app = WebApplication.Create(args);
var classes = new Dictionary<string, List<JsonObject>>();

app.Use(async (context, next) =>
{
    if (context.Request.Headers.ContainsKey("X-Bmob-Application-Id") && context.Request.Headers.ContainsKey("X-Bmob-REST-API-Key")) await next();
    else await Results.Json(new { code = 401, error = "unauthorized" }, statusCode: 401).ExecuteAsync(context);
});

app.MapPost("/1/classes/{name}", (string name, JsonObject item) =>
{
    var now = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
    var objectId = Guid.NewGuid().ToString("N")[..10];
    (item["objectId"], item["createdAt"], item["updatedAt"]) = (objectId, now, now);
    lock (classes) (classes.TryGetValue(name, out var items) ? items : classes[name] = []).Add(item);
    return Results.Json(new { objectId, createdAt = now }, statusCode: 201);
});

app.MapGet("/1/classes/{name}", (string name, string where) =>
{
    var filter = JsonNode.Parse(where ?? "{}").AsObject();
    lock (classes)
    {
        var results = classes.GetValueOrDefault(name, []).Where(item => filter.All(field => JsonNode.DeepEquals(item[field.Key], field.Value))).ToList();
        return Results.Json(new { results, count = results.Count });
    }
});

app.Run();
