/*
 * Returns the result of an OPC UA browse. Folders come as names with node IDs, and variables as
 * names, node IDs, namespaces, descriptions, data types and ID types, each in its own array.
 * Unlike most messages here, Version sits at tag 3, after Success and ErrorString.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class OPC_UA_Browse_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal string ErrorString { get; set; }

    [ProtoMember(3)]
    internal short Version { get; set; }

    [ProtoMember(4)]
    internal string[] FolderNames { get; set; }

    [ProtoMember(5)]
    internal string[] FolderNodeIDs { get; set; }

    [ProtoMember(6)]
    internal string[] VariableNames { get; set; }

    [ProtoMember(7)]
    internal string[] VariableNodeIDs { get; set; }

    [ProtoMember(8)]
    internal string[] VariableNamespaces { get; set; }

    [ProtoMember(9)]
    internal string[] VariableDescriptions { get; set; }

    [ProtoMember(10)]
    internal string[] VariableDataTypes { get; set; }

    [ProtoMember(11)]
    internal string[] VariableIdTypes { get; set; }
}
}
