/*
 * Runs one catalog synchronization from the command line and returns the exit code. Main parses
 * the arguments into SyncParameters and keeps them, together with a parenthesized group list, in
 * public static fields that the rest of the program can read. It then asks the factory for the
 * agent named by -agent and runs it with the chosen catalog contents. It returns 1 when the
 * factory gives no agent and 0 once the agent returns.
 */
using System;
using JalreTia;
using ObviZa.SynchronizationService;

namespace Warehouse.ObviZaSynchronization
{
    /// <summary>
    /// The ObviZa synchronization program: one run sends the Warehouse Pro catalog to the shop and
    /// takes the shop's customers and orders back, through the sync agent named in its .config
    /// (section obviZaConfiguration). Start:
    ///   mono ObviZaSynchronization.exe -groups:1,2 [-agent:name] [-object:Name] [-price:PriceOut2]
    ///        [-usability:"(0,-1)"] [-operation:2|19] [-option1:Lot] [-option2:..] [-option3:..]
    /// </summary>
    public static class Program
    {
        public static SyncParameters parameters;
        public static string GroupFilter;
        /// <summary>
        /// This count is printed in the final message; nothing in Main changes it.
        /// </summary>
        public static int ordersCount;

        [STAThread]
        public static int Main(string[] args)
        {
            parameters = new SyncParameters(args);
            // Wraps the comma list in parentheses: -groups:1,2 gives "(1,2)", and the default "0"
            // gives "(0)".
            GroupFilter = "(" + parameters.Groups + ")";
            // Agent stays null when no -agent parameter is given, because LoadDefaults does not
            // set it.
            ISyncAgent agent = new SyncAgentFactory().CreateSyncAgent(parameters.Agent);
            if (agent == null)
            {
                Console.Error.WriteLine("No sync agent '{0}' in the obviZaConfiguration section.", parameters.Agent);
                return 1;
            }
            agent.SynchronizeCatalog(parameters.Contents);
            Console.WriteLine("Synchronization done: {0} orders saved.", ordersCount);
            return 0;
        }
    }

    /// <summary>
    /// The command line of the program (see Program).
    /// </summary>
    public class SyncParameters : StartupParameters
    {
        public SyncParameters(string[] args) : base(args) { }

        public string Agent { get; private set; }
        public string Groups { get; private set; }
        public string SyncObject { get; private set; }
        public string SyncPriceOutField { get; private set; }
        public string Usability { get; private set; }
        public int SyncOperationType { get; private set; }
        public string Option1 { get; private set; }
        public string Option2 { get; private set; }
        public string Option3 { get; private set; }
        public CatalogContents Contents { get; private set; }

        /// <summary>
        /// SyncObject and Option1 to Option3, like Agent, are left null here.
        /// </summary>
        public override void LoadDefaults()
        {
            base.LoadDefaults();
            Groups = "0";
            SyncPriceOutField = "PriceOut2";
            Usability = "(0,-1)";
            SyncOperationType = 2;
            Contents = CatalogContents.All;
        }

        /// <summary>
        /// The base class sees every parameter first. Names are compared in lower case, so Price
        /// works like price, and names not listed are ignored here. int.Parse throws
        /// FormatException on a non-numeric operation value. Enum.Parse matches CatalogContents
        /// names ignoring case but throws ArgumentException on an unknown one.
        /// </summary>
        protected override void ParseStringParameter(string parameter, string value)
        {
            base.ParseStringParameter(parameter, value);
            switch (parameter.ToLower())
            {
                case "agent": Agent = value; break;
                case "groups": Groups = value; break;
                case "object": SyncObject = value; break;
                case "price": SyncPriceOutField = value; break;
                case "usability": Usability = value; break;
                case "operation": SyncOperationType = int.Parse(value); break;
                case "option1": Option1 = value; break;
                case "option2": Option2 = value; break;
                case "option3": Option3 = value; break;
                case "contents": Contents = (CatalogContents)Enum.Parse(typeof(CatalogContents), value, true); break;
            }
        }
    }
}
