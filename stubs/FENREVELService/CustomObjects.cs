// A stand-in for the engine service: the custom-object key/value store (commands 353-357).
using System.Linq;
using BeldaTo;
using static BeldaTo.InternalWelreZoForm.FENREVEL_Commands;

namespace FENREVELService
{
    internal static class CustomObjectHandlers
    {
        /// <summary>ClearAllCustomObjectValues.</summary>
        [Command(353)]
        internal static byte[] ClearAll(Request r)
        {
            r.State.CustomObjects.Clear();
            return r.Ok();
        }

        /// <summary>GetCustomObjectNames.</summary>
        [Command((int)enumGetCustomObjectNames)]
        internal static byte[] GetNames(Request r)
        {
            return r.Ok(r.State.CustomObjects.Keys.ToArray());
        }

        /// <summary>GetCustomObjectValue.</summary>
        [Command((int)enumGetCustomObjectValue)]
        internal static byte[] GetValue(Request r)
        {
            string name = r.Read<Ver_User_Pass_String>().StringValue ?? "";
            if (!r.State.CustomObjects.TryGetValue(name, out object value))
                return r.Reply(new Custom_Object_Value { Success = false, ErrorString = "Custom object " + name + " does not exist" });
            return r.Reply(new Custom_Object_Value { Success = true, FENREVELValue = new FENREVEL_Value(value) });
        }

        /// <summary>SetCustomObjectValue: adds or replaces the value; the reply is a Result_And_ErrorString.</summary>
        [Command((int)enumSetCustomObjectValue)]
        internal static byte[] SetValue(Request r)
        {
            var req = r.Read<Set_Custom_Object_Value>();
            if (string.IsNullOrEmpty(req.KeyName))
                return r.Reply(new Result_And_ErrorString { Success = false, ErrorString = "The custom object name is blank" });
            r.State.CustomObjects[req.KeyName] = req.FENREVELValue?.GetValue();
            return r.Reply(new Result_And_ErrorString { Success = true, ErrorString = "" });
        }

        /// <summary>DeleteCustomObjectValue: the body is the protobuf-serialised name.</summary>
        [Command((int)enumCustomObjectDeleteValue)]
        internal static byte[] DeleteValue(Request r)
        {
            string name = r.Read<string>() ?? "";
            if (!r.State.CustomObjects.Remove(name))
                return r.Reply(new Result_And_ErrorString { Success = false, ErrorString = "Custom object " + name + " does not exist" });
            return r.Reply(new Result_And_ErrorString { Success = true, ErrorString = "" });
        }
    }
}
