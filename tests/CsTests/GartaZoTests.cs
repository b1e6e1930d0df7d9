/*
 * Tests each public SDK call through Session, MasterAccountSession, Folder, File and their
 * helpers, against the service that the StandIn fixture makes reachable through its proxy. Each
 * test logs in through standIn.Login(), builds its own folder tree under a name made unique by
 * Unique, and checks results by reopening folders and comparing sorted leaf names. Service-side
 * errors arrive as BrasavexException and are matched on ResponseCode by AssertCode, while SDK-side
 * misuse arrives as SDKException. A few tests swap the process-wide WebRequest.DefaultWebProxy and
 * restore it in a finally block, because every test in the process sees that value.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;
using GartaZo;
using Xunit;
using File = GartaZo.File;

/// <summary>
/// Each public call of the SDK through Session as a caller uses it, against the stand-in service.
/// </summary>
[Collection("StandIn")]
public class GartaZoTests
{
    /// <summary>
    /// Shared fixture injected by xUnit through the "StandIn" collection; supplies the proxy, port,
    /// credentials, logins and session expiry used below.
    /// </summary>
    readonly StandIn standIn;
    /// <summary>
    /// 5000 bytes where byte i is i*31 truncated to 8 bits, e.g. i=9 gives 279, stored as 23; since
    /// 31 is odd the pattern runs through all 256 values before repeating, so byte-for-byte
    /// comparisons also catch shifted or reordered data.
    /// </summary>
    readonly byte[] data = Enumerable.Range(0, 5000).Select(i => (byte)(i * 31)).ToArray();

    public GartaZoTests(StandIn standIn)
    {
        this.standIn = standIn;
    }

    static string Unique(string name)
    {
        // The "N" format gives 32 hex digits with no hyphens; the first 8 are appended, e.g.
        // "list" becomes "list" plus 8 hex characters, so folders and accounts from repeated runs
        // on one account do not collide.
        return name + Guid.NewGuid().ToString("N").Substring(0, 8);
    }

    static string[] Names<T>(IEnumerable<T> items) where T : ItemBase
    {
        // Keeps the text after the last '/', e.g. "/app/user/x/b.txt" gives "b.txt"; with no '/'
        // LastIndexOf returns -1, so the whole path is kept. Sorting makes assertions independent
        // of the service's order.
        return items.Select(i => i.Path.Substring(i.Path.LastIndexOf('/') + 1)).OrderBy(n => n).ToArray();
    }

    /// <summary>Creates a folder of a unique name under the root, or only the given folders inside it.</summary>
    static string NewFolder(Session session, string name, params string[] inside)
    {
        string top = Unique(name);
        // With inside {"a","b"} the paths become top+"/a" and top+"/b", and top itself is never
        // created directly; the tests rely on CreateFolders making missing parents, as the later
        // opens of top show.
        string[] paths = inside.Length == 0 ? new[] { top } : inside.Select(f => top + "/" + f).ToArray();
        // The root is loaded only to obtain a folder to call CreateFolders on; the paths are
        // relative to it.
        session.GetRootFolder(1, 10, FolderSortCode.Name, false).CreateFolders(paths);
        return top;
    }

    static Folder Open(Session session, string path)
    {
        // Only page 1 of up to 100 children, ascending by name, so a folder with more children
        // would list some of them as missing.
        return session.GetFolder(path, 1, 100, FolderSortCode.Name, false);
    }

    static File Upload(Session session, string folder, string name, byte[] bytes)
    {
        session.GetFileUploader(folder).UploadFile(name, bytes);
        // Matching on "/" + name keeps "one.txt" from also matching a name such as "xone.txt";
        // Single throws if zero or several files match.
        return Open(session, folder).Files.Single(f => f.Path.EndsWith("/" + name));
    }

    /// <summary>Sends a command the SDK holds but has no public call for, as the tests' own setup.</summary>
    void Command(APICommand command, params APIParam[] parameters)
    {
        // A separate AccountLogin, not the test's session, so these setup commands do not affect
        // the session under test.
        var login = new AccountLogin(StandIn.AppKey, StandIn.UserName, StandIn.AppName, StandIn.Password, standIn.Proxy);
        login.Login();
        Transport.ExecuteCommand(command, parameters, login, standIn.Proxy);
    }

    static void AssertCode(ResponseCode code, Action call)
    {
        // Assert.Throws demands exactly BrasavexException, not a subclass, then compares its
        // integer ErrorCode with the enum value.
        Assert.Equal((int)code, Assert.Throws<BrasavexException>(call).ErrorCode);
    }

    [Fact]
    public void LogInAndLogOut()
    {
        // The Session constructor logs in itself, so bad credentials fail at construction.
        AssertCode(ResponseCode.InvalidUserNameOrPassword, () => new Session(StandIn.AppKey, StandIn.UserName, "wrong", StandIn.AppName, standIn.Proxy));

        Session session = standIn.Login();
        Assert.Equal(StandIn.UserName, session.GetAccountInfo().UserName);
        session.Logout();
        // After Logout the SDK itself refuses calls with SDKException instead of passing on a
        // service error code.
        Assert.Throws<SDKException>(() => session.GetAccountInfo());
    }

    [Fact]
    public void ListFolders()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "list", "a", "b", "c");
        Upload(session, top, "f.txt", data);

        // Descending by name with page size 2 over folders c, b, a and file f.txt: folders come
        // before files, so page 1 holds c and b, and page 2 holds a and f.txt. Totals cover the
        // whole folder (3 folders, 1 file), page counts only this page (2 folders, 0 files).
        Folder first = session.GetFolder(top, 1, 2, FolderSortCode.Name, true);
        Assert.Equal(new[] { 3, 1, 2, 0 }, new[] { first.TotalFolderCount, first.TotalFileCount, first.PageFolderCount, first.PageFileCount });
        // Unlike Names, this leaves the names unsorted, so it checks the order the service
        // returned.
        Assert.Equal(new[] { "c", "b" }, first.Folders.Select(f => f.Path.Substring(f.Path.LastIndexOf('/') + 1)));
        Folder second = session.GetFolder(top, 2, 2, FolderSortCode.Name, true);
        Assert.Equal(new[] { "a" }, Names(second.Folders));
        Assert.Equal(new[] { "f.txt" }, Names(second.Files));

        // A folder obtained as a child of another listing has counts but no loaded children.
        Folder child = session.GetRootFolder(1, 1000, FolderSortCode.Name, false).Folders.Single(f => f.Path.EndsWith("/" + top));
        Assert.Equal(3, child.TotalFolderCount);
        // Files throws until LoadChildren has fetched a page for this folder object.
        Assert.Throws<SDKException>(() => child.Files);
        child.LoadChildren(1, 10, FolderSortCode.Name, false);
        Assert.Equal(new[] { "a", "b", "c" }, Names(child.Folders));
        Assert.Equal(new[] { "f.txt" }, Names(child.Files));

        AssertCode(ResponseCode.FolderNotFound, () => Open(session, Unique("none")));
    }

    [Fact]
    public void CreateCopyMoveRenameAndDeleteFolders()
    {
        Session session = standIn.Login();
        // Produces top/src, top/src/inner and top/dest in one call.
        string top = NewFolder(session, "folders", "src/inner", "dest");
        Folder parent = Open(session, top);
        Folder source = parent.Folders.Single(f => f.Path.EndsWith("/src"));
        Folder destination = parent.Folders.Single(f => f.Path.EndsWith("/dest"));

        // A copy leaves the source in place, which the next assertion confirms at the top level.
        destination.CopyFolders(new List<Folder> { source });
        Assert.Equal(new[] { "inner" }, Names(Open(session, top + "/dest/src").Folders));
        Assert.Equal(new[] { "dest", "src" }, Names(Open(session, top).Folders));

        // Rename updates the Path of this same object, so the later MoveFolders moves the renamed
        // folder.
        source.Rename("renamed");
        Assert.EndsWith(top + "/renamed", source.Path);
        destination.MoveFolders(new List<Folder> { source });
        Assert.Equal(new[] { "dest" }, Names(Open(session, top).Folders));
        Assert.Equal(new[] { "renamed", "src" }, Names(Open(session, top + "/dest").Folders));

        // Deleting dest also removes the copied and moved folders inside it; a second delete of
        // the same path is an error, not a no-op.
        session.DeleteFolders(new[] { top + "/dest" });
        Assert.Empty(Open(session, top).Folders);
        AssertCode(ResponseCode.FolderNotFound, () => session.DeleteFolders(new[] { top + "/dest" }));
    }

    [Fact]
    public void CopyMoveRenameAndDeleteFiles()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "files", "a", "b");
        File file = Upload(session, top + "/a", "one.txt", data);
        Folder b = Open(session, top).Folders.Single(f => f.Path.EndsWith("/b"));

        // The file object still refers to the original in a, so the following Rename acts on the
        // original, not on the copy in b.
        b.CopyFiles(new List<File> { file });
        Assert.Equal(new[] { "one.txt" }, Names(Open(session, top + "/a").Files));
        file.Rename("two.txt");
        Assert.EndsWith("/a/two.txt", file.Path);
        b.MoveFiles(new List<File> { file });
        Assert.Empty(Open(session, top + "/a").Files);
        Assert.Equal(new[] { "one.txt", "two.txt" }, Names(Open(session, top + "/b").Files));

        session.DeleteFiles(new[] { top + "/b/one.txt" });
        Assert.Equal(new[] { "two.txt" }, Names(Open(session, top + "/b").Files));
        AssertCode(ResponseCode.FileNotFound, () => session.DeleteFiles(new[] { top + "/b/one.txt" }));
    }

    [Fact]
    public void UploadAndDownload()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "transfer");
        // The MD5 of these contents in Base64 holds a '+', which the upload URL must carry encoded.
        byte[] contents = data.Take(4991).ToArray();
        // A new uploader has not begun and reports 0 percent; a finished one reports 100 and
        // refuses a second upload.
        Uploader uploader = session.GetFileUploader(top);
        Assert.False(uploader.HasUploadBegun);
        Assert.Equal(0, uploader.GetPercentageUploaded());
        uploader.UploadFile("data.bin", contents);
        Assert.True(uploader.IsUploadDone);
        Assert.Equal(100, uploader.GetPercentageUploaded());
        Assert.Throws<SDKException>(() => uploader.UploadFile("again.bin", contents));
        // After the service answers with an error code, the same uploader may try again.
        Uploader early = session.GetFileUploader(top + "/later");
        // GetFileUploader accepts a folder that does not exist yet; the error only appears on
        // upload.
        AssertCode(ResponseCode.FolderNotFound, () => early.UploadFile("data.bin", contents));
        session.GetRootFolder(1, 10, FolderSortCode.Name, false).CreateFolders(new[] { top + "/later" });
        early.UploadFile("data.bin", contents);
        Assert.True(early.IsUploadDone);

        // The file itself comes through the session's proxy too, not the machine's default one.
        var stream = new MemoryStream();
        FileDownloader downloader = session.GetFileDownloader();
        IWebProxy defaultProxy = WebRequest.DefaultWebProxy;
        // Port 1 on loopback serves as an unreachable default proxy, so the download below would
        // fail if the downloader ignored the session's proxy.
        WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:1");
        try
        {
            downloader.DownloadToStream(top + "/data.bin", stream);
        }
        finally
        {
            WebRequest.DefaultWebProxy = defaultProxy;
        }
        Assert.Equal(contents, stream.ToArray());
        string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Unique("download"))).FullName;
        // Given a folder, the file is saved there under its remote name, which the next line reads
        // back.
        session.GetFileDownloader().DownloadToLocalFile(top + "/data.bin", folder, false);
        Assert.Equal(contents, System.IO.File.ReadAllBytes(Path.Combine(folder, "data.bin")));

        File file = Open(session, top).Files.Single();
        // SizeBytes matches the 4991 uploaded bytes.
        Assert.Equal(contents.Length, file.SizeBytes);
        stream = new MemoryStream();
        file.DownloadToStream(stream);
        Assert.Equal(contents, stream.ToArray());
        string local = Path.Combine(folder, "copy.bin");
        file.DownloadToLocalFile(local, true);
        Assert.Equal(contents, System.IO.File.ReadAllBytes(local));

        using (var client = new WebClient { Proxy = standIn.Proxy })
        {
            // The download URL works from a plain WebClient without any SDK session.
            Assert.Equal(contents, client.DownloadData(file.GetDownloadURL()));
            Assert.Throws<WebException>(() => client.DownloadData(file.GetDownloadURL(60, "127.0.0.2")));
        }
        // A failed download is reported, leaves no local file, and frees the downloader for the next one.
        AssertCode(ResponseCode.FileNotFound, () => downloader.DownloadToStream(top + "/none.bin", new MemoryStream()));
        // Both download forms are checked for the same error; the local-file form must not leave a
        // partial file behind.
        AssertCode(ResponseCode.FileNotFound, () => downloader.DownloadToLocalFile(top + "/none.bin", folder, false));
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "none.bin")));
        stream = new MemoryStream();
        downloader.DownloadToStream(top + "/data.bin", stream);
        Assert.Equal(contents, stream.ToArray());
    }

    [Fact]
    public void SideloadUrl()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "sideload");
        // The URL of an uploaded file serves as a sideload source the service can fetch.
        string url = Upload(session, top, "source.txt", data).GetDownloadURL();

        // The folder form takes a name relative to the folder; the session form takes a full path.
        Open(session, top).SideloadUrl(url, "copy.txt", null);
        session.SideloadUrl(url, top + "/second.txt", null);
        Folder folder = Open(session, top);
        Assert.Equal(new[] { "copy.txt", "second.txt", "source.txt" }, Names(folder.Files));
        Assert.All(folder.Files, f => Assert.Equal(data.Length, f.SizeBytes));

        // A URL on the service's own port that serves nothing makes the sideload fail with
        // SideloadError.
        AssertCode(ResponseCode.SideloadError, () => session.SideloadUrl("http://127.0.0.1:" + standIn.Port + "/missing", top + "/x.txt", null));

        // A URL that another server on loopback serves is fetched from that server.
        string feed = "http://127.0.0.1:" + StandIn.FreePort() + "/";
        using (var listener = new HttpListener())
        {
            listener.Prefixes.Add(feed);
            listener.Start();
            // The callback answers exactly one request with the first 100 bytes of data; the
            // listener is disposed as soon as SideloadUrl returns, so the fetch has to finish
            // within that call.
            listener.BeginGetContext(result =>
            {
                HttpListenerResponse response = listener.EndGetContext(result).Response;
                response.OutputStream.Write(data, 0, 100);
                response.Close();
            }, null);
            session.SideloadUrl(feed + "prices.csv", top + "/prices.csv", null);
        }
        // 100 bytes, the amount the listener wrote.
        Assert.Equal(100, Open(session, top).Files.Single(f => f.Path.EndsWith("/prices.csv")).SizeBytes);
    }

    [Fact]
    public void MetadataAndTags()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "meta");
        File file = Upload(session, top, "doc.txt", data);

        // The non-ASCII value checks that text round-trips unchanged; MetadataInfo.ToString gives
        // "key : value".
        file.SetMetadata(new[] { new MetadataInfo("author", "Zoë"), new MetadataInfo("year", "2026") });
        // Sorted because the service's order of metadata is not asserted.
        Assert.Equal(new[] { "author : Zoë", "year : 2026" }, file.GetMetadata().Select(m => m.ToString()).OrderBy(m => m));
        file.DeleteMetadata(new[] { "author" });
        Assert.Equal(new[] { "year : 2026" }, file.GetMetadata().Select(m => m.ToString()));
        file.DeleteAllMetadata();
        Assert.Empty(file.GetMetadata());

        file.SetTags(new[] { "red", "blue", "green" });
        file.DeleteTags(new[] { "blue" });
        // Sets three tags and removes one, leaving two; sorted for the same reason.
        Assert.Equal(new[] { "green", "red" }, file.GetTags().OrderBy(t => t));
        file.DeleteAllTags();
        Assert.Empty(file.GetTags());
    }

    [Fact]
    public void Search()
    {
        Session session = standIn.Login();
        // A unique term keeps other runs' items out of the search counts.
        string top = NewFolder(session, "search"), term = Unique("term");
        File file = Upload(session, top, "found.txt", data);
        file.SetMetadata(new[] { new MetadataInfo("topic", "about " + term) });
        file.SetTags(new[] { term });

        // Matches although the stored value is "about " + term, so the search finds the term
        // inside a longer value.
        SearchResults byMetadata = session.SearchMetadata("topic", term, 10);
        Assert.Equal(1, byMetadata.SearchCount);
        SearchItem hit = byMetadata.Items.Single();
        Assert.Equal("found.txt", hit.ItemName);
        Assert.True(hit.IsFile);
        Assert.Equal(file.Path, Assert.IsType<File>(hit.GetItemBase()).Path);

        // Tags the folder as well, so the tag search finds two items: the file and the folder.
        Command(APICommands.SET_TAGS, new APIParam("path", Open(session, top).Path), new APIParam("tag", term));
        SearchResults byTag = session.SearchTags(term, 10);
        Assert.Equal(2, byTag.SearchCount);
        Assert.Equal(file.Path, byTag.Items.Single(i => i.IsFile).GetItemBase().Path);

        // A search result carries no proxy: its calls go through the default one.
        IWebProxy defaultProxy = WebRequest.DefaultWebProxy;
        // The folder from a search result uses the default proxy, so it is pointed at the
        // fixture's proxy for these calls.
        WebRequest.DefaultWebProxy = standIn.Proxy;
        try
        {
            var folder = Assert.IsType<Folder>(byTag.Items.Single(i => !i.IsFile).GetItemBase());
            Assert.Equal(1, folder.TotalFileCount);
            Assert.Throws<SDKException>(() => folder.Files);
            folder.LoadChildren(1, 10, FolderSortCode.Name, false);
            Assert.Equal(new[] { "found.txt" }, Names(folder.Files));
        }
        finally
        {
            WebRequest.DefaultWebProxy = defaultProxy;
        }
    }

    [Fact]
    public void AccountInfoLimitsAndUsage()
    {
        Session session = standIn.Login();
        session.SetAccountInfo("Ann", "Lee", "Q", "555-0100", "ann@example.com", EmailFormat.HTML, "1 Road", null, "Town", "ST", Countries.Andorra, "12345");
        AccountInfo info = session.GetAccountInfo();
        Assert.Equal(StandIn.UserName, info.UserName);
        ContactInfo contact = info.ContactInfo;
        Assert.Equal(new[] { "Ann", "Lee", "Q", "ann@example.com", "", "Town" }, new[] { contact.FirstName, contact.LastName, contact.MiddleInitial, contact.EmailAddress, contact.AddressLine2, contact.City });
        Assert.Equal(EmailFormat.HTML, contact.EmailFormat);
        Assert.Equal(Countries.Andorra, contact.Country);
        // Fixes the enum's numeric value, which the test expects to stay the same.
        Assert.Equal(17, (int)contact.Country);

        // This account has no limits set, unlike the child account in MasterAccount.
        Assert.Empty(session.GetAccountLimits());
        long before = session.GetAccountUsage().Single(u => u.FeatureName == "StorageAmount").TotalUsageAmount;
        string top = NewFolder(session, "usage");
        Upload(session, top, "used.bin", data);
        // Storage usage grows by exactly the 5000 uploaded bytes.
        Assert.Equal(before + data.Length, session.GetAccountUsage().Single(u => u.FeatureName == "StorageAmount").TotalUsageAmount);
    }

    [Fact]
    public void HostedItems()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "hosted");
        File file = Upload(session, top, "shared.txt", data);
        // Hosted items are created through Command; the folder path is given with a leading '/'.
        Command(APICommands.CREATE_HOSTED_ITEM, new APIParam("path", file.Path));
        Command(APICommands.CREATE_HOSTED_ITEM, new APIParam("path", "/" + top));

        HostedItem[] items = session.ListHostedItems(1, 1000);
        HostedItem sharedFile = items.Single(i => i.SharePath == "/" + top + "/shared.txt");
        Assert.True(sharedFile.IsFile);
        Assert.Equal("File : /" + top + "/shared.txt", sharedFile.ToString());
        // The file URL is built from app name, user name and share path under /node/.
        Assert.Equal("http://127.0.0.1/node/" + StandIn.AppName + "/" + StandIn.UserName + "/" + top + "/shared.txt", sharedFile.GetFileURL());
        HostedItem sharedFolder = items.Single(i => i.SharePath == "/" + top);
        Assert.False(sharedFolder.IsFile);
        // Only file items have a file URL; for a folder the SDK throws.
        Assert.Throws<SDKException>(() => sharedFolder.GetFileURL());

        MasterAccountSession master = session.GetMasterAccountSession();
        master.ImpersonateUser(Unique("someone"));
        // Listing hosted items while impersonating an unknown user fails on the SDK side.
        Assert.Throws<SDKException>(() => master.ListHostedItems(1, 10));
    }

    [Fact]
    public void MasterAccount()
    {
        MasterAccountSession master = standIn.Login().GetMasterAccountSession();
        string child = Unique("child");
        master.CreateChildAccount(child, "childpass", "Kid", "Doe", null, null, "kid@example.com", EmailFormat.Text, null, null, "Town", null, Countries.UnitedStates, null);
        Assert.Contains(child, master.ListChildAccounts(1, 1000));
        // A second child with the same name under this app key is refused.
        AssertCode(ResponseCode.DuplicateUserNameUnderAppKey, () => master.CreateChildAccount(child, "x", null, null, null, null, null, EmailFormat.Text, null, null, null, null, Countries.UnitedStates, null));

        // An account without notes gives null, not an empty document.
        Assert.Null(master.GetAccountNotes(child));
        var notes = new XmlDocument();
        notes.LoadXml("<notes><note>paid &amp; active</note></notes>");
        master.SetAccountNotes(child, notes);
        // The escaped ampersand must survive the round trip, so the outer XML is compared whole.
        Assert.Equal(notes.OuterXml, master.GetAccountNotes(child).OuterXml);
        // Set before the master's upload, which (5000 bytes) still fits under it.
        master.SetAccountLimits(child, new[] { new AccountLimitData(LimitFeature.StorageAmount, 8000) });
        master.GetFileUploader(child, "/").UploadFile("for-child.txt", data);

        master.ImpersonateUser(child);
        Assert.Equal("Kid", master.GetAccountInfo().ContactInfo.FirstName);
        Assert.Equal("StorageAmount: 8000", master.GetAccountLimits().Single().ToString());
        Folder root = master.GetRootFolder(1, 10, FolderSortCode.Name, false);
        // A root path has the form "//" + app name + "/" + user + "/".
        Assert.Equal("//" + StandIn.AppName + "/" + child + "/", root.Path);
        Assert.Equal(new[] { "for-child.txt" }, Names(root.Files));
        master.StopUserImpersonation();
        // StopUserImpersonation returns calls to the master's own account.
        Assert.Equal(StandIn.UserName, master.GetAccountInfo().UserName);

        var childSession = new Session(StandIn.AppKey, child, "childpass", StandIn.AppName, standIn.Proxy);
        // The 8000-byte limit already holds the 5000 bytes uploaded by the master; another 5000
        // would make 10000, so the upload fails with OutOfBytes.
        AssertCode(ResponseCode.OutOfBytes, () => childSession.GetFileUploader("/").UploadFile("too-big.bin", data));
        childSession.Logout();
        master.DeleteChildAccount(child);
        Assert.DoesNotContain(child, master.ListChildAccounts(1, 1000));
        // A deleted child can no longer log in.
        AssertCode(ResponseCode.InvalidUserNameOrPassword, () => new Session(StandIn.AppKey, child, "childpass", StandIn.AppName, standIn.Proxy));
    }

    [Fact]
    public void ImagesAndTranscoding()
    {
        Session session = standIn.Login();
        string top = NewFolder(session, "media", "v1.0");
        File image = Upload(session, top, "photo.jpg", data);
        image.ResizeImage("small.jpg", 10, 10);
        image.RotateFlipImage("turned.jpg", RotateType.Rotate90, FlipType.FlipHorizontal);
        // A height of 0 is refused by the service.
        AssertCode(ResponseCode.InvalidImageDimensions, () => image.ResizeImage("flat.jpg", 10, 0));

        File sound = Upload(session, top, "song.wav", data);
        // The name "song.wav" keeps its stem but takes the format's extension, giving song.mp3
        // next to song.wav.
        sound.TranscodeAudio("song.wav", new[] { new AudioTranscodingOptions(AudioTranscodingOptionList.NumberOfChannels, "2") }, new TranscodingFormat("mp3"), null);
        File clip = Upload(session, top, "clip.avi", data);
        clip.TranscodeVideo("clip", new[] { new VideoTranscodingOptions(VideoTranscodingOptionList.scale, "320x240") }, new TranscodingFormat("mp4"), null);

        // A name with no extension gets the format's, also in a folder whose name holds a dot.
        Folder dotted = Open(session, top + "/v1.0");
        // These overloads write into the given folder; a check for an extension on the whole path
        // would see the dot in "v1.0", yet the results still get ".mp3" and ".mp4".
        sound.TranscodeAudio("song", dotted, new AudioTranscodingOptions[0], new TranscodingFormat("mp3"), null);
        clip.TranscodeVideo("clip", dotted, new VideoTranscodingOptions[0], new TranscodingFormat("mp4"), null);

        Folder folder = Open(session, top);
        // Seven files: the three uploads plus the two images and two transcodes written alongside
        // them.
        Assert.Equal(new[] { "clip.avi", "clip.mp4", "photo.jpg", "small.jpg", "song.mp3", "song.wav", "turned.jpg" }, Names(folder.Files));
        Assert.Equal(new[] { "clip.mp4", "song.mp3" }, Names(Open(session, top + "/v1.0").Files));
    }

    [Fact]
    public void ExpiredSessionLogsInAgain()
    {
        Session session = standIn.Login();
        // Ends the service-side sessions; the next call succeeds only if the session logs in again
        // by itself.
        standIn.ExpireSessions();
        Assert.Equal(StandIn.UserName, session.GetAccountInfo().UserName);
    }
}
