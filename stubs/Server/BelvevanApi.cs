// Stand-in for the Belvevan API (BelvevanClientC.vb) at https://api.belvevan.example/v2/, and for
// the same API as external apps reach it (MyAppClient.vb) at https://api.myapps.example/myapps/<conkw>/.
// Every call is POST <endpoint><area>/<action> with a JSON body of the request's parameters; the
// answer is {"estado": {avisosok, avisoserror, descripcion}, "respuesta": {...}} with status 200,
// or the error in estado's descripcion (details in avisoserror) with 400 (a request the API
// refuses), 401/403 (key, app, user, password or session refused) or 404 (no such function,
// report, section, document or row). It works on the files of data/api.belvevan.example/, read at
// each call: claves.json (API keys and secrets, headers belvevan_apikey/belvevan_secretkey),
// usuarios.json (users, SHA-1 of their passwords), empresa.json (the business and its keyword),
// secciones/*.json (sections: fields, list fields, rows), informes.json (reports over a section's
// rows: columns, variables bound to conditions, page size), documentos.json (dynamic documents:
// questions, text templates with {{variable}} and {{variable.field}}). External apps (Bearer token,
// dup-myappid, dup-lic) are in data/api.myapps.example/apps.json. A dup-user header must name a
// user. Sessions made by sign-in live in memory until the server stops.
using System.Collections.Concurrent;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace Stubs;

static class BelvevanApi
{
    sealed class ApiError(int status, string description, params string[] notices) : Exception(description)
    {
        public int Status => status;
        public string[] Notices => notices;
    }

    record Session(string Email, string Ip, string UserAgent);

    static readonly ConcurrentDictionary<Guid, Session> Sessions = new();
    static readonly string[] Operators = ["=", "<>", "<", "<=", ">", ">=", "*", "=*", "*=", "in", "en"];

    public static void Map(WebApplication app, string data)
    {
        var root = Path.Combine(data, "api.belvevan.example");
        var apps = Path.Combine(data, "api.myapps.example", "apps.json");
        app.MapPost("/v2/{area}/{action}", (HttpContext http, string area, string action) =>
            Serve(http, new Store(root), $"{area}/{action}", store => CheckKey(http, store)))
            .RequireHost("api.belvevan.example");
        app.MapPost("/myapps/{conkw}/{area}/{action}", (HttpContext http, string conkw, string area, string action) =>
            Serve(http, new Store(root), $"{area}/{action}", store => CheckApp(http, store, apps, conkw)))
            .RequireHost("api.myapps.example");
    }

    static async Task<IResult> Serve(HttpContext http, Store store, string function, Action<Store> authorize)
    {
        try
        {
            authorize(store);
            var user = http.Request.Headers["dup-user"].ToString();
            if (user != "" && store.User(user) is null) throw new ApiError(401, $"Usuario desconocido: {user}");
            var body = JsonNode.Parse(await new StreamReader(http.Request.Body).ReadToEndAsync()) as JsonObject
                ?? throw new ApiError(400, "El cuerpo de la petición no es un objeto JSON");
            JsonNode answer = function switch
            {
                "report/get" => Report(store, body),
                "rows/get" => RowsGet(store, body),
                "dynamicdocuments/execute" => Document(store, body),
                "session/signin" => SignIn(store, body),
                "session/getdetails" => Details(store, body),
                _ => throw new ApiError(404, $"Función desconocida: {function}"),
            };
            return Reply(200, answer, "");
        }
        catch (ApiError e) { return Reply(e.Status, null, e.Message, e.Notices); }
        catch (JsonException) { return Reply(400, null, "El cuerpo de la petición no es JSON"); }
    }

    static IResult Reply(int status, JsonNode? respuesta, string descripcion, params string[] notices) => Results.Json(new JsonObject
    {
        ["estado"] = new JsonObject
        {
            ["avisosok"] = new JsonArray(),
            ["avisoserror"] = new JsonArray(notices.Select(n => (JsonNode?)n).ToArray()),
            ["descripcion"] = descripcion,
        },
        ["respuesta"] = respuesta,
    }, statusCode: status);

    static void CheckKey(HttpContext http, Store store)
    {
        var key = http.Request.Headers["belvevan_apikey"].ToString();
        var secret = http.Request.Headers["belvevan_secretkey"].ToString();
        if (!store.List("claves.json").Any(k => Same(Text(k["apikey"]), key) && Text(k["secretkey"]) == secret))
            throw new ApiError(401, "Clave de API o secreto no válidos");
    }

    static void CheckApp(HttpContext http, Store store, string apps, string conkw)
    {
        var app = Store.Items(apps).FirstOrDefault(a =>
            http.Request.Headers.Authorization.ToString() == "Bearer " + Text(a["apptoken"])
            && Same(Text(a["appid"]), http.Request.Headers["dup-myappid"].ToString()));
        if (app is null) throw new ApiError(401, "Aplicación no autorizada");
        if (http.Request.Headers["dup-lic"].ToString() != conkw || Text(store.Read("empresa.json")["conkw"]) != conkw
            || !(app["conkw"]?.AsArray().Any(c => Text(c) == conkw) ?? false))
            throw new ApiError(403, $"La aplicación no tiene acceso a {conkw}");
    }

    static JsonNode Report(Store store, JsonObject body)
    {
        var id = Text(body["ID"]);
        var report = store.List("informes.json").FirstOrDefault(r => Same(Text(r["id"]), id))
            ?? throw new ApiError(404, $"No existe el informe {id}");
        var section = store.Section(Text(report["seccionid"]));
        var columns = report["columnas"]!.AsArray().OfType<JsonObject>().ToList();
        // Filters, orders and variables name a column by its id or keyword, or a field by its path.
        string PathOf(string name) => columns.FirstOrDefault(c => Same(Text(c["id"]), name) || Text(c["keyword"]) == name) is { } c ? Text(c["dato"]) : name;
        string Get(JsonObject row, string name) => Value(store, section, row, PathOf(name));
        var rows = Rows(section).Where(r => Get(r, "eliminado") != "1").ToList();

        // A variable's condition holds with the value given, else its default; with neither it is left out.
        var variables = report["variables"]?.AsArray().OfType<JsonObject>().ToList() ?? [];
        var given = body["Variables"] as JsonObject;
        foreach (var v in given ?? [])
            if (!variables.Any(d => Text(d["keyword"]) == v.Key)) throw new ApiError(400, $"El informe no tiene la variable {v.Key}");
        foreach (var v in variables)
        {
            var value = given?[Text(v["keyword"])] is { } g ? Text(g) : v["defecto"] is { } d ? Text(d) : null;
            if (value is not null) rows = Filter(rows, r => Get(r, Text(v["campo"])), Text(v["operador"]), value);
        }
        var conditions = body["Expresion"]?.AsArray().OfType<JsonObject>().ToList() ?? [];
        foreach (var f in conditions) CheckOperator(Text(f["op"]));
        // Several "=" on one field are alternatives (a filter by a list of values); the other conditions must all hold.
        foreach (var any in conditions.GroupBy(f => Text(f["op"]) == "=" ? PathOf(Text(f["fi"])) : (object)f))
            rows = rows.Where(r => any.Any(f => Holds(Get(r, Text(f["fi"])), Text(f["op"]), Text(f["val"])))).ToList();
        var search = Text(body["QuerySearch"]);
        if (search != "") rows = rows.Where(r => columns.Any(c => Get(r, Text(c["dato"])).Contains(search, StringComparison.OrdinalIgnoreCase))).ToList();

        IOrderedEnumerable<JsonObject>? ordered = null;
        var comparer = Comparer<string>.Create(Compare);
        foreach (var (name, ascending) in body["Order"] as JsonObject ?? [])
        {
            Func<JsonObject, string> key = r => Get(r, name);
            ordered = (ordered, ascending?.GetValue<bool>() ?? true) switch
            {
                (null, true) => rows.OrderBy(key, comparer),
                (null, false) => rows.OrderByDescending(key, comparer),
                (_, true) => ordered.ThenBy(key, comparer),
                _ => ordered.ThenByDescending(key, comparer),
            };
        }
        if (ordered is not null) rows = ordered.ToList();

        // 0 rows per page asks for the report's own size; pages count from 1.
        var rpp = Number(body["ResultsPerPage"]) is > 0 and var n ? n : Number(report["rpp"]);
        var page = Math.Max(1, Number(body["CurrentPage"]));
        var shown = rows.Skip((page - 1) * rpp).Take(rpp).ToList();
        // Columns go by id when asked (ColumnasGuid), else by keyword; the cells are indexes into a table of their texts.
        var byId = body["ColumnasGuid"]?.GetValue<bool>() == true;
        var labels = columns.Select(c => Text(byId ? c["id"] : c["keyword"])).ToList();
        var texts = new List<string>();
        var datos = new JsonArray();
        foreach (var row in shown)
            foreach (var c in columns)
            {
                var text = Get(row, Text(c["dato"]));
                var at = texts.IndexOf(text);
                if (at < 0) texts.Add(text);
                datos.Add(at < 0 ? texts.Count - 1 : at);
            }
        var campos = new JsonObject();
        for (var i = 0; i < columns.Count; i++)
            campos[labels[i]] = new JsonObject
            {
                ["keyword"] = Text(columns[i]["keyword"]),
                ["etiqueta"] = Text(columns[i]["nombre"]),
                ["nombrenativo"] = Text(columns[i]["dato"]),
                ["dato"] = Text(columns[i]["dato"]),
                ["formato"] = Number(columns[i]["formato"]),
                ["rol"] = Number(columns[i]["rol"]),
            };
        return new JsonObject
        {
            ["informe"] = new JsonObject
            {
                ["id"] = Text(report["id"]),
                ["titulo"] = Text(report["titulo"]),
                ["seccionid"] = Text(report["seccionid"]),
                ["rpp"] = Number(report["rpp"]),
                ["variables"] = new JsonArray(variables.Select(v => (JsonNode?)new JsonObject { ["keyword"] = Text(v["keyword"]) }).ToArray()),
            },
            ["listado"] = new JsonObject
            {
                ["titulo"] = Text(report["titulo"]),
                ["seccionid"] = Text(section["id"]),
                ["seccion"] = SectionInfo(section),
                ["cantidad"] = shown.Count,
                ["rpp"] = rpp,
                ["pagina"] = page,
                ["totalresultados"] = rows.Count,
                ["totalpaginas"] = (rows.Count + rpp - 1) / rpp,
                ["busqueda"] = search,
                ["puedeacceder"] = true,
                ["columnas"] = new JsonArray(labels.Select(l => (JsonNode?)l).ToArray()),
                ["campos"] = campos,
                ["datos"] = datos,
                ["valores"] = new JsonArray(texts.Select(t => (JsonNode?)t).ToArray()),
            },
        };
    }

    static JsonNode RowsGet(Store store, JsonObject body)
    {
        var section = store.Section(Text(body["SectionId"]));
        var includeList = body["IncludeList"]?.GetValue<bool>() == true;
        // Expresion is a list of alternatives (any may hold), each a list of conditions (all must hold).
        var alternatives = body["Expresion"]?.AsArray().OfType<JsonArray>().Select(a => a.OfType<JsonObject>().ToList()).ToList() ?? [];
        foreach (var c in alternatives.SelectMany(a => a)) CheckOperator(Text(c["op"]));
        var rows = Rows(section).Where(r => alternatives.Count == 0 || alternatives.Any(a =>
            a.All(c => Holds(Value(store, section, r, Text(c["fi"])), Text(c["op"]), Text(c["val"]))))).ToList();
        var search = Text(body["QuerySearch"]);
        if (search != "")
            rows = rows.Where(r => Fields(section).Any(f => Value(store, section, r, Text(f["nombrenativo"])).Contains(search, StringComparison.OrdinalIgnoreCase))).ToList();

        var registros = new JsonArray();
        foreach (var row in rows.Skip(Number(body["Skip"])).Take(Number(body["Limit"])))
        {
            var listador = new JsonObject { ["id"] = Text(row["id"]) };
            foreach (var f in Fields(section))
            {
                var name = Text(f["nombrenativo"]);
                listador[name] = Value(store, section, row, name);
                // With the details, a relation also brings the name of the row it points at.
                if (body["IncludeDetailsFields"]?.GetValue<bool>() == true && f["seccionrelacionadaid"] is not null)
                    listador[name + ".nombre"] = Value(store, section, row, name + ".nombre");
            }
            var entry = new JsonObject { ["listador"] = listador };
            if (includeList)
                entry["lista"] = new JsonArray(row["lista"]?.AsArray().OfType<JsonObject>()
                    .Select(l => (JsonNode?)new JsonObject(l.Select(kv => KeyValuePair.Create(kv.Key, (JsonNode?)Text(kv.Value))))).ToArray() ?? []);
            registros.Add(entry);
        }
        return new JsonObject
        {
            ["registros"] = registros,
            ["campos"] = section["campos"]?.DeepClone(),
            ["camposlista"] = includeList ? section["camposlista"]?.DeepClone() : null,
        };
    }

    static JsonNode Document(Store store, JsonObject body)
    {
        var id = Text(body["ID"]);
        var doc = store.List("documentos.json").FirstOrDefault(d => Same(Text(d["id"]), id))
            ?? throw new ApiError(404, $"No existe el documento {id}");
        var questions = doc["preguntas"]?.AsArray().OfType<JsonObject>().ToList() ?? [];
        var given = body["Variables"] as JsonObject;
        foreach (var v in given ?? [])
            if (!questions.Any(q => Text(q["keyword"]) == v.Key)) throw new ApiError(400, $"El documento no tiene la variable {v.Key}");

        // Each question takes the value given, else its default; one bound to a section takes a
        // row's id, and {{question.field}} reads that row.
        var values = new Dictionary<string, string>();
        var rows = new Dictionary<string, (JsonObject Section, JsonObject Row)>();
        var missing = new List<string>();
        foreach (var q in questions)
        {
            var key = Text(q["keyword"]);
            var value = given?[key] is { } g ? Text(g) : Text(q["defecto"]);
            if (value == "") { missing.Add($"Falta la variable {key}"); continue; }
            values[key] = value;
            if (q["seccionid"] is { } sectionId)
            {
                var section = store.Section(Text(sectionId));
                rows[key] = (section, Rows(section).FirstOrDefault(r => Same(Text(r["id"]), value)) ?? throw new ApiError(404, $"No existe el registro {value}"));
            }
        }
        if (missing.Count > 0) throw new ApiError(400, "Faltan variables del documento", [.. missing]);
        string Fill(JsonNode? template) => Regex.Replace(Text(template), @"\{\{\s*([\w.]+)\s*\}\}", m =>
        {
            var name = m.Groups[1].Value;
            var dot = name.IndexOf('.');
            if (values.TryGetValue(name, out var value)) return value;
            return dot > 0 && rows.TryGetValue(name[..dot], out var r) ? Value(store, r.Section, r.Row, name[(dot + 1)..]) : m.Value;
        });

        return new JsonObject
        {
            ["docdinamico"] = new JsonObject
            {
                ["id"] = Text(doc["id"]),
                ["titulo"] = Text(doc["titulo"]),
                ["seccionid"] = Text(doc["seccionid"]),
                ["esimpresion"] = doc["esimpresion"]?.GetValue<bool>() == true,
                ["preguntas"] = new JsonArray(questions.Select(q => (JsonNode?)new JsonObject { ["keyword"] = Text(q["keyword"]) }).ToArray()),
            },
            ["estado"] = 0,
            ["nombre"] = Fill(doc["nombre"]),
            ["documento"] = Fill(doc["plantilla"]),
            ["metadatos"] = new JsonObject((doc["metadatos"] as JsonObject ?? []).Select(kv => KeyValuePair.Create(kv.Key, (JsonNode?)Fill(kv.Value)))),
        };
    }

    static JsonNode SignIn(Store store, JsonObject body)
    {
        var user = store.User(Text(body["Email"]));
        var sha1 = Convert.ToHexStringLower(SHA1.HashData(Encoding.UTF8.GetBytes(Text(body["Password"]))));
        if (user is null || Text(user["passwordsha1"]) != sha1) throw new ApiError(401, "Usuario o contraseña incorrectos");
        var session = new Session(Text(user["email"]), Text(body["IP"]), Text(body["UserAgent"]));
        var id = Guid.NewGuid();
        Sessions[id] = session;
        return SessionJson(store, id, session);
    }

    static JsonNode Details(Store store, JsonObject body)
    {
        if (!Guid.TryParse(Text(body["SessionId"]), out var id) || !Sessions.TryGetValue(id, out var session) || store.User(session.Email) is null)
            throw new ApiError(401, "La sesión no existe o ha caducado");
        return SessionJson(store, id, session);
    }

    static JsonObject SessionJson(Store store, Guid id, Session session)
    {
        var user = store.User(session.Email)!;
        var business = store.Read("empresa.json");
        return new JsonObject
        {
            ["sesioniniciada"] = true,
            ["sesionid"] = id.ToString(),
            ["usuarioid"] = Text(user["id"]),
            ["usuarionombre"] = Text(user["nombre"]),
            ["empresaid"] = Text(business["id"]),
            ["empresanombre"] = Text(business["nombre"]),
            ["sesionip"] = session.Ip,
            ["identificadorlogin"] = Text(user["email"]),
            ["sesionnavegador"] = session.UserAgent,
            ["cambiarpass"] = user["cambiarpass"]?.GetValue<bool>() == true,
            ["pendiente2fa"] = false,
            ["tipousuarioid"] = Number(user["tipousuarioid"]),
            ["paneles"] = new JsonArray(),
        };
    }

    static JsonObject SectionInfo(JsonObject section) => new(section
        .Where(kv => kv.Key is not ("campos" or "camposlista" or "registros"))
        .Select(kv => KeyValuePair.Create(kv.Key, kv.Value?.DeepClone())));

    static IEnumerable<JsonObject> Rows(JsonObject section) => section["registros"]?.AsArray().OfType<JsonObject>() ?? [];

    static IEnumerable<JsonObject> Fields(JsonObject section) => section["campos"]?.AsArray().OfType<JsonObject>() ?? [];

    /// <summary>
    /// A field's value in a row, by its native name; "field.other" follows a relation (the field's
    /// seccionrelacionadaid) to the row it points at. A yes/no field the row lacks reads "0".
    /// </summary>
    static string Value(Store store, JsonObject section, JsonObject row, string path)
    {
        var dot = path.IndexOf('.');
        var name = dot < 0 ? path : path[..dot];
        var field = Fields(section).FirstOrDefault(f => Text(f["nombrenativo"]) == name);
        if (field is null && name != "id" || dot >= 0 && field?["seccionrelacionadaid"] is null)
            throw new ApiError(400, $"Campo desconocido: {path}");
        var value = row[name] is { } v ? Text(v) : Number(field?["formato"]) == 1 ? "0" : "";
        if (dot < 0) return value;
        var related = store.Section(Text(field!["seccionrelacionadaid"]));
        var target = Rows(related).FirstOrDefault(r => Same(Text(r["id"]), value));
        return target is null ? "" : Value(store, related, target, path[(dot + 1)..]);
    }

    static List<JsonObject> Filter(List<JsonObject> rows, Func<JsonObject, string> value, string op, string target)
    {
        CheckOperator(op);
        return rows.Where(r => Holds(value(r), op, target)).ToList();
    }

    static void CheckOperator(string op)
    {
        if (!Operators.Contains(op)) throw new ApiError(400, $"Operador no válido: {op}");
    }

    /// <summary>"*" contains, "=*" starts with, "*=" ends with, "in"/"en" one of a comma-separated list.</summary>
    static bool Holds(string value, string op, string target) => op switch
    {
        "=" => Compare(value, target) == 0,
        "<>" => Compare(value, target) != 0,
        "<" => Compare(value, target) < 0,
        "<=" => Compare(value, target) <= 0,
        ">" => Compare(value, target) > 0,
        ">=" => Compare(value, target) >= 0,
        "*" => value.Contains(target, StringComparison.OrdinalIgnoreCase),
        "=*" => value.StartsWith(target, StringComparison.OrdinalIgnoreCase),
        "*=" => value.EndsWith(target, StringComparison.OrdinalIgnoreCase),
        _ => target.Split(',').Any(t => Compare(value, t.Trim()) == 0),
    };

    /// <summary>Numbers as numbers, dates as dates, any other text without case.</summary>
    static int Compare(string? a, string? b)
    {
        a ??= "";
        b ??= "";
        const NumberStyles number = NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint;
        var inv = CultureInfo.InvariantCulture;
        if (decimal.TryParse(a, number, inv, out var x) && decimal.TryParse(b, number, inv, out var y)) return x.CompareTo(y);
        if (DateTime.TryParse(a, inv, DateTimeStyles.None, out var d) && DateTime.TryParse(b, inv, DateTimeStyles.None, out var e)) return d.CompareTo(e);
        return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
    }

    static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

    static string Text(JsonNode? node) => node switch
    {
        null => "",
        JsonValue v when v.TryGetValue(out string? s) => s,
        _ => node.ToJsonString(),
    };

    static int Number(JsonNode? node) => int.TryParse(Text(node), out var n) ? n : 0;

    /// <summary>The data files of one call, each read once.</summary>
    sealed class Store(string root)
    {
        Dictionary<string, JsonObject>? _sections;

        public static IEnumerable<JsonObject> Items(string file) => Parse(file).AsArray().OfType<JsonObject>();

        static JsonNode Parse(string file) =>
            JsonNode.Parse(File.ReadAllText(file), documentOptions: new() { CommentHandling = JsonCommentHandling.Skip })!;

        public JsonObject Read(string name) => Parse(Path.Combine(root, name)).AsObject();

        public IEnumerable<JsonObject> List(string name) => Items(Path.Combine(root, name));

        public JsonObject? User(string email) => List("usuarios.json").FirstOrDefault(u => Same(Text(u["email"]), email));

        public JsonObject Section(string id)
        {
            _sections ??= Directory.GetFiles(Path.Combine(root, "secciones"), "*.json")
                .Select(f => Parse(f).AsObject()).ToDictionary(s => Text(s["id"]), StringComparer.OrdinalIgnoreCase);
            return _sections.TryGetValue(id, out var section) ? section : throw new ApiError(404, $"No existe la sección {id}");
        }
    }
}
