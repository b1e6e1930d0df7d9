// Stand-in for the hosted file service that the GartaZo SDK (src/GartaZo) talks to; it is not that
// service. It listens on loopback only: the SDK's commands reach it through the caller's proxy
// setting (port "Port"), download links (named after the host a command was sent to, so they too
// are reached through the proxy) and download nodes are served on the same port, and the upload
// node is https on "UploadPort" with a self-signed certificate made at start. A command sent
// over https comes as a proxy's CONNECT on "Port", which is joined to "UploadPort"; a session token
// or password sent over plain http is refused, as the service requires SSL for them.
// Accounts, folders, files, metadata, tags, hosted items and links live in memory, and every reply
// is made from that store. Resize, rotate/flip and transcode copy the source to the destination:
// there is no image or media engine here. POST /stub/ExpireSessions ends every session, so that a
// test can see the SDK log in again.
using System.Buffers;
using System.IO.Pipelines;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Microsoft.AspNetCore.Connections;
using Microsoft.Extensions.Primitives;

var builder = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory });
var settings = builder.Configuration;
var store = new Store(settings.GetValue<int>("Port"), settings.GetValue<int>("UploadPort"));
store.AddAccount(new Account(settings["AppKey"], settings["AppName"], settings["UserName"], settings["Password"], null));
builder.WebHost.ConfigureKestrel(kestrel =>
{
    kestrel.Listen(IPAddress.Loopback, store.Port, listen => listen.Use(next => connection => store.Tunnel(connection, next)));
    kestrel.Listen(IPAddress.Loopback, store.UploadPort, listen => listen.UseHttps(Store.MakeCertificate()));
});
var app = builder.Build();
app.Run(store.Handle);
app.Run();

class ServiceError : Exception
{
    public int Code { get; }
    public ServiceError(int code, string message) : base(message) { Code = code; }
}

class Item
{
    public string Name;
    public bool IsFile;
    public DateTime Created = DateTime.Now;
    public byte[] Data = Array.Empty<byte>();
    public SortedDictionary<string, Item> Children = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, string> Metadata = new(StringComparer.OrdinalIgnoreCase);
    public List<string> Tags = new();

    public Item(string name, bool isFile) { Name = name; IsFile = isFile; }

    public Item Copy()
    {
        var copy = new Item(Name, IsFile) { Data = Data, Metadata = new(Metadata, StringComparer.OrdinalIgnoreCase), Tags = new(Tags) };
        foreach (var child in Children.Values) copy.Children[child.Name] = child.Copy();
        return copy;
    }

    public long Size => IsFile ? Data.Length : Children.Values.Sum(c => c.Size);
}

class Account
{
    public static readonly string[] ContactFields = { "FirstName", "LastName", "MiddleInitial", "PhoneNumber", "EmailAddress", "EmailFormat", "AddressLine1", "AddressLine2", "City", "State", "CountryID", "PostalCode" };
    public static readonly string[] LimitFeatures = { "StorageAmount", "DownloadBandwidthAmount", "FileSizeDownloadLimit", "UploadBandwidthAmount" };
    public string AppKey, AppName, UserName, Password, Master, Notes = "";
    public DateTime Created = DateTime.Now;
    public long Uploaded, Downloaded;
    public Item Root = new("", false);
    public Dictionary<string, string> Contact = ContactFields.ToDictionary(f => f, f => "");
    public Dictionary<string, long> Limits = new();
    public List<string> Hosted = new();

    public Account(string appKey, string appName, string userName, string password, string master)
    {
        AppKey = appKey; AppName = appName; UserName = userName; Password = password; Master = master;
        Contact["EmailFormat"] = "Text";
        Contact["CountryID"] = "1";
    }
}

/// <summary>A path resolved against the store: its owner, its segments below the owner's root, and the item there.</summary>
record Located(Account Owner, string[] Segments, Item Item)
{
    public string Absolute => "//" + Owner.AppName + "/" + Owner.UserName + "/" + string.Join("/", Segments);
    public string Relative => string.Join("/", Segments);
}

/// <summary>One command: its form, the session's account, for a sideload the fetched bytes, and the host it was sent to.</summary>
record Call(IFormCollection Form, Account Session, byte[] Fetched, string Host)
{
    public string Need(string key)
    {
        string value = Form[key];
        if (string.IsNullOrEmpty(value)) throw new ServiceError(100, "A required parameter is missing: " + key);
        return value;
    }

    public int Number(string key)
    {
        if (!int.TryParse(Need(key), out int value)) throw new ServiceError(101, "Invalid parameter: " + key);
        return value;
    }

    public StringValues All(string key) => Form[key];

    /// <summary>A call with no form, made by the store itself for an account.</summary>
    public static Call For(Account account) => new(new FormCollection(null), account, null, null);
}

class Store
{
    const string Prefix = "/ws/";
    static readonly Dictionary<string, string> FileTypes = new(StringComparer.OrdinalIgnoreCase)
    {
        [".jpg"] = "Image", [".jpeg"] = "Image", [".png"] = "Image", [".gif"] = "Image", [".bmp"] = "Image",
        [".mp4"] = "Video", [".avi"] = "Video", [".mov"] = "Video", [".flv"] = "Video",
        [".mp3"] = "Audio", [".wav"] = "Audio", [".aac"] = "Audio", [".ogg"] = "Audio",
        [".txt"] = "Document", [".doc"] = "Document", [".pdf"] = "Document",
        [".exe"] = "Executable", [".zip"] = "Archive"
    };

    public int Port { get; }
    public int UploadPort { get; }
    readonly Dictionary<string, Account> accounts = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, Account> sessions = new();
    readonly Dictionary<string, Account> uploadTokens = new();
    readonly Dictionary<string, (Account Owner, string[] Segments, DateTime Expires, string RestrictedIP)> links = new();
    readonly Dictionary<string, Func<Call, object>> commands;
    readonly HttpClient fetcher;

    public Store(int port, int uploadPort)
    {
        Port = port;
        UploadPort = uploadPort;
        // A sideload of one of this stand-in's own links goes through it, as the SDK's download does;
        // a loopback URL is fetched from the server that it names.
        fetcher = new(new HttpClientHandler { Proxy = new WebProxy("http://127.0.0.1:" + port, true) });
        commands = new()
        {
            ["Authentication/Login.ashx"] = Login,
            ["Authentication/Logout.ashx"] = c => { sessions.Remove(c.Form["sessionToken"].ToString()); return null; },
            ["IMFS/ListFolder.ashx"] = ListFolder,
            ["IMFS/CreateFolders.ashx"] = CreateFolders,
            ["IMFS/DeleteFolders.ashx"] = c => Remove(c, "folderPath", false),
            ["IMFS/DeleteFiles.ashx"] = c => Remove(c, "filePath", true),
            ["IMFS/CopyFolders.ashx"] = c => Transfer(c, "srcFolderPath", false, false),
            ["IMFS/MoveFolders.ashx"] = c => Transfer(c, "srcFolderPath", false, true),
            ["IMFS/CopyFiles.ashx"] = c => Transfer(c, "srcFilePath", true, false),
            ["IMFS/MoveFiles.ashx"] = c => Transfer(c, "srcFilePath", true, true),
            ["IMFS/RenameFolder.ashx"] = c => Rename(c, "folderPath", "newFolderName", false),
            ["IMFS/RenameFile.ashx"] = c => Rename(c, "filePath", "newFileName", true),
            ["IMFS/GetDownloadNodes.ashx"] = c => c.All("filePath").Select(p => { FindFile(c, p); return new XElement("DownloadNode", "http://127.0.0.1:" + Port + "/node"); }).ToList(),
            ["IMFS/GetUploadNode.ashx"] = GetUploadNode,
            ["IMFS/GetDownloadLinks.ashx"] = GetDownloadLinks,
            ["IMFS/Sideload.ashx"] = c => Save(c, c.Need("destFilePath"), c.Fetched ?? throw new ServiceError(70120, "The URL could not be sideloaded.")),
            ["Metadata/SetMetadata.ashx"] = SetMetadata,
            ["Metadata/GetMetadata.ashx"] = c => Find(c, c.Need("path")).Item.Metadata.Select(m => new XElement("Metadata", new XElement("Type", m.Key), new XElement("Value", m.Value))).ToList(),
            ["Metadata/DeleteMetadata.ashx"] = c => DeleteEach(c, "metadata", 70007, (item, key) => item.Metadata.Remove(key)),
            ["Metadata/DeleteAllMetadata.ashx"] = c => { Find(c, c.Need("path")).Item.Metadata.Clear(); return null; },
            ["Metadata/SetTags.ashx"] = SetTags,
            ["Metadata/GetTags.ashx"] = c => Find(c, c.Need("path")).Item.Tags.Select(t => new XElement("Tag", t)).ToList(),
            ["Metadata/DeleteTags.ashx"] = c => DeleteEach(c, "tag", 70115, (item, tag) => item.Tags.RemoveAll(t => string.Equals(t, tag, StringComparison.OrdinalIgnoreCase)) > 0),
            ["Metadata/DeleteAllTags.ashx"] = c => { Find(c, c.Need("path")).Item.Tags.Clear(); return null; },
            ["Metadata/SearchMetadata.ashx"] = c => Search(c, item => item.Metadata.TryGetValue(c.Need("searchKey"), out var value) && value.Contains(c.Need("searchTerm"), StringComparison.OrdinalIgnoreCase)),
            ["Metadata/SearchTags.ashx"] = c => Search(c, item => item.Tags.Contains(c.Need("searchTerm"), StringComparer.OrdinalIgnoreCase)),
            ["Sharing/CreateHostedItem.ashx"] = CreateHostedItem,
            ["Sharing/RemoveHostedItem.ashx"] = c => { var found = Find(c, c.Need("path")); if (!found.Owner.Hosted.Remove("/" + found.Relative)) throw new ServiceError(70013, "The path is not shared."); return null; },
            ["Sharing/ListHostedItems.ashx"] = ListHostedItems,
            ["Accounting/CreateChildAccount.ashx"] = CreateChildAccount,
            ["Accounting/DeleteChildAccount.ashx"] = DeleteChildAccount,
            ["Accounting/ListChildAccounts.ashx"] = c => Page(accounts.Values.Where(a => a.Master == c.Session.UserName).OrderBy(a => a.UserName), c).Select(a => new XElement("Account", a.UserName)).ToList(),
            ["Accounting/GetAccountInfo.ashx"] = GetAccountInfo,
            ["Accounting/SetAccountInfo.ashx"] = c => { SetContact(Target(c), c); return null; },
            ["Accounting/GetAccountNotes.ashx"] = c => new XElement("GetAccountNotes", WebUtility.UrlEncode(Target(c).Notes)),
            ["Accounting/SetAccountNotes.ashx"] = c => { Target(c).Notes = c.Form["xmlNotes"].ToString(); return null; },
            ["Accounting/GetAccountLimits.ashx"] = c => Target(c).Limits.Select(l => new XElement("Limits", new XElement("Type", l.Key), new XElement("Value", l.Value))).ToList(),
            ["Accounting/SetAccountLimits.ashx"] = SetAccountLimits,
            ["Accounting/GetAccountUsage.ashx"] = GetAccountUsage,
            ["Image/Resize.ashx"] = c => c.Number("width") > 0 && c.Number("height") > 0 ? CopyFile(c) : throw new ServiceError(70111, "Invalid image dimensions."),
            ["Image/RotateFlip.ashx"] = c => Regex.IsMatch(c.Need("rotate"), "^Rotate(None|90|180|270)$") && Regex.IsMatch(c.Need("flip"), "^Flip(None|Horizontal|Vertical|HorizontalVertical)$") ? CopyFile(c) : throw new ServiceError(70112, "Invalid rotate or flip type."),
            ["Audio/Transcode.ashx"] = CopyFile,
            ["Video/Transcode.ashx"] = CopyFile
        };
    }

    public void AddAccount(Account account) => accounts[account.UserName] = account;

    public static X509Certificate2 MakeCertificate()
    {
        using var key = RSA.Create(2048);
        var request = new CertificateRequest("CN=127.0.0.1", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var names = new SubjectAlternativeNameBuilder();
        names.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(names.Build());
        using var certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1));
        return X509CertificateLoader.LoadPkcs12(certificate.Export(X509ContentType.Pfx), null);
    }

    public async Task Handle(HttpContext context)
    {
        string path = context.Request.Path.Value ?? "";
        if (context.Connection.LocalPort == UploadPort && !path.StartsWith(Prefix))
        {
            await Reply(context, path == "/Upload.ashx" ? await Upload(context) : Error(160, "Unsupported operation."));
        }
        else if (path.StartsWith(Prefix))
        {
            await Reply(context, await Command(context, path.Substring(Prefix.Length)));
        }
        else if (path == "/stub/ExpireSessions")
        {
            lock (this) sessions.Clear();
        }
        else
        {
            byte[] data;
            lock (this) data = path.StartsWith("/dl/") ? LinkData(context, path.Substring(4)) : path.StartsWith("/node/") ? NodeData(path.Substring(6)) : null;
            // A file is streamed, chunked with no length, as a file server sends it.
            context.Response.StatusCode = data == null ? 404 : 200;
            if (data != null) await context.Response.Body.WriteAsync(data);
        }
    }

    static XElement Error(int code, string message) =>
        new("Response", new XElement("ResponseCode", code), new XElement("ErrorMessage", message));

    static async Task Reply(HttpContext context, XElement response)
    {
        context.Response.ContentType = "text/xml; charset=utf-8";
        await context.Response.WriteAsync(response.ToString(SaveOptions.DisableFormatting));
    }

    /// <summary>
    /// A proxy's CONNECT, as the SDK sends for an https call through its proxy, is answered and
    /// joined to this stand-in's https port; any other connection goes on as http.
    /// </summary>
    public async Task Tunnel(ConnectionContext connection, ConnectionDelegate next)
    {
        var input = connection.Transport.Input;
        var read = await input.ReadAsync();
        var reader = new SequenceReader<byte>(read.Buffer);
        if (!reader.IsNext("CONNECT "u8))
        {
            input.AdvanceTo(read.Buffer.Start);
            await next(connection);
            return;
        }
        while (!reader.TryReadTo(out ReadOnlySequence<byte> _, "\r\n\r\n"u8))
        {
            if (read.IsCompleted) return;
            input.AdvanceTo(read.Buffer.Start, read.Buffer.End);
            read = await input.ReadAsync();
            reader = new SequenceReader<byte>(read.Buffer);
        }
        input.AdvanceTo(reader.Position);
        await connection.Transport.Output.WriteAsync("HTTP/1.1 200 Connection established\r\n\r\n"u8.ToArray());
        using var upstream = new TcpClient();
        await upstream.ConnectAsync(IPAddress.Loopback, UploadPort);
        var stream = upstream.GetStream();
        await Task.WhenAny(input.AsStream().CopyToAsync(stream), stream.CopyToAsync(connection.Transport.Output.AsStream()));
    }

    async Task<XElement> Command(HttpContext context, string name)
    {
        var form = context.Request.HasFormContentType ? await context.Request.ReadFormAsync() : new FormCollection(null);
        // Fetched before the store is locked, since the URL may be one of this stand-in's own links.
        byte[] fetched = name == "IMFS/Sideload.ashx" ? await Fetch(form["targetURL"], context.Request.Host.Host) : null;
        try
        {
            lock (this)
            {
                if (!commands.TryGetValue(name, out var command)) throw new ServiceError(160, "Unsupported operation.");
                Account session = null;
                if (!context.Request.IsHttps && (form.ContainsKey("sessionToken") || form.ContainsKey("password")))
                    throw new ServiceError(90002, "SSL is required.");
                if (!name.StartsWith("Authentication/"))
                {
                    string token = form["sessionToken"];
                    if (string.IsNullOrEmpty(token)) throw new ServiceError(100, "A required parameter is missing: sessionToken");
                    if (!sessions.TryGetValue(token, out session)) throw new ServiceError(80006, "The session was not found.");
                }
                return new XElement("Response", new XElement("ResponseCode", 0), command(new Call(form, session, fetched, context.Request.Host.Value)));
            }
        }
        catch (ServiceError error)
        {
            return Error(error.Code, error.Message);
        }
    }

    async Task<byte[]> Fetch(string url, string host)
    {
        if (!Uri.TryCreate(url, UriKind.Absolute, out var uri) || !(uri.IsLoopback || uri.Host == host) || (uri.Scheme != "http" && uri.Scheme != "https")) return null;
        try
        {
            return await fetcher.GetByteArrayAsync(uri);
        }
        catch (HttpRequestException)
        {
            return null;
        }
    }

    object Login(Call call)
    {
        if (!accounts.TryGetValue(call.Need("userName"), out var account) || account.Password != call.Form["password"])
            throw new ServiceError(65012, "Invalid username or password.");
        if (account.AppKey != call.Form["appKey"]) throw new ServiceError(65004, "Invalid application key.");
        string token = Guid.NewGuid().ToString("N");
        sessions[token] = account;
        return new XElement("SessionToken", token);
    }

    /// <summary>
    /// Resolves an absolute path ("//app/user/a/b") or one relative to the session's root. The
    /// session may reach its own tree and those of its child accounts.
    /// </summary>
    Located Find(Call call, string path, bool allowMissing = false)
    {
        var segments = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
        Account owner = call.Session;
        if (path.StartsWith("//"))
        {
            if (segments.Length < 2 || segments[0] != call.Session.AppName) throw new ServiceError(70103, "Invalid absolute path: " + path);
            if (!accounts.TryGetValue(segments[1], out owner)) throw new ServiceError(65104, "User name not found: " + segments[1]);
            segments = segments[2..];
        }
        if (owner != call.Session && owner.Master != call.Session.UserName) throw new ServiceError(80003, "Access denied.");
        Item item = owner.Root;
        foreach (var segment in segments)
        {
            if (item == null || item.IsFile || !item.Children.TryGetValue(segment, out item)) item = null;
        }
        if (item == null && !allowMissing) throw new ServiceError(70003, "Path not found: " + path);
        return new Located(owner, segments, item);
    }

    Located FindFolder(Call call, string path)
    {
        var found = Find(call, path, true);
        return found.Item is { IsFile: false } ? found : throw new ServiceError(70001, "Folder not found: " + path);
    }

    Located FindFile(Call call, string path)
    {
        var found = Find(call, path, true);
        return found.Item is { IsFile: true } ? found : throw new ServiceError(70002, "File not found: " + path);
    }

    /// <summary>The folder that will hold a new item at path, and the new item's name.</summary>
    (Item Folder, string Name) Parent(Call call, string path)
    {
        var target = Find(call, path, true);
        if (target.Segments.Length == 0) throw new ServiceError(70109, "The path is too short: " + path);
        var parent = FindFolder(call, "//" + target.Owner.AppName + "/" + target.Owner.UserName + "/" + string.Join("/", target.Segments[..^1]));
        return (parent.Item, target.Segments[^1]);
    }

    static void Add(Item folder, Item item)
    {
        if (folder.Children.ContainsKey(item.Name)) throw new ServiceError(70004, "An item of that name already exists: " + item.Name);
        folder.Children[item.Name] = item;
    }

    XElement Describe(Item item, string path)
    {
        var element = new XElement(item.IsFile ? "File" : "Folder",
            new XElement("Name", item.Name),
            new XElement("Path", path),
            new XElement("CreatedDate", item.Created.ToString("s")),
            new XElement("Metadata", string.Join(",", item.Metadata.Select(m => m.Key + ":" + m.Value))),
            new XElement("FileTags", string.Join(",", item.Tags)));
        if (item.IsFile)
        {
            element.Add(new XElement("SizeBytes", item.Data.Length));
        }
        else
        {
            element.Add(new XElement("FolderCount", item.Children.Values.Count(c => !c.IsFile)), new XElement("FileCount", item.Children.Values.Count(c => c.IsFile)));
        }
        return element;
    }

    static string FileType(Item item) =>
        !item.IsFile ? "Nill" : FileTypes.GetValueOrDefault(Path.GetExtension(item.Name), "Unassigned");

    static IEnumerable<T> Page<T>(IEnumerable<T> items, Call call)
    {
        int number = call.Number("pageNumber"), size = call.Number("pageSize");
        if (number < 1 || size < 1) throw new ServiceError(50103, "The page number and size must be positive.");
        return items.Skip((number - 1) * size).Take(size);
    }

    object ListFolder(Call call)
    {
        var folder = FindFolder(call, call.Need("folderPath"));
        Func<Item, object> key = call.Need("sortCode") switch
        {
            "Name" => i => i.Name,
            "CreatedDate" => i => i.Created,
            "SizeBytes" => i => i.Size,
            "FileType" => FileType,
            _ => throw new ServiceError(101, "Invalid parameter: sortCode")
        };
        bool descending = bool.TryParse(call.Form["sortDescending"], out bool d) && d;
        var children = folder.Item.Children.Values;
        var ordered = new[] { false, true }.SelectMany(isFile =>
        {
            var group = children.Where(c => c.IsFile == isFile);
            return descending ? group.OrderByDescending(key) : group.OrderBy(key);
        });
        var page = Page(ordered, call).ToList();
        string parent = folder.Absolute.TrimEnd('/') + "/";
        return new XElement("ListFolder",
            new XElement("TotalFolderCount", children.Count(c => !c.IsFile)),
            new XElement("TotalFileCount", children.Count(c => c.IsFile)),
            new XElement("PageFolderCount", page.Count(c => !c.IsFile)),
            new XElement("PageFileCount", page.Count(c => c.IsFile)),
            page.Select(c => Describe(c, parent + c.Name)));
    }

    object CreateFolders(Call call)
    {
        foreach (string path in call.All("folderPath"))
        {
            var target = Find(call, path, true);
            if (target.Item != null) throw new ServiceError(70008, "The folder already exists: " + path);
            Item folder = target.Owner.Root;
            foreach (var segment in target.Segments)
            {
                if (!folder.Children.TryGetValue(segment, out var next)) folder.Children[segment] = next = new Item(segment, false);
                folder = next.IsFile ? throw new ServiceError(70005, "Invalid path: " + path) : next;
            }
        }
        return null;
    }

    object Remove(Call call, string key, bool isFile)
    {
        foreach (string path in call.All(key))
        {
            var found = isFile ? FindFile(call, path) : FindFolder(call, path);
            var (folder, name) = Parent(call, path);
            folder.Children.Remove(name);
            found.Owner.Hosted.RemoveAll(h => (h + "/").StartsWith("/" + found.Relative + "/", StringComparison.OrdinalIgnoreCase));
        }
        return null;
    }

    object Transfer(Call call, string key, bool isFile, bool move)
    {
        var destination = FindFolder(call, call.Need("destFolderPath"));
        foreach (string path in call.All(key))
        {
            var source = isFile ? FindFile(call, path) : FindFolder(call, path);
            if (!isFile && (destination.Absolute + "/").StartsWith(source.Absolute + "/", StringComparison.OrdinalIgnoreCase))
                throw new ServiceError(70005, "A folder cannot go into itself: " + path);
            Add(destination.Item, move ? source.Item : source.Item.Copy());
            if (move) Parent(call, path).Folder.Children.Remove(source.Item.Name);
        }
        return null;
    }

    object Rename(Call call, string key, string nameKey, bool isFile)
    {
        string path = call.Need(key), newName = call.Need(nameKey);
        var found = isFile ? FindFile(call, path) : FindFolder(call, path);
        if (newName.Contains('/')) throw new ServiceError(70114, "Invalid character in the name: " + newName);
        var (folder, name) = Parent(call, path);
        if (folder.Children.ContainsKey(newName)) throw new ServiceError(70004, "An item of that name already exists: " + newName);
        folder.Children.Remove(name);
        found.Item.Name = newName;
        folder.Children[newName] = found.Item;
        return null;
    }

    object Save(Call call, string path, byte[] data)
    {
        var (folder, name) = Parent(call, path);
        folder.Children[name] = new Item(name, true) { Data = data };
        return null;
    }

    object CopyFile(Call call) => Save(call, call.Need("destFilePath"), FindFile(call, call.Need("srcFilePath")).Item.Data);

    object GetUploadNode(Call call)
    {
        long size = long.Parse(call.Need("sizeBytes"));
        if (call.Session.Limits.TryGetValue("StorageAmount", out long limit) && call.Session.Root.Size + size > limit)
            throw new ServiceError(80015, "The account is out of storage.");
        string token = Guid.NewGuid().ToString("N");
        uploadTokens[token] = call.Session;
        return new XElement("GetUploadNode", new XElement("IPAddress", "127.0.0.1:" + UploadPort), new XElement("AccessToken", token));
    }

    /// <summary>Stores the one file of the multipart body that Uploader posts, once its MD5 matches.</summary>
    async Task<XElement> Upload(HttpContext context)
    {
        using var body = new MemoryStream();
        await context.Request.Body.CopyToAsync(body);
        byte[] bytes = body.ToArray();
        var query = context.Request.Query;
        lock (this)
        {
            try
            {
                if (!uploadTokens.Remove(query["uploadToken"].ToString(), out var account)) throw new ServiceError(70121, "Invalid upload request.");
                var call = Call.For(account);
                string folder = FindFolder(call, query["destFolderPath"]).Absolute.TrimEnd('/');
                string boundary = "--" + Regex.Match(context.Request.ContentType ?? "", "boundary=(.+)$").Groups[1].Value;
                int start = bytes.AsSpan().IndexOf(Encoding.ASCII.GetBytes(boundary));
                int headerEnd = start < 0 ? -1 : bytes.AsSpan(start).IndexOf("\r\n\r\n"u8);
                if (headerEnd < 0) throw new ServiceError(70121, "Invalid upload request.");
                string header = Encoding.UTF8.GetString(bytes, start, headerEnd);
                int dataStart = start + headerEnd + 4;
                int dataLength = bytes.AsSpan(dataStart).IndexOf(Encoding.ASCII.GetBytes("\r\n" + boundary));
                string fileName = Regex.Match(header, "filename=\"([^\"]+)\"").Groups[1].Value;
                if (dataLength < 0 || fileName.Length == 0) throw new ServiceError(70121, "Invalid upload request.");
                byte[] data = bytes.AsSpan(dataStart, dataLength).ToArray();
                if (Convert.ToBase64String(MD5.HashData(data)) != query["Md5"]) throw new ServiceError(70106, "The file failed its integrity check.");
                Save(call, folder + "/" + fileName, data);
                account.Uploaded += data.Length;
                return new XElement("Response", new XElement("ResponseCode", 0));
            }
            catch (ServiceError error)
            {
                return Error(error.Code, error.Message);
            }
        }
    }

    object GetDownloadLinks(Call call)
    {
        int expiration = call.Number("expiration");
        return call.All("filePath").Select(path =>
        {
            var file = FindFile(call, path);
            string token = Guid.NewGuid().ToString("N");
            links[token] = (file.Owner, file.Segments, DateTime.Now.AddSeconds(expiration), call.Form["restrictedIP"]);
            return new XElement("Download", new XElement("DownloadURL", "http://" + call.Host + "/dl/" + token));
        }).ToList();
    }

    byte[] LinkData(HttpContext context, string token)
    {
        if (!links.TryGetValue(token, out var link) || link.Expires < DateTime.Now) return null;
        if (!string.IsNullOrEmpty(link.RestrictedIP) && link.RestrictedIP != context.Connection.RemoteIpAddress?.ToString()) return null;
        return Download(link.Owner, string.Join("/", link.Segments));
    }

    /// <summary>A download node serves "app/user/path" while that path, or a folder above it, is hosted.</summary>
    byte[] NodeData(string path)
    {
        var segments = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
        if (segments.Length < 3 || !accounts.TryGetValue(segments[1], out var owner) || owner.AppName != segments[0]) return null;
        string relative = "/" + string.Join("/", segments[2..]);
        if (!owner.Hosted.Any(h => (relative + "/").StartsWith(h.TrimEnd('/') + "/", StringComparison.OrdinalIgnoreCase))) return null;
        return Download(owner, relative);
    }

    /// <summary>The bytes of the file at path in the owner's tree, counted as downloaded; null where there is no file.</summary>
    byte[] Download(Account owner, string path)
    {
        var file = Find(Call.For(owner), path, true).Item;
        if (file is not { IsFile: true }) return null;
        owner.Downloaded += file.Data.Length;
        return file.Data;
    }

    object SetMetadata(Call call)
    {
        var item = Find(call, call.Need("path")).Item;
        foreach (string entry in call.All("metadata"))
        {
            int colon = entry.IndexOf(':');
            if (colon < 1) throw new ServiceError(70107, "Invalid metadata: " + entry);
            item.Metadata[entry[..colon]] = entry[(colon + 1)..];
        }
        return null;
    }

    object SetTags(Call call)
    {
        var item = Find(call, call.Need("path")).Item;
        foreach (string tag in call.All("tag"))
        {
            if (tag.Contains(',')) throw new ServiceError(70119, "Invalid character in the tag: " + tag);
            if (!item.Tags.Contains(tag, StringComparer.OrdinalIgnoreCase)) item.Tags.Add(tag);
        }
        return null;
    }

    object DeleteEach(Call call, string key, int missingCode, Func<Item, string, bool> delete)
    {
        var item = Find(call, call.Need("path")).Item;
        foreach (string value in call.All(key))
        {
            if (!delete(item, value)) throw new ServiceError(missingCode, "Not found: " + value);
        }
        return null;
    }

    object Search(Call call, Func<Item, bool> matches)
    {
        var root = Find(call, "//" + call.Session.AppName + "/" + call.Need("username") + "/");
        var found = new List<(Item Item, string Path)>();
        void Walk(Item folder, string prefix)
        {
            foreach (var child in folder.Children.Values)
            {
                if (matches(child)) found.Add((child, prefix + child.Name));
                if (!child.IsFile) Walk(child, prefix + child.Name + "/");
            }
        }
        Walk(root.Item, "");
        return new XElement("SearchResults",
            new XElement("SearchCount", found.Count),
            found.Take(call.Number("maxResults")).Select(f => new XElement("Item",
                new XElement("ItemPath", f.Path),
                new XElement("ItemName", f.Item.Name),
                new XElement("CreatedDate", f.Item.Created.ToString("s")),
                new XElement("SizeBytes", f.Item.Size),
                new XElement("FileType", FileType(f.Item)),
                new XElement("IsFile", f.Item.IsFile))));
    }

    object CreateHostedItem(Call call)
    {
        var found = Find(call, call.Need("path"));
        string share = "/" + found.Relative;
        if (found.Owner.Hosted.Contains(share, StringComparer.OrdinalIgnoreCase)) throw new ServiceError(70012, "The item is already shared.");
        found.Owner.Hosted.Add(share);
        return null;
    }

    object ListHostedItems(Call call) =>
        Page(call.Session.Hosted, call).Select(share => new XElement("HostedItem",
            new XElement("IsFile", Find(call, share, true).Item?.IsFile ?? false),
            new XElement("SharePath", share))).ToList();

    /// <summary>The account named by userName: the session's own or one of its child accounts.</summary>
    Account Target(Call call)
    {
        if (!accounts.TryGetValue(call.Need("userName"), out var account)) throw new ServiceError(65104, "User name not found.");
        if (account != call.Session && account.Master != call.Session.UserName) throw new ServiceError(80003, "Access denied.");
        return account;
    }

    static void SetContact(Account account, Call call)
    {
        foreach (string field in Account.ContactFields)
        {
            string value = call.Form[char.ToLowerInvariant(field[0]) + field[1..]];
            if (!string.IsNullOrEmpty(value)) account.Contact[field] = value;
        }
    }

    object CreateChildAccount(Call call)
    {
        if (call.Session.Master != null) throw new ServiceError(80004, "Only a master account has child accounts.");
        string name = call.Need("userName");
        if (!Regex.IsMatch(name, "^[A-Za-z0-9_.@-]+$")) throw new ServiceError(65105, "Invalid character in the user name.");
        if (accounts.ContainsKey(name)) throw new ServiceError(65006, "The user name is taken.");
        var child = new Account(call.Session.AppKey, call.Session.AppName, name, call.Need("password"), call.Session.UserName);
        SetContact(child, call);
        AddAccount(child);
        return null;
    }

    object DeleteChildAccount(Call call)
    {
        var child = Target(call);
        if (child == call.Session) throw new ServiceError(80004, "An account cannot delete itself.");
        accounts.Remove(child.UserName);
        foreach (var token in sessions.Where(s => s.Value == child).Select(s => s.Key).ToList()) sessions.Remove(token);
        return null;
    }

    object GetAccountInfo(Call call)
    {
        var account = Target(call);
        return new XElement("GetAccountInfo",
            new XElement("Username", account.UserName),
            new XElement("Contact", account.Contact.Select(c => new XElement(c.Key, c.Value))));
    }

    object SetAccountLimits(Call call)
    {
        var account = Target(call);
        foreach (var entry in call.Form.Where(f => f.Key != "userName" && f.Key != "sessionToken"))
        {
            if (!Account.LimitFeatures.Contains(entry.Key) || !long.TryParse(entry.Value, out long value))
                throw new ServiceError(101, "Invalid parameter: " + entry.Key);
            account.Limits[entry.Key] = value;
        }
        return null;
    }

    object GetAccountUsage(Call call)
    {
        var account = Target(call);
        return new[] { ("StorageAmount", account.Root.Size), ("UploadBandwidthAmount", account.Uploaded), ("DownloadBandwidthAmount", account.Downloaded) }
            .Select(u => new XElement("GetUsage",
                new XElement("FeatureName", u.Item1),
                new XElement("TotalUsageAmount", u.Item2),
                new XElement("UsageStartDate", account.Created.ToString("s")),
                new XElement("UsageEndDate", DateTime.Now.ToString("s")))).ToList();
    }
}
