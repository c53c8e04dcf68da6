/*
 * Returns the outcome of a browse: Success and ErrorString, then separate arrays for drives,
 * directories, files, ShortDirectories and ShortFileNames. It carries no credentials.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Browse_File_Result
{
    [ProtoMember(1)]
    internal bool Success { get; set; }

    [ProtoMember(2)]
    internal string ErrorString { get; set; }

    [ProtoMember(3)]
    internal string[] Drives { get; set; }

    [ProtoMember(4)]
    internal string[] Directories { get; set; }

    [ProtoMember(5)]
    internal string[] ShortDirectories { get; set; }

    [ProtoMember(6)]
    internal string[] Files { get; set; }

    [ProtoMember(7)]
    internal string[] ShortFileNames { get; set; }
}
}
