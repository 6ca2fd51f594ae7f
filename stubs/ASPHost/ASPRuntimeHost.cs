// Stand-in for the ASPHost ASP.NET runtime host library: runs .aspx pages through the framework's own System.Web hosting.
using System;
using System.Collections;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Web;
using System.Web.Hosting;

namespace ASPHost
{
    public class ASPRuntimeHost
    {
        public bool busy;
        public Socket skt;
        public string action = "GET";
        public string username = "";
        public ArrayList headers = new ArrayList();
        public string remote_ip = "";
        public string cVirtualPath = "/";
        public string cPhysicalDirectory = "";
        public string cApplicationBase = "";
        public object ParameterData;
        public string ShadowCopyAssemblies = "";
        public bool bError;
        public string cErrorMsg = "";

        private AspDomainHost host;
        private byte[] postBuffer;

        public void Start()
        {
            bError = false;
            cErrorMsg = "";
            try
            {
                // The framework loads the host type from the web root's bin folder (or the GAC).
                string own = typeof(AspDomainHost).Assembly.Location;
                string bin = Path.Combine(cPhysicalDirectory, "bin");
                string copy = Path.Combine(bin, Path.GetFileName(own));
                if (!File.Exists(copy) || File.GetLastWriteTimeUtc(copy) < File.GetLastWriteTimeUtc(own))
                {
                    Directory.CreateDirectory(bin);
                    File.Copy(own, copy, true);
                }
                host = (AspDomainHost)ApplicationHost.CreateApplicationHost(typeof(AspDomainHost), cVirtualPath, cPhysicalDirectory);
                host.SetAssemblies(ShadowCopyAssemblies);
                try { host.SetParameterData(ParameterData); } catch { }
            }
            catch (Exception ex)
            {
                host = null;
                bError = true;
                cErrorMsg = ex.Message;
            }
        }

        public void Stop()
        {
            AspDomainHost h = host;
            host = null;
            if (h != null) AppDomain.Unload(h.Domain());
        }

        public void AddPostBuffer(byte[] data)
        {
            postBuffer = data;
        }

        // Runs the page and sends the whole HTTP response down skt (when set); returns the response as text.
        public string ProcessRequestToString(string page, string query)
        {
            busy = true;
            try
            {
                if (host == null) throw new InvalidOperationException("ASP.NET host is not started");
                string[] hdrs = new string[headers == null ? 0 : headers.Count];
                if (headers != null) headers.CopyTo(hdrs);
                byte[] resp = host.Process(page.Replace('\\', '/'), query ?? "", action, hdrs, postBuffer, remote_ip, username);
                if (skt != null) skt.Send(resp);
                return Encoding.UTF8.GetString(resp);
            }
            finally
            {
                postBuffer = null;
                busy = false;
            }
        }
    }

    // Lives in the ASP.NET application domain.
    public class AspDomainHost : MarshalByRefObject
    {
        public override object InitializeLifetimeService() { return null; }

        public void SetParameterData(object data)
        {
            AppDomain.CurrentDomain.SetData("ParameterData", data);
        }

        public AppDomain Domain() { return AppDomain.CurrentDomain; }

        // Pages may use the program's assemblies (a ';' list of paths) without their being in bin.
        public void SetAssemblies(string paths)
        {
            string[] list = (paths ?? "").Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                string name = new System.Reflection.AssemblyName(e.Name).Name;
                foreach (string p in list)
                    if (string.Equals(Path.GetFileNameWithoutExtension(p), name, StringComparison.OrdinalIgnoreCase) && File.Exists(p))
                        return System.Reflection.Assembly.LoadFrom(p);
                return null;
            };
        }

        public byte[] Process(string page, string query, string verb, string[] headers, byte[] body, string remoteIp, string user)
        {
            StringWorkerRequest wr = new StringWorkerRequest(page, query, verb, headers, body, remoteIp, user);
            HttpRuntime.ProcessRequest(wr);
            wr.Done.WaitOne();
            return wr.GetResponse();
        }
    }

    internal class StringWorkerRequest : SimpleWorkerRequest
    {
        private readonly string verb;
        private readonly string[] headers;
        private readonly byte[] body;
        private readonly string remoteIp;
        private readonly string user;
        private readonly MemoryStream output = new MemoryStream();
        private readonly StringBuilder respHeaders = new StringBuilder();
        private readonly string path;
        private string status = "200 OK";
        public readonly System.Threading.ManualResetEvent Done = new System.Threading.ManualResetEvent(false);

        public StringWorkerRequest(string page, string query, string verb, string[] headers, byte[] body, string remoteIp, string user)
            : base(page, query, TextWriter.Null)
        {
            string v = HttpRuntime.AppDomainAppVirtualPath ?? "/";
            this.path = (v.EndsWith("/") ? v : v + "/") + page.TrimStart('/');
            this.verb = string.IsNullOrEmpty(verb) ? "GET" : verb;
            this.headers = headers;
            this.body = body;
            this.remoteIp = remoteIp;
            this.user = user;
        }

        public override string GetHttpVerbName() { return verb; }
        public override string GetUriPath() { return path; }
        public override string GetFilePath() { return path; }
        public override string GetPathInfo() { return ""; }
        public override string GetFilePathTranslated() { return Path.Combine(HttpRuntime.AppDomainAppPath, path.Substring(HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/').Length + 1).Replace('/', Path.DirectorySeparatorChar)); }
        public override string GetRemoteAddress() { return string.IsNullOrEmpty(remoteIp) ? "127.0.0.1" : remoteIp; }
        public override byte[] GetPreloadedEntityBody() { return body; }
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        public override int ReadEntityBody(byte[] buffer, int size) { return 0; }

        public override string GetServerVariable(string name)
        {
            if (name == "AUTH_USER" || name == "LOGON_USER" || name == "REMOTE_USER") return user ?? "";
            return base.GetServerVariable(name);
        }

        private string FindHeader(string name)
        {
            for (int i = 0; i + 1 < headers.Length; i += 2)
                if (string.Equals(headers[i], name, StringComparison.OrdinalIgnoreCase)) return headers[i + 1];
            return null;
        }

        public override string GetKnownRequestHeader(int index)
        {
            if (index == HeaderContentLength && body != null && FindHeader("Content-Length") == null) return body.Length.ToString();
            return FindHeader(GetKnownRequestHeaderName(index));
        }

        public override string GetUnknownRequestHeader(string name) { return FindHeader(name); }

        public override string[][] GetUnknownRequestHeaders()
        {
            ArrayList list = new ArrayList();
            for (int i = 0; i + 1 < headers.Length; i += 2)
                if (GetKnownRequestHeaderIndex(headers[i]) < 0) list.Add(new string[] { headers[i], headers[i + 1] });
            return (string[][])list.ToArray(typeof(string[]));
        }

        public override void SendStatus(int statusCode, string statusDescription) { status = statusCode + " " + statusDescription; }
        public override void SendKnownResponseHeader(int index, string value)
        {
            if (index == HeaderContentLength || index == HeaderConnection) return;
            respHeaders.Append(GetKnownResponseHeaderName(index)).Append(": ").Append(value).Append("\r\n");
        }
        public override void SendUnknownResponseHeader(string name, string value) { respHeaders.Append(name).Append(": ").Append(value).Append("\r\n"); }
        public override void SendResponseFromMemory(byte[] data, int length) { output.Write(data, 0, length); }
        public override void SendResponseFromMemory(IntPtr data, int length)
        {
            byte[] b = new byte[length];
            System.Runtime.InteropServices.Marshal.Copy(data, b, 0, length);
            output.Write(b, 0, length);
        }
        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (FileStream f = File.OpenRead(filename))
            {
                if (length < 0) length = f.Length - offset;
                byte[] b = new byte[length];
                f.Seek(offset, SeekOrigin.Begin);
                int n = f.Read(b, 0, b.Length);
                output.Write(b, 0, n);
            }
        }
        public override void FlushResponse(bool finalFlush) { }
        public override void EndOfRequest() { Done.Set(); }

        public byte[] GetResponse()
        {
            byte[] content = output.ToArray();
            string head = "HTTP/1.1 " + status + "\r\n" + respHeaders + "Content-Length: " + content.Length + "\r\n\r\n";
            byte[] h = Encoding.ASCII.GetBytes(head);
            byte[] all = new byte[h.Length + content.Length];
            Buffer.BlockCopy(h, 0, all, 0, h.Length);
            Buffer.BlockCopy(content, 0, all, h.Length, content.Length);
            return all;
        }
    }

    public static class csutils
    {
        // Sets the framework's useUnsafeHeaderParsing setting where the framework has it; otherwise does nothing.
        public static bool SetAllowUnsafeHeaderParsing20()
        {
            try
            {
                Type t = typeof(System.Net.Configuration.SettingsSection).Assembly.GetType("System.Net.Configuration.SettingsSectionInternal");
                if (t == null) return false;
                object inst = t.InvokeMember("Section", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.GetProperty | System.Reflection.BindingFlags.NonPublic, null, null, new object[] { });
                System.Reflection.FieldInfo f = t.GetField("useUnsafeHeaderParsing", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                if (inst == null || f == null) return false;
                f.SetValue(inst, true);
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
