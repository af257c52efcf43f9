// Stand-in for the maker's update server, which is not available here. It serves the files of one
// folder by plain HTTP GET, as MiveDor.BaseHandler reads them: <group>/index.xml (versions, release
// notes, maintenance ends) and <group>/<element>/<version>/<setup file>. What it serves is what the
// folder holds; a missing file is 404.
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace UpdateServer
{
    public sealed class FolderServer : IDisposable
    {
        private readonly string msRoot;
        private readonly string msPrefixPath;
        private readonly HttpListener moListener = new HttpListener();

        /// <summary>
        /// psPrefix is the listener prefix, e.g. "http://localhost:7780/updates/"; the base URL
        /// (setting UpdateBaseURL) is the same address.
        /// </summary>
        public FolderServer(string psRoot, string psPrefix)
        {
            msRoot = Path.GetFullPath(psRoot);
            moListener.Prefixes.Add(psPrefix);
            msPrefixPath = new Uri(psPrefix.Replace("+", "localhost").Replace("*", "localhost")).AbsolutePath;
        }

        public void Start()
        {
            moListener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (moListener.IsListening)
            {
                HttpListenerContext loContext;
                try { loContext = moListener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(loContext); }
                catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
            }
        }

        private void Answer(HttpListenerContext poContext)
        {
            string lsRelative = Uri.UnescapeDataString(poContext.Request.Url.AbsolutePath);
            lsRelative = lsRelative.StartsWith(msPrefixPath) ? lsRelative.Substring(msPrefixPath.Length) : lsRelative.TrimStart('/');
            string lsFile = Path.GetFullPath(Path.Combine(msRoot, lsRelative.Replace('/', Path.DirectorySeparatorChar)));
            var loResponse = poContext.Response;
            if (poContext.Request.HttpMethod == "GET" && lsFile.StartsWith(msRoot + Path.DirectorySeparatorChar) && File.Exists(lsFile))
            {
                byte[] lbData = File.ReadAllBytes(lsFile);
                loResponse.ContentType = "application/octet-stream";
                loResponse.ContentLength64 = lbData.Length;
                loResponse.OutputStream.Write(lbData, 0, lbData.Length);
            }
            else
            {
                loResponse.StatusCode = 404;
            }
            loResponse.Close();
        }

        public void Dispose()
        {
            moListener.Close();
        }

        /// <summary>
        /// UpdateServer.exe &lt;folder&gt; [prefix]; the prefix defaults to http://localhost:7780/updates/.
        /// </summary>
        public static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: UpdateServer.exe <folder> [prefix, e.g. http://localhost:7780/updates/]");
                Environment.Exit(2);
            }
            string lsPrefix = args.Length > 1 ? args[1] : "http://localhost:7780/updates/";
            using (var loServer = new FolderServer(args[0], lsPrefix))
            {
                loServer.Start();
                Console.WriteLine("Serving " + Path.GetFullPath(args[0]) + " at " + lsPrefix);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
