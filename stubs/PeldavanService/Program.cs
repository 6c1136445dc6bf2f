// PeldavanService: a STAND-IN for the product's web service (https://sub.peldavan.com/UserService.svc/...
// and .../ItemService.svc/...), which can't be had here. It serves the same URLs with the same JSON keys,
// as the product's callers use them, on System.Net.HttpListener (prefix = first argument, default
// http://127.0.0.1:8731/). The product's code is pointed at it by PELDAVAN_SERVICE.
// - Item logic is real and kept in memory, per account: item records, history, links, failed-sync flags,
//   the extensions filter, settings and cloud settings; every reply is computed from the requests and
//   that store. Nothing is written to disk; a restart starts empty.
// - Sign-in and billing are plain stand-ins: accounts created by sign-up (POST UserService.svc/user) sign
//   in with their password (PeldavanCredentials header); billing answers an empty, unpaid record.
// Requests are served one at a time on one thread, so the store needs no lock.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace PeldavanService
{
    using Dict = Dictionary<string, object>;

    class Account
    {
        public string Email, Password;
        public Dict User, Settings;
        public List<Dict> CloudSettings = new List<Dict>();
        public List<object> Extensions = new List<object>(); // the X records: extensions NOT to sync
        public List<Rec> Items = new List<Rec>();            // oldest first
    }

    class Rec
    {
        public Dict F = new Dict();
        public bool Active;
    }

    class HttpError : Exception
    {
        public int Code;
        public HttpError(int code, string text) : base(text) { Code = code; }
    }

    static class Program
    {
        static readonly List<Account> Accounts = new List<Account>();
        static readonly JavaScriptSerializer Json = new JavaScriptSerializer { MaxJsonLength = int.MaxValue };

        static readonly string[] ItemKeys = {
            "AIParentFile", "ActiveItemID", "ActiveItemName", "CRC", "Device_ID", "History", "IsItemUploaded",
            "ItemTagID", "MaxRecentItems", "Mime", "NewItemTagID", "OpenedFilePath", "OrigFailSyncBit",
            "Sync_Folder", "item_ID", "item_author", "item_comment", "item_created_date", "item_desc", "item_icon",
            "item_modified_date", "item_name", "item_path", "item_path_details", "item_size", "item_type",
            "matching_bit", "old_FileName", "origfailedsyncbitmodifieddate", "storage_ID", "storage_name",
            "sync_item_created_date", "user_id" };
        // Request keys never copied into a record (and, but for item_ID and user_id, never stored).
        static readonly string[] NoCopy = { "item_ID", "user_id", "matching_bit", "MaxRecentItems", "NewItemTagID" };

        static readonly string[] AudioExt = { ".mp3", ".wav", ".wma", ".m4a", ".aac", ".flac", ".ogg" };
        static readonly string[] VideoExt = { ".mp4", ".avi", ".mov", ".wmv", ".mkv", ".mpg", ".mpeg", ".flv" };
        static readonly string[] ImageExt = { ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff" };

        static void Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8731/";
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            Console.WriteLine("PeldavanService listening on " + prefix);
            Console.Out.Flush();
            while (true)
                Serve(listener.GetContext());
        }

        static void Serve(HttpListenerContext ctx)
        {
            int code = 200;
            string text, type = "application/json; charset=utf-8";
            try
            {
                string body;
                using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                    body = r.ReadToEnd();
                text = Json.Serialize(Handle(ctx.Request, body));
            }
            catch (HttpError e) { code = e.Code; text = e.Message; type = "text/plain; charset=utf-8"; }
            catch (Exception e) { code = 500; text = e.Message; type = "text/plain; charset=utf-8"; }
            try
            {
                byte[] bytes = Encoding.UTF8.GetBytes(text);
                ctx.Response.StatusCode = code;
                ctx.Response.ContentType = type;
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
            catch (Exception e) { Console.Error.WriteLine("PeldavanService: reply not sent: " + e.Message); }
        }

        // ---------------------------------------------------------------- routing
        static object Handle(HttpListenerRequest req, string body)
        {
            string m = req.HttpMethod.ToUpperInvariant();
            string[] p = req.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            string route = m + " " + string.Join("/", p).ToLowerInvariant();
            Dict q = body.Trim().Length == 0 ? new Dict() : Json.Deserialize<Dict>(body);

            if (route == "POST userservice.svc/user") return SignUp(Wrapped(q, "userRequest"));
            if (route == "GET itemservice.svc/ping") return Obj("c", true);

            Account a = SignIn(req.Headers["PeldavanCredentials"]);
            switch (route)
            {
                case "GET userservice.svc/user": return Obj("b", a.User, "v", a.User);
                case "GET userservice.svc/user/settings": return Obj("w", a.Settings);
                case "PUT userservice.svc/user/settings": return PutSettings(a, Wrapped(q, "userSettingsRequest"));
                case "GET userservice.svc/user/cloudsetting": return Obj("GetUserCloudSettingsResult", a.CloudSettings);
                case "GET userservice.svc/user/billing": return Obj("GetUserBillingResult", Billing(a));
                case "GET userservice.svc/user/extensions": return Obj("GetUserExtensionsResult", a.Extensions);
                case "POST userservice.svc/user/extensions":
                    a.Extensions = ExtensionList(Wrapped(q, "userExtensionsRequest"));
                    return new Dict();
                case "GET itemservice.svc/extensions": return Obj("k", a.Extensions);
                case "POST itemservice.svc/item/recent": return Obj("Result", AddRecent(a, Wrapped(q, "itemRequest")));
                case "PUT itemservice.svc/item": return Obj("Result", UpdateItem(a, Wrapped(q, "itemRequest")));
                case "PUT itemservice.svc/item/history": return Obj("Result", UpdateHistory(a, Wrapped(q, "itemRequest")));
                case "PUT itemservice.svc/item/aiparentfile": return Obj("Result", UpdateAIParent(a, Wrapped(q, "itemRequest")));
                case "PUT itemservice.svc/item/failsync": return Obj("Result", UpdateFailSync(a, Wrapped(q, "itemRequest")));
                case "PUT itemservice.svc/item/tagid": return Obj("Result", UpdateTagId(a, Wrapped(q, "itemRequest")));
                case "POST itemservice.svc/item/byname": return Obj("Result", ByName(a, Wrapped(q, "itemRequest")));
                case "POST itemservice.svc/items/byname":
                    return Obj("GetAllItemsByNameResult", AllByName(a, Wrapped(q, "itemRequest")));
                case "GET itemservice.svc/items/origfailsync":
                    return Obj("GetOrigFailSyncResult", List(a, r => !Empty(Get(r.F, "OrigFailSyncBit"))));
                case "GET itemservice.svc/items/active":
                    return Obj("GetAllActiveItemsResult", List(a, r => r.Active));
                case "GET itemservice.svc/items/history":
                    string h = req.QueryString["history"] ?? "";
                    return Obj("GetAllHistoryItemsResult", List(a, r => Str(Get(r.F, "History")) == h));
            }
            if (p.Length == 4 && route.StartsWith("PUT userservice.svc/user/cloudsetting/"))
                return Obj("Result", PutCloudSetting(a, p[3], Wrapped(q, "userCloudSettingsRequest")));
            if (p.Length >= 3 && p.Length <= 4 &&
                p[0].Equals("ItemService.svc", StringComparison.OrdinalIgnoreCase) &&
                p[1].Equals("item", StringComparison.OrdinalIgnoreCase))
            {
                string id = p[2];
                if (p.Length == 3 && m == "GET") return Obj("Result", GetItem(a, id));
                if (p.Length == 3 && m == "DELETE") { DeleteItem(a, id); return new Dict(); }
                if (p.Length == 4 && p[3].Equals("links", StringComparison.OrdinalIgnoreCase))
                {
                    if (m == "GET") return Obj("GetItemLinkResult", List(a, r => IsLinkOf(r, id)));
                    if (m == "POST") return Obj("Result", AddLink(a, id, Wrapped(q, "itemRequest")));
                    if (m == "DELETE") { a.Items.RemoveAll(r => IsLinkOf(r, id)); return new Dict(); }
                }
            }
            throw new HttpError(404, "Not found.");
        }

        // ---------------------------------------------------------------- user service
        static Account SignIn(string header)
        {
            // The header is an XML document; one that doesn't parse signs nobody in.
            System.Xml.Linq.XElement x = null;
            try { x = System.Xml.Linq.XElement.Parse(header ?? ""); } catch (System.Xml.XmlException) { }
            string email = (string)x?.Element("email") ?? "", pw = (string)x?.Element("password");
            Account a = FindAccount(email);
            if (a == null || pw != a.Password)
                throw new HttpError(401, "Invalid email or password.");
            return a;
        }

        static Account FindAccount(string email) =>
            Accounts.FirstOrDefault(x => string.Equals(x.Email, email, StringComparison.OrdinalIgnoreCase));

        static object SignUp(Dict q)
        {
            string email = Str(Get(q, "email")) ?? "";
            if (FindAccount(email) != null) throw new HttpError(409, "Account already exists.");
            string uid = Guid.NewGuid().ToString();
            object edition = Get(q, "editionType") ?? 1;
            var a = new Account { Email = email, Password = Str(Get(q, "newPassword")) ?? "" };
            a.User = Obj("UserID", uid,
                         "CreatedDate", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture),
                         "FirstName", Get(q, "firstName"), "LastName", Get(q, "lastName"), "EditionType", edition);
            a.Settings = Obj("user_Id", uid, "auto_Launch", true, "num_active_days", 30, "max_num_link_items", 10,
                             "outlook_temp_path", "", "Max_Num_Items_ToUpload", 10, "max_numrecentitems", 20,
                             "Debug", false, "Display_List", 0, "Sort_Recent_List", 0, "Sort_History_List", 0,
                             "max_num_history_items", 100, "Timer_Delay", 0, "EditionType", edition);
            string provider = Str(Get(q, "cloudprovider")) ?? "";
            a.CloudSettings.Add(Obj("user_cloudsetting_id", Guid.NewGuid().ToString(), "Storage_ID", StorageId(provider),
                                    "Provider_Name", provider, "Device_ID", "", "Cloud_Upload_Folder", ""));
            Accounts.Add(a);
            return Obj("a", a.User, "d", a.User);
        }

        static string StorageId(string provider)
        {
            switch (provider.ToLowerInvariant())
            {
                case "dropbox": return "b2473b1e-4c8c-4e36-ae4e-e01115ce7cdb";
                case "onedrive": return "32ce4c13-99c8-4ff1-8933-9cbd6e829c3b";
                case "google drive": return "8b63764b-3608-4603-b723-203242c0d180";
                case "box": return "6d12e68b-9e9a-4882-b67f-779dc76bd26c";
                default: return "842a5350-0a92-439d-9de1-88532319432e";
            }
        }

        // Merges the given (non-null) keys of S; user_Id and keys S doesn't have are left alone.
        static object PutSettings(Account a, Dict q)
        {
            foreach (var kv in q)
                if (kv.Value != null && kv.Key != "user_Id" && a.Settings.ContainsKey(kv.Key))
                    a.Settings[kv.Key] = kv.Value;
            return Obj("w", a.Settings);
        }

        static object PutCloudSetting(Account a, string id, Dict q)
        {
            Dict c = a.CloudSettings.FirstOrDefault(x => Same(Get(x, "user_cloudsetting_id"), id));
            if (c == null) throw new HttpError(404, "No such cloud setting.");
            foreach (var kv in q)
                if (kv.Value != null && kv.Key != "user_cloudsetting_id") c[kv.Key] = kv.Value;
            return c;
        }

        static Dict Billing(Account a) =>
            Obj("user_Id", a.User["UserID"], "bill_id", null, "bill_amount", 0, "bill_start_date", null,
                "bill_cc_type", null, "bill_cc_expire", null, "bill_cc_last_fourdigits", null);

        static List<object> ExtensionList(Dict q)
        {
            var list = new List<object>();
            if (Str(Get(q, "AllExt")) == "1") return list;
            if (Str(Get(q, "MusicExt")) == "1") foreach (string e in AudioExt) list.Add(Obj("Ext", e, "Type", "Audio"));
            if (Str(Get(q, "MovieExt")) == "1") foreach (string e in VideoExt) list.Add(Obj("Ext", e, "Type", "Video"));
            if (Str(Get(q, "PhotoExt")) == "1") foreach (string e in ImageExt) list.Add(Obj("Ext", e, "Type", "Image"));
            if (Str(Get(q, "CustomExt")) == "1")
                for (int i = 1; i <= 20; i++)
                {
                    string e = Str(Get(q, "Extension" + i));
                    if (string.IsNullOrEmpty(e)) continue;
                    list.Add(Obj("Ext", e.StartsWith(".") ? e : "." + e, "Type", "User"));
                }
            return list;
        }

        // ---------------------------------------------------------------- item service
        static Rec NewItem(Account a)
        {
            var r = new Rec();
            foreach (string k in ItemKeys) r.F[k] = null;
            foreach (string k in new[] { "matching_bit", "MaxRecentItems", "NewItemTagID" }) r.F.Remove(k);
            r.F["item_ID"] = Guid.NewGuid().ToString();
            r.F["user_id"] = a.User["UserID"];
            r.F["History"] = 0;
            r.F["AIParentFile"] = "";
            r.F["OrigFailSyncBit"] = "";
            a.Items.Add(r);
            return r;
        }

        static void CopyFrom(Rec r, Dict q)
        {
            foreach (var kv in q)
                if (kv.Value != null && !NoCopy.Contains(kv.Key)) r.F[kv.Key] = kv.Value;
        }

        // A record (or echoed request) as written to a reply: a copy, never null in the five keys.
        static Dict Out(Dict f)
        {
            var d = new Dict(f);
            foreach (string k in new[] { "AIParentFile", "OrigFailSyncBit", "ItemTagID", "CRC" })
                if (Get(d, k) == null) d[k] = "";
            if (Get(d, "History") == null) d["History"] = 0;
            return d;
        }

        static List<Dict> List(Account a, Func<Rec, bool> which) => a.Items.Where(which).Select(r => Out(r.F)).ToList();

        static Rec ById(Account a, object id) =>
            Empty(id) ? null : a.Items.LastOrDefault(r => Same(Get(r.F, "item_ID"), id));

        static Rec Newest(Account a, Func<Rec, bool> which) => a.Items.LastOrDefault(which);

        static bool IsLinkOf(Rec r, string parentId) => Same(Get(r.F, "ActiveItemID"), parentId);

        static bool SameTag(Rec r, object tag) => !Empty(tag) && Str(Get(r.F, "ItemTagID")) == Str(tag);

        static Dict AddRecent(Account a, Dict q)
        {
            Rec r = ById(a, Get(q, "item_ID")) ?? NewItem(a);
            CopyFrom(r, q);
            r.Active = true;
            r.F["History"] = Get(q, "History") ?? 0;
            Dict d = Out(r.F);
            d["MaxRecentItems"] = a.Settings["max_numrecentitems"];
            return d;
        }

        static Dict UpdateItem(Account a, Dict q)
        {
            Rec r = ById(a, Get(q, "item_ID")) ?? throw new HttpError(404, "No such item.");
            CopyFrom(r, q);
            return Out(r.F);
        }

        // The lookup of the history, aiparentfile and failsync updates: by item_ID, else ItemTagID, else name+path.
        static Rec Lookup(Account a, Dict q)
        {
            Rec r = ById(a, Get(q, "item_ID"));
            if (r == null) r = Newest(a, x => SameTag(x, Get(q, "ItemTagID")));
            if (r == null && !Empty(Get(q, "item_name")) && !Empty(Get(q, "item_path")))
                r = Newest(a, x => Same(Get(x.F, "item_name"), Get(q, "item_name")) && Same(Get(x.F, "item_path"), Get(q, "item_path")));
            return r ?? throw new HttpError(404, "No such item.");
        }

        static Dict UpdateHistory(Account a, Dict q)
        {
            Rec r = Lookup(a, q);
            r.F["History"] = Get(q, "History") ?? 0;
            return Out(r.F);
        }

        static Dict UpdateAIParent(Account a, Dict q)
        {
            Rec r = Lookup(a, q);
            r.F["AIParentFile"] = Get(q, "AIParentFile") ?? "";
            return Out(r.F);
        }

        static Dict UpdateFailSync(Account a, Dict q)
        {
            Rec r = Lookup(a, q);
            object bit = Get(q, "OrigFailSyncBit") ?? "";
            r.F["OrigFailSyncBit"] = bit;
            if (!Empty(bit)) r.F["origfailedsyncbitmodifieddate"] = Get(q, "item_modified_date");
            if (Get(q, "old_FileName") != null) r.F["old_FileName"] = Get(q, "old_FileName");
            return Out(r.F);
        }

        static Dict UpdateTagId(Account a, Dict q)
        {
            Rec byId = ById(a, Get(q, "item_ID")), last = null;
            object tag = Get(q, "ItemTagID"), newTag = Get(q, "NewItemTagID") ?? "";
            foreach (Rec r in a.Items)
                if (r == byId || SameTag(r, tag)) { r.F["ItemTagID"] = newTag; last = r; }
            return Out((last ?? throw new HttpError(404, "No such item.")).F);
        }

        static Dict ByName(Account a, Dict q)
        {
            object tag = Get(q, "ItemTagID"), name = Get(q, "item_name"), path = Get(q, "item_path"), crc = Get(q, "CRC");
            Rec r = null; string bit = "0";
            var rules = new (string, Func<Rec, bool>)[] {
                ("1", x => SameTag(x, tag)),
                ("2", x => !Empty(name) && !Empty(path) && Same(Get(x.F, "item_name"), name) && Same(Get(x.F, "item_path"), path)),
                ("3", x => !Empty(crc) && Str(Get(x.F, "CRC")) == Str(crc)),
                ("4", x => !Empty(name) && Same(Get(x.F, "item_name"), name)) };
            foreach (var (b, rule) in rules)
                if ((r = Newest(a, rule)) != null) { bit = b; break; }
            Dict d;
            if (r != null) d = Out(r.F);
            else { d = Out(q); d["item_ID"] = "0"; }
            d["matching_bit"] = bit;
            return d;
        }

        static List<Dict> AllByName(Account a, Dict q)
        {
            object name = Get(q, "item_name"), crc = Get(q, "CRC");
            if (!Empty(name)) return List(a, x => Same(Get(x.F, "item_name"), name));
            if (!Empty(crc)) return List(a, x => Str(Get(x.F, "CRC")) == Str(crc));
            return new List<Dict>();
        }

        static Dict GetItem(Account a, string id)
        {
            Rec r = ById(a, id) ?? throw new HttpError(404, "No such item.");
            Dict d = Out(r.F);
            Rec parent = Empty(Get(r.F, "ActiveItemID")) ? null : ById(a, Get(r.F, "ActiveItemID"));
            if (parent != null) d["ActiveItemName"] = Get(parent.F, "item_name");
            return d;
        }

        static void DeleteItem(Account a, string id)
        {
            Rec r = ById(a, id);
            if (r == null) return;
            r.Active = false;
            r.F["History"] = 1;
        }

        static Dict AddLink(Account a, string parentId, Dict q)
        {
            Rec parent = ById(a, parentId) ?? throw new HttpError(404, "No such item.");
            object name = Get(q, "item_name");
            Rec r = Newest(a, x => IsLinkOf(x, parentId) && Same(Get(x.F, "item_name"), name))
                    ?? Newest(a, x => SameTag(x, Get(q, "ItemTagID")))
                    ?? NewItem(a);
            CopyFrom(r, q);
            r.F["ActiveItemID"] = Get(parent.F, "item_ID");
            r.F["ActiveItemName"] = r.F["AIParentFile"] = Get(parent.F, "item_name") ?? "";
            return Out(r.F);
        }

        // ---------------------------------------------------------------- helpers
        static Dict Wrapped(Dict q, string key) => Get(q, key) as Dict ?? new Dict();

        static object Get(Dict d, string key) => d.TryGetValue(key, out object v) ? v : null;

        static string Str(object o) => o == null ? null : Convert.ToString(o, CultureInfo.InvariantCulture);

        static bool Empty(object o) => string.IsNullOrEmpty(Str(o));

        // Case-insensitive equality of two non-null values (paths, names, ids).
        static bool Same(object x, object y) =>
            x != null && y != null && string.Equals(Str(x), Str(y), StringComparison.OrdinalIgnoreCase);

        static Dict Obj(params object[] kv)
        {
            var d = new Dict();
            for (int i = 0; i < kv.Length; i += 2) d[(string)kv[i]] = kv[i + 1];
            return d;
        }
    }
}
