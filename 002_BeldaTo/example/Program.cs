// The library's example: adds a group and two tags on an engine, sets a parameter and reads it back.
//   dotnet run --project 002_BeldaTo/example -- host:port [user password]
using System;
using BeldaTo;

namespace BeldaTo.Example
{
    /// <summary>
    /// Works in steps against one node and shares one error string across all of them, exiting 2 on
    /// bad arguments and 1 on failure.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            // Only a node alone or a node with user and password is accepted; any other count
            // exits with 2.
            if (args.Length != 1 && args.Length != 3)
            {
                Console.Error.WriteLine("Usage: BeldaTo.Example host:port [user password]");
                return 2;
            }
            string node = args[0];
            Config config = new Config();
            if (args.Length == 3)
                config.LogIn(args[1], args[2]);

            string error = "";
            // Because || short-circuits, the first call that does not return 1 stops the chain,
            // and error holds that call's message.
            if (config.AddGroup("Example", "", node, ref error) != 1
                || config.AddTag("Tag1", "Example", node, ref error) != 1
                || config.AddTag("Tag2", "Example", node, ref error) != 1
                || config.SetTag_Parameter_Value("Value", "Description", "First example tag", "Tag1", "Example", node, ref error) != 1)
            {
                Console.Error.WriteLine("Error: " + error);
                return 1;
            }

            Console.WriteLine("Tags in Example: " + string.Join(", ", config.GetTagNames("Example", node, ref error)));
            object description = config.GetTag_Parameter_Value("Value", "Description", "Tag1", "Example", node, ref error);
            Console.WriteLine("Example.Tag1 Value.Description: " + description);
            // The exit code depends on the text the last call left in error.
            return error == "Success" ? 0 : 1;
        }
    }
}
