/*
 * Shows a plug-in written against the NorvaZa contract: HelloPlugin keeps the agent passed to
 * Initialize and uses it in SetUp to greet the current user. Main only reads the plug-in's
 * descriptive properties and then disposes it. Because Main never calls Initialize or SetUp, no
 * greeting is printed.
 */
using System;
using NorvaZa;

namespace NorvaZaExample
{
    /// <summary>
    /// A plug-in built against the NorvaZa contract. DDaemon hands the agent in through Initialize.
    /// </summary>
    public class HelloPlugin : IDDaemonPlugin
    {
        IDDaemonAgent _agent;

        public string Name { get { return "HelloPlugin"; } }
        public string Description { get { return "Greets the current DDaemon user."; } }
        public Version Version { get { return new Version(1, 0, 0, 0); } }
        public string AuthorName { get { return "NorvaZa example"; } }

        public void Initialize(IDDaemonAgent oAgent) { _agent = oAgent; }

        public void SetUp()
        {
            if (_agent != null)
                Console.WriteLine("Hello, " + _agent.GetCurrUserLogin());
        }

        /// <summary>
        /// Dropping the agent makes any later SetUp print nothing.
        /// </summary>
        public void Dispose() { _agent = null; }
    }

    static class Program
    {
        static void Main()
        {
            using (IDDaemonPlugin plugin = new HelloPlugin())
            {
                Console.WriteLine("Name: " + plugin.Name);
                Console.WriteLine("Description: " + plugin.Description);
                Console.WriteLine("Version: " + plugin.Version);
                Console.WriteLine("Author: " + plugin.AuthorName);
            }
        }
    }
}
