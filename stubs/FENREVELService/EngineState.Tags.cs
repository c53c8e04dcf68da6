// A stand-in for the engine service: the in-memory tag configuration behind the tag handlers.
// Groups are dotted paths ("Area1.Pumps"); a tag is known by its full dotted name ("Area1.Pumps.Flow")
// and holds the parameter.property values set on it (the rest read as the defaults in TagTree).
using System;
using System.Collections.Generic;

namespace FENREVELService
{
    partial class EngineState
    {
        /// <summary>Every tag group by its full path; a parent path is always present with its children.</summary>
        internal readonly SortedSet<string> TagGroups = new SortedSet<string>(StringComparer.Ordinal);

        /// <summary>Every tag by its full name.</summary>
        internal readonly SortedDictionary<string, TagRecord> Tags = new SortedDictionary<string, TagRecord>(StringComparer.Ordinal);

        /// <summary>The number of tags, for GetNumberOfTagsUsed and GetSystemStatus (TagCount).</summary>
        partial void CountTags(ref int count)
        {
            count = Tags.Count;
        }
    }
}
