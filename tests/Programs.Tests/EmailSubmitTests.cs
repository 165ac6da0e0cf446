using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace Programs.Tests
{
    public class EmailSubmitTests : IDisposable
    {
        private readonly TcpListener proxy = new TcpListener(IPAddress.Loopback, 0);

        public void Dispose()
        {
            proxy.Stop();
        }

        // The program's requests reach this test's listener through the ordinary proxy setting.
        private int Run(string path, params string[] args)
        {
            var environment = new Dictionary<string, string> { { "http_proxy", "http://127.0.0.1:" + ((IPEndPoint)proxy.LocalEndpoint).Port } };
            if (path != null)
            {
                environment["PATH"] = path + ":" + Environment.GetEnvironmentVariable("PATH");
            }
            return ChildProcess.Run(typeof(ComponentOwl.EmailSubmit.Program).Assembly.Location, Path.GetTempPath(), environment, args);
        }

        private string ReceivedRequest()
        {
            using (TcpClient client = proxy.AcceptTcpClient())
            using (var reader = new StreamReader(client.GetStream()))
            {
                return reader.ReadToEnd();
            }
        }

        [Fact]
        public void Subscribe_posts_the_signup_through_the_proxy()
        {
            proxy.Start();

            Assert.Equal(0, Run(null, "Ann", "ann+x@example.com", "y"));

            string request = ReceivedRequest();
            Assert.StartsWith("POST http://x.todo-signup.example/activate/swift-to-do-list-lite HTTP/1.1\r\n", request);
            Assert.EndsWith("\r\n\r\nemailaddress=ann%2Bx%40example.com&firstname=Ann&fullcourse=true", request);
            Assert.False(proxy.Pending());
        }

        [Fact]
        public void A_wrong_argument_count_sends_nothing()
        {
            proxy.Start();

            Assert.Equal(0, Run(null, "Ann", "ann@example.com"));

            Thread.Sleep(500);
            Assert.False(proxy.Pending());
        }

        [Fact]
        public void Failed_posts_fall_back_to_the_browser_with_a_GET_URL()
        {
            string folder = ChildProcess.NewFolder();
            string browser = Path.Combine(folder, "iexplore");
            string url = Path.Combine(folder, "url.txt");
            File.WriteAllText(browser, "#!/bin/sh\nprintf '%s' \"$1\" > \"" + url + ".part\" && mv \"" + url + ".part\" \"" + url + "\"\n");
            Process.Start("chmod", "+x \"" + browser + "\"").WaitForExit();
            // The port is closed again, so every POST fails.
            proxy.Start();
            proxy.Stop();

            Assert.Equal(0, Run(folder, "Ann", "ann+x@example.com", "n"));

            for (int i = 0; i < 50 && !File.Exists(url); i++)
            {
                Thread.Sleep(100);
            }
            Assert.Equal("http://www.todo-signup.example/activate/swift-to-do-list-lite?email=ann%2bx%40example.com&firstname=Ann&fullcourse=no", File.ReadAllText(url));
        }
    }
}
