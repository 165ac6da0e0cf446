using System;
using System.Text;
using System.Net;
using System.IO;
using System.Web;
using System.Diagnostics;
using System.Threading;

namespace ComponentOwl.EmailSubmit
{
    public static class Program
    {
        private static string EmailAddress = "";
        private static string FirstName = "";
        private static Boolean FullEmailCourse = false;

        private const string PostURL = "http://x.todo-signup.example/activate/swift-to-do-list-lite";
        private const string GETURLBase = "http://www.todo-signup.example/activate/swift-to-do-list-lite";
        private const int MaxTries = 3;

        public static int Main(string[] args)
        {
            // A wrong argument count exits silently with 0, and so does every other path, so the
            // caller cannot tell success from failure.
            if (args.Length != 3)
            {
                return 0;
            }
            else
            {
                FirstName = args[0];
                EmailAddress = args[1];
                // Only an exact, lowercase "y" selects the full course; "Y" or "yes" leaves it
                // false.
                if (args[2].Equals("y"))
                {
                    FullEmailCourse = true;
                }
            }

            // The result is ignored, because Main returns 0 either way.
            SendEmailAdddressToComponentOwl(EmailAddress, FirstName, FullEmailCourse);

            return 0;
        }

        /// <summary>
        /// Submit an email address to the email subscribe form
        /// </summary>
        /// <param name="sEmail">Email address</param>
        /// <param name="sFirstName">First name</param>
        /// <param name="FullEmailCourse">True if subscribing to the full email course.  False otherwise.</param>
        /// <returns>True if submission a success(may otherwise be rejected by gatekeeper pages).  False otherwise</returns>
        public static Boolean SendEmailAdddressToComponentOwl(string sEmail, string sFirstName, Boolean FullEmailCourse)
        {
            return SendEmailAdddressToComponentOwl(sEmail, sFirstName, FullEmailCourse, 0);
        }

        public static Boolean SendEmailAdddressToComponentOwl(string sEmail, string sFirstName, Boolean FullEmailCourse, int Tries)
        {

            try
            {
                //Build the Data string that we will POST
                StringBuilder Data = new StringBuilder();
                Data.AppendFormat("emailaddress={0}", Uri.EscapeDataString(sEmail));
                Data.AppendFormat("&firstname={0}", Uri.EscapeDataString(sFirstName));
                // The POST sends "true" or "false", while the browser fallback below sends "yes"
                // or "no" for the same field.
                Data.AppendFormat("&fullcourse={0}", FullEmailCourse.ToString().ToLower());
                string DataString = Data.ToString();


                //Convert the data we want to send to bytes. 
                ASCIIEncoding encoder = new ASCIIEncoding();
                // ASCII is enough here because EscapeDataString leaves only ASCII characters, so
                // each character becomes exactly one byte.
                byte[] bytes = encoder.GetBytes(DataString);

                // Setup the Request object.
                WebRequest oWebRequest;
                oWebRequest = WebRequest.Create(PostURL);

                //Set the proxy setting to null to maximize our chances of getting around
                //network admins who have decided to block email signups through the 
                //proxy and nothing else. 
                if (Tries % 2 == 1)
                {
                    oWebRequest.Proxy = null;
                }

                //Specify POST
                oWebRequest.Method = "POST";
                //Set the type of data - needed when sending POST 
                oWebRequest.ContentType = "application/x-www-form-urlencoded";
                // Set the length of POST data
                oWebRequest.ContentLength = bytes.Length;

                // Get a reference to the Request stream and write the bytes to it
                using (Stream PostData = oWebRequest.GetRequestStream())
                {
                    PostData.Write(bytes, 0, bytes.Length);

                    //And close the stream.
                    PostData.Close();
                }

                // A refusal or a server error throws a WebException here, so the POST is tried
                // again.
                oWebRequest.GetResponse().Close();

                return true;
            }
            catch (WebException)
            {
                // The 5 second pause also runs after the last failed POST, so the browser fallback
                // opens about 20 seconds after the first failure.
                Thread.Sleep(5000);
                // Tries starts at 0, so with MaxTries 3 up to four POSTs are made (Tries 0, 1, 2,
                // 3) before falling back to the browser.
                if (Tries < MaxTries)
                {
                    //We got back an error, possably a gatekeeper page that
                    //we blocked with our 5 second sleep, or the web server
                    //throttled our posting because they had too many.
                    //Pause for 5seconds, then and try again.
                    Tries++;
                    return SendEmailAdddressToComponentOwl(sEmail, sFirstName, FullEmailCourse, Tries);
                }
                else
                {
                    //We hit MaxTries
                    //Failling to get our POSTs through the WebRequest object
                    //Just open the signup page in IE and give them a chance to sign up that way.

                    //The data we submit as part of the GET
                    string GetData = GETURLBase + "?email=" + HttpUtility.UrlEncode(sEmail) + "&firstname=" + HttpUtility.UrlEncode(sFirstName);
                    if (FullEmailCourse)
                    {
                        GetData += "&fullcourse=yes";
                    }
                    else
                    {
                        GetData += "&fullcourse=no";
                    }

                    //Start a new process and point it to IE with the appropriate URL...
                    Process p = new Process();
                    //First try the simple syntax - use shell execute and let
                    //windows do the hard work at finding the web browser executable
                    try
                    {
                        p.StartInfo.UseShellExecute = true;
                        // With shell execute, a URL as FileName opens in the registered default
                        // browser.
                        p.StartInfo.FileName = GetData;
                        p.Start();
                    }
                    catch
                    {
                        //If that fails, let IE try to figure it out.
                        try
                        {
                            // This reuses the same Process with UseShellExecute still true, so
                            // "iexplore" is resolved by the shell and receives the URL as its
                            // argument.
                            p.StartInfo.FileName = "iexplore";
                            p.StartInfo.Arguments = GetData;
                            p.Start();
                        }
                        catch
                        {
                            //Well, that didn't work.
                            return false;
                        }
                    }

                    //If were still running by now, we're happy.
                    return true;
                }
            }
        }
    }
}
