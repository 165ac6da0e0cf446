/*
 * Checks the signup sender by running it as a child process whose HTTP proxy is a loopback
 * listener owned by the test. Each test starts the listener, launches the program, then takes its
 * requests one by one, answers each with a chosen status and checks the request line and form
 * body. The exit code, and whether another connection is still waiting, show that nothing else was
 * sent. One test closes the port instead and puts a script on PATH to capture the URL the program
 * falls back to.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace Programs.Tests
{
    public class EmailSubmitTests : IDisposable
    {
        /// <summary>
        /// Port 0 asks the system for any free port; Run reads the port actually used from
        /// LocalEndpoint.
        /// </summary>
        private readonly TcpListener proxy = new TcpListener(IPAddress.Loopback, 0);

        public void Dispose()
        {
            // xUnit makes a new instance for each test, so each test has its own listener and
            // closes it here.
            proxy.Stop();
        }

        // The program's requests reach this test's listener through the ordinary proxy setting.
        private int Run(string path, params string[] args)
        {
            // The child's web requests come here as proxy requests, whose request line carries the
            // full URL, as the first test asserts.
            var environment = new Dictionary<string, string> { { "http_proxy", "http://127.0.0.1:" + ((IPEndPoint)proxy.LocalEndpoint).Port } };
            if (path != null)
            {
                // The folder goes before the inherited PATH, with ':' as the separator, so a
                // script in it is found before any program of the same name.
                environment["PATH"] = path + ":" + Environment.GetEnvironmentVariable("PATH");
            }
            return ChildProcess.Run(typeof(ComponentOwl.EmailSubmit.Program).Assembly.Location, Path.GetTempPath(), environment, args);
        }

        // Takes the next request that reaches the proxy, within 30 seconds, and answers it with status.
        private string ReceivedRequest(string status)
        {
            Task<TcpClient> accept = proxy.AcceptTcpClientAsync();
            // A wait that runs out fails the test instead of blocking it.
            Assert.True(accept.Wait(30000), "no request arrived");
            using (TcpClient client = accept.Result)
            using (var reader = new StreamReader(client.GetStream(), Encoding.ASCII))
            {
                string request = "", line;
                int length = 0;
                while ((line = reader.ReadLine()) != "")
                {
                    request += line + "\r\n";
                    if (line.StartsWith("Content-Length: "))
                    {
                        // 16 is the length of "Content-Length: ", so the rest of the line is the
                        // number; without that header the body is taken as empty.
                        length = int.Parse(line.Substring(16));
                    }
                }
                var body = new char[length];
                // Read may return fewer characters than asked, so the loop adds up what it got
                // until length is reached; this matches the header's byte count only because the
                // reader decodes ASCII.
                for (int read = 0; read < length; read += reader.Read(body, read, length - read))
                {
                }
                // Content-Length: 0 and Connection: close give the child a complete empty
                // response, so it does not wait for more.
                byte[] answer = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                client.GetStream().Write(answer, 0, answer.Length);
                // The headers, a blank line and then the body, so an EndsWith on "\r\n\r\n" plus
                // the body checks the body exactly.
                return request + "\r\n" + new string(body);
            }
        }

        [Fact]
        public async Task Subscribe_posts_the_signup_through_the_proxy()
        {
            proxy.Start();
            // The program blocks until the proxy answers, so it runs on another thread while
            // ReceivedRequest answers it here.
            Task<int> exit = Task.Run(() => Run(null, "Ann", "ann+x@example.com", "y"));

            string request = ReceivedRequest("200 OK");
            Assert.StartsWith("POST http://x.todo-signup.example/activate/swift-to-do-list-lite HTTP/1.1\r\n", request);
            // The form body is URL-encoded: '+' becomes %2B and '@' becomes %40; the third
            // argument "y" becomes fullcourse=true.
            Assert.EndsWith("\r\n\r\nemailaddress=ann%2Bx%40example.com&firstname=Ann&fullcourse=true", request);
            Assert.Equal(0, await exit);
            // Once the program has exited, no second connection is waiting, so exactly one request
            // was sent.
            Assert.False(proxy.Pending());
        }

        // The try after a refusal goes around the proxy and fails; the one after that comes back.
        [Fact]
        public async Task A_refused_signup_is_posted_again()
        {
            proxy.Start();
            Task<int> exit = Task.Run(() => Run(null, "Ann", "ann@example.com", "n"));

            // The first request is answered with a failure status; its content is not checked,
            // only the repost that follows.
            ReceivedRequest("500 Internal Server Error");
            string again = ReceivedRequest("200 OK");
            Assert.StartsWith("POST http://x.todo-signup.example/", again);
            Assert.EndsWith("\r\n\r\nemailaddress=ann%40example.com&firstname=Ann&fullcourse=false", again);
            Assert.Equal(0, await exit);
        }

        [Fact]
        public void A_wrong_argument_count_sends_nothing()
        {
            proxy.Start();

            // Two arguments instead of three still give exit code 0.
            Assert.Equal(0, Run(null, "Ann", "ann@example.com"));

            // Half a second gives a late connection time to arrive before Pending is checked.
            Thread.Sleep(500);
            Assert.False(proxy.Pending());
        }

        [Fact]
        public void Failed_posts_fall_back_to_the_browser_with_a_GET_URL()
        {
            string folder = ChildProcess.NewFolder();
            string browser = Path.Combine(folder, "iexplore");
            string url = Path.Combine(folder, "url.txt");
            // The fake browser writes its first argument to a .part file and then renames it, so
            // the polling below never reads a half-written file.
            File.WriteAllText(browser, "#!/bin/sh\nprintf '%s' \"$1\" > \"" + url + ".part\" && mv \"" + url + ".part\" \"" + url + "\"\n");
            Process.Start("chmod", "+x \"" + browser + "\"").WaitForExit();
            // The port is closed again, so every POST fails.
            proxy.Start();
            proxy.Stop();

            Assert.Equal(0, Run(folder, "Ann", "ann+x@example.com", "n"));

            // Up to 50 polls at 100 ms, about five seconds, since the browser may write after the
            // program has already exited.
            for (int i = 0; i < 50 && !File.Exists(url); i++)
            {
                Thread.Sleep(100);
            }
            // This URL spells the plus as lowercase %2b and the third argument as fullcourse=no,
            // unlike the POST body.
            Assert.Equal("http://www.todo-signup.example/activate/swift-to-do-list-lite?email=ann%2bx%40example.com&firstname=Ann&fullcourse=no", File.ReadAllText(url));
        }
    }
}
