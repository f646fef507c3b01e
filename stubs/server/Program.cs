// Part of a stand-in for the management server: one small HTTP server on 127.0.0.1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;

namespace StubServer
{
    /// <summary>
    /// StubServer.exe &lt;port&gt; &lt;data folder&gt;. Every request is appended to &lt;data&gt;/requests.log.
    /// GET /files/&lt;name&gt; serves &lt;data&gt;/files/&lt;name&gt;; GET /push?id=N[&amp;wait=ms] is held until
    /// POST /push?id=N pushes a check-in; any other request is the main channel: form field CMD=1 is
    /// answered "1|" and the commands of &lt;data&gt;/queue.txt, CMD=44 as MetricsAnswer says,
    /// another CMD=N with the text of &lt;data&gt;/answers/N.txt when there is one, everything
    /// else "1". A request with the form field 116972 is the probe channel, answered as
    /// ProbeAnswer says.
    /// </summary>
    internal static class Program
    {
        private const int DefaultHoldMilliseconds = 30000;

        private static string _dataFolder;
        private static readonly object LogLock = new object();
        private static readonly object QueueLock = new object();
        private const string ProbePayloadField = "116972";
        private static readonly object PushLock = new object();
        private static readonly HashSet<string> PushedIds = new HashSet<string>();
        private static readonly Dictionary<string, object> LatestPolls = new Dictionary<string, object>();
        private static readonly Dictionary<string, int> MetricIds = new Dictionary<string, int>();

        private static int Main(string[] args)
        {
            int port;
            if (args.Length != 2 || !int.TryParse(args[0], out port) || port < 1 || port > 65535)
            {
                Console.Error.WriteLine("usage: StubServer.exe <port> <data folder>");
                return 2;
            }
            _dataFolder = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(_dataFolder);

            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("StubServer listening on http://127.0.0.1:" + port + "/, data in " + _dataFolder);

            // Runs until Ctrl-C or SIGTERM ends the process; each request line is already on disk.
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                new Thread(() => Handle(context)) { IsBackground = true }.Start();
            }
        }

        private static void Handle(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            HttpListenerResponse response = context.Response;
            try
            {
                List<KeyValuePair<string, string>> form = ReadForm(request);
                string probePayload = Value(form, ProbePayloadField);
                string probeXml = probePayload == null ? null : Encoding.UTF8.GetString(Convert.FromBase64String(probePayload));
                string line = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") + " " + request.HttpMethod + " " + request.RawUrl;
                if (probeXml != null)
                {
                    form.RemoveAll(field => field.Key == ProbePayloadField);
                    line += " " + JoinFields(form) + "&" + ProbePayloadField + "=" + probeXml;
                }
                else if (form.Count > 0) line += " " + JoinFields(form);
                lock (LogLock)
                {
                    File.AppendAllText(Path.Combine(_dataFolder, "requests.log"), line + "\n");
                }

                string path = request.Url.AbsolutePath;
                string answer;
                if (path == "/push")
                {
                    string id = request.QueryString["id"] ?? "";
                    if (request.HttpMethod == "POST")
                    {
                        Push(id);
                        answer = "pushed";
                    }
                    else
                    {
                        int wait;
                        if (!int.TryParse(request.QueryString["wait"], out wait) || wait < 0) wait = DefaultHoldMilliseconds;
                        answer = WaitForPush(id, wait) ? "checkin" : "";
                    }
                }
                else if (path.StartsWith("/files/") && request.HttpMethod == "GET")
                {
                    Console.WriteLine(line + " -> " + ServeFile(Uri.UnescapeDataString(path.Substring("/files/".Length)), response));
                    return;
                }
                else if (probeXml != null)
                {
                    answer = ProbeAnswer(probeXml);
                }
                else if (Value(form, "CMD") == "44")
                {
                    answer = MetricsAnswer(form);
                }
                else
                {
                    answer = Value(form, "CMD") == "1" ? "1|" + TakeQueue() : Answer(Value(form, "CMD"));
                }

                Console.WriteLine(line + " -> " + answer);
                byte[] body = Encoding.UTF8.GetBytes(answer);
                response.ContentType = "text/plain; charset=utf-8";
                response.ContentLength64 = body.Length;
                response.OutputStream.Write(body, 0, body.Length);
            }
            catch (Exception ex)
            {
                Console.WriteLine("error: " + ex.Message);
            }
            finally
            {
                try { response.Close(); } catch (Exception) { }
            }
        }

        /// <summary>The fields of an application/x-www-form-urlencoded body, decoded, in order.</summary>
        private static List<KeyValuePair<string, string>> ReadForm(HttpListenerRequest request)
        {
            var fields = new List<KeyValuePair<string, string>>();
            if (!request.HasEntityBody || request.ContentType == null ||
                !request.ContentType.StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase))
            {
                return fields;
            }
            string body;
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            foreach (string pair in body.Split('&'))
            {
                if (pair.Length == 0) continue;
                int equals = pair.IndexOf('=');
                string name = equals < 0 ? pair : pair.Substring(0, equals);
                string value = equals < 0 ? "" : pair.Substring(equals + 1);
                fields.Add(new KeyValuePair<string, string>(FormDecode(name), FormDecode(value)));
            }
            return fields;
        }

        private static string FormDecode(string text)
        {
            return Uri.UnescapeDataString(text.Replace('+', ' '));
        }

        /// <summary>name=value pairs joined by "&amp;", names and values percent-encoded again.</summary>
        private static string JoinFields(List<KeyValuePair<string, string>> fields)
        {
            var parts = new List<string>();
            foreach (var field in fields)
            {
                parts.Add(Uri.EscapeDataString(field.Key) + "=" + Uri.EscapeDataString(field.Value));
            }
            return string.Join("&", parts);
        }

        private static string Value(List<KeyValuePair<string, string>> fields, string name)
        {
            foreach (var field in fields)
            {
                if (field.Key == name) return field.Value;
            }
            return null;
        }

        /// <summary>
        /// The commands of queue.txt joined by "|", each "id,number,encoded parameters", and empties
        /// the queue.
        /// </summary>
        private static string TakeQueue()
        {
            var commands = new List<string>();
            foreach (string line in TakeLines("queue.txt"))
            {
                if (line.Trim().Length == 0) continue;
                string[] parts = line.Split(new[] { ',' }, 3);
                string id = parts[0];
                string number = parts.Length > 1 ? parts[1] : "";
                string parameters = parts.Length > 2 ? parts[2] : "";
                commands.Add(id + "," + number + "," + Encode(parameters));
            }
            return string.Join("|", commands);
        }

        /// <summary>
        /// The lines of the queue file &lt;data&gt;/&lt;fileName&gt; (none when it is missing), and
        /// empties it.
        /// </summary>
        private static string[] TakeLines(string fileName)
        {
            string queueFile = Path.Combine(_dataFolder, fileName);
            lock (QueueLock)
            {
                if (!File.Exists(queueFile)) return new string[0];
                string[] lines = File.ReadAllLines(queueFile);
                File.WriteAllText(queueFile, "");
                return lines;
            }
        }

        /// <summary>
        /// The text of &lt;data&gt;/answers/&lt;code&gt;.txt for request code &lt;code&gt;, as the operator wrote
        /// it; "1" when there is no such file.
        /// </summary>
        private static string Answer(string code)
        {
            int number;
            string file = Path.Combine(_dataFolder, "answers", code + ".txt");
            return int.TryParse(code, out number) && File.Exists(file) ? File.ReadAllText(file) : "1";
        }

        /// <summary>Each of % | , = ; &amp; CR LF TAB becomes "%" and two uppercase hex digits.</summary>
        private static string Encode(string text)
        {
            const string encoded = "%|,=;&\r\n\t";
            var sb = new StringBuilder(text.Length + 8);
            foreach (char c in text)
            {
                if (encoded.IndexOf(c) >= 0) sb.Append('%').Append(((int)c).ToString("X2"));
                else sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The metrics engine's requests (CMD=44). Request=Policies is answered "1|" and the
        /// contents of metricpolicies.xml (nothing after "1|" when it is missing); Request=Register
        /// "1|" and an id for each "|"-terminated record of the Metrics field, the same id again for
        /// a record whose first four fields (template, target type, target id, target key) were
        /// registered before; anything else (the collected data) "1".
        /// </summary>
        private static string MetricsAnswer(List<KeyValuePair<string, string>> form)
        {
            switch (Value(form, "Request"))
            {
                case "Policies":
                    string file = Path.Combine(_dataFolder, "metricpolicies.xml");
                    return "1|" + (File.Exists(file) ? File.ReadAllText(file) : "");
                case "Register":
                    var ids = new List<string>();
                    lock (MetricIds)
                    {
                        foreach (string metric in (Value(form, "Metrics") ?? "").Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries))
                        {
                            string identity = string.Join(",", metric.Split(',').Take(4));
                            int id;
                            if (!MetricIds.TryGetValue(identity, out id)) MetricIds[identity] = id = MetricIds.Count + 1;
                            ids.Add(id.ToString());
                        }
                    }
                    return "1|" + string.Join("|", ids);
                default:
                    return "1";
            }
        }

        /// <summary>
        /// The probe channel: the request is a transmission's XML in Base64 (written to
        /// requests.log decoded, in place of the field). The reply, in Base64 too, is a
        /// &lt;Transmission&gt; whose &lt;Commands&gt; holds the commands of probequeue.txt (a line
        /// "id,code,parameters" each, the queue then emptied) and whose &lt;Data&gt; holds the text
        /// of probe/&lt;CommandCode&gt;.xml. Element names that start with a digit (the agent's
        /// hidden-string ids) are escaped as XML writes such names: 12482 becomes _x0031_2482.
        /// </summary>
        private static string ProbeAnswer(string transmissionXml)
        {
            var transmission = new XmlDocument();
            transmission.LoadXml(transmissionXml);
            XmlNode code = transmission.SelectSingleNode("/Transmission/MetaData/CommandCode");
            string dataFile = Path.Combine(_dataFolder, "probe", (code == null ? "" : code.InnerText) + ".xml");
            var reply = new StringBuilder("<Transmission><Commands>");
            foreach (string command in TakeLines("probequeue.txt"))
            {
                string[] parts = command.Split(new[] { ',' }, 3);
                if (parts.Length < 2) continue;
                reply.Append("<Command><58461>" + parts[0] + "</58461><58455>" + parts[1] + "</58455><58447>" +
                             System.Security.SecurityElement.Escape(parts.Length > 2 ? parts[2] : "") + "</58447></Command>");
            }
            reply.Append("</Commands><Data>" + (File.Exists(dataFile) ? File.ReadAllText(dataFile) : "") + "</Data></Transmission>");
            string escaped = Regex.Replace(reply.ToString(), "<(/?)([0-9])", m => "<" + m.Groups[1].Value + "_x003" + m.Groups[2].Value + "_");
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(escaped));
        }

        private static void Push(string id)
        {
            lock (PushLock)
            {
                PushedIds.Add(id);
                Monitor.PulseAll(PushLock);
            }
        }

        /// <summary>
        /// True when a check-in was pushed for id within wait ms; takes the push. A newer poll for
        /// id takes the place of this one, which then gives false.
        /// </summary>
        private static bool WaitForPush(string id, int wait)
        {
            DateTime deadline = DateTime.UtcNow.AddMilliseconds(wait);
            object poll = new object();
            lock (PushLock)
            {
                LatestPolls[id] = poll;
                Monitor.PulseAll(PushLock);
                while (LatestPolls[id] == poll && !PushedIds.Contains(id))
                {
                    int left = (int)(deadline - DateTime.UtcNow).TotalMilliseconds;
                    if (left <= 0) return false;
                    Monitor.Wait(PushLock, left);
                }
                if (LatestPolls[id] != poll) return false;
                PushedIds.Remove(id);
                return true;
            }
        }

        /// <summary>Sends data/files/name, or 404; gives what was sent for the console.</summary>
        private static string ServeFile(string name, HttpListenerResponse response)
        {
            string file = Path.Combine(_dataFolder, "files", name);
            bool plainName = name.Length > 0 && name == Path.GetFileName(name) && name != "." && name != "..";
            if (!plainName || !File.Exists(file))
            {
                response.StatusCode = 404;
                return "404";
            }
            byte[] body = File.ReadAllBytes(file);
            response.ContentType = "application/octet-stream";
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            return body.Length + " bytes";
        }
    }
}
